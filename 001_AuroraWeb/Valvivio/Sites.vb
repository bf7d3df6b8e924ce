''' <summary>
''' A site: its panels, elevator banks, E-Plex door groups, access groups, schedules, optional
''' fields and group access levels, each loaded on first use.
''' </summary>
Public Class Site
    Inherits Base

    Private _holidays As DataTable

    Public Property Name As String

    Friend Shared Function FromRow(row As DataRow) As Site
        Return New Site() With {.ID = DAL.Field(Of Guid)(row, "ID"), .Name = DAL.Field(Of String)(row, "Name"), .IsNew = False}
    End Function

    Friend Shared Function LoadForPrincipal(principalID As Guid) As IEnumerable(Of Site)
        Return From row As DataRow In DAL.FillDataTable("SELECT s.ID, s.Name FROM Site s INNER JOIN ValvivioPrincipalSites ps ON ps.Site_ID = s.ID WHERE ps.Principal_ID = @Principal_ID AND s.Deleted = 0 ORDER BY s.Name", "@Principal_ID", principalID).Rows
               Select FromRow(row)
    End Function

    Public ReadOnly Property Panels As New BusinessObjectList(Of Panel)(Function() Panel.LoadForSite(Me))

    Public Sub RefreshPanels()
        Panels.Refresh(True)
    End Sub

    Public ReadOnly Property Banks As New BusinessObjectList(Of Bank)(Function() SitePart.LoadForSite(Of Bank)(Me, "Bank"))

    Public Sub RefreshElevatorBanks()
        Banks.Refresh(True)
    End Sub

    ''' <summary>
    ''' The site's holidays (SiteHolidays joined to Holiday).
    ''' </summary>
    Public ReadOnly Property Holidays As DataTable
        Get
            If _holidays Is Nothing Then RefreshHolidays()
            Return _holidays
        End Get
    End Property

    Public Sub RefreshHolidays()
        _holidays = DAL.FillDataTable("SELECT h.ID, h.Name, h.HolidayDate, h.HolidayEndDate, sh.HolidayType FROM SiteHolidays sh INNER JOIN Holiday h ON h.ID = sh.Holiday_ID WHERE sh.Site_ID = @Site_ID AND h.Deleted = 0 ORDER BY h.HolidayDate", "@Site_ID", ID)
    End Sub

    Public ReadOnly Property DoorGroups As New BusinessObjectList(Of DoorGroup)(Function() SitePart.LoadForSite(Of DoorGroup)(Me, "DoorGroup"))

    Public ReadOnly Property Groups As New GroupList(Function() Group.LoadForSite(ID))

    Public ReadOnly Property TimeZones As New TimeZoneSettingsBySiteList(Me)

    Public ReadOnly Property OptionalFields As New BusinessObjectList(Of OptionalField)(Function() OptionalField.Load(ID))

    ''' <summary>
    ''' Reader access of every group; a save has the panels' group tables sent again.
    ''' </summary>
    Public ReadOnly Property DoorGroupAccessLevels As New GroupAccessLevelList(Of DoorGroupAccessLevel)(Me, "DoorGroupAccessLevel", "Reader_ID",
        Function() Panels.OfType(Of ACU)().SelectMany(Function(a) a.Readers).Cast(Of Device)(),
        Sub() ServerPackage.QueueGroupDownload(Panels))

    Public Sub RefreshDoorGroupAccessLevels(force As Boolean)
        DoorGroupAccessLevels.Refresh(force)
        EPlexGroupAccessLevels.Refresh(force)
    End Sub

    ''' <summary>
    ''' E-Plex lock access of every group; a save marks the site's locks for a new list.
    ''' </summary>
    Public ReadOnly Property EPlexGroupAccessLevels As New GroupAccessLevelList(Of EPlexGroupAccessLevel)(Me, "EPlexGroupAccessLevel", "EPlexDoor_ID",
        Function() DoorGroups.SelectMany(Function(g) g.AssignedDoors).Cast(Of Device)(),
        Sub() DAL.ExecuteNonQuery("UPDATE EPlexDoor SET Dirty = 1 WHERE Site_ID = @Site_ID AND Deleted = 0", "@Site_ID", ID))

    ''' <summary>
    ''' Floor access of every group; a save has the panels' group tables sent again.
    ''' </summary>
    Public ReadOnly Property ElevatorGroupAccessLevels As New GroupAccessLevelList(Of ElevatorGroupAccessLevel)(Me, "ElevatorGroupAccessLevel", "Floor_ID",
        Function() Banks.SelectMany(Function(b) b.Floors).Cast(Of Device)(),
        Sub() ServerPackage.QueueGroupDownload(Panels))

    Public Sub RefreshElevatorGroupAccessLevels()
        ElevatorGroupAccessLevels.Refresh(True)
    End Sub
