' Serves UI clients over WCF: they can read and edit stations and service status, and they receive
' station and database-connection changes pushed back through callbacks. The shared constructor
' attaches two SystemManager events. Each handler walks the shared callback list under its lock,
' calls every subscriber and collects the ones whose call throws, then removes them after leaving
' the lock. Unsubscribe uses the channel that Subscribe stored on the same instance. The other
' request methods forward straight to SystemManager or CabineTRACKCoreService.
Imports System.ServiceModel
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.CabineTRACK.Evvero
Imports RenleTro.Logger
Imports RenleTro.CabineTRACK.Evvero.Core
Imports System.Xml.Serialization

Public Class CabineTRACKCoreUIService : Implements ICoreUIService

    ''' <summary>
    ''' Shared across all service instances, so every session's channel sits in one list; each read
    ''' or write takes SyncLock on this list object itself.
    ''' </summary>
    Private Shared ReadOnly CallbackList As List(Of ICoreUIServiceEvents) = New List(Of ICoreUIServiceEvents)()
    ''' <summary>
    ''' The channel this session subscribed. Mono hands out a new callback proxy on every call, so
    ''' Unsubscribe removes the one Subscribe added. Channels are told apart by reference: Mono
    ''' forwards Equals on a proxy to its channel.
    ''' </summary>
    Private mSubscribedChannel As ICoreUIServiceEvents
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Runs once before the class is first used, so each handler is attached a single time however
    ''' many sessions are created.
    ''' </summary>
    Shared Sub New()
        AddHandler SystemManager.StationChanged, AddressOf OnStationChanged
        AddHandler SystemManager.DatabaseConnectionStateChanged, AddressOf OnServiceStateChanged
    End Sub

    Private Shared Sub OnStationChanged(ByVal anEventType As StationEventType, ByVal anStation As StationInfo)
        ' Failed channels are gathered here rather than removed inside the loop, because changing
        ' CallbackList while For Each enumerates it would throw.
        Dim DeadPool As New List(Of ICoreUIServiceEvents)()
        SyncLock CallbackList
            For Each cb As ICoreUIServiceEvents In CallbackList
                Try
                    cb.StationEvent(anEventType, anStation)
                Catch CEx As CommunicationException
                    DeadPool.Add(cb)
                    Logger.Log(LogLevel.Error, String.Format("{0} {1}", My.Resources.ErrorProcessingAddNewTag, CEx.Message), CEx.StackTrace)
                Catch Ex As Exception
                    ' A subscriber that throws any exception, not only a communication fault, is
                    ' treated as dead and dropped.
                    DeadPool.Add(cb)
                    Logger.Log(LogLevel.Error, My.Resources.ErrorProcessingAddNewTag, Ex)
                End Try
            Next
        End SyncLock
        ' Runs after the lock is released; each removal takes the same lock again for its own
        ' channel.
        RemoveFromCallbackList(DeadPool)
    End Sub

    Private Shared Sub OnServiceStateChanged(ByVal aStatus As ServiceStatus)
        Dim DeadPool As New List(Of ICoreUIServiceEvents)()
        SyncLock CallbackList

            For Each cb As ICoreUIServiceEvents In CallbackList

                Try
                    cb.ServiceStateChanged(aStatus)
                Catch CEx As CommunicationException
                    DeadPool.Add(cb)
                    Logger.Log(LogLevel.Error, String.Format("{0} {1}", My.Resources.SystemErrorProcessingStatusUpdate, CEx.Message), CEx.StackTrace)
                Catch Ex As Exception
                    DeadPool.Add(cb)
                    Logger.Log(LogLevel.Error, My.Resources.SystemErrorProcessingStatusUpdate, Ex)
                End Try
            Next
        End SyncLock
        RemoveFromCallbackList(DeadPool)
    End Sub


    Public Function GetVersion() As String Implements ICoreUIService.GetVersion
        Return My.Application.Info.Version.ToString()
    End Function

    Public Sub Subscribe() Implements ICoreUIService.Subscribe
        ' Kept on this instance so Unsubscribe can remove this exact reference rather than a fresh
        ' proxy.
        mSubscribedChannel = OperationContext.Current.GetCallbackChannel(Of ICoreUIServiceEvents)
        AddToCallbackList(mSubscribedChannel)
    End Sub

    Public Sub Unsubscribe() Implements ICoreUIService.Unsubscribe
        ' Falls back to the current call's channel only when Subscribe never ran on this instance;
        ' since removal compares by reference, a newly handed-out proxy would remove nothing.
        RemoveFromCallbackList(If(mSubscribedChannel, OperationContext.Current.GetCallbackChannel(Of ICoreUIServiceEvents)))
    End Sub

    Public Function GetAllStations() As List(Of StationInfo) Implements ICoreUIService.GetAllStations
        Return SystemManager.GetAllStations()
    End Function

    Public Function UpdateStationList() As Boolean Implements ICoreUIService.UpdateStationList
        Return SystemManager.UpdateStationList()
    End Function

    Public Function GetServiceStatuses() As List(Of ServiceStatus) Implements ICoreUIService.GetServiceStatuses
        Return SystemManager.GetDatabaseStatus()
    End Function

    Private Sub AddToCallbackList(ByVal aCallbackChannel As ICoreUIServiceEvents)
        SyncLock CallbackList
            ' Comparing with Is rather than Equals stops a repeated Subscribe of the same channel
            ' from adding a duplicate; Nothing is never added.
            If aCallbackChannel IsNot Nothing AndAlso Not CallbackList.Any(Function(Cb) Cb Is aCallbackChannel) Then
                CallbackList.Add(aCallbackChannel)
            End If
        End SyncLock
    End Sub

    Private Shared Sub RemoveFromCallbackList(ByVal aCallbackChannel As ICoreUIServiceEvents)
        SyncLock CallbackList
            Try
                ' Removing a channel that is absent changes nothing, so removing a client twice is
                ' harmless.
                CallbackList.RemoveAll(Function(Cb) Cb Is aCallbackChannel)
            Catch Ex As Exception
                Logger.Log(LogLevel.Error, "Error encountered removing a client from the list of callback clients. Likely the callback channel has died or was already removed earlier. " & Ex.Message)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Batch overload used by both event handlers: it removes each dead channel by reference, then
    ''' clears the passed list.
    ''' </summary>
    Private Shared Sub RemoveFromCallbackList(ByVal aCallbackList As List(Of ICoreUIServiceEvents))
        If aCallbackList.Count > 0 Then
            For Each cb As ICoreUIServiceEvents In aCallbackList
                Try
                    RemoveFromCallbackList(cb)
                Catch Ex As Exception

                End Try
            Next
            aCallbackList.Clear()
        End If
    End Sub

    Public Function GetStationList() As List(Of StationMaster) Implements ICoreUIService.GetStationList
        Dim result As List(Of StationMaster) = Nothing
        ' The empty result is handed to LoadStations to fill; on a False return any value it set
        ' is discarded and Nothing is returned instead.
        If Not CabineTRACKCoreService.LoadStations(result) Then
            result = Nothing
        End If
        Return result
    End Function

    Public Function InsertStation(ByVal StnMaster As StationMaster) As Boolean Implements ICoreUIService.InsertStation

        Return CabineTRACKCoreService.AddStation(StnMaster)
    End Function

    Public Function UpdateStation(ByVal StnMaster As StationMaster) As Boolean Implements ICoreUIService.UpdateStation

        Return CabineTRACKCoreService.UpdateStation(StnMaster)
    End Function

    ''' <summary>
    ''' Stations are deleted by their line-number string rather than by a StationMaster object.
    ''' </summary>
    Public Function DeleteStation(ByVal LineNumber As String) As Boolean Implements ICoreUIService.DeleteStation

        Return CabineTRACKCoreService.DeleteStation(LineNumber)
    End Function
End Class
