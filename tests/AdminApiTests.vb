Imports System.Collections.Concurrent
Imports System.ServiceModel
Imports RenleTro.CabineTRACK.Evvero.Core

''' <summary>
''' Collects the notices the service sends to a subscribed admin client.
''' </summary>
<CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
Public Class AdminEvents
    Implements ICoreUIServiceEvents

    ''' <summary>
    ''' Each callback is kept as an (event type, station) pair in arrival order. The queue is
    ''' concurrent because the callback behavior allows several calls at once on threads other than
    ''' the test's, while the test thread reads the queue through Saw.
    ''' </summary>
    Public ReadOnly Stations As New ConcurrentQueue(Of Tuple(Of StationEventType, StationInfo))
    Public ReadOnly Statuses As New ConcurrentQueue(Of ServiceStatus)

    Public Sub StationEvent(ByVal EventType As StationEventType, ByVal Station As StationInfo) Implements ICoreUIServiceEvents.StationEvent
        Stations.Enqueue(Tuple.Create(EventType, Station))
    End Sub

    Public Sub ServiceStateChanged(ByVal Status As ServiceStatus) Implements ICoreUIServiceEvents.ServiceStateChanged
        Statuses.Enqueue(Status)
    End Sub

    ''' <summary>
    ''' Scans every notice received since subscribing, so an earlier notice can match. With no
    ''' Description, any description matches: Saw(AddedStationEvent, "Bay_09") is true for a notice
    ''' whose description is "Dock" or "Dock nine".
    ''' </summary>
    Public Function Saw(ByVal EventType As StationEventType, ByVal Name As String, Optional ByVal Description As String = Nothing) As Boolean
        Return Stations.Any(Function(E) E.Item1 = EventType AndAlso E.Item2.StnMaster.Name = Name AndAlso
                                        (Description Is Nothing OrElse E.Item2.StnMaster.Description = Description))
    End Function

End Class

''' <summary>
''' Shares one RunningService with StationApiTests. xUnit builds that service once for the
''' collection and runs the collection's classes one after another, so stations added or removed
''' here are seen by those tests.
''' </summary>
<Collection("service")>
Public Class AdminApiTests

    Private ReadOnly Svc As RunningService

    ''' <summary>
    ''' xUnit passes in the collection's RunningService.
    ''' </summary>
    Public Sub New(ByVal Service As RunningService)
        Svc = Service
    End Sub

    <Fact>
    Public Sub StationChanges_ReachSubscribersUntilTheyUnsubscribe()
        Dim Events As New AdminEvents()
        ' The duplex channel carries Events as its callback instance; Subscribe then registers
        ' this channel for notices.
        Dim Admin As ICoreUIService = Svc.Admin(Events)
        Admin.Subscribe()

        Assert.True(Admin.InsertStation(New StationMaster With {.Name = "Bay_09", .Description = "Dock", .ActivationKey = "", .LicenseKey = ""}))
        ' After each change the test calls UpdateStationList before it waits for that change's
        ' notice.
        Assert.True(Admin.UpdateStationList())
        ServiceHost.WaitFor(Function() Events.Saw(StationEventType.AddedStationEvent, "Bay_09"), "the Added event", 15)
        Assert.Contains(Admin.GetAllStations(), Function(S) S.StnMaster.Name = "Bay_09")
        ' The update below is made on the record read back from the service, not on the object
        ' that was inserted.
        Dim Stored As StationMaster = Admin.GetStationList().Single(Function(S) S.Name = "Bay_09")

        Stored.Description = "Dock nine"
        Assert.True(Admin.UpdateStation(Stored))
        Admin.UpdateStationList()
        ServiceHost.WaitFor(Function() Events.Saw(StationEventType.UpdatedStationEvent, "Bay_09", "Dock nine"), "the Updated event", 15)

        Assert.True(Admin.DeleteStation("Bay_09"))
        ' A second delete of the same name must return False.
        Assert.False(Admin.DeleteStation("Bay_09"))
        Admin.UpdateStationList()
        ServiceHost.WaitFor(Function() Events.Saw(StationEventType.RemovedStationEvent, "Bay_09"), "the Removed event", 15)

        ' After unsubscribing, the Bay_10 insert is first confirmed through GetAllStations. A
        ' further 500 ms then gives any late notice time to arrive before the check that none
        ' came.
        Admin.Unsubscribe()
        Admin.InsertStation(New StationMaster With {.Name = "Bay_10", .Description = "", .ActivationKey = "", .LicenseKey = ""})
        Admin.UpdateStationList()
        ServiceHost.WaitFor(Function() Admin.GetAllStations().Any(Function(S) S.StnMaster.Name = "Bay_10"), "Bay_10", 15)
        Threading.Thread.Sleep(500)
        Assert.False(Events.Saw(StationEventType.AddedStationEvent, "Bay_10"))
        Admin.DeleteStation("Bay_10")
        Assert.NotEmpty(Admin.GetVersion())
    End Sub

End Class


''' <summary>
''' A collection of its own gets a RunningService of its own. Stopping the database here therefore
''' leaves the "service" collection's database running.
''' </summary>
<CollectionDefinition("outage")>
Public Class OutageCollection
    Implements ICollectionFixture(Of RunningService)
End Class

''' <summary>
''' Stops and restarts the database, so it runs with a service of its own.
''' </summary>
<Collection("outage")>
Public Class ServiceStatusTests

    Private ReadOnly Svc As RunningService

    Public Sub New(ByVal Service As RunningService)
        Svc = Service
    End Sub

    <Fact>
    Public Sub ServiceStatuses_FollowTheDatabase()
        Dim Events As New AdminEvents()
        Dim Admin As ICoreUIService = Svc.Admin(Events)
        Admin.Subscribe()
        ' Before the outage, every store must report open; the service name is the failure
        ' message.
        Assert.All(Admin.GetServiceStatuses(), Sub(S) Assert.True(S.IsOpen, S.ServiceName))

        ' The Finally block restarts the database even when the wait below times out, so this
        ' collection's service is not left without its database.
        Svc.StopDatabase()
        Try
            ' The first call may still get a pooled connection and fail on it; later ones open anew.
            ServiceHost.WaitFor(Function()
                                    ' Each poll also makes a core call through TryCall, which
                                    ' discards its result and any exception. Only the received
                                    ' status notices decide when the wait ends.
                                    ServiceHost.TryCall(Function() Svc.Core().GetPartDescriptions(RunningService.Token1) IsNot Nothing)
                                    Return Events.Statuses.Any(Function(S) Not S.IsOpen)
                                End Function, "a closed status notice", 30)
            Assert.Contains(Admin.GetServiceStatuses(), Function(S) Not S.IsOpen)
        Finally
            Svc.StartDatabase()
        End Try
        ' The same polling, again with a 30 s limit, now waits for an open notice after the
        ' restart.
        ServiceHost.WaitFor(Function()
                                ServiceHost.TryCall(Function() Svc.Core().GetPartDescriptions(RunningService.Token1) IsNot Nothing)
                                Return Events.Statuses.Any(Function(S) S.IsOpen)
                            End Function, "an open status notice", 30)
        Admin.Unsubscribe()
    End Sub

End Class
