Imports System.ComponentModel

Namespace Enums
    ''' <summary>
    ''' Every member has an explicit value, so lines can be moved or regrouped without changing any
    ''' code. Changing a number changes which integer the member stands for. Integers that are not
    ''' listed (13, 20, 21, 47 and many more) have no name. Casting such an integer still gives a
    ''' TransactionType, but one with no name and no Description attribute.
    ''' </summary>
    Public Enum TransactionType
        ''' <summary>
        ''' NotSet is 0, which is also the default of any TransactionType field or variable that was
        ''' never assigned. It is a different member from the one named Unknown further down.
        ''' </summary>
        <Description("Not Set")> NotSet = 0
        ''' <summary>
        ''' In a VB string literal a doubled quote gives one quote character, so the text reads:
        ''' Access Granted for "|X". The bar tokens (|X, |A, |D, |T, |R, |t) stay literal in the
        ''' text and must be kept exactly as written, including their case.
        ''' </summary>
        <Description("Access Granted for ""|X""")> AccessGranted = 1
        ''' <summary>
        ''' From 1 to 12 every integer has a member, so a cast of any value in that range gives a
        ''' name and a Description; the run of named values stops at 12.
        ''' </summary>
        <Description("Access Denied for ""|X""")> AccessDenied = 2
        ''' <summary>
        ''' The |A token appears in the alarm, output, input, zone, partition and holiday texts,
        ''' while |X goes with the access and code texts; each text holds only the tokens written
        ''' into it.
        ''' </summary>
        <Description("Alarm Cleared for ""|A""")> AlarmCleared = 3
        <Description("Alarm Tripped for ""|A""")> AlarmTripped = 4
        ''' <summary>
        ''' AlarmDuress is a separate member from DuressAlarm at 108, whose text uses |R instead of
        ''' |A, so the two names hold different integers, 5 and 108.
        ''' </summary>
        <Description("Duress Tripped for ""|A""")> AlarmDuress = 5
        ''' <summary>
        ''' Manual and automatic variants of one output action are separate members: on manual is 6
        ''' and off manual is 7, while the automatic pair at 18 and 19 lists off before on, so
        ''' ordering by value does not put on first in both pairs.
        ''' </summary>
        <Description("Auxiliary Output turned on manually for ""|A""")> AuxiliaryOutputOnManual = 6
        <Description("Auxiliary Output turned off manually for ""|A""")> AuxiliaryOutputOffManual = 7
        ''' <summary>
        ''' CodeExpired uses the |X token but puts "at" rather than "for" before it, so its text
        ''' does not share the access texts' wording.
        ''' </summary>
        <Description("Code Expired at ""|X""")> CodeExpired = 8
        ''' <summary>
        ''' The door texts from here carry the |D token; the open-door member DoorOpen sits far away
        ''' at 526, and its text has no token.
        ''' </summary>
        <Description("Door Closed for ""|D""")> DoorClosed = 9
        <Description("Door Held Open for ""|D""")> DoorHeldOpen = 10
        ''' <summary>
        ''' The door lock pairs split the same way as the outputs: manual lock and unlock are 11 and
        ''' 12, automatic are 16 and 17, with lock before unlock in both pairs.
        ''' </summary>
        <Description("Door locked manually for ""|D""")> DoorLockedManual = 11
        <Description("Door unlocked manually for ""|D""")> DoorUnlockedManual = 12
        ''' <summary>
        ''' These two texts carry no bar token, unlike most texts in the list.
        ''' </summary>
        <Description("Trouble Open")> TroubleOpen = 14
        <Description("Trouble Short")> TroubleShort = 15
        <Description("Door locked automatically for ""|D""")> DoorLockedAuto = 16
        <Description("Door unlocked automatically for ""|D""")> DoorUnlockedAuto = 17
        <Description("Auxiliary Output turned off automatically for ""|A""")> AuxiliaryOutputOffAuto = 18
        <Description("Auxiliary Output turned on automatically for ""|A""")> AuxiliaryOutputOnAuto = 19
        ''' <summary>
        ''' TimedUnlockOn follows AuxiliaryOutputOnAuto at 19 with two unnamed values in between,
        ''' and neither timed unlock text has a token.
        ''' </summary>
        <Description("Timed Unlock ON")> TimedUnlockOn = 22
        <Description("Timed Unlock Off")> TimedUnlockOff = 23
        ''' <summary>
        ''' Values 24 to 30 refine AccessGranted and AccessDenied: each text starts with the same
        ''' words and |X token as 1 or 2 and then adds a reason, so a prefix match on the text
        ''' cannot tell the base member from its refinements.
        ''' </summary>
        <Description("Access Granted for ""|X"" with I/O unsecured")> AccessGrantedwithIOUnsecured = 24
        <Description("Access Granted for ""|X"" with I/O secured")> AccessGrantedwithIOSecured = 25
        ''' <summary>
        ''' The comma sits after the closing quote of the |X token, so the reason text follows the
        ''' quoted token.
        ''' </summary>
        <Description("Access Denied for ""|X"", card not in ACU")> AccessDeniedCardNotInACU = 26
        ''' <summary>
        ''' This text holds two tokens, |X and then |T, each inside its own pair of literal quotes.
        ''' </summary>
        <Description("Access Denied for ""|X"", TimeZone ""|T"" Violation")> AccessDeniedTimeZoneViolation = 27
        <Description("Access Denied for ""|X"", door violation")> AccessDeniedDoorViolation = 28
        <Description("Access Denied for ""|X"", card is archived")> AccessDeniedCardArchived = 29
        ''' <summary>
        ''' AccessDeniedAntipassback puts |X first and |D second, the same order as
        ''' AccessGrantedWithAntipassbackViolation at 61.
        ''' </summary>
        <Description("Access Denied for ""|X"", anti-passback violation for ""|D""")> AccessDeniedAntipassback = 30
        ''' <summary>
        ''' The time zone texts use the uppercase |T token, and ON and OFF are written in capitals
        ''' in this pair.
        ''' </summary>
        <Description("Time Zone ON for ""|T""")> TimeZoneOn = 31
        <Description("Time Zone OFF for ""|T""")> TimeZoneOff = 32
        ''' <summary>
        ''' The FPI variant at 33 has only an ON member, and no member's text combines OFF with FPI.
        ''' </summary>
        <Description("Time Zone ON for ""|T"" via FPI")> TimeZoneOnFPI = 33
        ''' <summary>
        ''' The texts of values 34 to 36 are written wholly in capitals and carry no token.
        ''' </summary>
        <Description("PANEL CLEAR MEMORY")> PanelClearMemory = 34
        <Description("PANEL RESET")> PanelReset = 35
        <Description("WARNING: TRANSACTION BUFFER OVERFLOW")> TransactionBufferOverflow = 36
        ''' <summary>
        ''' The |R token first appears here and is used by the texts through 40 and by DuressAlarm
        ''' at 108; unlike most access texts, this one has no |X.
        ''' </summary>
        <Description("Access Denied, PIN not in ACU at ""|R""")> AccessDeniedPINNotInACU = 37
        <Description("Access Denied, ""|R"" in PIN Only Mode")> AccessDeniedPINCardOnlyMode = 38
        <Description("Invalid Keypad Code Entered at ""|R""")> InvalidCardKeypadCode = 39
        <Description("Card and PIN do not match at ""|R""")> CardandPINDoNotMatch = 40
        ''' <summary>
        ''' This token is a lowercase "|t", unlike the "|T" in the time zone texts. The two differ
        ''' in the string, so changing the case changes the text.
        ''' </summary>
        <Description("Temp Card activated, credential ""|t""")> TempCardActivated = 41
        ''' <summary>
        ''' This member shares the lowercase |t token with TempCardActivated at 41; the two texts
        ''' differ only in activated versus deactivated.
        ''' </summary>
        <Description("Temp Card deactivated, credential ""|t""")> TempCardDeactivated = 42
        ''' <summary>
        ''' Unlike TimeZoneOnFPI at 33, this text writes TimeZone as one word before the |T token.
        ''' </summary>
        <Description("TimeZone ""|T"" Waiting for FPI")> TimeZoneWaitingForFPI = 43
        ''' <summary>
        ''' The input texts put the |A token in the middle of the sentence with the action after it,
        ''' and the manual auxiliary pair lists disarm at 44 before arm at 45.
        ''' </summary>
        <Description("Auxiliary Input ""|A"" Disarmed Manual")> AuxiliaryInputDisarmedManual = 44
        <Description("Auxiliary Input ""|A"" Armed Manual")> AuxiliaryInputArmedManual = 45
        <Description("Request To Exit at ""|D""")> RTEDoorOpen = 46
        ''' <summary>
        ''' The texts of TimeZoneOn and TimeZoneOff at 31 and 32 are exact prefixes of these two,
        ''' which only add Manual at the end.
        ''' </summary>
        <Description("Time Zone ON for ""|T"" Manual")> TimeZoneOnManual = 48
        <Description("Time Zone OFF for ""|T"" Manual")> TimeZoneOffManual = 49
        ''' <summary>
        ''' The manual supervised input pair keeps disarm before arm, at 50 and 51.
        ''' </summary>
        <Description("Supervised Input ""|A"" Disarmed Manual")> SupervisedInputDisarmedManual = 50
        <Description("Supervised Input ""|A"" Armed Manual")> SupervisedInputArmedManual = 51
        ''' <summary>
        ''' The automatic auxiliary input pair also keeps disarm before arm, at 52 and 53.
        ''' </summary>
        <Description("Auxiliary Input ""|A"" Disarmed Automatic")> AuxiliaryInputDisarmedAuto = 52
        <Description("Auxiliary Input ""|A"" Armed Automatic")> AuxiliaryInputArmedAuto = 53
        ''' <summary>
        ''' The automatic supervised input pair reverses that order, with armed at 54 and disarmed
        ''' at 55, so code cannot assume that disarm has the lower value in every pair.
        ''' </summary>
        <Description("Supervised Input ""|A"" Armed Automatic")> SupervisedInputArmedAuto = 54
        <Description("Supervised Input ""|A"" Disarmed Automatic")> SupervisedInputDisarmedAuto = 55
        ''' <summary>
        ''' The floor members 56 to 59 carry no token, and secured comes before unsecured in both
        ''' the automatic and the manual pair.
        ''' </summary>
        <Description("Floor Secured Automatically")> FloorSecuredAuto = 56
        <Description("Floor Unsecured Automatically")> FloorUnsecuredAuto = 57
        <Description("Floor Secured Manually")> FloorSecuredManual = 58
        <Description("Floor Unsecured Manually")> FloorUnsecuredManual = 59
        <Description("Presentation 3 triggered by card")> Present3TriggeredByCard = 60
        ''' <summary>
        ''' Two tokens again, |X first and |D second.
        ''' </summary>
        <Description("Access Granted for ""|X"" with Antipassback Violation at ""|D""")> AccessGrantedWithAntipassbackViolation = 61
        ''' <summary>
        ''' The comms failure and restore members for this case are far apart, at 62 and 73, rather
        ''' than adjacent.
        ''' </summary>
        <Description("ACU MASTER COMMS FAILURE")> ACUMasterCommsFailure = 62
        ''' <summary>
        ''' Values 63 to 69 share one pattern: a status phrase, then "for", then the quoted |A
        ''' token.
        ''' </summary>
        <Description("Fire Alarm for ""|A""")> FireAlarm = 63
        <Description("Priority 2 Alarm for ""|A""")> Priority2Alarm = 64
        <Description("Supervisory Alarm for ""|A""")> SupervisoryAlarm = 65
        <Description("Trouble for ""|A""")> Trouble = 66
        <Description("Utility Status for ""|A""")> UtilityStatus = 67
        <Description("Control State for ""|A""")> ControlState = 68
        <Description("Disable State for ""|A""")> DisableState = 69
        ''' <summary>
        ''' The holiday texts place |A before the verb, with activated at 70 and deactivated at 71.
        ''' </summary>
        <Description("Holiday ""|A"" activated")> HolidayActivated = 70
        <Description("Holiday ""|A"" deactivated")> HolidayDeactivated = 71
        ''' <summary>
        ''' This text holds two tokens, |T for the time zone and then |A, each in its own literal
        ''' quotes.
        ''' </summary>
        <Description("TimeZone ""|T"" triggered by AuxIn ""|A""")> TimeZoneTriggeredByAuxiliaryInput = 72
        <Description("ACU MASTER COMMS RESTORE")> ACUMasterCommsRestore = 73
        <Description("ECM_GCM Trouble. """)> ECM_GCMTrouble = 74
        <Description("ECM_GCM Message Trouble. """)> ECM_GCMMessageTrouble = 75
        ''' <summary>
        ''' In these three reader texts, "= SFR" is plain text and not a token, since it has no bar
        ''' before it.
        ''' </summary>
        <Description("Reader Communication Failure = SFR")> ReaderCommunicationFailure = 76
        <Description("Reader Tamper Alarm = SFR")> ReaderTamperAlarm = 77
        <Description("Reader Restored = SFR")> ReaderRestored = 78
        ''' <summary>
        ''' The dual custody members run from 79 to 83, two grants followed by three denials, and
        ''' none of their texts has a token.
        ''' </summary>
        <Description("Access Granted for Dual Custody")> AccessGrantedDualCustody = 79
        <Description("Access Granted for Dual Custody (Waiting for Second Credential)")> AccessGrantedDualCustodyWaiting = 80
        ''' <summary>
        ''' This text and the next two use an en dash (–), not a hyphen. The file must stay in an
        ''' encoding that keeps that character.
        ''' </summary>
        <Description("Access Denied for Dual Custody – Different Credentials")> AccessDeniedDualCustodyMismatch = 81
        <Description("Access Denied for Dual Custody – Second Credential Not Read")> AccessDeniedDualCustodyTimeout = 82
        <Description("Access Denied for Dual Custody – Second Credential Invalid")> AccessDeniedDualCustodyInvalid = 83
        ''' <summary>
        ''' The quotes around Authorized Access Only are literal quote characters, not a token. The
        ''' only bar token in this text is |D.
        ''' </summary>
        <Description("Access Denied for ""Authorized Access Only"" time zone at ""|D""")> AccessDeniedLockdownOverride = 84
        ''' <summary>
        ''' Like AccessDeniedCardInactive at 158, this denial text carries no |X token.
        ''' </summary>
        <Description("Access Denied, Card Disabled (Lockdown)")> AccessDeniedCardDisabled = 85
        ''' <summary>
        ''' Values 86 to 90 have no member, so this is the next name after 85. Here and at 92 and 93
        ''' the text is exactly the member name, with no spaces added.
        ''' </summary>
        <Description("IOCommCardRestore")> IOCommCardRestore = 91
        <Description("IOCommCardFailure")> IOCommCardFailure = 92
        <Description("AutoCharge")> AutoCharge = 93
        ''' <summary>
        ''' Values 94 to 96 are unnamed, and the comms members then run restore at 97, failure at 98
        ''' and the pre-warning at 99.
        ''' </summary>
        <Description("Communication to panel restored")> CommsRestored = 97
        <Description("Communication failure with panel")> CommsFailure = 98
        ''' <summary>
        ''' The 5% is fixed wording inside the Description string; the enum holds no threshold value
        ''' that the number could follow.
        ''' </summary>
        <Description("Communication error rate is at 5%")> CommsErrorPreWarning = 99
        ''' <summary>
        ''' Zone members 100 to 107 come in pairs, with the event at an even value and its restore
        ''' or clear at the next odd value, and each text carries |A.
        ''' </summary>
        <Description("Zone ""|A"" is in alarm")> ZoneAlarm = 100
        <Description("Zone ""|A"" Bell is silenced")> ZoneAlarmRestored = 101
        <Description("Zone ""|A"" tamper switch is open")> ZoneTamper = 102
        <Description("Zone ""|A"" tamper switch is closed")> ZoneTamperRestored = 103
        <Description("Zone ""|A"" is faulted")> ZoneFault = 104
        <Description("Zone ""|A"" fault is cleared")> ZoneFaultRestored = 105
        <Description("Zone ""|A"" is Open")> ZoneOpen = 106
        <Description("Zone ""|A"" is Restored")> ZoneRestored = 107
        <Description("Duress alarm for keypad ""|R""")> DuressAlarm = 108
        ''' <summary>
        ''' The key alarms 109 to 114 carry no token, and each alarm sits at an odd value with its
        ''' restore at the next even one.
        ''' </summary>
        <Description("Fire Key alarm")> FireKeyAlarm = 109
        <Description("Fire Key alarm has been restored")> FireKeyAlarmRestored = 110
        <Description("Auxiliary Key alarm")> AuxiliaryKeyAlarm = 111
        <Description("Auxiliary Key alarm has been restored")> AuxiliaryKeyAlarmRestored = 112
        <Description("Panic Key alarm")> PanicKeyAlarm = 113
        <Description("Panic Key alarm has been restored")> PanicKeyAlarmRestored = 114
        ''' <summary>
        ''' The partition states 115 to 120 each carry |A, but unlike the zone block they are
        ''' separate states rather than event and restore pairs.
        ''' </summary>
        <Description("Partition ""|A"" is ready")> PartitionReady = 115
        <Description("Partition ""|A"" is not ready")> PartitionNotReady = 116
        <Description("Partition ""|A"" is armed")> PartitionArmed = 117
        <Description("Partition ""|A"" is in ready-to-force-arm state")> PartitionInReadyToForceArm = 118
        <Description("Partition ""|A"" is in alarm state")> PartitionInAlarm = 119
        <Description("Partition ""|A"" is disarmed")> PartitionDisarmed = 120
        <Description("Failed to arm for  ""|A""")> FailedToArm = 121
        ''' <summary>
        ''' From 122 to 131, each trouble member sits at an even value and its restore at the next
        ''' odd one, and none of these texts has a token.
        ''' </summary>
        <Description("Panel battery trouble")> PanelBatteryTrouble = 122
        <Description("Panel battery trouble restored")> PanelBatteryTroubleRestored = 123
        <Description("Panel AC trouble")> PanelACTrouble = 124
        <Description("Panel AC trouble restored")> PanelACRestored = 125
        <Description("System bell trouble")> SystemBellTrouble = 126
        <Description("System bell trouble has been restored")> SystemBellTroubleRestored = 127
        <Description("TLM line 1 open or short")> TLMLine1Trouble = 128
        <Description("TLM line 1 restored")> TLMLine1TroubleRestored = 129
        <Description("TLM line 2 open or short")> TLMLine2Trouble = 130
        <Description("TLM line 2 restored")> TLMLine2TroubleRestored = 131
        ''' <summary>
        ''' FTCTrouble at 132 has no restore partner, so from 133 to 146 each pair starts on an odd
        ''' value with its restore at the next even one.
        ''' </summary>
        <Description("FTC trouble")> FTCTrouble = 132
        <Description("General device low battery")> GeneralDeviceLowBattery = 133
        <Description("General device low battery has been restored")> GeneralDeviceLowBatteryRestored = 134
        <Description("Wireless key low battery")> WirelessKeyLowBattery = 135
        <Description("Wireless key low battery has been restored")> WirelessKeyLowBatteryRestored = 136
        <Description("Handheld keypad low battery trouble")> HandheldKeypadLowBatteryTrouble = 137
        <Description("Handheld keypad low battery trouble has been restored")> HandheldKeypadLowBatteryTroubleRestored = 138
        <Description("General system tamper")> GeneralSystemTamper = 139
        <Description("General system tamper restored")> GeneralSystemTamperRestored = 140
        <Description("Home automation trouble")> HomeAutomationTrouble = 141
        <Description("Home automation trouble restored")> HomeAutomationTroubleRestored = 142
        ''' <summary>
        ''' The status LED pair at 143 and 144 follows the same odd-then-even pairing, with on
        ''' first.
        ''' </summary>
        <Description("Trouble status LED on")> TroubleStatusLEDOn = 143
        <Description("Trouble status LED off")> TroubleStatusLEDOff = 144
        <Description("Fire Trouble Alarm")> FireTroubleAlarm = 145
        <Description("Fire Trouble Alarm has been restored")> FireTroubleAlarmRestored = 146
        ''' <summary>
        ''' Bypass and unbypass at 147 and 148 form a plain pair, and both texts are fixed, naming
        ''' no zone through a token.
        ''' </summary>
        <Description("Zone manually bypassed")> ZoneBypass = 147
        <Description("Zone was unbypassed")> ZoneUnbypass = 148
        ''' <summary>
        ''' From 149 to 156, each pair puts the cleared or OK state at the odd value and the tripped
        ''' or failed state at the next even value.
        ''' </summary>
        <Description("Early Power Failure Alarm Cleared")> EarlyPowerFailureAlarmCleared = 149
        <Description("Early Power Failure Alarm Tripped")> EarlyPowerFailureAlarmTripped = 150
        <Description("ACU Cover OK")> ACUCoverOK = 151
        <Description("ACU Cover FAILED")> ACUCoverFAILED = 152
        <Description("ACU Tamper Alarm Cleared")> ACUTamperAlarmCleared = 153
        <Description("ACU Tamper Alarm Tripped")> ACUTamperAlarmTripped = 154
        <Description("RTC SRAM Battery OK")> RTC_SRAMBatteryOK = 155
        <Description("RTC SRAM Battery FAILED")> RTC_SRAMBatteryFAILED = 156
        ''' <summary>
        ''' 157 has no member, so AccessDeniedCardInactive is 158.
        ''' </summary>
        <Description("Access Denied, Card Inactive")> AccessDeniedCardInactive = 158
        <Description("Power failure")> PowerFail = 159
        <Description("Reader power fail battery fault")> ReaderPowerFailBatteryFault = 160
        ''' <summary>
        ''' The PIM tamper pair puts tripped at 161 before cleared at 162, the reverse of the ACU
        ''' tamper pair at 153 and 154.
        ''' </summary>
        <Description("PIM tamper tripped")> PIMTamperTripped = 161
        <Description("PIM tamper cleared")> PIMTamperCleared = 162
        <Description("Reader tamper cleared")> ReaderTamperCleared = 163
        <Description("PIM Comms fail")> PIMCommsFail = 164
        <Description("PIM Comms restored")> PIMCommsRestored = 165
        <Description("Battery low critical")> BatteryLowCritical = 166
        <Description("Battery OK")> BatteryOK = 167
        ''' <summary>
        ''' The area and zone texts from 168 to 174 carry no token, unlike the zone texts in the 100
        ''' block, which name the zone with |A.
        ''' </summary>
        <Description("Area Armed")> AreaArmed = 168
        <Description("Area Disarmed")> AreaDisarmed = 169
        <Description("Zone low battery")> ZoneLowBattery = 170
        <Description("Zone fail")> ZoneFail = 171
        <Description("Zone missing")> ZoneMissing = 172
        <Description("Zone trouble")> ZoneTrouble = 173
        <Description("Zone force")> ZoneForce = 174
        ''' <summary>
        ''' No value between 175 and 199 is named, and the next block starts at 300.
        ''' </summary>
        <Description("SELECTED DESTINATION")> SelectedDestination = 200

        ''' <summary>
        ''' Values 300, 301 and 303 onward are separate numbers from the 0–200 range above. Only the
        ''' numbers written here are named.
        ''' </summary>
        <Description("PULSE")> Pulse = 300
        ''' <summary>
        ''' KeyOverrideDetected at 301 and KeyOverride at 520 are separate members with different
        ''' texts, so matching one value does not catch the other. 302 has no member.
        ''' </summary>
        <Description("KEY OVERRIDE DETECTED")> KeyOverrideDetected = 301

        ''' <summary>
        ''' The trailing SPC note gives the same number in hex, for example 0x12F = 256 + 32 + 15 =
        ''' 303. If a value in this block changes, its hex note has to change with it, or the two
        ''' will disagree. Skipped numbers such as 307, 310 and 311 simply have no member.
        ''' </summary>
        <Description("Failed Attempt Penalty Latch")> FailedAttemptPenalty = 303       'SPC-0x12f
        <Description("Deadbolt Projected")> DeadboltProjected = 304                    'SPC-0x130
        <Description("Deadbolt Retracted")> DeadboltRetracted = 305                    'SPC-0x131
        <Description("Low Voltage Shutdown")> LowVoltageShutdown = 306                 'SPC-0x132
        ''' <summary>
        ''' Several texts from here start with an opening parenthesis and SFR; the parentheses and
        ''' that prefix are plain characters inside the stored string.
        ''' </summary>
        <Description("(SFR-CLOCK POWER FAILURE)")> ClockPowerFailure = 308                 'SPC-0x134
        <Description("(SFR-CARD DEVICE ERROR)")> CardDeviceError = 309                     'SPC-0x135
        ''' <summary>
        ''' From 312 on, these texts put spaces around the dash after SFR; each string is stored as
        ''' written, so any comparison against it has to match that spacing.
        ''' </summary>
        <Description("(SFR - ENABLE REMOTE UNLOCK)")> EnableRemoteUnlock = 312                'SPC-0x138
        <Description("(SFR - DISABLE REMOTE UNLOCK)")> DisableRemoteUnlock = 313               'SPC-0x139
        <Description("(SFR - PRIVACY ENABLED)")> PrivacyEnabled = 314                     'SPC-0x13a
        <Description("(SFR - PRIVACY DISABLED)")> PrivacyDisabled = 315                    'SPC-0x13b
        ''' <summary>
        ''' 316 is unnamed, so the hex notes jump from 0x13b at 315 to 0x13d at 317.
        ''' </summary>
        <Description("(SFR-CLOCK DEVICE ERROR)")> ClockDeviceError = 317                   'SPC-0x13d
        ''' <summary>
        ''' These are the only two notes that also state the decimal value; the arithmetic is 0x140
        ''' = 256 + 64 = 320.
        ''' </summary>
        <Description("(SFR-DST START)")> DSTStart = 320                        'SPC-0x140 (320 decimal)
        <Description("(SFR-DST END)")> DSTEnd = 321                          'SPC-0x141 (321 decimal)
        ''' <summary>
        ''' Values 322 and 323, and 325 to 327, are unnamed on either side of TimedPassageModeEnd.
        ''' </summary>
        <Description("TIMED PASSAGE MODE END")> TimedPassageModeEnd = 324            'SPC-0x144
        ''' <summary>
        ''' The note 0x148 works out as 256 + 64 + 8 = 328, matching the value.
        ''' </summary>
        <Description("Locked by user")> LockedbyUser = 328                   'SPC-0x148
        ''' <summary>
        ''' Start and end members come in adjacent pairs from 330 to 333, with start first.
        ''' </summary>
        <Description("(SFR-Start Manual Programming Mode)")> StartManualProgrammingMode = 330    'SPC-0x14a
        <Description("(SFR-End Manual Programming Mode)")> EndManualProgrammingMode = 331      'SPC-0x14b
        <Description("(SFR-Start Communications)")> StartCommunications = 332           'SPC-0x14c
        <Description("(SFR-End Communications)")> EndCommunications = 333             'SPC-0x14d
        <Description("(SFR-Audit Download)")> AuditDownload = 334                'SPC-0x14e
        ''' <summary>
        ''' SetDate and SetTime at 335 and 336 straddle a hex carry: 0x14f is 256 + 64 + 15 = 335,
        ''' and 0x150 is 256 + 80 = 336.
        ''' </summary>
        <Description("(SFR-Set Date)")> SetDate = 335                         'SPC-0x14f
        <Description("(SFR-Set Time)")> SetTime = 336                         'SPC-0x150
        ''' <summary>
        ''' From 337 to 346, each enable member sits at an odd value and its disable at the next
        ''' even one.
        ''' </summary>
        <Description("(SFR-Enable Access User)")> EnableAccessUser = 337             'SPC-0x151
        <Description("(SFR-Disable Access User)")> DisableAccessUser = 338            'SPC-0x152
        <Description("(SFR-Enable M-Unit User)")> EnableMUnitUser = 339              'SPC-0x153
        <Description("(SFR-Disable M-Unit User)")> DisableMUnitUser = 340             'SPC-0x154
        <Description("(SFR-Enable Service User)")> EnableServiceUser = 341            'SPC-0x155
        <Description("(SFR-Disable Service User)")> DisableServiceUser = 342           'SPC-0x156
        <Description("(SFR-Enable Guest)")> EnableGuest = 343                'SPC-0x157
        <Description("(SFR-Disable Guest)")> DisableGuest = 344               'SPC-0x158
        <Description("(SFR-Enable All USers)")> EnableAllUSers = 345             'SPC-0x159
        <Description("(SFR-Disable All Users)")> DisableAllUsers = 346           'SPC-0x15a
        ''' <summary>
        ''' DeleteAllUsers at 347 ends the user block; 348 and 349 are unnamed, so the lockout pair
        ''' starts at 350.
        ''' </summary>
        <Description("All users deleted")> DeleteAllUsers = 347               'SPC-0x15b
        ''' <summary>
        ''' The member names say Enable and Disable while the texts say Enter and Exit; the name and
        ''' the Description are separate strings, so renaming one leaves the other unchanged.
        ''' </summary>
        <Description("Enter lockout mode")> EnableLockoutMode = 350         'SPC-0x15e
        <Description("Exit lockout mode")> DisableLockoutMode = 351         'SPC-0x15f
        ''' <summary>
        ''' The settings members 352 to 358 have parenthesized texts without the SFR prefix.
        ''' </summary>
        <Description("(Set Unlock Time)")> SetUnlockTime = 352            'SPC-0x160
        <Description("(Set Tamper Limit)")> SetTamperLimit = 353          'SPC-0x161
        <Description("(Set Tamper Penalty)")> SetTamperPenalty = 354         'SPC-0x162
        <Description("(Reset Defaults)")> ResetDefaults = 355            'SPC-0x163
        <Description("(Manual Diagnostic)")> ManualDiagnostic = 356       'SPC-0x164
        <Description("(Set Buzzer Volume)")> SetBuzzerVolume = 357        'SPC-0x165
        <Description("(Set Passage Mode Duration)")> SetPassageModeDuration = 358   'SPC-0x166
        ''' <summary>
        ''' The hex note still matches the value: 0x167 = 256 + 96 + 7 = 359.
        ''' </summary>
        <Description("MASTER COMBO CHANGE")> MasterComboChange = 359 'SPC-0x167
        <Description("SFR - ENABLE MANAGER")> EnableManager = 360 'SPC-0x168
        <Description("SFR - DISABLE MANAGER")> DisableManager = 361 'SPC-0x169
        ''' <summary>
        ''' From here the hex notes use uppercase digits. The value is unchanged by that: 0x16A =
        ''' 256 + 96 + 10 = 362.
        ''' </summary>
        <Description("Thumbturn Present")> ThumbturnPresent = 362 'SPC-0x16A
        ''' <summary>
        ''' ThumbturnNotPresent pairs with ThumbturnPresent, and 0x16B = 256 + 96 + 11 = 363.
        ''' </summary>
        <Description("Thumbturn Not Present")> ThumbturnNotPresent = 363 'SPC-0x16B
        ''' <summary>
        ''' The four lock function members from 364 to 367 are one per function, not on and off
        ''' pairs.
        ''' </summary>
        <Description("Lock Function Entry Lock")> LockFunctionEntryLock = 364 'SPC-0x16C
        <Description("Lock Function Front Door Lock")> LockFunctionFrontDoorLock = 365 'SPC-0x16D
        <Description("Lock Function Apartment Corridor Lock")> LockFunctionApartmentCorridorLock = 366 'SPC-0x16E
        <Description("Lock Function Privacy Lock")> LockFunctionPrivacyLock = 367 'SPC-0x16F
        <Description("Bootloader Entry")> BootloaderEntry = 368 'SPC-0x170
        ''' <summary>
        ''' 0x171 = 256 + 112 + 1 = 369; this is the last member that carries a hex note, and the
        ''' members after it have none.
        ''' </summary>
        <Description("Privileged User Passage Mode")> PrivilegedUserPassageMode = 369 'SPC-0x171

        'RevS.12
        <Description("Latch Holdback with Key")> LatchHoldbackwithKey = 370
        ''' <summary>
        ''' The key-driven latch and swingbolt members take 370 to 372, before the engaged,
        ''' disengaged and timeout members.
        ''' </summary>
        <Description("Latch Holdback Off with Key")> LatchHoldbackOffwithKey = 371
        <Description("Swingbolt moved with Key")> SwingboltmovedwithKey = 372
        <Description("Failed to disengage Latch Holdback")> LatchHoldbackEngageDisengageTimeout = 373
        <Description("Latch Holdback Engaged")> LatchHoldbackEngaged = 374
        <Description("Latch Holdback Disengaged")> LatchHoldbackDisengaged = 375
        <Description("Failed to engage Swingbolt")> SwingboltEngageRetractTimeout = 376
        <Description("Swingbolt moved")> SwingboltMoved = 377
        ''' <summary>
        ''' Enabled and disabled form a pair at 378 and 379, as do the two lockset function members
        ''' at 380 and 381.
        ''' </summary>
        <Description("Latch Holdback is enabled")> LatchHoldbackEnabled = 378
        <Description("Latch Holdback is disabled")> LatchHoldbackDisabled = 379
        <Description("Lockset to Latch Holdback function")> LocksettoLatchHoldbackfunction = 380
        <Description("Lockset to Swingbolt function")> LocksettoSwingboltfunction = 381
        'ZAC
        <Description("ZAC entered")> ZACEntered = 382
        ''' <summary>
        ''' Entered, accepted and rejected take three consecutive values, 382 to 384.
        ''' </summary>
        <Description("ZAC accepted")> ZACAccepted = 383
        <Description("ZAC rejected")> ZACRejected = 384
        'END ZAC 
        <Description("Lock Paged")> LockPaged = 385
        ''' <summary>
        ''' Lockdown, passage and cancel take 386 to 388; the keypad versions are separate members
        ''' at 403 to 405, with their own texts.
        ''' </summary>
        <Description("Emergency Lockdown")> EmergencyLockdown = 386
        <Description("Emergency Passage")> EmergencyPassage = 387
        ''' <summary>
        ''' 389 has no member, so IndividualLockdown is 390 rather than coming directly after
        ''' CancelEmergency at 388.
        ''' </summary>
        <Description("Cancel Emergency")> CancelEmergency = 388
        <Description("Individual Lockdown")> IndividualLockdown = 390
        <Description("Cancel Individual Command")> CancelIndividualCommand = 391
        'RevS.14
        <Description("(RF Board detected)")> RFBoarddetected = 392
        ''' <summary>
        ''' RF board detected and not detected are consecutive at 392 and 393, and 394 adds the
        ''' network connection member.
        ''' </summary>
        <Description("(RF Board not detected)")> RFBoardnotdetected = 393
        <Description("Connected to Network")> ConnectedtoNetwork = 394
        'RevS.25 
        <Description("Lock Programming")> LockProgramming = 395
        ''' <summary>
        ''' VB names are not case-sensitive, so a new member whose name differs from an existing one
        ''' only in case would not compile. This name and LockProgramming differ in spelling as
        ''' well.
        ''' </summary>
        <Description("Lock reprogramming")> Lockreprogramming = 396 'This is not a typo
        ''' <summary>
        ''' 398 is unnamed, so the next member after this one is ClockUpdated at 399.
        ''' </summary>
        <Description("Lock Diagnostics")> LockDiagnostics = 397 'Mobile
        'RevS.29
        <Description("Clock Updated")> ClockUpdated = 399
        ''' <summary>
        ''' In LockStatus and LockAudit, at 400 and 401, the texts are the member names split into
        ''' words.
        ''' </summary>
        <Description("Lock Status")> LockStatus = 400
        <Description("Lock Audit")> LockAudit = 401
        <Description("Remote Command failed")> RemoteCommandfailed = 402
        ''' <summary>
        ''' The keypad emergency members are ordered cancel, lockdown, passage at 403 to 405, while
        ''' the set at 386 to 388 is ordered lockdown, passage, cancel.
        ''' </summary>
        <Description("Keypad Emergency Cancel")> KeypadEmergencyCancel = 403
        <Description("Keypad Emergency Lockdown")> KeypadEmergencyLockdown = 404
        <Description("Keypad Emergency Passage")> KeypadEmergencyPassage = 405
        '4.61
        <Description("Programming Done")> ProgrammingDone = 406
        ''' <summary>
        ''' ProgrammingDone and ProgrammingFailed form a done-then-failed pair at 406 and 407.
        ''' </summary>
        <Description("Programming Failed")> ProgrammingFailed = 407
        '4.61 Electronics
        <Description("Audit user has no Prox card")> AudituserhasnoProxCard = 408
        <Description("Wireless Emergency not Supported")> WirelessEmergencynotSupported = 409
        '6.00 Levers
        <Description("Access Denied, incorrect credential")> AccessDeniedIncorrectCredential = 410
        ''' <summary>
        ''' The file members 411 to 416 each name one failed file step, and none of them has a
        ''' matching success member.
        ''' </summary>
        <Description("File Open Fail")> FileOpenFail = 411
        <Description("File Close Fail")> FileCloseFail = 412
        <Description("File Header Write Fail")> FileHeaderWriteFail = 413
        <Description("File Record Write Fail")> FileRecordWriteFail = 414
        <Description("File Add User Fail")> FileAddUserFail = 415
        <Description("File Delete User Fail")> FileDeleteUserFail = 416
        <Description("OTA Unknown Command")> OTAUnknownCommand = 417
        <Description("Invalid LRC")> InvalidLRC = 418
        <Description("Lock Event Unknown")> LockEventUnknown = 419
        ''' <summary>
        ''' 421 and 422 are unnamed, so the next block starts at 423.
        ''' </summary>
        <Description("Opened from Inside")> OpenedfromInside = 420
        'Access ARC
        <Description("(Resident Lockout Mode Enabled)")> ResidentLockoutModeEnabled = 423
        ''' <summary>
        ''' Values 425 to 427 are unnamed before the temporary card members at 428 and 429.
        ''' </summary>
        <Description("(Resident Lockout Mode Disabled)")> ResidentLockoutModeDisabled = 424
        'Access Field Experience
        <Description("Temporary Card Cancelled")> TemporaryCardCancelled = 428
        ''' <summary>
        ''' No value from 430 to 501 is named, and the reader block picks up at 502.
        ''' </summary>
        <Description("Temporary Card Cancelled Failed")> TemporaryCardCancelFailed = 429
        'RevS.17 HSC Reader
        <Description("(Access Granted for ""|X""friend  on Facility Code)")> AccessGrantedOnFacilityCode = 502
        ''' <summary>
        ''' The reader denials 503 to 508 share the prefix "Access Denied for" with the quoted |X
        ''' token, then a short letter code and a dash, and the whole text is wrapped in
        ''' parentheses.
        ''' </summary>
        <Description("(Access Denied for ""|X"" IC - Invalid Card)")> AccessDeniedInvalidCard = 503
        <Description("(Access Denied for ""|X"" II - Invalid Issue Code)")> AccessDeniedInvalidIssueCode = 504
        <Description("(Access Denied for ""|X"" LB - Low Battery)")> AccessDeniedLowBattery = 505
        <Description("(Access Denied for ""|X"" IF - Invalid Card Format)")> AccessDeniedInvalidCardFormat = 506
        <Description("(Access Denied for ""|X"" C - Count Exceeded)")> AccessDeniedCountExceeded = 507
        ''' <summary>
        ''' 509 is unnamed, as is 511 after the use limit member; casting either gives a
        ''' TransactionType with no name.
        ''' </summary>
        <Description("(Access Denied for ""|X"" IFC - Invalid Facility Code)")> AccessDeniedInvalidFacilityCode = 508

        'RevS.20 Midway
        <Description("(SFR - Card Use Limit Exceeded)")> AccessDeniedUseLimitExceeded = 510
        ''' <summary>
        ''' The texts at 512 and 513 are parenthesized SFR texts without any token.
        ''' </summary>
        <Description("(SFR - TimeoutExceeded for Second Credential)")> AccessDeniedTimeoutExceededNoSecondCard = 512
        <Description("(SFR - Invalid PIN code)")> AccessDeniedInvalidPIN = 513
        'RevS.20 Midway MUX
        <Description("(Mode Facility Code)")> ModeFacilityCode = 514
        ''' <summary>
        ''' The mode members 514 to 518 and 524 to 525 are split by the reader and transfer members,
        ''' and only ModeLocked puts "SFR - " before its parenthesized words.
        ''' </summary>
        <Description("(Mode Card Only)")> ModeCardOnly = 515
        <Description("(Mode First Card Unlocked)")> ModeFirstCardUnlocked = 516
        <Description("(Mode Unlocked)")> ModeUnlocked = 517
        <Description("SFR - (Mode Locked)")> ModeLocked = 518
        <Description("(Reader Reset)")> ReaderReset = 519
        <Description("SFR - Key Override")> KeyOverride = 520
        ''' <summary>
        ''' The transfer members take 521 to 523, one for each kind of transfer.
        ''' </summary>
        <Description("(Transfer PDA to Lock)")> TransferPDAToLock = 521
        <Description("(Transfer History)")> TransferHistory = 522
        <Description("(Transfer Diagnostic)")> TransferDiagnostics = 523
        ''' <summary>
        ''' The last two modes sit at 524 and 525, after the transfer members rather than beside the
        ''' other modes.
        ''' </summary>
        <Description("(Mode Card And PIN)")> ModeCardAndPIN = 524
        <Description("(Mode Card Or PIN)")> ModeCardOrPIN = 525
        ''' <summary>
        ''' DoorOpen is 526; 527 and 528 are unnamed, and the next member is Unknown at 529.
        ''' </summary>
        <Description("(Door Open)")> DoorOpen = 526

        'RevS.22 Video
        <Description("Unknown Transaction Code")> Unknown = 529

        'RevS.28 HTTP(s) Settings
        <Description("HTTP(S) Settings changed")> HTTPSettingsChanged = 550
    End Enum
End Namespace
