' Provides database access for station records and tracks database connection health for the
' service. LoadStations, UpdateStation, AddStation and DeleteStation each open their own
' short-lived connection through TryOpenConnection, run a command named in the resources, and
' report success as a Boolean while logging any exception instead of rethrowing it.
' TryOpenConnection also updates PrimaryStatus or SecondaryStatus when the connection string
' matches a configured store, and SetStatus raises DatabaseConnectionStateChanged only when the
' open state flips. Callers can listen to that event rather than polling each operation's result.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Discovery
Imports System.Timers
Imports Core
Imports RenleTro.Logger
Imports RenleTro.CabineTRACK.Evvero
Imports RenleTro.CabineTRACK.Evvero.Core
Imports RenleTro.RFID.EPCglobal
Imports Westwind.Utilities

Partial Public Class CabineTRACKCoreService
    Implements ICoreService

    ''' <summary>
    ''' Raised only by SetStatus, and only when a status's IsOpen value actually changes, so
    ''' repeated successful or repeated failed opens stay silent.
    ''' </summary>
    Public Shared Event DatabaseConnectionStateChanged As ServiceStateChangedDelegate

    ''' <summary>
    ''' Returns True only after every row has been read; a row that fails a CStr or CDate
    ''' conversion, such as a null column, throws into the Catch, so the method logs the error and
    ''' returns False.
    ''' </summary>
    Friend Shared Function LoadStations(ByRef StnMasterOut As List(Of StationMaster)) As Boolean
        LoadStations = False

        ' Assigned before the connection is tried so the caller never receives Nothing; a failed
        ' open leaves an empty list, and a mid-read exception leaves the rows read so far.
        StnMasterOut = New List(Of StationMaster)
        Using SqlConn As New SqlClient.SqlConnection(DatabasePaths.BuildCabineTrackConnection())
            Dim ErrMsg As String = ""
            If TryOpenConnection(SqlConn, ErrMsg) Then
                Try
                    Using SqlCmd = New SqlClient.SqlCommand(My.Resources.SProc_DBStationMasterSel, SqlConn)
                        Using SqlRdr = SqlCmd.ExecuteReader

                            While SqlRdr.Read

                                Dim ThisStnMaster As New StationMaster
                                With ThisStnMaster
                                    .Name = CStr(SqlRdr(My.Resources.DBFld_StationMaster_Name))
                                    .Description = CStr(SqlRdr(My.Resources.DBFld_StationMaster_Description))
                                    .CreationDate = CDate(SqlRdr(My.Resources.DBFld_StationMaster_CreationDate))
                                    .ActivationKey = CStr(SqlRdr(My.Resources.DBFld_StationMaster_ActivationKey))
                                    .MachineId = CStr(SqlRdr(My.Resources.DBFld_StationMaster_MachineId))
                                    .AuthToken = CStr(SqlRdr(My.Resources.DBFld_StationMaster_AuthToken))
                                    .AuthTimestamp = CDate(SqlRdr(My.Resources.DBFld_StationMaster_AuthTimestamp))
                                    .LicenseKey = CStr(SqlRdr(My.Resources.DBFld_StationMaster_LicenseKey))

                                End With
                                StnMasterOut.Add(ThisStnMaster)
                            End While
                            ' Set only once the reader is exhausted, so a table with zero rows
                            ' still yields True with an empty list.
                            LoadStations = True
                        End Using
                    End Using
                Catch SqlExcp As Exception
                    LoadStations = False
                    LogThis(LogLevel.Error, My.Resources.LgMsg_StationMasterFailReadDB, ExceptionToCodeLocationAndText(SqlExcp))
                End Try

            End If
        End Using
    End Function

    ''' <summary>
    ''' Sends only Description, ActivationKey, CreationDate, LicenseKey and Name, so MachineId,
    ''' AuthToken and AuthTimestamp are never written by this call.
    ''' </summary>
    Friend Shared Function UpdateStation(ByVal StnMaster As StationMaster) As Boolean
        UpdateStation = False
        Using SqlConn As New SqlClient.SqlConnection(DatabasePaths.BuildCabineTrackConnection())
            Dim ErrMsg As String = ""
            If TryOpenConnection(SqlConn, ErrMsg) Then
                Try

                    Using SqlCmd = SqlConn.CreateCommand
                        SqlCmd.CommandText = My.Resources.SProc_DBStationMasterUpdt
                        SqlCmd.Parameters.AddWithValue(My.Resources.DBSPrmMk_StationMaster_Description, StnMaster.Description)
                        SqlCmd.Parameters.AddWithValue(My.Resources.DBSPrmMk_StationMaster_ActivationKey, StnMaster.ActivationKey)
                        SqlCmd.Parameters.AddWithValue(My.Resources.DBSPrmMk_StationMaster_CreationDate, StnMaster.CreationDate)
                        SqlCmd.Parameters.AddWithValue(My.Resources.DBSPrmMk_StationMaster_LicenseKey, StnMaster.LicenseKey)
                        SqlCmd.Parameters.AddWithValue(My.Resources.DBSPrmMk_StationMaster_Name, StnMaster.Name)


                        ' Success means exactly one affected row; 0 rows or 2 rows both give
                        ' False, as does -1 when the server does not report a row count.
                        UpdateStation = SqlCmd.ExecuteNonQuery = 1
                    End Using
                Catch SqlExcp As Exception
                    UpdateStation = False
                    LogThis(LogLevel.Error, My.Resources.LgMsg_StationMasterFailUpdtDB, ExceptionToCodeLocationAndText(SqlExcp))
                End Try
            End If
        End Using
    End Function

    ''' <summary>
    ''' LastLogon is stamped with the local Date.Now at insert time rather than taken from
    ''' StnMaster.
    ''' </summary>
    Friend Shared Function AddStation(ByVal StnMaster As StationMaster) As Boolean
        Using SqlConn As New SqlClient.SqlConnection(DatabasePaths.BuildCabineTrackConnection())
            Dim ErrMsg As String = ""
            If TryOpenConnection(SqlConn, ErrMsg) Then
                Try

                    Using SqlCmd = New SqlClient.SqlCommand(My.Resources.SProc_DBStationMasterAdd, SqlConn)
                        SqlCmd.Parameters.AddWithValue(My.Resources.DBSPrmMk_StationMaster_Name, StnMaster.Name)
                        SqlCmd.Parameters.AddWithValue(My.Resources.DBSPrmMk_StationMaster_Description, StnMaster.Description)
                        SqlCmd.Parameters.AddWithValue(My.Resources.DBSPrmMk_StationMaster_LastLogon, Date.Now)
                        SqlCmd.Parameters.AddWithValue(My.Resources.DBSPrmMk_StationMaster_ActivationKey, StnMaster.ActivationKey)
                        SqlCmd.Parameters.AddWithValue(My.Resources.DBSPrmMk_StationMaster_CreationDate, StnMaster.CreationDate)
                        SqlCmd.Parameters.AddWithValue(My.Resources.DBSPrmMk_StationMaster_LicenseKey, StnMaster.LicenseKey)


                        ' Returns from inside the Using blocks, so the command and connection are
                        ' still disposed; exactly one inserted row counts as success.
                        Return SqlCmd.ExecuteNonQuery = 1
                    End Using
                Catch SqlExcp As Exception
                    LogThis(LogLevel.Error, My.Resources.LgMsg_StationMasterFailUpdtDB, ExceptionToCodeLocationAndText(SqlExcp))
                End Try
            End If
        End Using

        ' Reached when the connection could not be opened or the command threw.
        Return False
    End Function

    ''' <summary>
    ''' Deletes by station name; like the other writers, it is true only when exactly one row is
    ''' affected.
    ''' </summary>
    Friend Shared Function DeleteStation(ByVal CompName As String) As Boolean
        Using SqlConn As New SqlClient.SqlConnection(DatabasePaths.BuildCabineTrackConnection())
            Dim ErrMsg As String = ""
            If TryOpenConnection(SqlConn, ErrMsg) Then
                Try
                    Using SqlCmd = New SqlClient.SqlCommand(My.Resources.SProc_DBStationMasterDel, SqlConn)
                        SqlCmd.Parameters.Add(New SqlClient.SqlParameter(My.Resources.DBSPrmMk_StationMaster_Name, CompName))
                        Return SqlCmd.ExecuteNonQuery = 1
                    End Using

                Catch SqlExcp As Exception
                    LogThis(LogLevel.Error, My.Resources.LgMsg_StationMasterFailDelDB, ExceptionToCodeLocationAndText(SqlExcp))
                End Try
            End If
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Check whether a database can be opened with the given connection string.
    ''' </summary>
    Friend Shared Function TestConnection(ByVal ConnStr As String) As Object
        ' Stays False if the open fails. Because TryOpenConnection compares strings with the
        ' configured stores, testing one of those exact strings also updates its status and may
        ' raise DatabaseConnectionStateChanged. The Boolean is returned boxed as Object.
        Dim Result As Boolean = False
        Using SqlConn As New SqlClient.SqlConnection(ConnStr)
            Dim ErrMsg As String = ""
            Result = TryOpenConnection(SqlConn, ErrMsg)
            SqlConn.Close()
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Store the open state and the message of a service status.
    ''' </summary>
    ''' <param name="CurStatus"></param>
    ''' <param name="IsOpen"></param>
    ''' <param name="ErrMsg"></param>
    ''' <remarks>Raises the state-changed event if the open state changes</remarks>
    Private Shared Sub SetStatus(ByVal CurStatus As ServiceStatus, ByVal IsOpen As Boolean, ByVal ErrMsg As String)
        ' The message is overwritten on every call, so a successful open with an empty ErrMsg
        ' clears an earlier error text even when no event fires.
        CurStatus.ErrMsg = ErrMsg

        If CurStatus.IsOpen <> IsOpen Then
            CurStatus.IsOpen = IsOpen
            ' The event receives the same ServiceStatus instance that was just updated, not a copy
            ' made here.
            RaiseEvent DatabaseConnectionStateChanged(CurStatus)
        End If
    End Sub

    ''' <summary>
    ''' Open a DB connection for use by this class.  The status belonging to the connection's store
    ''' (MessageStore or NotifyStore) is updated with the result.
    ''' </summary>
    ''' <param name="SqlConn">A connection to either the MessageStore or the NotifyStore</param>
    ''' <remarks>
    ''' On failure the error text is returned in ErrMsg and logged.
    ''' </remarks>
    Friend Shared Function TryOpenConnection(ByVal SqlConn As SqlClient.SqlConnection,
                                             Optional ByRef ErrMsg As String = "") As Boolean
        ' The result is True only if Open returns and the state then reads Open; any exception
        ' yields False with the error text in ErrMsg.
        TryOpenConnection = False
        ' Read before Open: an opened connection leaves the password out of its string.
        Dim ConnStr As String = SqlConn.ConnectionString

        Try
            SqlConn.Open()
            TryOpenConnection = SqlConn.State = ConnectionState.Open
        Catch E As Exception
            TryOpenConnection = False
            ErrMsg = ExceptionToCodeLocationAndText(E)
            LogThis(LogLevel.Error, My.Resources.LgMsg_FailDBOpen, ExceptionToCodeLocationAndText(E))
        End Try

        ' The status update runs after the Try for both success and failure, using exact string
        ' equality; a connection string matching neither configured store updates no status at
        ' all.
        If ConnStr = App.Configuration.MessageStoreCS Then
            SetStatus(PrimaryStatus, TryOpenConnection, ErrMsg)
        ElseIf ConnStr = App.Configuration.NotifyStoreCS Then
            SetStatus(SecondaryStatus, TryOpenConnection, ErrMsg)
        End If
    End Function

    Private Function GetRemoteAddress() As String
        ' Valid only during a service operation, since OperationContext.Current is tied to the
        ' incoming call; it reads the client endpoint's address from the incoming message
        ' properties.
        Return TryCast(OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty).Address
    End Function

    ''' <summary>
    ''' IsLoggedOn carries whether the station has logged on or off.
    ''' </summary>
    Public Delegate Sub ClientConnectionChangeDelegate(ByVal StnMaster As StationMaster, ByVal IsLoggedOn As Boolean)
    ''' <summary>
    ''' Handler shape for reporting a station's latest StationStatus alongside its record.
    ''' </summary>
    Public Delegate Sub ClientStatusUpdatedDelegate(ByVal StnMaster As StationMaster, ByVal StnStatus As StationStatus)
    ''' <summary>
    ''' TransactionType is passed as a plain string identifying the kind of transaction received.
    ''' </summary>
    Public Delegate Sub ClientTransactionReceivedDelegate(ByVal StnMaster As StationMaster, ByVal TransactionType As String)


End Class
