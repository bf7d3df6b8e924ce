''' <summary>
''' Commands for the comms service: rows of ServerPackage, queued through InsertServerPackage. The
''' RequestedAction numbers are the comms service's package types.
''' </summary>
Friend Module ServerPackage
    Friend Const DoorLock As Integer = 0
    Friend Const DoorUnlock As Integer = 1
    Friend Const DoorPulse As Integer = 2
    Friend Const DoorLockAll As Integer = 3
    Friend Const DoorUnlockAll As Integer = 4
    Friend Const TimedUnlock As Integer = 1
    Friend Const DoorStatus As Integer = 5
    Friend Const AuxiliaryOutputStatus As Integer = 6
    Friend Const GroupUpdate As Integer = 39
    Friend Const ScheduleDownload As Integer = 56
    Friend Const ElevatorScheduleDownload As Integer = 57
    Friend Const ScheduleDownloadAfterDelete As Integer = 74
    Friend Const ElevatorScheduleDownloadAfterDelete As Integer = 75
    Friend Const LockdownOn As Integer = 90
    Friend Const LockdownOff As Integer = 91
    Friend Const FloorSecure As Integer = 84
    Friend Const FloorUnsecure As Integer = 85
    Friend Const DoorTimersAddress As Integer = &H6F0
    ''' <summary>
    ''' One state byte per door (1 to 8) from here; the comms service reads them back into
    ''' DeviceStatus (a byte with bit 7, 1 or 0 set is an unlocked door).
    ''' </summary>
    Friend Const DoorStatesAddress As Integer = &H301
    Friend Const DoorLockedState As Integer = 0
    Friend Const DoorUnlockedState As Integer = 1
    Friend Const DoorPulsedState As Integer = 2
    ''' <summary>
    ''' The floor output bytes of an elevator control unit, read back into DeviceStatus.
    ''' </summary>
    Friend Const FloorStatesAddress As Integer = &H396
    Friend Const FloorTimersAddress As Integer = &H600

    Friend Sub Queue(panel As Panel, requestedAction As Integer, Optional package As String = Nothing, Optional memoryLocation As String = Nothing, Optional memoryBank As Integer? = Nothing, Optional memoryAmount As Integer? = Nothing)
        DAL.ExecuteNonQuery("EXEC InsertServerPackage @ID = @ID, @Site_ID = @Site_ID, @Panel_ID = @Panel_ID, @Package = @Package, @RequestedAction = @RequestedAction, @MemoryLocation = @MemoryLocation, @MemoryBank = @MemoryBank, @MemoryAmount = @MemoryAmount",
                            "@ID", Guid.NewGuid(), "@Site_ID", panel.Site.ID, "@Panel_ID", panel.ID, "@Package", package, "@RequestedAction", requestedAction,
                            "@MemoryLocation", memoryLocation, "@MemoryBank", If(memoryBank.HasValue, CObj(memoryBank.Value), Nothing), "@MemoryAmount", If(memoryAmount.HasValue, CObj(memoryAmount.Value), Nothing))
    End Sub

    ''' <summary>
    ''' Writes one state to doorCount doors from firstDoor on, then has the doors' status read
    ''' back, so DeviceStatus shows what the panel took.
    ''' </summary>
    Friend Sub QueueDoorStates(panel As ACU, requestedAction As Integer, firstDoor As Integer, doorCount As Integer, state As Integer)
        Queue(panel, requestedAction, package:=New String(ChrW(state), doorCount), memoryLocation:=CStr(DoorStatesAddress + firstDoor - 1), memoryBank:=0, memoryAmount:=doorCount)
        panel.RefreshDoorStatus()
    End Sub

    ''' <summary>
    ''' Has the schedules (time zone memory, bank 2) and then the group tables (bank 3) sent again:
    ''' access panels (types 0 to 3 and 10) take the door schedules, elevator panels (types 4
    ''' and 5) the elevator schedules; other panel types hold neither. After a schedule was
    ''' deleted the downloads of its kind (74, 75) are sent.
    ''' </summary>
    Friend Sub QueueScheduleAndGroupDownload(panels As IEnumerable(Of Panel), Optional afterDelete As Boolean = False)
        For Each panel As Panel In panels
            Select Case panel.Type
                Case 0 To 3, 10 : Queue(panel, If(afterDelete, ScheduleDownloadAfterDelete, ScheduleDownload), memoryLocation:="0", memoryBank:=2, memoryAmount:=0)
                Case 4, 5 : Queue(panel, If(afterDelete, ElevatorScheduleDownloadAfterDelete, ElevatorScheduleDownload), memoryLocation:="0", memoryBank:=2, memoryAmount:=0)
                Case Else : Continue For
            End Select
            Queue(panel, GroupUpdate, memoryLocation:="0", memoryBank:=3, memoryAmount:=0)
        Next
    End Sub

    ''' <summary>
    ''' Has the group tables (bank 3) of the access and elevator panels sent again.
    ''' </summary>
    Friend Sub QueueGroupDownload(panels As IEnumerable(Of Panel))
        For Each panel As Panel In panels.Where(Function(p) p.Type <= 5 OrElse p.Type = 10)
            Queue(panel, GroupUpdate, memoryLocation:="0", memoryBank:=3, memoryAmount:=0)
        Next
    End Sub

    ''' <summary>
    ''' Unlocks output number (1 to count) of a panel for some minutes: the minutes (low byte
    ''' first) written to the output's word at firstAddress + 2 × (number - 1), from which the comms
    ''' service also records DeviceStatus.TimedUnlock.
    ''' </summary>
    Friend Sub QueueTimedUnlock(panel As Panel, firstAddress As Integer, count As Integer, number As Integer, minutes As Integer)
        If number < 1 OrElse number > count OrElse minutes < 1 OrElse minutes > &HFFFF Then Throw New InvalidOperationException(Utils.GetResource("InvalidUnlockTime"))
        Queue(panel, TimedUnlock, package:=ChrW(minutes And &HFF) & ChrW(minutes >> 8), memoryLocation:=CStr(firstAddress + 2 * (number - 1)), memoryBank:=0, memoryAmount:=2)
    End Sub

    ''' <summary>
    ''' Secures or frees one floor through an elevator control unit (the floor number travels in
    ''' MemoryAmount).
    ''' </summary>
    Friend Sub QueueFloorControl(unit As ECU, floorNumber As Integer, secure As Boolean)
        Queue(unit, If(secure, FloorSecure, FloorUnsecure), memoryAmount:=floorNumber)
    End Sub
End Module
