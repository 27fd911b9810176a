' Reads miscellaneous label data and a label count through stored procedures, and runs shared
' maintenance operations against the CabineTRACK database. The two loaders use a connection the
' caller has already opened. The three shared helpers each build and open their own connection,
' run one operation, and dispose it. Failures are logged with LogError instead of being thrown, so
' every method reports its outcome only through its Boolean result.
Imports RenleTro.CabineTRACK.Evvero
Imports System.Data.SqlClient
Imports RenleTro.CabineTRACK.Evvero.Core
Imports RenleTro.Logger
Imports System.ServiceModel
Imports System.ServiceModel.Description

Partial Public Class CabineTRACKCoreService
    Implements ICoreService

    ''' <summary>
    ''' Runs usp_GetMiscLabelData on an already open connection and fills data from the result rows.
    ''' With zero rows the method can still return True while data is the blank record created
    ''' below. With several rows, each row overwrites data, so the last row read wins.
    ''' </summary>
    Private Function LoadMiscLabelDataItem(ByVal connection As SqlConnection, ByVal workOrder As String, ByVal productionNumber As Integer, ByVal mnum As Integer, ByRef data As MiscLabelDataRecord) As Boolean
        Dim success As Boolean = False

        ' Assigned first so that data is never Nothing, even when the query fails and False is
        ' returned.
        data = New MiscLabelDataRecord

        Try
            Using command As SqlCommand = connection.CreateCommand

                ' The schema prefix comes from App.Configuration.SqlClientLib and is joined to the
                ' procedure name with a dot.
                command.CommandText = App.Configuration.SqlClientLib & ".usp_GetMiscLabelData"
                command.CommandType = CommandType.StoredProcedure

                Try
                    command.Parameters.AddWithValue(QueryStrings.WORK_ORDER_PARAM, workOrder)

                    command.Parameters.AddWithValue(QueryStrings.PRODUCTION_NUMBER_PARAM, productionNumber)

                    command.Parameters.AddWithValue(QueryStrings.MNUM_PARAM, mnum)

                    ' The output parameter has to be declared before execution, or the procedure
                    ' call would lack it.
                    command.Parameters.Add(QueryStrings.STATION_MASTER_ID_PARAM, SqlDbType.Int)
                    command.Parameters(QueryStrings.STATION_MASTER_ID_PARAM).Direction = ParameterDirection.Output

                    Using reader As SqlDataReader = command.ExecuteReader
                        While reader.Read

                            Dim record As MiscLabelDataRecord = New MiscLabelDataRecord
                            record.RecId = GetInt(reader(QueryStrings.REC_ID_FIELD))
                            record.ProductionNumber = GetInt(reader(QueryStrings.PROD_NUM_FIELD))
                            record.PackageNumber = GetInt(reader(QueryStrings.PACKAGE_NUM_FIELD))
                            record.ItemName = GetString(reader(QueryStrings.ITEM_NAME_FIELD), , False)
                            record.Qty = GetInt(reader(QueryStrings.QTY_FIELD))
                            record.UOM = GetString(reader(QueryStrings.UOM_FIELD), , False)
                            record.CurrItemName = GetString(reader(QueryStrings.CURR_ITEM_NAME_FIELD), , False)
                            record.WoodType = GetString(reader(QueryStrings.WOOD_TYPE_FIELD), , False)
                            record.Finish = GetString(reader(QueryStrings.FINISH_FIELD), , False)
                            record.Sheen = GetString(reader(QueryStrings.SHEEN_FIELD), , False)
                            record.Spatter = GetString(reader(QueryStrings.SPATTER_FIELD), , False)
                            record.Distressing = GetString(reader(QueryStrings.DISTRESSING_FIELD), , False)
                            record.ScheduleNumber = GetString(reader(QueryStrings.SCHEDULE_NUM_FIELD), , False)
                            ' Date.MinValue is passed to GetDateTime as the fallback value for the
                            ' delivery date column.
                            record.CompletedByDate = GetDateTime(reader(QueryStrings.DELIVERY_DATE_FIELD), Date.MinValue)
                            record.WorkOrder = GetString(reader(QueryStrings.WO_NUM_FIELD), , False)
                            record.ItemType = GetString(reader(QueryStrings.ITEM_TYPE_FIELD), , False)
                            record.MNum = GetInt(reader(QueryStrings.MNUM_FIELD))
                            ' Replaces data on every iteration. For example, with three rows
                            ' returned, data ends up holding the third row.
                            data = record

                        End While
                    End Using

                    ' ADO.NET fills output parameters only after the reader is closed, so this
                    ' read must stay outside the Using block. If the value is DBNull, CInt throws,
                    ' the exception is logged below, and success stays False even though data was
                    ' already filled.
                    Dim stationMasterId As Integer = CInt(command.Parameters(QueryStrings.STATION_MASTER_ID_PARAM).Value)
                    success = True
                Catch ex As Exception
                    ' This inner handler covers parameter setup, execution and reading. The outer
                    ' handler covers only failures in creating the command.
                    LogError(LogLevel.Error, QueryStrings.GET_MISC_LABEL_DATA_QUERY_FAIL_RESPONSE, ex.Message)
                End Try
            End Using
        Catch ex As Exception
            LogError(LogLevel.Error, QueryStrings.GET_MISC_LABEL_DATA_FAIL_RESPONSE, ex.Message)
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Runs usp_GetMiscLabelCount for an item code and a barcode, and stores the scalar result in
    ''' response. The caller must pass a non-Nothing response. Otherwise the assignment throws, the
    ''' error is logged, and False is returned.
    ''' </summary>
    Private Function LoadMiscLabelCount(ByVal connection As SqlConnection, ByVal itemCode As String, ByVal miscLabelBarcode As String, ByRef response As MiscLabelCountResponse) As Boolean

        Dim success As Boolean = False

        Dim labelCount As Object = Nothing

        Dim miscLabelCountRecord As MiscLabelCountRecord = New MiscLabelCountRecord

        Try
            Using command As SqlCommand = connection.CreateCommand
                command.CommandText = QueryStrings.SQL_CLIENT_LIB & ".usp_GetMiscLabelCount"
                command.CommandType = CommandType.StoredProcedure

                command.Parameters.AddWithValue(QueryStrings.ITEM_CODE_PARAM, itemCode)

                command.Parameters.AddWithValue(QueryStrings.MISC_LABEL_BARCODE_PARAM, miscLabelBarcode)

                ' ExecuteScalar returns the first column of the first row, or Nothing when there
                ' are no rows.
                labelCount = command.ExecuteScalar

                ' When RecordExists rejects the scalar, response is left untouched and the method
                ' returns False without logging.
                If RecordExists(labelCount) Then

                    ' A scalar of 4 becomes LabelCount = 4. A value that cannot be converted to
                    ' Integer throws, and the exception is logged.
                    miscLabelCountRecord.LabelCount = CInt(labelCount)

                    response.MiscLabelCount = miscLabelCountRecord

                    success = True
                End If
            End Using
        Catch ex As Exception
            success = False

            LogError(LogLevel.Error, QueryStrings.GET_MISC_LABEL_COUNT_FAIL_RESPONSE, ex.Message)
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Opens a dedicated connection and passes it to RefreshStationAuth, returning that method's
    ''' result. If TryOpenConnection fails, its error message is discarded and False is returned.
    ''' </summary>
    Friend Shared Function RefreshStationAuthorization(ByVal station As StationMaster) As Boolean
        Dim success As Boolean = False

        Try
            Using connection As SqlConnection = New SqlConnection(Global.Core.DatabasePaths.BuildCabineTrackConnection())
                Dim errorMessage As String = ""
                If TryOpenConnection(connection, errorMessage) Then
                    success = RefreshStationAuth(connection, station)
                End If
            End Using
        Catch ex As Exception
            success = False
            LogError(LogLevel.Error, QueryStrings.REFRESH_STATION_FAIL_RESPONSE, ex)
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Runs the fixed SQL text EXECUTE_COMMAND_WITH_RESULT_SQL with ExecuteNonQuery. True means
    ''' only that no exception occurred; the affected row count is ignored.
    ''' </summary>
    Friend Shared Function ExecuteCommandWithResult() As Boolean
        Dim success As Boolean = False

        Try
            Using connection As SqlConnection = New SqlConnection(Global.Core.DatabasePaths.BuildCabineTrackConnection())
                Dim errorMessage As String = ""
                If TryOpenConnection(connection, errorMessage) Then
                    Using command As SqlCommand = New SqlCommand(QueryStrings.EXECUTE_COMMAND_WITH_RESULT_SQL, connection)
                        command.ExecuteNonQuery()
                        success = True
                    End Using
                End If
            End Using
        Catch ex As Exception
            LogError(LogLevel.Error, QueryStrings.EXECUTE_COMMAND_WITH_RESULT_FAIL_RESPONSE, ex)
            success = False
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Same flow as ExecuteCommandWithResult, but it runs EXECUTE_COMMAND_WITHOUT_RESULT_SQL and
    ''' logs its own failure message.
    ''' </summary>
    Friend Shared Function ExecuteCommandWithoutResult() As Boolean
        Dim success As Boolean = False

        Try
            Using connection As SqlConnection = New SqlConnection(Global.Core.DatabasePaths.BuildCabineTrackConnection())
                Dim errorMessage As String = ""
                If TryOpenConnection(connection, errorMessage) Then
                    Using command As SqlCommand = New SqlCommand(QueryStrings.EXECUTE_COMMAND_WITHOUT_RESULT_SQL, connection)
                        command.ExecuteNonQuery()
                        success = True
                    End Using
                End If
            End Using
        Catch ex As Exception
            LogError(LogLevel.Error, QueryStrings.EXECUTE_COMMAND_WITHOUT_RESULT_FAIL_RESPONSE, ex)
            success = False
        End Try

        Return success
    End Function
End Class
