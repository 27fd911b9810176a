' Keeps an in-memory list of stations in step with the station table and raises StationChanged
' whenever a station is added, updated, reset, removed or changes connection or online state. A
' worker thread from ThreadManager runs ThreadMain, which retries initialization every two seconds
' and then waits on three events: a list-reload request, an idle-check tick and shutdown.
' Core-service callbacks and the timer run on other threads and only look stations up by name or
' set events, so reloads and idle checks run on the manager thread. Access to mStnInfoList is
' serialized by locking on the list object itself.
Imports System.Threading
Imports System.Net
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.Threading
Imports RenleTro.CabineTRACK.Evvero.Core

Public Class StationManager
    Inherits ThreadManager

    ''' <summary>
    ''' Idle-check timer period in milliseconds (50 s).
    ''' </summary>
    Const StationUpdatePeriod = 50 * 1000
    ''' <summary>
    ''' A connected station counts as idle when its last transaction is at least this many
    ''' milliseconds (45 s) old at check time.
    ''' </summary>
    Const StationIdleTimeout = 45 * 1000

    Public Event StationChanged As StationChangedDelegate

    ''' <summary>
    ''' Process-wide single manager, created when the class is first used.
    ''' </summary>
    Public Shared ReadOnly Property Instance As New StationManager()

    Protected mShutdownInProgress As Boolean
    Protected mInitialized As Boolean = False
    ''' <summary>
    ''' Also used as the lock object for every read and write of the station list.
    ''' </summary>
    Protected mStnInfoList As New List(Of StationInfo)
    ''' <summary>
    ''' Manual-reset, so a request stays pending until ThreadMain resets it, and several requests
    ''' made before then collapse into one reload.
    ''' </summary>
    Protected mUpdateStationList As New ManualResetEvent(False)
    Protected mCheckForIdleStationsEvent As New ManualResetEvent(False)
    Protected mCheckForIdleStationsTimer As System.Timers.Timer

    Public Overrides ReadOnly Property Name As String
        Get
            Return "StationManager"
        End Get
    End Property

    Public ReadOnly Property IsInitialized As Boolean
        Get
            Return mInitialized
        End Get
    End Property

    ''' <summary>
    ''' Returns a snapshot copy built under the lock, so callers can enumerate it while the manager
    ''' changes its own list; the StationInfo objects themselves are shared, not copied.
    ''' </summary>
    Public Function GetStationList() As List(Of StationInfo)
        Dim StnList = New List(Of StationInfo)
        SyncLock mStnInfoList
            StnList.AddRange(mStnInfoList)
        End SyncLock
        Return StnList
    End Function

    ''' <summary>
    ''' Only signals the manager thread; the reload itself runs later in ResetAllStations.
    ''' </summary>
    Public Sub UpdateStationList()
        mUpdateStationList.Set()
    End Sub

    Protected Overrides Sub ThreadMain()
        Dim ExitThread As Boolean = False

        ' Retries until InitManager succeeds, pausing two seconds between attempts; if shutdown is
        ' signalled during a pause, the main loop is skipped and the thread goes straight to
        ' ShutdownManager.
        Do While (Not mInitialized) And (Not ExitThread)
            mInitialized = InitManager()
            If Not mInitialized Then
                If mShutdownEvent.WaitOne(2000, False) Then ExitThread = True
            End If
        Loop

        ' Bounds are 0 to 2, giving three handles; WaitAny returns when any of them is set.
        Dim WaitHandles(2) As WaitHandle
        WaitHandles(0) = mUpdateStationList
        WaitHandles(1) = mCheckForIdleStationsEvent
        WaitHandles(2) = mShutdownEvent

        ' Each pass handles at most one pending event, in priority order: reload, then idle check,
        ' then shutdown. Because the events stay set until reset, the loop polls again after
        ' WaitAny rather than using its return index, and a pending reload is served before a
        ' shutdown that was signalled at the same time.
        Do Until ExitThread
            If mUpdateStationList.WaitOne(0, False) Then
                mUpdateStationList.Reset()
                ResetAllStations()
            ElseIf mCheckForIdleStationsEvent.WaitOne(0, False) Then
                mCheckForIdleStationsEvent.Reset()
                CheckForIdleStations()
            Else
                If mShutdownEvent.WaitOne(0, False) Then
                    ExitThread = True
                    Exit Do
                End If
                WaitHandle.WaitAny(WaitHandles)
            End If
        Loop

        Me.ShutdownManager()
    End Sub

    ''' <summary>
    ''' Stations are loaded before the core-service handlers are attached and before the timer
    ''' starts. If loading fails, nothing is subscribed and ThreadMain calls this again.
    ''' </summary>
    Protected Function InitManager() As Boolean
        Dim RetVal As Boolean = True

        Logger.WriteLog(LogLevel.Minor, "StationManager.InitManager: Initializing Station Manager ...")

        If Not InitializeAllStations() Then
            RetVal = False
        Else
            AddHandler CabineTRACKCoreService.ClientStatusUpdated, AddressOf Me.OnClientStatusUpdated
            AddHandler CabineTRACKCoreService.ClientTransactionReceived, AddressOf Me.OnClientTransactionReceived
            AddHandler CabineTRACKCoreService.ClientConnectionChanged, AddressOf Me.OnClientConnectionChange

            ' The Elapsed handler only sets an event, so the idle check itself runs on the manager
            ' thread, not on the timer's thread.
            mCheckForIdleStationsTimer = New System.Timers.Timer(StationUpdatePeriod)
            mCheckForIdleStationsTimer.Enabled = True
            mCheckForIdleStationsTimer.AutoReset = True
            AddHandler mCheckForIdleStationsTimer.Elapsed, AddressOf Me.OnCheckForIdleStationsTimer

            RetVal = True
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Detaches the core-service handlers first, so that callbacks which arrive during teardown
    ''' cannot trigger lookups or reload requests against stations being removed.
    ''' </summary>
    Protected Friend Sub ShutdownManager()
        mShutdownInProgress = True
        RemoveHandler CabineTRACKCoreService.ClientStatusUpdated, AddressOf Me.OnClientStatusUpdated
        RemoveHandler CabineTRACKCoreService.ClientTransactionReceived, AddressOf Me.OnClientTransactionReceived
        RemoveHandler CabineTRACKCoreService.ClientConnectionChanged, AddressOf Me.OnClientConnectionChange
        CloseAllStations()
        RemoveAllStations()
        Logger.WriteLog(LogLevel.Minor, "StationManager.ShutdownManager: Station Manager Shut Down.")
    End Sub

    ''' <summary>
    ''' Both core commands must succeed before stations are loaded. An empty station table counts as
    ''' failure, so ThreadMain keeps retrying every two seconds until at least one station exists.
    ''' </summary>
    Protected Function InitializeAllStations() As Boolean
        Dim RetVal As Boolean = False

        Try
            RetVal = CabineTRACKCoreService.ExecuteCommandWithResult()
            If RetVal Then
                RetVal = CabineTRACKCoreService.ExecuteCommandWithoutResult()
            End If

            If RetVal Then
                Dim StnMasterList As List(Of StationMaster) = Nothing
                Call CabineTRACKCoreService.LoadStations(StnMasterList)
                ' Listeners get one AddedStationEvent for each loaded station, in table order.
                If StnMasterList.Count > 0 Then
                    '
                    ' Swap out new and old lists so stations dont get added more than once.
                    '
                    mStnInfoList = New List(Of StationInfo)
                    '
                    ' Add Stations found in StationMaster table in CTEvvero DB
                    '
                    For Each StnMaster As StationMaster In StnMasterList
                        Dim StnInfo As StationInfo = New StationInfo(StnMaster)
                        mStnInfoList.Add(StnInfo)
                        Logger.WriteLog(LogLevel.Minor, "StationManager.InitializeAllStations: Loaded {0}", New Object() {StnMaster.Name})
                        RaiseEvent StationChanged(StationEventType.AddedStationEvent, StnInfo)
                    Next
                    '
                    ' Everything is perfect, so lets just report that.
                    '
                    RetVal = True
                Else
                    RetVal = False
                End If
            End If
        Catch ex As Exception
            ' Any exception, including one from LoadStations, becomes a False result, so
            ' ThreadMain will retry.
            Logger.WriteLog(LogLevel.Exception, "StationManager.InitializeAllStations: Exception {0}", New Object() {ex})
            RetVal = False
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Reconciles the list with the table by station name in three passes. Existing entries are
    ''' updated or reset, entries missing from the table are removed, and new names are added.
    ''' Example: the list holds A and B and the table returns B and C. B gets ResetedStationEvent
    ''' (preceded by UpdatedStationEvent if its row differs), A is removed, and C is added.
    ''' </summary>
    Protected Sub ResetAllStations()
        Try
            SyncLock mStnInfoList
                Dim StnMasterList As List(Of StationMaster) = Nothing
                Call CabineTRACKCoreService.LoadStations(StnMasterList)
                '
                ' Loop through all stations in the manager and update them
                ' from the stations found in the CTEvvero DB.
                '
                Dim RemoveList As New List(Of StationInfo)
                For Each StnInfo As StationInfo In mStnInfoList
                    Dim FoundStation As Boolean = False
                    For Each StnMaster As StationMaster In StnMasterList
                        If StnMaster.Name = StnInfo.StnMaster.Name Then
                            ' Fields are copied into the existing StnMaster rather than replacing
                            ' the object, so holders of that reference see the new values. Name
                            ' needs no copy, since it is the match key.
                            If StnMaster <> StnInfo.StnMaster Then
                                '
                                ' Update the original StnMaster object with the StnMaster from the Evvero Database.
                                '
                                StnInfo.StnMaster.IPAddress = StnMaster.IPAddress
                                StnInfo.StnMaster.Description = StnMaster.Description
                                StnInfo.StnMaster.AuthToken = StnMaster.AuthToken
                                StnInfo.StnMaster.AuthTimestamp = StnMaster.AuthTimestamp
                                StnInfo.StnMaster.LicenseKey = StnMaster.LicenseKey
                                RaiseEvent StationChanged(StationEventType.UpdatedStationEvent, StnInfo)
                            End If
                            ' Raised for every matched station, whether or not anything changed.
                            RaiseEvent StationChanged(StationEventType.ResetedStationEvent, StnInfo)
                            FoundStation = True
                            Exit For
                        End If
                    Next
                    ' Removal is deferred to a separate list because removing from mStnInfoList
                    ' while enumerating it would throw.
                    If Not FoundStation Then RemoveList.Add(StnInfo)
                Next
                '
                ' Remove Stations no longer found in CTEvvero Database
                '
                For Each StnInfo As StationInfo In RemoveList
                    Call mStnInfoList.Remove(StnInfo)
                    RaiseEvent StationChanged(StationEventType.RemovedStationEvent, StnInfo)
                Next
                '
                ' Add Stations found in the Evvero Database, but not currently in the manager.
                '
                For Each StnMaster As StationMaster In StnMasterList
                    Dim FoundStation As Boolean = False
                    ' Names removed in the previous pass are absent here, so a table row is added
                    ' only if no remaining entry has its name.
                    For Each StnInfo As StationInfo In mStnInfoList
                        If StnMaster.Name = StnInfo.StnMaster.Name Then
                            FoundStation = True
                            Exit For
                        End If
                    Next
                    If Not FoundStation Then
                        Dim StnInfo As New StationInfo(StnMaster)
                        mStnInfoList.Add(StnInfo)
                        RaiseEvent StationChanged(StationEventType.AddedStationEvent, StnInfo)
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            Logger.WriteLog(LogLevel.Exception, "StationManager.ResetAllStations: Exception {0}", New Object() {ex})
        End Try
    End Sub

    ''' <summary>
    ''' Holds the lock and writes one log line per station; it does not change any station.
    ''' </summary>
    Protected Sub CloseAllStations()
        Try
            SyncLock mStnInfoList
                For Each StnInfo As StationInfo In mStnInfoList
                    Logger.WriteLog(LogLevel.Minor, "StationManager.CloseAllStations: Closed {0}", New Object() {StnInfo.StnMaster.Name})
                Next
            End SyncLock
        Catch ex As Exception
            Logger.WriteLog(LogLevel.Exception, "StationManager.CloseAllStations: Exception {0}", New Object() {ex})
        End Try
    End Sub

    Protected Sub RemoveAllStations()
        SyncLock mStnInfoList
            Do While mStnInfoList.Count > 0
                ' The event is raised while the station is still at index 0, so handlers see it in
                ' the list; removing from the front repeats until the list is empty.
                RaiseEvent StationChanged(StationEventType.RemovedStationEvent, mStnInfoList(0))
                mStnInfoList.RemoveAt(0)
            Loop
        End SyncLock
    End Sub

    ''' <summary>
    ''' Linear search. Returns the first entry whose master name equals Name, or Nothing if there is
    ''' none or an exception occurs.
    ''' </summary>
    Protected Function LookupStationByName(Name As String) As StationInfo
        Try
            SyncLock mStnInfoList
                For Each StnInfo As StationInfo In mStnInfoList
                    If StnInfo.StnMaster.Name = Name Then
                        '
                        ' Station FOUND in list
                        '
                        Return StnInfo
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            Logger.WriteLog(LogLevel.Exception, "StationManager.LookupStationInfo: Exception {0}", New Object() {ex})
        End Try
        '
        ' Station NOT FOUND
        '
        Return Nothing
    End Function

    Protected Function LookupStationByIPAddress(IPAdrs As String) As StationInfo
        Try
            Try
                ' Normalizes the input to the textual form produced by IPAddress. Unparsable input
                ' becomes the text of IPAddress.None, so only a station stored with that exact
                ' text can match. Stored addresses are compared as they are.
                IPAdrs = IPAddress.Parse(IPAdrs).ToString()
            Catch ex As Exception
                IPAdrs = IPAddress.None.ToString()
            End Try

            SyncLock mStnInfoList
                For Each StnInfo As StationInfo In mStnInfoList
                    If StnInfo.StnMaster.IPAddress = IPAdrs Then
                        '
                        ' Station FOUND in list
                        '
                        Return StnInfo
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            Logger.WriteLog(LogLevel.Exception, "StationManager.LookupStationInfo: Exception {0}", New Object() {ex})
        End Try
        '
        ' Station NOT FOUND
        '
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks the station up again by the event's name, replaces its cached status with the new one
    ''' and logs the changes. UpdatedStationEvent is raised for enabled or running changes and
    ''' OnLineChangedEvent for an online change, so a single event can produce both.
    ''' </summary>
    Protected Sub OnStationStatusEvent(StnStatusEvent As StationStatusEvent)
        If StnStatusEvent IsNot Nothing Then
            Try
                Dim StnInfo As StationInfo = LookupStationByName(StnStatusEvent.StnMaster.Name)
                If StnInfo IsNot Nothing Then
                    StnInfo.StnStatus = StnStatusEvent.NewStatus
                    LogStationStatusEvent(StnStatusEvent)
                    If (StnStatusEvent.IsEnabledChanged) Or (StnStatusEvent.IsRunningChanged) Then
                        RaiseEvent StationChanged(StationEventType.UpdatedStationEvent, StnInfo)
                    End If
                    If StnStatusEvent.IsOnLineChanged Then
                        RaiseEvent StationChanged(StationEventType.OnLineChangedEvent, StnInfo)
                    End If
                End If
            Catch ex As Exception
                Logger.WriteLog(LogLevel.Exception, "StationManager.OnStationStatusEvent: Exception {0}", New Object() {ex})
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Called while the manager thread holds the list lock. The nested lookups in
    ''' OnStationStatusEvent lock the same object on the same thread, which Monitor allows.
    ''' </summary>
    Protected Sub CheckForIdleStations()
        Try
            ' Cutoff is 45 s before now. Example: at a check, a connected station whose last
            ' transaction was 50 s ago is at or before the cutoff and is marked offline, while one
            ' 30 s old is left alone.
            Dim TimeOfLastCheck As DateTime = DateTime.Now().AddMilliseconds(-StationIdleTimeout)
            SyncLock mStnInfoList
                For Each StnInfo As StationInfo In mStnInfoList
                    If StnInfo.IsConnected Then
                        ' Authorization is refreshed first. A copy of the current status is then
                        ' marked offline and passed through OnStationStatusUpdate, which notifies
                        ' only if the status actually changes, so a station already offline raises
                        ' no repeated events.
                        If StnInfo.LastTxTime <= TimeOfLastCheck Then
                            CabineTRACKCoreService.RefreshStationAuthorization(StnInfo.StnMaster)
                            Dim NewStatus As StationStatus = New StationStatus
                            NewStatus.Update(StnInfo.StnStatus)
                            NewStatus.IsOnLine = False
                            OnStationStatusUpdate(StnInfo, NewStatus)
                        End If
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            Logger.WriteLog(LogLevel.Exception, "StationManager.ResetAllStations: Exception {0}", New Object() {ex})
        End Try
    End Sub

    ''' <summary>
    ''' Writes up to three messages, one for each flag that changed, using resource format strings
    ''' with the station name as argument 0.
    ''' </summary>
    Protected Sub LogStationStatusEvent(StnStatusEvent As StationStatusEvent)
        Dim Msg As String

        If StnStatusEvent.IsOnLineChanged Then
            If StnStatusEvent.NewStatus.IsOnLine Then
                Msg = String.Format(My.Resources.Station_OnLine_format, StnStatusEvent.StnMaster.Name)
            Else
                Msg = String.Format(My.Resources.Station_OffLine_format, StnStatusEvent.StnMaster.Name)
            End If
            Logger.WriteLog(LogLevel.Minor, Msg, New Object() {})
        End If

        If StnStatusEvent.IsEnabledChanged Then
            If StnStatusEvent.NewStatus.IsEnabled Then
                Msg = String.Format(My.Resources.Station_Enabled_format, StnStatusEvent.StnMaster.Name)
            Else
                Msg = String.Format(My.Resources.Station_Disabled_format, StnStatusEvent.StnMaster.Name)
            End If
            Logger.WriteLog(LogLevel.Minor, Msg, New Object() {})
        End If

        If StnStatusEvent.IsRunningChanged Then
            If StnStatusEvent.NewStatus.IsRunning Then
                Msg = String.Format(My.Resources.Station_Running_format, StnStatusEvent.StnMaster.Name)
            Else
                Msg = String.Format(My.Resources.Station_NotRunning_format, StnStatusEvent.StnMaster.Name)
            End If
            Logger.WriteLog(LogLevel.Minor, Msg, New Object() {})
        End If
    End Sub

    Protected Sub OnStationStatusUpdate(StnInfo As StationInfo, NewStnStatus As StationStatus)
        If NewStnStatus IsNot Nothing Then
            ' The event is built from the cached and new status before the cache is updated.
            ' IsStatusChanged then decides whether OnStationStatusEvent runs at all, so a status
            ' that changes nothing produces no log lines or events.
            Dim StnStatusEvent As StationStatusEvent = New StationStatusEvent(StnInfo.StnMaster, StnInfo.StnStatus, NewStnStatus)
            '
            ' Update Cached Station Status.
            '
            StnInfo.StnStatus.Update(NewStnStatus)
            If StnStatusEvent.IsStatusChanged Then
                '
                ' Send out event notices to anyone whose interested
                '
                OnStationStatusEvent(StnStatusEvent)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on the core service's thread. An unknown name does not add the station here; it
    ''' requests a full reload on the manager thread instead.
    ''' </summary>
    Private Sub OnClientStatusUpdated(StnMaster As StationMaster, StnStatus As StationStatus)
        Dim StnInfo As StationInfo = LookupStationByName(StnMaster.Name)
        If StnInfo IsNot Nothing Then
            ' Here we have most likely connected to host, or re-connected.  In either case,
            ' the Evvero Core will now send a status update for any existing station that
            ' already has a connected connection to the Evvero Core.  The StnMaster has
            ' also been returned and already pre-populated with the Station table info
            ' from the evvero DB.
            '
            ' First, link this StnMaster to our Station info.
            '
            StnInfo.StnMaster = StnMaster
            '
            ' Second, reset ProductPtr
            '
            StnInfo.ResetProductPtr("")
            '
            ' Now, update all information related to Station Status.
            '
            StnStatus.IsOnLine = True
            ' The status is forced online before it is merged, because receiving an update from a
            ' station means it is connected.
            OnStationStatusUpdate(StnInfo, StnStatus)
        Else
            mUpdateStationList.Set()
        End If
    End Sub

    Private Sub OnClientTransactionReceived(StnMaster As StationMaster, ClntTransaction As String)
        Dim StnInfo As StationInfo = LookupStationByName(StnMaster.Name)
        If StnInfo IsNot Nothing Then
            ' The product pointer is reset with the received transaction text before the master is
            ' relinked. Unknown stations request a reload instead of being added here.
            StnInfo.ResetProductPtr(ClntTransaction)
            StnInfo.StnMaster = StnMaster
        Else
            mUpdateStationList.Set()
        End If
    End Sub

    Private Sub OnClientConnectionChange(StnMaster As StationMaster, IsOnLine As Boolean)
        Dim StnInfo As StationInfo = LookupStationByName(StnMaster.Name)
        If StnInfo IsNot Nothing Then
            StnInfo.StnMaster = StnMaster
            ' Connection state goes to the StationInfo, and ConnectedEvent is raised for both
            ' connects and disconnects, so listeners must check the station's state.
            If IsOnLine Then StnInfo.BringLineOnLine() Else StnInfo.BringLineOffLine()
            RaiseEvent StationChanged(StationEventType.ConnectedEvent, StnInfo)
        Else
            mUpdateStationList.Set()
        End If
    End Sub

    Private Sub OnCheckForIdleStationsTimer(sender As Object, e As System.Timers.ElapsedEventArgs)
        ' Runs on the timer's thread; this only signals, and ThreadMain runs CheckForIdleStations.
        mCheckForIdleStationsEvent.Set()
    End Sub

    Private Sub OnStationMasterReset(StnMaster As StationMaster)
        Dim StnInfo As StationInfo = LookupStationByName(StnMaster.Name)
        If StnInfo IsNot Nothing Then
            StnInfo.StnMaster = StnMaster
            ' Relinks the master, resets the product pointer with a formatted reset message
            ' containing the station name, and raises UpdatedStationEvent. An unknown name
            ' requests a reload instead.
            StnInfo.ResetProductPtr(String.Format(My.Resources.OnGApexStationReset_Format, StnMaster.Name))
            RaiseEvent StationChanged(StationEventType.UpdatedStationEvent, StnInfo)
        Else
            mUpdateStationList.Set()
        End If
    End Sub

End Class