End Class

''' <summary>
''' A named part of a site kept in its own table (ID, Site_ID, Name, Deleted).
''' </summary>
Public MustInherit Class SitePart
    Inherits Base

    Public Property Name As String
    Public Property Site As Site

    Friend Shared Function LoadForSite(Of T As {SitePart, New})(site As Site, table As String) As IEnumerable(Of T)
        Return From row As DataRow In DAL.FillDataTable($"SELECT ID, Name FROM {table} WHERE Site_ID = @Site_ID AND Deleted = 0 ORDER BY Name", "@Site_ID", site.ID).Rows
               Select New T() With {.ID = DAL.Field(Of Guid)(row, "ID"), .Name = DAL.Field(Of String)(row, "Name"), .Site = site, .IsNew = False}
    End Function
End Class

''' <summary>
''' Anything a report or grid can point at: a panel, door, floor, lock ...
''' </summary>
Public MustInherit Class Device
    Inherits Base

    Public Property Name As String
    Public Property Number As Integer
End Class

''' <summary>
''' A controller panel on a site (Panel); an access control unit is an ACU.
''' </summary>
Public Class Panel
    Inherits Device

    Public Property Site As Site
    ''' <summary>
    ''' The comms service's panel type number.
    ''' </summary>
    Public Property Type As Integer
    Public Property SerialNumber As String
    ''' <summary>
    ''' The comms service keeps a panel's lockdown state in its DeviceStatus.ArmedStatus
    ''' (2 locked down, 3 not).
    ''' </summary>
    Public Property LockDownStatus As Enums.LockDownStatus

    Friend Shared Function LoadForSite(site As Site) As IEnumerable(Of Panel)
        Dim panels As New List(Of Panel)
        For Each row As DataRow In DAL.FillDataTable("SELECT p.ID, p.Name, p.Number, p.Type, p.SerialNumber, a.Panel_ID AS ACU_ID, ds.ArmedStatus AS LockDownStatus FROM Panel p LEFT JOIN ACU a ON a.Panel_ID = p.ID LEFT JOIN DeviceStatus ds ON ds.Device_ID = p.ID WHERE p.Site_ID = @Site_ID AND p.Deleted = 0 ORDER BY p.Name", "@Site_ID", site.ID).Rows
            Dim item As Panel = If(row.IsNull("ACU_ID"), New Panel(), New ACU())
            item.ID = DAL.Field(Of Guid)(row, "ID")
            item.Name = DAL.Field(Of String)(row, "Name")
            item.Number = DAL.Field(Of Integer)(row, "Number")
            item.SerialNumber = DAL.Field(Of String)(row, "SerialNumber")
            item.Type = DAL.Field(Of Integer)(row, "Type")
            item.LockDownStatus = DAL.Field(Of Enums.LockDownStatus)(row, "LockDownStatus")
            item.Site = site
            item.IsNew = False
            panels.Add(item)
        Next
        Return panels
    End Function

    ''' <summary>
    ''' Queues lockdown on (LockingDown, LockedDown) or off for the comms service, which records
    ''' the new state in DeviceStatus once the panel has taken it.
    ''' </summary>
    Public Sub ChangeLockDownState(status As Enums.LockDownStatus)
        Dim lockDown As Boolean = status = Enums.LockDownStatus.LockingDown OrElse status = Enums.LockDownStatus.LockedDown
        ServerPackage.Queue(Me, If(lockDown, ServerPackage.LockdownOn, ServerPackage.LockdownOff))
    End Sub
End Class

