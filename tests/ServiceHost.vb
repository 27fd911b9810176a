Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.ServiceModel
Imports RenleTro.CabineTRACK.Evvero.Core

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the SQL Server stand-in and the service under mono-service, as the README does, in a
''' folder of its own; the stations' and admin endpoints are then reached over WCF.
''' </summary>
Public Class ServiceHost
    Implements IDisposable

    ''' <summary>
    ''' The same user and password go into the database process's arguments, the connection string
    ''' and the written settings.
    ''' </summary>
    Public Const User As String = "evvero"
    Public Const Password As String = "Secret_1"
    ''' <summary>
    ''' Four folders up from the test binaries; the stub and service build outputs are found from
    ''' here.
    ''' </summary>
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))

    ''' <summary>
    ''' Each host gets a fresh temp folder named by a GUID. It holds the config tree, the SQLite
    ''' file, the logs and the lock file.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "cabinetrack-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Port of the database process only; the service's endpoints use the fixed ports 8733 and
    ''' 8734.
    ''' </summary>
    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly ServiceLog As String
    Public ReadOnly ConfigFile As String
    Private mDatabase, mService As Process

    Public Sub New()
        ' The config sits under Folder/cfg. Start exports that folder as XDG_CONFIG_HOME, which is
        ' where the service finds its settings.
        ConfigFile = Path.Combine(Folder, "cfg", "RenleTro", "CabineTRACK Evvero Core", "AppConfig.config")
        ServiceLog = Path.Combine(Folder, "service.log")
        Directory.CreateDirectory(Path.GetDirectoryName(ConfigFile))
    End Sub

    Public ReadOnly Property ConnectionString As String
        Get
            ' Pooling=false makes each SqlConnection open a new connection, so CanConnect and
            ' Execute see whether the database is really up after a stop or start.
            Return String.Format("Data Source=127.0.0.1,{0};Initial Catalog=Evvero_RFID;User ID={1};Password={2};Pooling=false;Enlist=false", Port, User, Password)
        End Get
    End Property

    Public Sub StartDatabase()
        Dim Dll As String = Path.Combine(Root, "stubs", "sqlserver", "bin", "Release", "net10.0", "SqlServerStub.dll")
        ' The arguments are the stub DLL, port, user, password, the SQLite file in Folder and the
        ' schema script. Paths are double-quoted, and output is appended to sqlserver.log.
        mDatabase = Start("dotnet", String.Format("""{0}"" {1} {2} {3} ""{4}"" ""{5}""", Dll, Port, User, Password,
                                                  Path.Combine(Folder, "Evvero_RFID.sqlite"), Path.Combine(Root, "CabineTRACKEvveroCore", "sql", "Evvero_RFID.sql")),
                          Path.Combine(Folder, "sqlserver.log"))
        ' Returns once a connection opens; otherwise throws a TimeoutException after the default
        ' 60 s.
        WaitFor(Function() CanConnect(), "the SQL Server stand-in")
    End Sub

    Public Sub StopDatabase()
        StopProcess(mDatabase)
    End Sub

    ''' <summary>
    ''' Both stores point at the stand-in, under two spellings of its address so that each has
    ''' a status of its own.
    ''' </summary>
    Public Sub WriteSettings()
        ' {0}, {1} and {2} are the port, user and password, and they fill both sets of store keys.
        File.WriteAllText(ConfigFile, String.Format(
            "<?xml version=""1.0""?><configuration><configSections><section name=""AppConfig"" requirePermission=""false"" type=""System.Configuration.NameValueSectionHandler,System,Version=1.0.3300.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"" /></configSections><AppConfig>" &
            "<add key=""SQLCabineTRACKDataSource"" value=""127.0.0.1,{0}"" /><add key=""SQLCabineTRACKIntegratedSecurity"" value=""False"" /><add key=""SQLCabineTRACKUser"" value=""{1}"" /><add key=""SQLCabineTRACKPassword"" value=""{2}"" />" &
            "<add key=""SQLEvveroDataSource"" value=""localhost,{0}"" /><add key=""SQLEvveroIntegratedSecurity"" value=""False"" /><add key=""SQLEvveroUser"" value=""{1}"" /><add key=""SQLEvveroPassword"" value=""{2}"" />" &
            "</AppConfig></configuration>", Port, User, Password))
    End Sub

    Public Sub StartService()
        Dim Bin As String = Path.Combine(Root, "CabineTRACKEvveroCore", "src", "bin", "Debug", "net48")
        ' --no-daemon keeps mono-service in the foreground, so after sh's exec the Process is the
        ' service itself. -l puts the lock file in Folder, and -d runs from the build output.
        mService = Start("mono-service", String.Format("--no-daemon -l:""{0}"" -d:""{1}"" CabineTRACKEvveroCore.exe", Path.Combine(Folder, "service.lock"), Bin), ServiceLog)
        ' The service counts as ready once the HTTP endpoint returns a non-empty version;
        ' exceptions during start-up are swallowed by TryCall.
        WaitFor(Function() TryCall(Function() Core().GetVersion() <> ""), "the service")
    End Sub

    ''' <summary>
    ''' Sends SIGTERM, as a service manager does, and gives the time the process took to end.
    ''' </summary>
    Public Function StopService() As TimeSpan
        Dim Clock As Stopwatch = Stopwatch.StartNew()
        ' Waits for kill itself, then up to 60 s for the service. If the service outlives that,
        ' the returned time is just over 60 s.
        Process.Start("kill", "-TERM " & mService.Id).WaitForExit()
        mService.WaitForExit(60000)
        Return Clock.Elapsed
    End Function

    Public Function Core() As ICoreService
        ' Creates a new factory and channel on each call, over basic HTTP on the fixed port 8733.
        Return New ChannelFactory(Of ICoreService)(New BasicHttpBinding(), "http://localhost:8733/CabineTRACK/CoreService").CreateChannel()
    End Function

    Public Function Admin(ByVal Callback As Object) As ICoreUIService
        ' Duplex net.tcp without security on the fixed port 8734. Callback must implement the
        ' callback contract for notices to be delivered to it.
        Return New DuplexChannelFactory(Of ICoreUIService)(New InstanceContext(Callback), New NetTcpBinding(SecurityMode.None),
                                                           "net.tcp://localhost:8734/CabineTRACK/CoreUIService").CreateChannel()
    End Function

    Public Function Execute(ByVal Sql As String, ParamArray Values() As Object) As Integer
        Using Conn As New SqlConnection(ConnectionString), Cmd As New SqlCommand(Sql, Conn)
            Conn.Open()
            For I As Integer = 0 To Values.Length - 1
                Cmd.Parameters.AddWithValue("@p" & I, Values(I))
            Next
            Return Cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function Log() As String
        ' FileShare.ReadWrite lets the log be read while the shell redirection still holds it open
        ' for appending.
        Using Reader As New StreamReader(New FileStream(ServiceLog, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return Reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Checks first, then sleeps 250 ms between checks. A condition that throws ends the wait with
    ''' that exception, so callers wrap service calls in TryCall. The deadline is tested only after
    ''' a False result, so the last check can come slightly after it.
    ''' </summary>
    Public Shared Sub WaitFor(ByVal Condition As Func(Of Boolean), ByVal What As String, Optional ByVal Seconds As Integer = 60)
        Dim Deadline As Date = Date.Now.AddSeconds(Seconds)
        Do Until Condition()
            If Date.Now > Deadline Then Throw New TimeoutException("Waited in vain for " & What)
            Threading.Thread.Sleep(250)
        Loop
    End Sub

    ''' <summary>
    ''' Any exception becomes False, so a failed call counts the same as a False result.
    ''' </summary>
    Public Shared Function TryCall(ByVal Action As Func(Of Boolean)) As Boolean
        Try
            Return Action()
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function CanConnect() As Boolean
        Return TryCall(Function()
                           Using Conn As New SqlConnection(ConnectionString)
                               Conn.Open()
                           End Using
                           Return True
                       End Function)
    End Function

    Private Function Start(ByVal Program As String, ByVal Arguments As String, ByVal LogFile As String) As Process
        ' exec replaces sh with the program, so the Process's Id is the program's own and kill
        ' -TERM reaches it directly. Single quotes in Arguments become '\'' because the whole
        ' command sits inside single quotes. Both stdout and stderr are appended to LogFile.
        Dim Info As New ProcessStartInfo("sh", String.Format("-c 'exec {0} {1} >>""{2}"" 2>&1'", Program, Arguments.Replace("'", "'\''"), LogFile))
        Info.UseShellExecute = False
        ' Every process started by this host reads its config from this host's folder.
        Info.EnvironmentVariables("XDG_CONFIG_HOME") = Path.Combine(Folder, "cfg")
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(Info)
    End Function

    Private Shared Sub StopProcess(ByVal Proc As Process)
        ' A process that was never started (Nothing) or has already exited needs nothing.
        If Proc Is Nothing OrElse Proc.HasExited Then Return
        Process.Start("kill", "-TERM " & Proc.Id).WaitForExit()
        ' SIGTERM first; if the process has not ended after 40 s, it is killed outright.
        If Not Proc.WaitForExit(40000) Then Proc.Kill()
    End Sub

    Private Shared Function FreePort() As Integer
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        ' Port 0 lets the OS pick a free loopback port. Assigning to the function name sets the
        ' return value before the listener stops.
        FreePort = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The service is stopped before the database it uses.
        StopProcess(mService)
        StopProcess(mDatabase)
    End Sub

End Class
