' Serves three station requests for the core service: child label lookup, observation logging and
' station status updates. Each request starts a timer, opens the CabineTrack database and
' authenticates the caller through LoadStationByToken before any work is done. Child label data
' and label counters come from the Evvero database through a second connection. Responses begin as
' REQ_INIT_FLAG with DefaultErrorMsg and keep that code unless a later step overwrites it. Each
' path ends at a single label that stops the timer and returns the response; ChildLabelRequest and
' LogObservation also record the request there.
Imports RenleTro.Logger
Imports RenleTro.CabineTRACK.Evvero
Imports RenleTro.CabineTRACK.Evvero.Core

Imports System.Data.SqlClient

Partial Public Class CabineTRACKCoreService
    Implements RenleTro.CabineTRACK.Evvero.Core.ICoreService

    ''' <summary>
    ''' Shared, so handlers attached once receive status changes from every service instance; raised
    ''' only by SetStationStatus after a token authenticates.
    ''' </summary>
    Public Shared Event ClientStatusUpdated As ClientStatusUpdatedDelegate

#Region "Device Accessible Core Service functions"
    Public Function ChildLabelRequest(ByVal AuthToken As String, ByVal OrderNumber As String, ByVal ProductionNumber As Integer) As ChildLabelResponse Implements ICoreService.ChildLabelRequest
        Dim req_start As Stopwatch = Stopwatch.StartNew() 'start the CoreRequest timer
        Dim remote_addr As String = GetRemoteAddress()

        ' REQ_INIT_FLAG is the starting code; an unknown token leaves it in place, because that
        ' branch sets no error.
        Dim resp As New ChildLabelResponse(ErrorCode.REQ_INIT_FLAG, DefaultErrorMsg)
        Dim stn As StationMaster = Nothing

        Dim ok As Boolean = True

        ' Authentication and the child label query run on the CabineTrack database, while the
        ' label counter is read later from the Evvero database.
        Dim conn_str As String = Global.Core.DatabasePaths.BuildCabineTrackConnection()
        Using sql_conn_auth As SqlConnection = New SqlConnection(conn_str)

            Dim errMsg As String = ""
            If (TryOpenConnection(sql_conn_auth, errMsg)) Then
                'Do the SQL duties
#Region "authenticate"
                stn = LoadStationByToken(sql_conn_auth, AuthToken)
                If (stn IsNot Nothing) Then
                    If (CoreMessage.IsError(stn)) Then
                        resp.SetError(stn.ErrCode, stn.ErrMsg)
                        ' Leaving the Using block by GoTo still disposes the connection, so every
                        ' jump to finishme closes sql_conn_auth first.
                        GoTo finishme
                    Else
                        RaiseEvent ClientTransactionReceived(stn, "ChildLabelRequest")
                    End If
                    ' The child labels are loaded into resp.ChildLabels, the list the caller
                    ' receives back.
                    ok = LoadChildLabelsByOrder(sql_conn_auth, OrderNumber, ProductionNumber, resp.ChildLabels)
                    If Not ok Then
                        resp.SetError(ErrorCode.SQL_EXEC_FAIL, "Unable to create new child labels")
                        GoTo finishme
                    End If
                Else
                    ' No station means no authenticated caller; ok is cleared so the counter
                    ' lookup below is skipped.
                    ok = False
                    GoTo finishme
                End If
#End Region
            Else
                resp.SetError(ErrorCode.SQL_CONN_FAIL, "Unable to open database connection")
                ok = False
                GoTo finishme
            End If
        End Using