''' <summary>
''' An access control unit: a panel with doors and readers.
''' </summary>
Public Class ACU
    Inherits Panel


    Public ReadOnly Property Doors As New DoorList(Function() Door.LoadForPanel(Me))

    Public ReadOnly Property Readers As New BusinessObjectList(Of Reader)(Function() Reader.LoadForPanel(Me))

    ''' <summary>
    ''' Unlocks (True) or locks all eight doors of the panel.
    ''' </summary>
    Public Sub DoorArmedStatusAll(unlocked As Boolean)
        ServerPackage.QueueDoorStates(Me, If(unlocked, ServerPackage.DoorUnlockAll, ServerPackage.DoorLockAll), 1, 8,
                                      If(unlocked, ServerPackage.DoorUnlockedState, ServerPackage.DoorLockedState))
    End Sub

    ''' <summary>
    ''' Asks the comms service to read the doors' status from the panel into DeviceStatus.
    ''' </summary>
    Public Sub RefreshDoorStatus()
        ServerPackage.Queue(Me, ServerPackage.DoorStatus, memoryLocation:=CStr(ServerPackage.DoorStatesAddress), memoryBank:=0, memoryAmount:=8)
    End Sub
End Class

''' <summary>
''' A device that can be locked and unlocked; ArmedStatus is the one the comms service last wrote
''' to DeviceStatus.
''' </summary>
Public MustInherit Class TogglableDevice
    Inherits Device

    Public Property ArmedStatus As Enums.DeviceStatus

    Public Overridable Sub RefreshStatus()
        ArmedStatus = CType(CInt(If(DAL.ExecuteScalar("SELECT ArmedStatus FROM DeviceStatus WHERE Device_ID = @Device_ID", "@Device_ID", ID), 0)), Enums.DeviceStatus)
    End Sub
End Class

Public Class Door
    Inherits TogglableDevice

    Public Property Panel As ACU
    ''' <summary>
    ''' Seconds the relay stays released on a pulse.
    ''' </summary>
    Public Property RelayUnlockTime As Integer

    Friend Shared Function LoadForPanel(panel As ACU) As IEnumerable(Of Door)
        Return From row As DataRow In DAL.FillDataTable("SELECT d.ID, d.Name, d.Number, d.RelayUnlockTime, ds.ArmedStatus FROM Door d LEFT JOIN DeviceStatus ds ON ds.Device_ID = d.ID WHERE d.Panel_ID = @Panel_ID ORDER BY d.Number", "@Panel_ID", panel.ID).Rows
               Select New Door() With {.ID = DAL.Field(Of Guid)(row, "ID"), .Name = DAL.Field(Of String)(row, "Name"), .Number = DAL.Field(Of Integer)(row, "Number"),
                                       .RelayUnlockTime = DAL.Field(Of Integer)(row, "RelayUnlockTime"), .ArmedStatus = DAL.Field(Of Enums.DeviceStatus)(row, "ArmedStatus"),
                                       .Panel = panel, .IsNew = False}
    End Function

    Public Sub Lock()
        ServerPackage.QueueDoorStates(Panel, ServerPackage.DoorLock, Number, 1, ServerPackage.DoorLockedState)
    End Sub

    Public Sub Unlock()
        ServerPackage.QueueDoorStates(Panel, ServerPackage.DoorUnlock, Number, 1, ServerPackage.DoorUnlockedState)
    End Sub

    ''' <summary>
    ''' Releases the door for its relay unlock time.
    ''' </summary>
    Public Sub Pulse()
        ServerPackage.QueueDoorStates(Panel, ServerPackage.DoorPulse, Number, 1, ServerPackage.DoorPulsedState)
    End Sub

    ''' <summary>
    ''' Unlocks the door (1 to 8 on its panel) for some minutes.
    ''' </summary>
    Public Sub TimedUnlock(minutes As Integer)
        ServerPackage.QueueTimedUnlock(Panel, ServerPackage.DoorTimersAddress, 8, Number, minutes)
        Panel.RefreshDoorStatus()
    End Sub

    ''' <summary>
    ''' Gives the door the state its schedule has now at its panel (TimeZoneStatus, as the comms
    ''' service last read it): unlocked while the schedule is on, else (or without a schedule)
    ''' locked.
    ''' </summary>
    Public Sub RevertToTimeZoneAssigned()
        Dim scheduleOn As Object = DAL.ExecuteScalar("SELECT s.Status FROM Door d INNER JOIN TimeZoneStatus s ON s.TimeZone_ID = d.TimeZone_ID AND s.Panel_ID = d.Panel_ID WHERE d.ID = @ID", "@ID", ID)
        If CInt(If(scheduleOn, 0)) = 1 Then Unlock() Else Lock()
    End Sub
End Class

Public Class DoorList
    Inherits BusinessObjectList(Of Door)

    Public Sub New(loader As Func(Of IEnumerable(Of Door)))
        MyBase.New(loader)
    End Sub
End Class

''' <summary>
''' A card reader of an ACU; named after the door it serves.
''' </summary>
Public Class Reader
    Inherits Device

    Public Property Parent As Object

    Friend Shared Function LoadForPanel(panel As ACU) As IEnumerable(Of Reader)
        Return From row As DataRow In DAL.FillDataTable("SELECT r.ID, r.Number, d.Name AS DoorName FROM Reader r LEFT JOIN DoorReaders dr ON dr.Reader_ID = r.ID LEFT JOIN Door d ON d.ID = dr.Door_ID WHERE r.Panel_ID = @Panel_ID ORDER BY r.Number", "@Panel_ID", panel.ID).Rows
               Select New Reader() With {.ID = DAL.Field(Of Guid)(row, "ID"), .Number = DAL.Field(Of Integer)(row, "Number"),
                                         .Name = $"{DAL.Field(Of String)(row, "DoorName")} ({DAL.Field(Of Integer)(row, "Number")})".Trim(),
                                         .Parent = panel, .IsNew = False}
    End Function
End Class

''' <summary>
''' A group of E-Plex wireless locks on a site (DoorGroup, DoorGroupSchedules).
''' </summary>
Public Class DoorGroup
    Inherits SitePart

    Public ReadOnly Property AssignedDoors As New BusinessObjectList(Of EPlexDoor)(Function() EPlexDoor.LoadForGroup(Me))

    Public ReadOnly Property Schedules As New BusinessObjectList(Of DoorGroupSchedule)(Function() DoorGroupSchedule.LoadForGroup(Me))

    Public Sub Refresh(force As Boolean)
        AssignedDoors.Refresh(force)
        Schedules.Refresh(force)
    End Sub

    ''' <summary>
    ''' Unlocks (True) or locks every lock of the group that a gateway reaches.
    ''' </summary>
    Public Sub EPlexArmedStatusAll(unlocked As Boolean)
        For Each door As EPlexDoor In AssignedDoors.Where(Function(d) d.HasGateway)
            If unlocked Then door.Unlock() Else door.Lock()
        Next
    End Sub
End Class

''' <summary>
''' A schedule assigned to an E-Plex door group.
''' </summary>
Public Class DoorGroupSchedule
    Public Property TimeZone As TimeZone

    Friend Shared Function LoadForGroup(group As DoorGroup) As IEnumerable(Of DoorGroupSchedule)
        Return From row As DataRow In DAL.FillDataTable("SELECT TimeZone_ID FROM DoorGroupSchedules WHERE DoorGroup_ID = @DoorGroup_ID", "@DoorGroup_ID", group.ID).Rows
               Let timeZone = ApplicationSettings.TimeZones.FirstOrDefault(Function(t) t.ID = DAL.Field(Of Guid)(row, "TimeZone_ID"))
               Where timeZone IsNot Nothing
               Select New DoorGroupSchedule() With {.TimeZone = timeZone}
    End Function
End Class

''' <summary>
''' An E-Plex wireless lock (EPlexDoor); commands reach it only through a gateway.
''' </summary>
Public Class EPlexDoor
    Inherits TogglableDevice

    Public Property Parent As Object
    Public Property HasGateway As Boolean
    ''' <summary>
    ''' Seconds the lock stays open on a pulse.
    ''' </summary>
    Public Property UnlockTime As Integer
    Public Property LockDownStatus As Enums.LockDownStatus

    Friend Shared Function LoadForGroup(group As DoorGroup) As IEnumerable(Of EPlexDoor)
        Return From row As DataRow In DAL.FillDataTable("SELECT e.ID, e.Name, e.Number, e.HasGateway, e.UnlockTime, e.LockDownStatus, ds.ArmedStatus FROM EPlexDoor e LEFT JOIN DeviceStatus ds ON ds.Device_ID = e.ID WHERE e.DoorGroup_ID = @DoorGroup_ID AND e.Deleted = 0 ORDER BY e.Name", "@DoorGroup_ID", group.ID).Rows
               Select New EPlexDoor() With {.ID = DAL.Field(Of Guid)(row, "ID"), .Name = DAL.Field(Of String)(row, "Name"), .Number = DAL.Field(Of Integer)(row, "Number"),
                                            .HasGateway = DAL.Field(Of Boolean)(row, "HasGateway"), .UnlockTime = DAL.Field(Of Integer)(row, "UnlockTime"),
                                            .LockDownStatus = DAL.Field(Of Enums.LockDownStatus)(row, "LockDownStatus"),
                                            .ArmedStatus = DAL.Field(Of Enums.DeviceStatus)(row, "ArmedStatus"), .Parent = group, .IsNew = False}
    End Function

    ''' <summary>
    ''' The armed status (DeviceStatus) and lockdown state (EPlexDoor) the gateway last wrote.
    ''' </summary>
    Public Overrides Sub RefreshStatus()
        MyBase.RefreshStatus()
        LockDownStatus = CType(CInt(If(DAL.ExecuteScalar("SELECT LockDownStatus FROM EPlexDoor WHERE ID = @ID", "@ID", ID), 0)), Enums.LockDownStatus)
    End Sub

    ''' <summary>
    ''' Asks the gateway to take the locks to the lockdown state; until it has, they stand at the
    ''' state asked for (LockingDown).
    ''' </summary>
    Public Shared Sub ChangeLockDownState(principal As IPrincipal, doors As EPlexDoor(), status As Enums.LockDownStatus)
        For Each door As EPlexDoor In doors
            DAL.ExecuteNonQuery("UPDATE EPlexDoor SET LockDownStatus = @LockDownStatus WHERE ID = @ID", "@LockDownStatus", CInt(status), "@ID", door.ID)
            door.LockDownStatus = status
            door.QueueCommand(EPlexCommand.LockDown, CInt(status), principal)
        Next
    End Sub

    Public Sub Lock()
        QueueCommand(EPlexCommand.Lock)
    End Sub

    Public Sub Unlock()
        QueueCommand(EPlexCommand.Unlock)
    End Sub

    ''' <summary>
    ''' Opens the lock for its unlock time.
    ''' </summary>
    Public Sub Pulse()
        QueueCommand(EPlexCommand.Pulse)
    End Sub

    ''' <summary>
    ''' Sends the lock its credential list: all of it (full) or what changed since the last sync.
    ''' </summary>
    Public Sub Sync(fullSync As Boolean)
        QueueCommand(EPlexCommand.Sync, If(fullSync, 1, 0))
    End Sub

    Public Sub SyncClock()
        QueueCommand(EPlexCommand.SyncClock)
    End Sub

    ''' <summary>
    ''' Queues a command for the lock's gateway (EPlexCommand), which carries it out and writes the
    ''' lock's state and transaction back.
    ''' </summary>
    Private Sub QueueCommand(command As EPlexCommand, Optional value As Integer? = Nothing, Optional principal As IPrincipal = Nothing)
        Dim requestedBy As ValvivioPrincipal = TryCast(If(principal, Threading.Thread.CurrentPrincipal), ValvivioPrincipal)
        DAL.ExecuteNonQuery("INSERT INTO EPlexCommand (ID, EPlexDoor_ID, Command, Value, Principal_ID) VALUES (@ID, @EPlexDoor_ID, @Command, @Value, @Principal_ID)",
                            "@ID", Guid.NewGuid(), "@EPlexDoor_ID", ID, "@Command", CInt(command), "@Value", If(value.HasValue, CObj(value.Value), Nothing),
                            "@Principal_ID", If(requestedBy Is Nothing, Nothing, CObj(requestedBy.ID)))
    End Sub
End Class

''' <summary>
''' What an E-Plex gateway is asked to do with a lock (EPlexCommand.Command).
''' </summary>
Public Enum EPlexCommand
    Lock = 0
    Unlock = 1
    Pulse = 2
    Sync = 3
    SyncClock = 4
    LockDown = 5
End Enum

''' <summary>
''' An elevator bank: its floors and the ECUs that drive them.
''' </summary>
Public Class Bank
    Inherits SitePart

    Public ReadOnly Property Floors As New BusinessObjectList(Of Floor)(Function() Floor.LoadForBank(Me))

    Public ReadOnly Property ECUs As New BusinessObjectList(Of ECU)(Function() ECU.LoadForBank(Me))
End Class

Public Class Floor
    Inherits TogglableDevice

    Public Property Parent As Object

    Friend Shared Function LoadForBank(bank As Bank) As IEnumerable(Of Floor)
        Return From row As DataRow In DAL.FillDataTable("SELECT f.ID, f.Name, f.Number, ds.ArmedStatus FROM BankFloors bf INNER JOIN [Floor] f ON f.ID = bf.Floor_ID LEFT JOIN DeviceStatus ds ON ds.Device_ID = f.ID WHERE bf.Bank_ID = @Bank_ID ORDER BY f.Number", "@Bank_ID", bank.ID).Rows
               Select New Floor() With {.ID = DAL.Field(Of Guid)(row, "ID"), .Name = DAL.Field(Of String)(row, "Name"), .Number = DAL.Field(Of Integer)(row, "Number"),
                                        .ArmedStatus = DAL.Field(Of Enums.DeviceStatus)(row, "ArmedStatus"), .Parent = bank, .IsNew = False}
    End Function

    Public Sub Secure()
        Control(True)
    End Sub

    Public Sub Unsecure()
        Control(False)
    End Sub

    ''' <summary>
    ''' Secures (True) or frees the floor through the bank's units.
    ''' </summary>
    Private Sub Control(secure As Boolean)
        For Each unit As ECU In DirectCast(Parent, Bank).ECUs
            ServerPackage.QueueFloorControl(unit, Number, secure)
            unit.GetFloorsStatus()
        Next
    End Sub

    ''' <summary>
    ''' Frees the floor (1 to 40 of its bank) for some minutes through the bank's units.
    ''' </summary>
    Public Sub TimedUnlock(minutes As Integer)
        For Each unit As ECU In DirectCast(Parent, Bank).ECUs
            ServerPackage.QueueTimedUnlock(unit, ServerPackage.FloorTimersAddress, 40, Number, minutes)
            unit.GetFloorsStatus()
        Next
    End Sub
End Class

''' <summary>
''' An elevator control unit (a panel listed in ECU for a bank).
''' </summary>
Public Class ECU
    Inherits Panel

    Public Property Bank As Bank

    Friend Shared Function LoadForBank(bank As Bank) As IEnumerable(Of ECU)
        Return From row As DataRow In DAL.FillDataTable("SELECT p.ID, p.Name, p.Number, p.Type, p.SerialNumber FROM ECU e INNER JOIN Panel p ON p.ID = e.Panel_ID WHERE e.Bank_ID = @Bank_ID AND e.Deleted = 0 AND p.Deleted = 0", "@Bank_ID", bank.ID).Rows
               Select New ECU() With {.ID = DAL.Field(Of Guid)(row, "ID"), .Name = DAL.Field(Of String)(row, "Name"), .Number = DAL.Field(Of Integer)(row, "Number"),
                                      .SerialNumber = DAL.Field(Of String)(row, "SerialNumber"), .Type = DAL.Field(Of Integer)(row, "Type"), .Site = bank.Site, .Bank = bank, .IsNew = False}
    End Function

    ''' <summary>
    ''' Secures (True) or frees every floor of the unit's bank.
    ''' </summary>
    Public Sub SecureAll(secure As Boolean)
        For Each floor As Floor In Bank.Floors
            ServerPackage.QueueFloorControl(Me, floor.Number, secure)
        Next
        GetFloorsStatus()
    End Sub

    ''' <summary>
    ''' Asks the comms service to read the floors' status from the unit into DeviceStatus.
    ''' </summary>
    Public Sub GetFloorsStatus()
        ServerPackage.Queue(Me, ServerPackage.AuxiliaryOutputStatus, memoryLocation:=CStr(ServerPackage.FloorStatesAddress), memoryBank:=0, memoryAmount:=5)
    End Sub
End Class

''' <summary>
''' An access group ([Group], linked to sites by SiteGroups).
''' </summary>
Public Class Group
    Inherits Base

    Public Property Name As String
    Public Property Number As Integer
    Public Property Active As Boolean
    Public Property IsEPlex As Boolean

    Friend Shared Function FromRow(row As DataRow) As Group
        Return New Group() With {.ID = DAL.Field(Of Guid)(row, "ID"), .Name = DAL.Field(Of String)(row, "Name"), .Number = DAL.Field(Of Integer)(row, "Number"),
                                 .Active = DAL.Field(Of Boolean)(row, "Active"), .IsEPlex = DAL.Field(Of Boolean)(row, "IsEPlex"), .IsNew = False}
    End Function

    Friend Shared Function LoadForSite(siteID As Guid) As IEnumerable(Of Group)
        Return From row As DataRow In DAL.FillDataTable("SELECT g.* FROM [Group] g INNER JOIN SiteGroups sg ON sg.Group_ID = g.ID WHERE sg.Site_ID = @Site_ID ORDER BY g.Number", "@Site_ID", siteID).Rows
               Select FromRow(row)
    End Function
End Class

Public Class GroupList
    Inherits BusinessObjectList(Of Group)

    Public Sub New(loader As Func(Of IEnumerable(Of Group)))
        MyBase.New(loader)
    End Sub
End Class
