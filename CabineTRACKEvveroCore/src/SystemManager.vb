' Runs a worker thread that subscribes to database connection notifications, tests the two
' database connections, then starts the shared StationManager and loads its stations. The thread
' then blocks until StopEvent is signalled and shuts the StationManager down. Database status and
' station changes are exposed through Shared events and Shared functions, so callers need no
' instance. Those functions read mStnMgr, which is set only once InitManager has run.
Imports Core
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.CabineTRACK.Evvero.Core
Imports RenleTro.Threading
Imports RenleTro.Utility
Imports System.Threading

Public Class SystemManager
	Inherits ThreadManager

	Protected Const WakeUpInterval_ms As Integer = 5 * 1000



	Public Enum RunState
		[Startup] = 0
		[Idle]
		[Running]
		[Faulted]
		[Stopped]
	End Enum

	Public Delegate Sub StateChangedDelegate(ByVal SysMgr As SystemManager, ByVal OldState As RunState, ByVal NewState As RunState)


	Protected Enum SysEventCode
		Initialize = 0
		ReInitialize
		ReaderStartupTimerExpired
		StationLogOn
		StationLogOff
		StartLoad
		StopLoad
		ItemScanned
		TagObserved
		SensorChange
		AntennaAlert
		StopSystem
		StationManagerInitialized
		RFIDStatusChanged
		RFIDConnectionChanged
		DigitalIOConnectionChanged
		HostStatusChanged
		HostIPAddressChanged
		NetworkSettingsChanged
		ReaderSettingsChanged
		ResetFault
	End Enum

	''' <summary>
	''' Pairs an event code with an optional payload. ToString appends the payload, so StartLoad
	''' with Data 3 gives "StartLoad: 3".
	''' </summary>
	Protected Class SysEvent
		Public Sub New(EventCode As SysEventCode, Data As Object)
			_EventCode = EventCode
			_Data = Data
		End Sub

		Private _EventCode As SysEventCode
		Public ReadOnly Property EventCode() As SysEventCode
			Get
				Return _EventCode
			End Get
		End Property

		Private _Data As Object
		Public ReadOnly Property Data() As Object
			Get
				Return _Data
			End Get
		End Property

		Public Overrides Function ToString() As String
			Dim strRes As String
			If _Data Is Nothing Then
				strRes = _EventCode.ToString()
			Else
				strRes = _EventCode.ToString() & ": " & _Data & ""
			End If
			Return strRes
		End Function

	End Class

	Private NotInheritable Class RunStateBox
		Private mState As RunState

		Public Sub New(ByVal initialState As RunState)
			mState = initialState
		End Sub

		Public ReadOnly Property State() As RunState
			Get
				Return mState
			End Get
		End Property

		Public Overrides Function ToString() As String
			Return mState.ToString()
		End Function
	End Class

	Private NotInheritable Class FormattedMessage
		Private mMessage As String

		Public Sub New(ByVal format As String, ByVal ParamArray args() As Object)
			mMessage = String.Format(format, args)
		End Sub

		Public ReadOnly Property Message() As String
			Get
				Return mMessage
			End Get
		End Property

		Public Overrides Function ToString() As String
			Return mMessage
		End Function
	End Class

	''' <summary>
	''' Both statuses start closed with an empty message. Only the handler for database connection
	''' changes updates them, and GetDatabaseStatus hands out these same objects.
	''' </summary>
	Private Shared cDbFactoryConnStatus As New ServiceStatus(CTrackDbFact.TypeName, False, "")
	Private Shared cDbLocalConnStatus As New ServiceStatus(CTrackDbLocl.TypeName, False, "")

	Protected Shared mStnMgr As StationManager

	Public Event StateChanged As StateChangedDelegate


	Public Shared Event DatabaseConnectionStateChanged As ServiceStateChangedDelegate
	Public Shared Event StationChanged As StationChangedDelegate


	Private mCurrState, mLastState As RunState
	Private mStateBox As RunStateBox
	Private mLastMessage As FormattedMessage


	Private mEventQueue As BlockingQueue(Of SysEvent)

	Public Sub New()
		mCurrState = RunState.Startup
		mLastState = RunState.Startup

		mStateBox = Nothing
		mLastMessage = Nothing
	End Sub


	Public Overrides ReadOnly Property Name() As String
		Get
			Return "System Manager"
		End Get
	End Property

	Protected Overrides Sub ThreadMain()

		' Setup runs on the worker thread itself, before any waiting starts.
		InitManager()

		Dim eventArray() As WaitHandle = New WaitHandle() {StopEvent}

		' WaitOne(1000) returns False while StopEvent is unset. WaitAny then blocks until it is
		' set, so the loop ends on the next check.
		Do Until StopEvent.WaitOne(1000, False)
			WaitHandle.WaitAny(eventArray)
		Loop

		ShutdownManager()

	End Sub


	Protected Sub InitManager()

		Logger.Msg(LogLevel.Debug, "{0}- Initializing", Name)

		' Subscribed before the connection tests, so any state change they report reaches the
		' status fields.
		AddHandler CabineTRACKCoreService.DatabaseConnectionStateChanged, AddressOf CabineTRACK_DatabaseConnectionStateChanged

		CabineTRACKCoreService.TestConnection(DatabasePaths.BuildCabineTrackConnection())

		CabineTRACKCoreService.TestConnection(DatabasePaths.BuildEvveroConnection())

		' Until this assignment, GetAllStations returns an empty list and UpdateStationList
		' returns False.
		mStnMgr = StationManager.Instance
		AddHandler mStnMgr.StationChanged, AddressOf mStnMgr_StationChanged

		'Start the StationManager's worker thread
		mStnMgr.StartThreading()

		'Load-in stations from the database
		mStnMgr.UpdateStationList()

	End Sub

	Private Sub CabineTRACK_DatabaseConnectionStateChanged(ByVal Status As ServiceStatus)

		' A status for any other service name is not stored but is still re-raised below.
		If (Status.ServiceName = CTrackDbFact.TypeName) Then
			cDbFactoryConnStatus.Set(Status.IsOpen, Status.ErrMsg)
		ElseIf (Status.ServiceName = CTrackDbLocl.TypeName) Then
			cDbLocalConnStatus.Set(Status.IsOpen, Status.ErrMsg)
		End If
		RaiseEvent DatabaseConnectionStateChanged(Status)
	End Sub

	Public Shared Function GetAllStations() As List(Of StationInfo)
		Dim retlist As List(Of StationInfo)
		If Not mStnMgr Is Nothing Then

			retlist = mStnMgr.GetStationList()

		Else
			retlist = New List(Of StationInfo)
		End If
		Return retlist

	End Function

	''' <summary>
	''' Returns False when the StationManager has not been assigned yet, because then no refresh was
	''' requested.
	''' </summary>
	Public Shared Function UpdateStationList() As Boolean
		If mStnMgr IsNot Nothing Then
			mStnMgr.UpdateStationList()
			Return True
		Else
			Return False
		End If
	End Function

	Public Shared Function GetDatabaseStatus() As List(Of ServiceStatus)
		' Builds a new list on each call, but it holds the shared status objects, so later updates
		' show through it.
		Return New List(Of ServiceStatus)(New ServiceStatus() {cDbFactoryConnStatus, cDbLocalConnStatus})
	End Function


	Protected Sub ShutdownManager()

		Logger.Msg(LogLevel.Debug, "{0}- Shutting down", Name)

		' This relies on InitManager having set mStnMgr. The manager is shut down before its
		' thread is stopped.
		mStnMgr.ShutdownManager()
		mStnMgr.StopThreading(True)

	End Sub

	''' <summary>
	''' Relays the StationManager's notification through the Shared StationChanged event, so
	''' subscribers need no SystemManager instance.
	''' </summary>
	Public Sub mStnMgr_StationChanged(ByVal EventType As StationEventType, ByVal StnInfo As StationInfo)

		RaiseEvent StationChanged(EventType, StnInfo)

	End Sub
End Class