finishme:

        ' The counter lookup runs only after authentication and the child label load both
        ' succeeded, so a failed request never opens the Evvero connection.
        If (ok) Then
            Using sql_conn_log As SqlConnection = New SqlConnection(Global.Core.DatabasePaths.BuildEvveroConnection())
                Dim log_errMsg As String = ""
                If (TryOpenConnection(sql_conn_log, log_errMsg)) Then
                    ' Identifier and ItemNumber on resp are handed to LoadLabelCounter as its
                    ' output targets, and the Identifier check below reads the result.
                    ok = LoadLabelCounter(sql_conn_log, OrderNumber, ProductionNumber,
                                          resp.Identifier, resp.ItemNumber)
                Else
                    resp.SetError(ErrorCode.SQL_CONN_FAIL, "Unable to connect to the label database")
                    ok = False
                End If
            End Using
            If Not ok Then
                ' A label database that did not open keeps its SQL_CONN_FAIL.
                If (resp.ErrCode <> ErrorCode.SQL_CONN_FAIL) Then resp.SetError(ErrorCode.SQL_EXEC_FAIL, "Unable to log child labels")
            Else
                ' An Identifier still equal to ErrorCode.NOERROR after a successful lookup is
                ' treated as no data, so nothing is logged and the response carries
                ' CONTENT_APPEND_FAIL.
                If (resp.Identifier = ErrorCode.NOERROR) Then
                    resp.SetError(ErrorCode.CONTENT_APPEND_FAIL, "Child label creation completed, but no data to save.")
                Else
                    Call LogResponse(resp)
                End If
            End If
        End If
        req_start.Stop()

        ' Written on every path, including failures, with the remote address as the tracking ID
        ' and the elapsed time in milliseconds.
        Call EventInsert(LogLevel.Info, "ChildLabelRequest [TrackingID] = {0}, [OrderNumber] = {1}, [ProductionNumber] = {2}, [ElapsedMs] = {3}", remote_addr, OrderNumber, ProductionNumber.ToString(), req_start.ElapsedMilliseconds.ToString())

        Return resp
    End Function

    Public Function LogObservation(ByVal AuthToken As String, ByVal Obs As Observation) As CoreResponse Implements ICoreService.LogObservation
        Dim req_start As Stopwatch = Stopwatch.StartNew() 'start the CoreRequest timer
        Dim remote_addr As String = GetRemoteAddress()

        Dim resp As CoreResponse = New CoreResponse(ErrorCode.REQ_INIT_FLAG, DefaultErrorMsg)
        Dim stn As StationMaster = Nothing

        Dim ok As Boolean = True

        Using sql_conn As SqlConnection = New SqlConnection(Global.Core.DatabasePaths.BuildCabineTrackConnection())

            Dim errMsg As String = ""
            If TryOpenConnection(sql_conn, errMsg) Then
                Dim sqlComm As SqlCommand = Nothing

                ' The command is created before authentication but only used after the transaction
                ' is attached to it below.
                sqlComm = sql_conn.CreateCommand()

                stn = LoadStationByToken(sql_conn, AuthToken)
                If (stn IsNot Nothing) Then
                    If (CoreMessage.IsError(stn)) Then
                        resp.SetError(stn.ErrCode, stn.ErrMsg)
                        GoTo prefinish
                    Else
                        RaiseEvent ClientTransactionReceived(stn, "DataPacket")
                    End If
                Else
                    ' An unknown token jumps out before any transaction exists, so there is
                    ' nothing to roll back and resp keeps REQ_INIT_FLAG.
                    GoTo prefinish
                End If

                ' The transaction is started only after authentication, and every write through
                ' sqlComm below is enlisted in it.
                Dim t As SqlTransaction = sql_conn.BeginTransaction("ObsLog")
                sqlComm.Transaction = t

                ' Stamping the authenticated station's name onto the observation means the caller
                ' cannot choose it.
                Obs.StationName = stn.Name
                Select Case (Obs.ObsType)

                    Case Observation.ObservationType.Close
                        '-> Log a close scan event
                        ok = TrySaveObservation(sqlComm, Obs)
                        If (ok) Then
                            'Scope of immediate success, continue with other logs
                        Else
                            resp.SetError(ErrorCode.SQL_EXEC_FAIL, "Unable to log close observation.")
                        End If

                    ' Label observations need an existing child record; the lookup uses a separate
                    ' Evvero connection outside the transaction, keyed by the order parsed from
                    ' the observation and Code1 as an integer.
                    Case Observation.ObservationType.RFIDLabel,
                         Observation.ObservationType.BC2DLabel
                        'Check that the database still tracks this child.
                        Dim childRecord As ChildLabelRecord = Nothing
                        Using sql_conn2 As SqlConnection = New SqlConnection(Global.Core.DatabasePaths.BuildEvveroConnection())

                            Dim errMsg2 As String = ""
                            If TryOpenConnection(sql_conn2, errMsg2) Then
                                If (LoadChildLabel(sql_conn2, CoreRequest.DeserializeCTypeSON(CoreRequest.ParseCTypeSON(Obs)), CInt(Obs.Code1), childRecord)) AndAlso childRecord IsNot Nothing Then
                                    'good to go
                                Else
                                    'the child was not found.
                                    resp.SetError(ErrorCode.SQL_EXEC_FAIL, "Child label not found")
                                    ok = False
                                End If
                            Else
                                resp.SetError(ErrorCode.SQL_CONN_FAIL, "Unable to connect to the label database")
                                ok = False
                            End If
                        End Using
                        ' Leaving here skips the field updates, which would otherwise dereference
                        ' a childRecord that may be Nothing.
                        If Not ok Then Exit Select
                        ' The loaded record is refreshed with the EPC, child number and quantity
                        ' parsed from the observation before it is inserted.
                        childRecord.RFIDEPC = ParseObsPayloadToEPC(Obs)
                        childRecord.ChildNumber = ParseCTypeSONChildCount(CoreRequest.ParseCTypeSON(Obs))
                        childRecord.Quantity = ParseCTypeSONQty(CoreRequest.ParseCTypeSON(Obs))
                        ' The child record takes the observation's own timestamp rather than the
                        ' server time.
                        childRecord.CreateTime = Obs.Timestamp
                        '-> Insert the child label record.

                        ok = InsertChildLabel(sqlComm, childRecord)

                        If (ok) Then
                            'Continue with this section
                        Else

                            resp.SetError(ErrorCode.SQL_EXEC_FAIL, "Problems updating child label records")
                            ok = False
                        End If
                    ' Observation types that match no Case leave ok True, so only WriteObservation
                    ' runs for them.
                    Case Observation.ObservationType.RFIDEPC
                        '-> Log a scan event, only if the child already exists.
                        ok = UpdateObservation(sqlComm, Obs)
                        If (ok) Then
                            'Log completed
                        Else
                            resp.SetError(ErrorCode.SQL_EXEC_FAIL, "Problems updating observation records")
                        End If
                End Select

                ' Every successful branch also writes the observation itself through the same
                ' transactional command.
                If (ok) Then
                    ok = WriteObservation(sqlComm, Obs, resp.ErrMsg)
                End If

                If (ok) Then
                    Try
                        ' LogResponse runs only after a successful commit, so a rolled back
                        ' request is never logged as a response.
                        t.Commit()
                        Call LogResponse(resp)
                    Catch ex As Exception
                        'Log an error that the commits did not complete
                        Call EventInsert(LogLevel.Error, "Unable to commit Transaction Log: {0}", ex.Message)
                        Try
                            ok = False
                            ' ok is cleared before the rollback is attempted, so it stays False
                            ' even if the rollback also throws.
                            t.Rollback()
                        Catch exx As Exception
                            Call EventInsert(LogLevel.Error, "Unable to roll back Transaction Log: {0}", exx.Message)
                        End Try
                        GoTo prefinish
                    End Try
                Else
                    Try
                        ' Any failed step rolls back all writes on sqlComm; a rollback that throws
                        ' is only logged.
                        t.Rollback()
                    Catch exx1 As Exception
                        Call EventInsert(LogLevel.Error, "Unable to roll back Transaction Log: {0}", exx1.Message)
                    End Try
                    GoTo prefinish
                End If
            Else
                resp.SetError(ErrorCode.SQL_CONN_FAIL, "Unable to complete log transaction")
                GoTo prefinish
            End If
        End Using

