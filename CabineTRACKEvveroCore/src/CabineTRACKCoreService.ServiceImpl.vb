Imports System.Data.SqlClient
Imports RenleTro.CabineTRACK
Imports RenleTro.CabineTRACK.Helper
Imports RenleTro.CabineTRACK.Evvero
Imports RenleTro.CabineTRACK.Evvero.Core
Imports RenleTro.Logger
Imports Westwind.Utilities

Partial Public Class CabineTRACKCoreService
    Implements ICoreService

    ''' <summary>
    ''' The public calls here share one sequence: open a connection, resolve the station from the
    ''' token, notify the listener, load the data, then turn the load result and the row count into
    ''' a code on r. Failures found by these checks are reported as codes on the returned response,
    ''' not as exceptions.
    ''' </summary>
    Public Function GetTrailerList(ByVal AuthToken As String) As TrailerListResponse Implements ICoreService.GetTrailerList
        ' The stopwatch starts before the address lookup, so the logged time includes
        ' GetRemoteAddress as well.
        Dim sw As Stopwatch = Stopwatch.StartNew
        ' The address is read before any work, so the log entry carries the caller's address even
        ' when the request fails.
        Dim id As String = GetRemoteAddress()
        ' When no station matches the token, nothing else is set, so the caller receives this
        ' initial code.
        Dim r As New TrailerListResponse(ErrorCode.LimitedRecordsAvailableDueToCache, My.Resources.LimitedRecordsAvailableDueToCache)
        Dim sm As StationMaster = Nothing
        ' Each call opens its own connection. Using disposes it on every way out of the block,
        ' including the early returns in the methods below.
        Using sqlcnx = New SqlConnection(DBConnection)
            Dim sqlErrMsg As String = ""
            ' When the connection cannot be opened, r gets DatastoreAccessFailure and no token
            ' check runs. An unreachable database is therefore reported ahead of a bad token.
            If TryOpenConnection(sqlcnx, sqlErrMsg) Then
                ' The station lookup and the later data load share this one open connection.
                sm = LoadStationByToken(sqlcnx, AuthToken)
                If sm Is Nothing Then
                    'token in wrong format
                Else
                    ' A station that carries an error copies its own code and message into r,
                    ' replacing the initial cache code.
                    If sm.IsError Then
                        r.SetError(sm.ErrCode, sm.ErrMsg)
                    Else

                        ' Copying the shared field to a local means a listener cleared by another
                        ' thread between the check and the call cannot cause a null reference.
                        Dim handler As ClientTransactionReceivedDelegate = _transactionReceivedHandler
                        ' Each method passes its own resource string here, so the listener can
                        ' tell which kind of request arrived.
                        If handler IsNot Nothing Then
                            ' The listener runs before the data load, so it is notified even when
                            ' the load later fails.
                            handler.Invoke(sm, My.Resources.TrailerListRequest)
                        End If
                        ' FetchValues fills r.Trailers in place. Its Boolean chooses between the
                        ' staging failure code and the row-count check below.
                        If FetchValues(sqlcnx, r.Trailers) Then
                            ' An empty trailer list is treated as an error, not as an empty
                            ' success.
                            If r.Trailers.Count >= 1 Then
                                r.Success()
                            Else
                                r.SetError(ErrorCode.NoRecordsReturned, My.Resources.PartDefinitionUpdate_RecordsNotFound)
                            End If
                        Else
                            ' A False load is reported with this code whatever rows the loader may
                            ' already have added to the list.
                            r.SetError(ErrorCode.TrailersRetrieveFromStagingFailure, My.Resources.TrailersRetrieveFromStagingFailure)
                        End If
                    End If
                End If


            Else
                r.SetError(ErrorCode.DatastoreAccessFailure, My.Resources.DatastoreAccessFailure)
            End If
        End Using
        sw.Stop()
        ' The elapsed time covers opening the connection, the token check, the listener and the
        ' load. It is logged whatever code r ends with.
        LogMethodSuccess(LogLevel.DetailedDebug, My.Resources.GetTrailerList, id, sw.ElapsedMilliseconds)

        Return r

    End Function

    ''' <summary>
    ''' This method follows the GetTrailerList sequence. The only difference is that success needs
    ''' at least MinEmployeesAcceptedByClients rows rather than one.
    ''' </summary>
    Public Function GetActiveEmployees(ByVal AuthToken As String) As EmployeeListResponse Implements ICoreService.GetActiveEmployees
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim id As String = GetRemoteAddress()
        ' As in GetTrailerList, a station lookup that yields Nothing leaves this initial code as
        ' the caller's result.
        Dim r As New EmployeeListResponse(ErrorCode.LimitedRecordsAvailableDueToCache, My.Resources.LimitedRecordsAvailableDueToCache)
        Dim sm As StationMaster = Nothing
        Using sqlcnx = New SqlConnection(DBConnection)
            Dim sqlErrMsg As String = ""
            If TryOpenConnection(sqlcnx, sqlErrMsg) Then
                sm = LoadStationByToken(sqlcnx, AuthToken)
                If sm Is Nothing Then
                    'token in wrong format
                Else
                    If sm.IsError Then
                        r.SetError(sm.ErrCode, sm.ErrMsg)
                    Else

                        Dim handler As ClientTransactionReceivedDelegate = _transactionReceivedHandler
                        If handler IsNot Nothing Then
                            handler.Invoke(sm, My.Resources.GetActiveEmployeeListRequest)
                        End If
                        ' For example, if MinEmployeesAcceptedByClients were 10 and the loader
                        ' returned 9 employees, r would end with TooFewEmployees. With 10 or more
                        ' it would end with Success.
                        If LoadEmployees(sqlcnx, r.Employees) Then
                            ' Fewer employees than MinEmployeesAcceptedByClients is an error even
                            ' when the query itself succeeded.
                            If r.Employees.Count >= MinEmployeesAcceptedByClients Then
                                r.Success()
                            Else
                                r.SetError(ErrorCode.TooFewEmployees, My.Resources.TooFewEmployeesMsg)
                            End If
                        Else
                            ' A loader that returns False is reported with this code whatever the
                            ' list holds afterwards.
                            r.SetError(ErrorCode.GetEmployeesFromHistoricalSystemFailure, My.Resources.GetEmployeesFromHistoricalSystemFailure)
                        End If
                    End If
                End If


            Else
                r.SetError(ErrorCode.DatastoreAccessFailure, My.Resources.DatastoreAccessFailure)
            End If
        End Using
        sw.Stop()
        ' The entry is written with the elapsed time whatever code r ends with, including token
        ' and datastore errors.
        LogMethodSuccess(LogLevel.DetailedDebug, My.Resources.GetActiveEmployeesMethodName, id, sw.ElapsedMilliseconds)

        Return r
    End Function

    ''' <summary>
    ''' The sequence matches GetActiveEmployees and uses the same count threshold. Here, though, an
    ''' erroring station returns at once, and the method writes no timing log entry.
    ''' </summary>
    Public Function GetPartDescriptions(ByVal AuthToken As String) As PartDescriptionResponse Implements ICoreService.GetPartDescriptions
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim id As String = GetRemoteAddress()

        Dim r As New PartDescriptionResponse(ErrorCode.LimitedRecordsAvailableDueToCache, My.Resources.LimitedRecordsAvailableDueToCache)
        Dim sm As StationMaster = Nothing
        Using sqlcnx = New SqlConnection(DBConnection)
            Dim sqlErrMsg As String = ""
            If TryOpenConnection(sqlcnx, sqlErrMsg) Then
                sm = LoadStationByToken(sqlcnx, AuthToken)
                If sm Is Nothing Then
                    'token in wrong format
                Else
                    If sm.IsError Then
                        r.SetError(sm.ErrCode, sm.ErrMsg)
                        ' Returning from inside Using still disposes the connection.
                        Return r
                    Else

                        Dim handler As ClientTransactionReceivedDelegate = _transactionReceivedHandler
                        If handler IsNot Nothing Then
                            handler.Invoke(sm, My.Resources.GetPartDescriptionListRequest)
                        End If
                        ' LoadPartDescriptions fills r.PartDescriptions. False means the load
                        ' itself failed, and the count is then not checked.
                        If LoadPartDescriptions(sqlcnx, r.PartDescriptions) Then
                            ' The same minimum used for employees also applies to part
                            ' descriptions.
                            If r.PartDescriptions.Count >= MinEmployeesAcceptedByClients Then
                                r.Success()
                            Else
                                ' A short part list reaches clients as the TooFewEmployees code
                                ' paired with the part-description message.
                                r.SetError(ErrorCode.TooFewEmployees, My.Resources.TooFewPartDescriptionsMsg)
                            End If
                        Else
                            r.SetError(ErrorCode.PartDescriptionsRetrieveFromHistoricalSystemFailure, My.Resources.GetEmployeesFromHistoricalSystemFailure)
                        End If
                    End If
                End If


            Else
                r.SetError(ErrorCode.DatastoreAccessFailure, My.Resources.DatastoreAccessFailure)
            End If
        End Using

        Return r
    End Function

    ''' <summary>
    ''' The filter arguments go unchanged, in this order, to LoadFilteredLabelRecords. Nothing here
    ''' checks them, so an empty work order or zero numbers reach the loader as given.
    ''' </summary>
    Public Function GetMiscLabel(ByVal AuthToken As String, ByVal WrkOrder As String, ByVal ItmNbr As Integer, ByVal Identifier As Integer, ByVal PartsItmType As Short, ByVal Mnum As Integer) As MiscLabelResponse Implements ICoreService.GetMiscLabel
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim id As String = GetRemoteAddress()
        Dim r As New MiscLabelResponse(ErrorCode.LimitedRecordsAvailableDueToCache, My.Resources.LimitedRecordsAvailableDueToCache)
        Dim sm As StationMaster = Nothing
        Using sqlcnx = New SqlConnection(DBConnection)
            Dim sqlErrMsg As String = ""
            If TryOpenConnection(sqlcnx, sqlErrMsg) Then
                sm = LoadStationByToken(sqlcnx, AuthToken)
                If sm Is Nothing Then
                    'token in wrong format
                Else
                    ' An erroring station returns r immediately. The Using block still closes the
                    ' connection on that path.
                    If sm.IsError Then
                        r.SetError(sm.ErrCode, sm.ErrMsg)
                        Return r
                    Else

                        Dim handler As ClientTransactionReceivedDelegate = _transactionReceivedHandler
                        If handler IsNot Nothing Then
                            handler.Invoke(sm, My.Resources.GetMiscLabelRequestByIdentifier)
                        End If
                        ' The list is emptied or created so the loader starts from nothing and no
                        ' earlier entries are counted.
                        If r.MiscLabel IsNot Nothing Then
                            r.MiscLabel.Clear()
                        Else
                            r.MiscLabel = New List(Of MiscLabelRecord)
                        End If
                        ' The loader receives the prepared empty list. The Nothing check below
                        ' also covers a loader that leaves the list unset.
                        If LoadFilteredLabelRecords(sqlcnx, WrkOrder, ItmNbr, Identifier, PartsItmType, Mnum, r.MiscLabel) Then
                            ' Zero rows are reported as NoRecordsReturned, not as success.
                            If r.MiscLabel IsNot Nothing AndAlso r.MiscLabel.Count <> 0 Then
                                r.Success()
                            Else
                                ' This branch covers both a missing list and an empty one. A
                                ' successful query that matches nothing therefore reaches the
                                ' client as an error code.
                                r.SetError(ErrorCode.NoRecordsReturned, My.Resources.NoMiscLabelRecordsFound)
                            End If
                        Else
                            r.SetError(ErrorCode.MiscLabelRetrieveFailure, My.Resources.MiscLabelRetrieveFailure)
                        End If
                    End If
                End If

            Else
                r.SetError(ErrorCode.DatastoreAccessFailure, My.Resources.DatastoreAccessFailure)
            End If
        End Using

        Return r
    End Function

    ''' <summary>
    ''' The token is resolved on the main database. Label rows for WorkOrder are then read from the
    ''' STS database through a second connection.
    ''' </summary>
    Public Function GetMiscLabelData(ByVal AuthToken As String, ByVal WorkOrder As String) As MiscLabelDataResponse Implements ICoreService.GetMiscLabelData
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim id As String = GetRemoteAddress()

        ' This initial code is what the caller gets when the token lookup yields Nothing.
        Dim r As New MiscLabelDataResponse(ErrorCode.LimitedRecordsAvailableDueToCache, My.Resources.LimitedRecordsAvailableDueToCache)
        Dim sm As StationMaster = Nothing
        Using sqlcnx = New SqlConnection(DBConnection)
            Dim sqlErrMsg As String = ""
            If TryOpenConnection(sqlcnx, sqlErrMsg) Then
                sm = LoadStationByToken(sqlcnx, AuthToken)
                If sm Is Nothing Then
                    'token in wrong format
                Else
                    If sm.IsError Then
                        r.SetError(sm.ErrCode, sm.ErrMsg)
                        Return r
                    Else

                        Dim handler As ClientTransactionReceivedDelegate = _transactionReceivedHandler
                        If handler IsNot Nothing Then
                            handler.Invoke(sm, My.Resources.GetMiscLabelDataRequestByWorkOrder)
                        End If

                        ' The token is checked against the main database, but label data comes
                        ' from a second connection to the STS database. That connection is opened
                        ' while the first one stays open.
                        Using sqlcnx2 = New SqlConnection(STSDBConnection)
                            Try
                                sqlErrMsg = ""
                                If TryOpenConnection(sqlcnx2, sqlErrMsg) Then
                                    ' LoadMiscLabelData assigns a new list before it queries, so
                                    ' the list is set once it returns. An unmatched work order
                                    ' therefore ends in Success with an empty list, unlike
                                    ' GetMiscLabel, which treats zero rows as NoRecordsReturned.
                                    If Not LoadMiscLabelData(sqlcnx2, WorkOrder, r.MiscLabelDataList) Then
                                        ' On False the list may still hold the rows read before
                                        ' the failure. The caller should rely on the error code,
                                        ' not on the list contents.
                                        r.SetError(ErrorCode.MiscLabelRetrieveFailure, My.Resources.MiscLabelRetrieveFailure)
                                    ElseIf r.MiscLabelDataList Is Nothing Then
                                        r.SetError(ErrorCode.NoRecordsReturned, My.Resources.NoMiscLabelDataListRecordsFound)
                                    Else
                                        r.Success()
                                    End If
                                Else
                                    ' Failing to open the STS connection yields the same
                                    ' DatastoreAccessFailure as failing to open the main one. The
                                    ' code alone does not show which database was unreachable.
                                    r.SetError(ErrorCode.DatastoreAccessFailure, My.Resources.DatastoreAccessFailure)
                                End If
                            Catch ex As Exception
                                ' Only failures inside the second connection are caught here. The
                                ' exception message is logged at Error level, and r reports the
                                ' retrieval failure.
                                LogMethodSuccess(LogLevel.Error, My.Resources.GetMiscLabelDataException, ex.Message)
                                r.SetError(ErrorCode.MiscLabelRetrieveFailure, My.Resources.MiscLabelRetrieveFailure)
                            End Try
                        End Using

                    End If

                End If

            Else
                ' This branch is reached only when the main connection fails. In that case the STS
                ' connection is never attempted.
                r.SetError(ErrorCode.DatastoreAccessFailure, My.Resources.DatastoreAccessFailure)
            End If

        End Using

        Return r
    End Function


    ''' <summary>
    ''' The token is looked up on the STS connection, so the station has to be resolvable in that
    ''' database for this call to get past the token check.
    ''' </summary>
    Public Function GetMiscLabelDataItem(ByVal Authtoken As String, ByVal WorkOrder As String, ByVal ProdNbr As Integer, ByVal Mnum As Integer) As MiscLabelDataItemResponse Implements ICoreService.GetMiscLabelDataItem
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim id As String = GetRemoteAddress()

        Dim r As New MiscLabelDataItemResponse(ErrorCode.LimitedRecordsAvailableDueToCache, My.Resources.LimitedRecordsAvailableDueToCache)
        Dim sm As StationMaster = Nothing
        ' Both the token lookup and the data read use the STS database, unlike the other methods,
        ' which look up the token on the main database.
        Using sqlcnx = New SqlConnection(STSDBConnection)
            Dim sqlErrMsg As String = ""
            If TryOpenConnection(sqlcnx, sqlErrMsg) Then
                sm = LoadStationByToken(sqlcnx, Authtoken)
                If sm Is Nothing Then
                    'token in wrong format
                Else
                    If sm.IsError Then
                        r.SetError(sm.ErrCode, sm.ErrMsg)
                        Return r
                    Else

                        Dim handler As ClientTransactionReceivedDelegate = _transactionReceivedHandler
                        If handler IsNot Nothing Then
                            handler.Invoke(sm, My.Resources.GetMiscLabelDataRequestByWorkOrderItemNumberAndMnum)
                        End If

                        ' LoadMiscLabelDataItem fills r.MiscLabelDataItem for the given work
                        ' order, product number and Mnum. A True result with no item is reported
                        ' as NoRecordsReturned.
                        If Not LoadMiscLabelDataItem(sqlcnx, WorkOrder, ProdNbr, Mnum, r.MiscLabelDataItem) Then
                            r.SetError(ErrorCode.MiscLabelDataByMnumRetrieveFailure, My.Resources.MiscLabelDataByMnumRetrieveFailure)
                        ElseIf r.MiscLabelDataItem Is Nothing Then
                            r.SetError(ErrorCode.NoRecordsReturned, My.Resources.NoMiscLabelDataItemRecordsFound)
                        Else
                            ' Success requires both a successful load and a non-Nothing item.
                            r.Success()
                        End If
                    End If
                End If
            Else
                r.SetError(ErrorCode.DatastoreAccessFailure, My.Resources.DatastoreAccessFailure)
            End If

        End Using

        ' Like the other STS reads, this path records no elapsed time, even though the stopwatch
        ' was started.
        Return r

    End Function


End Class
