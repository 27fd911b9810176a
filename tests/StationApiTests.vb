Imports System.ServiceModel
Imports RenleTro.CabineTRACK.Evvero.Core

''' <summary>
''' The running service with stations, employees, parts, labels and label data in its database.
''' </summary>
Public Class RunningService
    Inherits ServiceHost

    ''' <summary>
    ''' Each token is generated once per run and stored as the AuthToken of one seeded station. Core
    ''' calls pass a token to act as that station.
    ''' </summary>
    Public Shared ReadOnly Token1 As String = Guid.NewGuid().ToString()
    Public Shared ReadOnly Token2 As String = Guid.NewGuid().ToString()
    Public Shared ReadOnly Token3 As String = Guid.NewGuid().ToString()

    ''' <summary>
    ''' The order matters: database up, rows seeded, settings written, and only then the service
    ''' started, followed by a wait until the admin API lists all three stations.
    ''' </summary>
    Public Sub New()
        StartDatabase()
        ' Bay_01 and Bay_03 carry the same licence text and Bay_02 has none. Bay_03 is disabled
        ' (Enabled = 0). The authentication tests rely on these differences to get distinct error
        ' codes.
        Execute("INSERT INTO StationMaster (Name, Description, ActivationKey, LicenseKey, AuthToken, Enabled) VALUES (@p0, 'Bay one', 'KEY-01', 'QUJD.REVG', @p1, 1)", "Bay_01", Token1)
        Execute("INSERT INTO StationMaster (Name, Description, ActivationKey, LicenseKey, AuthToken, Enabled) VALUES (@p0, 'Bay two', 'KEY-02', '', @p1, 1)", "Bay_02", Token2)
        Execute("INSERT INTO StationMaster (Name, Description, ActivationKey, LicenseKey, AuthToken, Enabled) VALUES (@p0, 'Bay three', 'KEY-03', 'QUJD.REVG', @p1, 0)", "Bay_03", Token3)
        ' E1 is active and E2 is inactive; GetActiveEmployees checks exactly these two flags.
        Execute("INSERT INTO EMWD (EMWD_ID, EMWD_First_Name, EMWD_Last_Name, EMWD_Inactive) VALUES ('E1', 'Ann', 'Lee', 0), ('E2', 'Bob', 'Ray', 1)")
        Execute("INSERT INTO PARNTVND (PARNTVND_ID, PARNTVND_ItemText, _Component, Visible) VALUES (1, 'Door', 1, 1), (2, 'Drawer', 0, 1)")
        ' WO1 has two rows with the same numbers (1, 2, 3, 4) that differ only in RFIDEPC; WO2 has
        ' one row with 5, 6, 7, 8.
        Execute("INSERT INTO Fields (WorkOrder, PackageNumber, Quantity, ItemNumber, Identifier, RFIDEPC) VALUES ('WO1', 1, 2, 3, 4, 'E1'), ('WO1', 1, 2, 3, 4, 'E2'), ('WO2', 5, 6, 7, 8, 'E3')")
        Execute("INSERT INTO MiscLabelData (WorkOrder, ProductionNumber, ItemName, MNum) VALUES ('WO1', 10, 'Shelf', 100), ('WO1', 11, 'Rail', 101), ('WO2', 20, 'Top', 200)")
        Execute("INSERT INTO Locations (LocationId, Name) VALUES (1, 'Dock')")
        ' ORD1 production 1 has children 1 and 2 with identifiers 7 and 8. ORD2 production 2 has
        ' one child, item 5, identifier 9.
        Execute("INSERT INTO ChildLabel (OrderNumber, ProductionNumber, ChildNumber, ItemNumber, Identifier) VALUES ('ORD1', 1, 1, 3, 7), ('ORD1', 1, 2, 3, 8), ('ORD2', 2, 1, 5, 9)")
        WriteSettings()
        StartService()
        Dim Admin As ICoreUIService = Me.Admin(New AdminEvents())
        ' Polls, within the default 60 s, until the service has loaded all three seeded stations.
        WaitFor(Function() Admin.GetAllStations().Count = 3, "the stations to load")
    End Sub

    ''' <summary>
    ''' Opens a fresh admin channel on each call, so each lookup sees the service's current view of
    ''' the station.
    ''' </summary>
    Public Function Station(ByVal Name As String) As StationInfo
        Return Admin(New AdminEvents()).GetAllStations().Single(Function(S) S.StnMaster.Name = Name)
    End Function

End Class

''' <summary>
''' Every class in the "service" collection shares this one running service, so state left by one
''' test, such as Bay_02 signed off or Bay_01 on-line, stays for the others.
''' </summary>
<CollectionDefinition("service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of RunningService)
End Class

<Collection("service")>
Public Class StationApiTests

    Private ReadOnly Svc As RunningService
    Private ReadOnly Core As ICoreService

    Public Sub New(ByVal Service As RunningService)
        Svc = Service
        ' xUnit creates a new class instance for each test, so each test gets its own core
        ' channel.
        Core = Service.Core()
    End Sub

    <Fact>
    Public Sub AuthenticateStation_RefusesEachFailureWithItsCode()
        Assert.Equal(ErrorCode.ERR_AUTH_UNKNOWN_STATION, Core.AuthenticateStation("NO-SUCH-KEY").ErrCode)
        Assert.Equal(ErrorCode.ERR_AUTH_NO_CLIENT, Core.AuthenticateStation("KEY-02").ErrCode)
        Assert.Equal(ErrorCode.ERR_AUTH_STATION_DISABLED, Core.AuthenticateStation("KEY-03").ErrCode)
        ' Bay_01's licence text is the one RuleTests shows yielding no station key, so
        ' authentication fails and no token is given.
        Dim Unverified As CoreAuthResponse = Core.AuthenticateStation("KEY-01")
        Assert.Equal(ErrorCode.ERR_AUTH_UNABLE_TO_AUTHENTICATE, Unverified.ErrCode)
        Assert.Null(Unverified.AuthToken)
    End Sub

    <Fact>
    Public Sub ChildLabelRequest_ReturnsTheOrdersLabelsAndCounter()
        ' Expects children 1 and 2 in that order. Identifier 8 and, for ORD2, identifier 9 and
        ' item number "5" match the seeded ChildLabel rows.
        Dim First As ChildLabelResponse = Core.ChildLabelRequest(RunningService.Token1, "ORD1", 1)
        Assert.Equal(ErrorCode.NOERROR, First.ErrCode)
        Assert.Equal({1, 2}, First.ChildLabels.Select(Function(L) L.ChildNumber))
        Assert.Equal(8, First.Identifier)
        Dim Second As ChildLabelResponse = Core.ChildLabelRequest(RunningService.Token1, "ORD2", 2)
        Assert.Equal(9, Second.Identifier)
        Assert.Equal("5", Second.ItemNumber)
        ' Each failure has its own code: an unknown order gives CONTENT_APPEND_FAIL, an unknown
        ' token gives REQ_INIT_FLAG with an empty list, and disabled Bay_03 gives
        ' ERR_AUTH_STATION_DISABLED.
        Assert.Equal(ErrorCode.CONTENT_APPEND_FAIL, Core.ChildLabelRequest(RunningService.Token1, "ORD9", 1).ErrCode)
        Dim Unknown As ChildLabelResponse = Core.ChildLabelRequest(Guid.NewGuid().ToString(), "ORD1", 1)
        Assert.Equal(ErrorCode.REQ_INIT_FLAG, Unknown.ErrCode)
        Assert.Empty(Unknown.ChildLabels)
        Assert.Equal(ErrorCode.ERR_AUTH_STATION_DISABLED, Core.ChildLabelRequest(RunningService.Token3, "ORD1", 1).ErrCode)
    End Sub

    <Fact>
    Public Sub GetActiveEmployees_ListsEmployeesAndReachesTheStationManager()
        Dim Response As EmployeeListResponse = Core.GetActiveEmployees(RunningService.Token1)
        Assert.Equal(ErrorCode.NOERROR, Response.ErrCode)
        Assert.True(Response.Employees.Single(Function(E) E.UserId = "E1").Active)
        Assert.False(Response.Employees.Single(Function(E) E.UserId = "E2").Active)
        ' LastTransaction, read through the admin API, shows the request reached the station
        ' manager.
        Assert.Equal("GetActiveEmployeeListRequest", Svc.Station("Bay_01").LastTransaction)
        ' For this call an unknown token gives LimitedRecordsAvailableDueToCache rather than
        ' REQ_INIT_FLAG.
        Assert.Equal(ErrorCode.LimitedRecordsAvailableDueToCache, Core.GetActiveEmployees(Guid.NewGuid().ToString()).ErrCode)
        Assert.Equal(ErrorCode.ERR_AUTH_STATION_DISABLED, Core.GetActiveEmployees(RunningService.Token3).ErrCode)
    End Sub

    <Fact>
    Public Sub GetPartDescriptions_ListsTheParts()
        Dim Response As PartDescriptionResponse = Core.GetPartDescriptions(RunningService.Token1)
        Assert.Equal(ErrorCode.NOERROR, Response.ErrCode)
        ' The names are sorted, so the order in which parts come back does not matter.
        Assert.Equal({"Door", "Drawer"}, Response.PartDescriptions.Select(Function(P) P.PartItemName).OrderBy(Function(N) N))
        Assert.True(Response.PartDescriptions.Single(Function(P) P.ID = 1).Component)
    End Sub

    <Fact>
    Public Sub GetMiscLabel_FiltersTheLabels()
        ' The four numbers match both seeded WO1 rows, so both EPCs, E1 and E2, are expected.
        Dim First As MiscLabelResponse = Core.GetMiscLabel(RunningService.Token1, "WO1", 1, 2, 3, 4)
        Assert.Equal(ErrorCode.NOERROR, First.ErrCode)
        Assert.Equal({"E1", "E2"}, First.MiscLabel.Select(Function(L) L.RFIDEPC).OrderBy(Function(E) E))
        Assert.Equal("E3", Core.GetMiscLabel(RunningService.Token1, "WO2", 5, 6, 7, 8).MiscLabel.Single().RFIDEPC)
        ' WO3 has no rows.
        Assert.Equal(ErrorCode.NoRecordsReturned, Core.GetMiscLabel(RunningService.Token1, "WO3", 5, 6, 7, 8).ErrCode)
    End Sub

    <Fact>
    Public Sub GetMiscLabelCount_CountsTheWorkOrdersLabels()
        ' The expected counts, 2 for WO1 and 1 for WO2, equal the seeded rows per work order.
        Dim First As MiscLabelCountResponse = Core.GetMiscLabelCount(RunningService.Token1, "WO1", 1)
        Assert.Equal(ErrorCode.NOERROR, First.ErrCode)
        Assert.Equal(2, First.MiscLabelCount.LabelCount)
        Assert.Equal(1, Core.GetMiscLabelCount(RunningService.Token1, "WO2", 5).MiscLabelCount.LabelCount)
        ' For this call an unknown token gives ErrorCode.Unknown.
        Assert.Equal(ErrorCode.Unknown, Core.GetMiscLabelCount(Guid.NewGuid().ToString(), "WO1", 1).ErrCode)
    End Sub

    <Fact>
    Public Sub GetMiscLabelData_ReturnsTheWorkOrdersData()
        Dim First As MiscLabelDataResponse = Core.GetMiscLabelData(RunningService.Token1, "WO1")
        Assert.Equal(ErrorCode.NOERROR, First.ErrCode)
        ' The order is checked as seeded, Shelf then Rail, without sorting.
        Assert.Equal({"Shelf", "Rail"}, First.MiscLabelDataList.Select(Function(D) D.ItemName))
        Assert.Equal(200, Core.GetMiscLabelData(RunningService.Token1, "WO2").MiscLabelDataList.Single().MNum)
    End Sub

    <Fact>
    Public Sub GetMiscLabelDataItem_ReturnsTheItem()
        ' WO1 with production number 11 and MNum 101 is the Rail row.
        Dim First As MiscLabelDataItemResponse = Core.GetMiscLabelDataItem(RunningService.Token1, "WO1", 11, 101)
        Assert.Equal(ErrorCode.NOERROR, First.ErrCode)
        Assert.Equal("Rail", First.MiscLabelDataItem.ItemName)
        Assert.Equal("Top", Core.GetMiscLabelDataItem(RunningService.Token1, "WO2", 20, 200).MiscLabelDataItem.ItemName)
    End Sub

    <Fact>
    Public Sub SetStationStatus_BringsTheStationOnLine()
        ' Only IsRunning is sent; IsOnLine is polled for in the admin view for up to 10 s.
        Assert.Equal(ErrorCode.NOERROR, Core.SetStationStatus(RunningService.Token1, New StationStatus With {.IsRunning = True}).ErrCode)
        RunningService.WaitFor(Function() Svc.Station("Bay_01").StnStatus.IsOnLine, "Bay_01 on-line", 10)
        Assert.True(Svc.Station("Bay_01").StnStatus.IsRunning)
        Assert.Equal(ErrorCode.REQ_INIT_FLAG, Core.SetStationStatus(Guid.NewGuid().ToString(), New StationStatus With {.IsRunning = True}).ErrCode)
    End Sub

    ''' <summary>
    ''' A refused licence still connects the station it names. The manager's timer (every 50 s)
    ''' marks a connected station off-line after 45 s without a transaction.
    ''' </summary>
    <Fact>
    Public Sub IdleStation_IsMarkedOffLineByTheStationManager()
        ' The result is ignored; the call only needs to connect Bay_01.
        Core.AuthenticateStation("KEY-01")
        Core.SetStationStatus(RunningService.Token1, New StationStatus With {.IsRunning = True})
        RunningService.WaitFor(Function() Svc.Station("Bay_01").StnStatus.IsOnLine, "Bay_01 on-line", 10)
        Dim Events As New AdminEvents()
        Dim Admin As ICoreUIService = Svc.Admin(Events)
        Admin.Subscribe()
        ' With a 45 s idle limit checked every 50 s, the notice can arrive up to about 95 s after
        ' the last transaction; the 120 s wait allows for that.
        RunningService.WaitFor(Function() Events.Stations.Any(Function(E) E.Item1 = StationEventType.OnLineChangedEvent AndAlso
                                                                          E.Item2.StnMaster.Name = "Bay_01" AndAlso Not E.Item2.StnStatus.IsOnLine),
                               "Bay_01 off-line", 120)
        Assert.False(Svc.Station("Bay_01").StnStatus.IsOnLine)
        Admin.Unsubscribe()
    End Sub

    <Fact>
    Public Sub StationLogOff_ClearsTheAuthorizationInTheStationManager()
        Core.StationLogOff(RunningService.Token2)
        ' Polls the admin view until Bay_02's AuthToken is empty, then checks that it is no longer
        ' connected.
        RunningService.WaitFor(Function() String.IsNullOrEmpty(Svc.Station("Bay_02").StnMaster.AuthToken), "Bay_02 signed off", 10)
        Assert.False(Svc.Station("Bay_02").IsConnected)
    End Sub

    ''' <summary>
    ''' These pass through the hidden string and constant tables, which this build does not hold.
    ''' LogObservation gets there once its type's own step has succeeded (a close runs the two
    ''' tracking procedures); a label whose child is unknown stops before it.
    ''' </summary>
    <Fact>
    Public Sub HiddenStringOperations_StopAtTheHiddenStrings()
        ' Each of these calls is expected to end in a FaultException rather than an error code.
        Assert.ThrowsAny(Of FaultException)(Function() Core.GetTrailerList(RunningService.Token1))
        Dim Label As New MiscLabelRecord With {.WorkOrder = "WO1", .RFIDEPC = "E9"}
        Assert.Equal(ErrorCode.Unknown, Core.LogMiscLabel(RunningService.Token1, "Add", Label).ErrCode)
        Dim Obs As New Observation With {.ObsType = Observation.ObservationType.RFIDEPC, .Location = New Observation.LocationRecord With {.Identifier = 1, .Timestamp = Date.Now}}
        Assert.ThrowsAny(Of FaultException)(Function() Core.LogObservation(RunningService.Token1, Obs))
        Dim Close As New Observation With {.ObsType = Observation.ObservationType.Close, .FoundUser = "E1", .OurUser = "Bay_01", .SerializedTID = "T1"}
        Assert.ThrowsAny(Of FaultException)(Function() Core.LogObservation(RunningService.Token1, Close))
        ' Payload "404;1;1" names a child that is not in ChildLabel, so the call returns
        ' SQL_EXEC_FAIL instead of throwing.
        Dim UnknownChild As New Observation With {.ObsType = Observation.ObservationType.RFIDLabel, .Payload = "404;1;1", .Code1 = "1"}
        Assert.Equal(ErrorCode.SQL_EXEC_FAIL, Core.LogObservation(RunningService.Token1, UnknownChild).ErrCode)
        Dim Stranger As String = Guid.NewGuid().ToString()
        Assert.Equal(ErrorCode.REQ_INIT_FLAG, Core.LogObservation(Stranger, Obs).ErrCode)
        ' The unknown token must not be written to the service log.
        Assert.DoesNotContain(Stranger, Svc.Log())
    End Sub

End Class