prefinish:

        req_start.Stop()

        ' The token is passed through MaskKey before it reaches the log.
        Call EventInsert(LogLevel.Info, "LogObservation [TrackingID] = {0}, [AuthToken] = {1}, [ElapsedMs] = {2}", remote_addr, MaskKey(AuthToken), req_start.ElapsedMilliseconds.ToString())

        ' Set on every exit path, so callers always receive the server's current time.
        resp.CurrentTime = Date.Now()

        Return resp
    End Function

#End Region

#Region "Auth Accessible Core Service functions"
    Public Function SetStationStatus(ByVal AuthToken As String, ByVal Status As StationStatus) As CoreResponse Implements ICoreService.SetStationStatus

        Dim req_start As Stopwatch = Stopwatch.StartNew() 'start the CoreRequest timer
        Dim remote_addr As String = GetRemoteAddress()

        Dim resp As New CoreResponse(ErrorCode.REQ_INIT_FLAG, DefaultErrorMsg)
        Dim stn As StationMaster = Nothing

        Using sql_conn As SqlConnection = New SqlConnection(Global.Core.DatabasePaths.BuildCabineTrackConnection())

            Dim errMsg As String = ""
            If TryOpenConnection(sql_conn, errMsg) Then
#Region "authenticate"
                ' Authentication here only needs the station row; nothing is written to the
                ' database for a status update.
                stn = LoadStationByToken(sql_conn, AuthToken)
                If (stn IsNot Nothing) Then
                    If (CoreMessage.IsError(stn)) Then
                        resp.SetError(stn.ErrCode, stn.ErrMsg)
                        GoTo finish
                    Else
                        ' The response is logged before the event is raised, so a handler that
                        ' throws does not stop that log entry.
                        LogResponse(resp)
                        ' Handlers get the authenticated station with the reported status; an
                        ' unknown token raises nothing and returns REQ_INIT_FLAG.
                        RaiseEvent ClientStatusUpdated(stn, Status)
                    End If
                End If
#End Region
            Else
                resp.SetError(ErrorCode.SQL_CONN_FAIL, "Unable to connect to the station database")
                GoTo finish
            End If
        End Using

finish:

        req_start.Stop()

        resp.CurrentTime = Date.Now()

        Return resp
    End Function
#End Region

End Class 'CABINETCORESERVICE
