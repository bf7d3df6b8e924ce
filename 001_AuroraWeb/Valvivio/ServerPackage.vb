''' <summary>
''' Commands for the comms service: rows of ServerPackage, queued through InsertServerPackage. The
''' RequestedAction numbers are the comms service's package types.
''' </summary>
Friend Module ServerPackage
    Friend Const TimedUnlock As Integer = 1
    Friend Const DoorStatus As Integer = 5
    Friend Const AuxiliaryOutputStatus As Integer = 6
    Friend Const GroupUpdate As Integer = 39
    Friend Const ScheduleDownload As Integer = 56
    Friend Const ElevatorScheduleDownload As Integer = 57
    Friend Const LockdownOn As Integer = 90
    Friend Const LockdownOff As Integer = 91
    Friend Const FloorSecure As Integer = 84
    Friend Const FloorUnsecure As Integer = 85
    Friend Const DoorTimersAddress As Integer = &H6F0
    Friend Const FloorTimersAddress As Integer = &H600

    Friend Sub Queue(panel As Panel, requestedAction As Integer, Optional package As String = Nothing, Optional memoryLocation As String = Nothing, Optional memoryBank As Integer? = Nothing, Optional memoryAmount As Integer? = Nothing)
        DAL.ExecuteNonQuery("EXEC InsertServerPackage @ID = @ID, @Site_ID = @Site_ID, @Panel_ID = @Panel_ID, @Package = @Package, @RequestedAction = @RequestedAction, @MemoryLocation = @MemoryLocation, @MemoryBank = @MemoryBank, @MemoryAmount = @MemoryAmount",
                            "@ID", Guid.NewGuid(), "@Site_ID", panel.Site.ID, "@Panel_ID", panel.ID, "@Package", package, "@RequestedAction", requestedAction,
                            "@MemoryLocation", memoryLocation, "@MemoryBank", If(memoryBank.HasValue, CObj(memoryBank.Value), Nothing), "@MemoryAmount", If(memoryAmount.HasValue, CObj(memoryAmount.Value), Nothing))
    End Sub

    ''' <summary>
    ''' Has the schedules (time zone memory, bank 2) and then the group tables (bank 3) sent again:
    ''' access panels (types 0 to 3 and 10) take the door schedules, elevator panels (types 4
    ''' and 5) the elevator schedules; other panel types hold neither.
    ''' </summary>
    Friend Sub QueueScheduleAndGroupDownload(panels As IEnumerable(Of Panel))
        For Each panel As Panel In panels
            Select Case panel.Type
                Case 0 To 3, 10 : Queue(panel, ScheduleDownload, memoryLocation:="0", memoryBank:=2, memoryAmount:=0)
                Case 4, 5 : Queue(panel, ElevatorScheduleDownload, memoryLocation:="0", memoryBank:=2, memoryAmount:=0)
                Case Else : Continue For
            End Select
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
