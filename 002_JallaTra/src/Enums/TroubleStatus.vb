Namespace Enums
    ''' <summary>
    ''' Contains the different status at which a terminal can be at.
    ''' </summary>
    Friend Enum TroubleStatus
        ''' <summary>
        ''' Terminal is connected and OK.
        ''' </summary>
        Normal

        ''' <summary>
        ''' There is a short on the terminal board.
        ''' </summary>
        [Short]

        ''' <summary>
        ''' There is an open circuit on the terminal board.
        ''' </summary>
        [Open]

        ''' <summary>
        ''' The door relay is on rather than off
        ''' </summary>
        DoorRelayOn
    End Enum
End Namespace
