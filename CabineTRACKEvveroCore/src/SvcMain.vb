Imports Westwind.Utilities
Imports System.ServiceProcess
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.Threading

Imports System.ServiceModel
Imports System.ServiceModel.Discovery

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class SvcMain
  Inherits ServiceBase

  Public Const EVENTLOGGER_SOURCE As String = "Evvero.Core"
  Public Const EVENTLOGGER_LOGNAME As String = "CabineTRACK"
  Protected mSysMgr As SystemManager

  Protected mCoreHost As ServiceHost
  Protected mCoreUIHost As ServiceHost

  Public Sub New()
    InitializeComponent()

    ' set up the event log we write to.
    Me.EventLog.Log = EVENTLOGGER_LOGNAME
    Me.EventLog.Source = EVENTLOGGER_SOURCE

    ' make/verify the custom event log we use
    If Not EventLog.SourceExists(EVENTLOGGER_SOURCE) Then
      ' Creating a source needs administrator rights. Once registered, it is reused on later
      ' starts.
      EventLog.CreateEventSource(EVENTLOGGER_SOURCE, EVENTLOGGER_LOGNAME)
    End If

    ' make sure the event log is big enough.
    If Me.EventLog.MaximumKilobytes < 10240 Then
      ' This only raises the limit to 10240 KB (10 MB). A larger existing size is kept.
      Me.EventLog.MaximumKilobytes = 10240
    End If
  End Sub

#Region " Component Designer generated code "

  'Required by the Component Designer
  Private components As System.ComponentModel.IContainer

  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    components = New System.ComponentModel.Container
    Me.ServiceName = "ServiceBaseTemplate"
  End Sub

  'Overrides dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing Then
        If Not (components Is Nothing) Then
          components.Dispose()
        End If
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

#End Region

  Protected Overrides Sub OnStart(ByVal args() As String)
    System.Windows.Forms.Application.EnableVisualStyles()

    ' set the event logger we write to.
    ThreadManager.SetEventLogger(New EventLogger(LogLevel.Information, EVENTLOGGER_SOURCE, EVENTLOGGER_LOGNAME))
    ThreadManager.WriteToEventLog(LogLevel.Information, "Starting Service.", System.Reflection.Assembly.GetExecutingAssembly.GetName.Name, System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString)

    ' start our config settings and meter definition monitors
    GlobalEnviroment.StartConfigurationMonitor()
    GlobalEnviroment.StartMeterDefnMonitor()

    ' update our data cache
    GlobalEnviroment.UpdateDataCache()
    mSysMgr = GlobalEnviroment.CreateSysMgr()
    mSysMgr.Start()

    ' create our service hosts
    mCoreHost = New ServiceHost(GetType(CabineTRACKCoreService))
    mCoreUIHost = New ServiceHost(GetType(CabineTRACKCoreUIService))

    ' add discovery endpoint to our service hosts.
    mCoreHost.Description.Behaviors.Add(New ServiceDiscoveryBehavior)
    ' Only the core host is discoverable: the behavior makes it answer WS-Discovery probes, and
    ' this UDP endpoint receives them. Both are needed. The UI host has neither.
    mCoreHost.Description.Endpoints.Add(New UdpDiscoveryEndpoint())

    ' open our service hosts so clients can connect.
    mCoreHost.Open()
    ' If the core host fails to open, the exception fails the service start and the UI host is
    ' never opened.
    mCoreUIHost.Open()
  End Sub

  Protected Overrides Sub OnStop()
    ThreadManager.WriteToEventLog(LogLevel.Information, "Stopping Service.", System.Reflection.Assembly.GetExecutingAssembly.GetName.Name, System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString)

    ' shut down our service hosts.
    mCoreHost.Close()
    ' Both hosts close before the wait below, so no new calls arrive while threads get up to 30000
    ' ms (30 s) to finish.
    mCoreUIHost.Close()

    ' wait for threads to shutdown before continuing
    ThreadManager.WaitForShutdown(30000, mSysMgr)
  End Sub

  ''' <summary>
  ''' The main entry point for the process
  ''' </summary>
  <System.Diagnostics.DebuggerNonUserCode()> _
  <MTAThread()> _
  Shared Sub Main()
    Dim ServicesToRun() As System.ServiceProcess.ServiceBase

    ServicesToRun = New System.ServiceProcess.ServiceBase() {New SvcMain}

    System.ServiceProcess.ServiceBase.Run(ServicesToRun)
  End Sub
End Class
