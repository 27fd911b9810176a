' Runs station authorization checks and loads label data for an item code against SQL Server,
' through a connection the caller opens and passes in. Each function reports success as a Boolean
' and never throws: exceptions are logged and turned into False. RefreshStationAuth changes the
' station object it is given, clearing its token and stamping a new time before it queries, so
' callers see those changes whether or not the check passes.
Imports System.Data.SqlClient
Imports Westwind.Utilities
Imports RenleTro.CabineTRACK.Evvero.Core
Imports System.ServiceModel
Imports RenleTro
Imports RenleTro.CabineTRACK.Evvero
Imports RenleTro.RFID.EPCglobal

Partial Public Class CabineTRACKCoreService
    Implements ICoreService

    ' ----- Shared -----

    Private Shared Function RefreshStationAuth(ByVal sqlcnx As SqlConnection, ByRef st_obj As StationMaster) As Boolean
        ' The result stays False unless the query's single value equals 1.
        Dim ret As Boolean = False
        ' The token is copied first because the next line clears it on the shared object; the
        ' query still needs the old value.
        Dim authToken As String = st_obj.AuthToken
        st_obj.AuthToken = Nothing
        ' This same timestamp is both saved on the station and used as the query bound, so only
        ' rows stamped earlier than now can match.
        st_obj.AuthTimestamp = Date.UtcNow
        Try
            Using sqlCmd As SqlCommand = sqlcnx.CreateCommand()
                sqlCmd.CommandText = "SELECT StationMaster.StationId FROM StationMaster WHERE StationMaster.AuthToken = @AuthToken AND StationMaster.AuthTimestamp < @AuthTimestamp AND StationMaster.Name = @StationName"
                sqlCmd.Parameters.AddWithValue("@AuthTimestamp", st_obj.AuthTimestamp)
                ' A Nothing token is sent as an empty string, so the parameter always has a value.
                sqlCmd.Parameters.AddWithValue("@AuthToken", If(authToken, ""))
                sqlCmd.Parameters.AddWithValue("@StationName", st_obj.Name)
                ' ExecuteScalar reads only the first column of the first row, which is the
                ' StationId.
                ret = (sqlCmd.ExecuteScalar() = 1)
            End Using
        Catch ex As Exception
            ' The station keeps its cleared token and new timestamp even on this path, because
            ' those changes happen before the Try.
            ret = False
            ' This needs to return instead of throw to prevent the error toast showing client side.
            Logger.LogMessage(Logger.LogLevel.Exception, "Failed to refresh the authorization of station {0}: {1}", st_obj.StationId, ex.Message)
        End Try
        Return ret
    End Function

    Private Function ValidateStationAuth(ByVal sqlCnx As SqlConnection, ByVal st_obj As StationMaster) As Boolean
        Dim ret As Boolean = False
        Try
            Using sqlCmd As SqlCommand = sqlCnx.CreateCommand()
                sqlCmd.CommandText = "UpdateLineServer_by_AuthID_AuthToken"
                sqlCmd.CommandType = CommandType.StoredProcedure
                sqlCmd.Parameters.AddWithValue("@AuthId", st_obj.AuthId)
                sqlCmd.Parameters.AddWithValue("@AuthToken", st_obj.AuthToken)
                sqlCmd.Parameters.AddWithValue("@AuthTimestamp", st_obj.AuthTimestamp)
                sqlCmd.Parameters.AddWithValue("@StationName", st_obj.Name)
                ' Success depends entirely on the stored procedure returning 1 as its first value.
                ' Any other value, or an exception, yields False.
                ret = (sqlCmd.ExecuteScalar() = 1)
            End Using
        Catch ex As Exception
            ret = False
            ' This needs to return instead of throw to prevent the error toast showing client side.
            Logger.LogMessage(Logger.LogLevel.Exception, "Failed to validate the station authorization: {0}", ex.Message)
        End Try
        Return ret
    End Function

    Private Function LoadMiscLabelData(ByVal sqlcnx As SqlConnection, ByVal itemcode As String, ByRef lcr As List(Of MiscLabelDataRecord)) As Boolean
        Dim ret As Boolean = False
        ' The list is replaced before any database work, so the caller always gets a list. It is
        ' empty on early failure and may hold some rows if reading fails partway.
        lcr = New List(Of MiscLabelDataRecord)
        Try
            Using sqlCmd As SqlCommand = sqlcnx.CreateCommand()
                ' The procedure name takes its prefix from configuration.
                sqlCmd.CommandText = App.Configuration.ProcedurePrefix & "GetMiscLabelData_by_ItemCode"
                sqlCmd.CommandType = CommandType.StoredProcedure
                Try
                    sqlCmd.Parameters.AddWithValue("@ItemCode", itemcode)
                    sqlCmd.Parameters.Add("@ReturnValue", SqlDbType.Int)
                    ' A return-value parameter is filled only after the reader is closed, which is
                    ' why it is read after the Using block.
                    sqlCmd.Parameters("@ReturnValue").Direction = ParameterDirection.ReturnValue
                    Using reader As SqlDataReader = sqlCmd.ExecuteReader()
                        While reader.Read()
                            Dim vt_lcr As New MiscLabelDataRecord
                            With vt_lcr
                                ' Null or missing values fall back to defaults: 0 for numbers, an
                                ' empty string for text and Date.MinValue for CompletedByDate.
                                .RecId = NzInt(reader("RecId"), 0)
                                .ProductionNumber = NzInt(reader("ProductionNumber"), 0)
                                .PackageNumber = NzInt(reader("PackageNumber"), 0)
                                .ItemName = NzString(reader("ItemName"), "", True)
                                .Qty = NzInt(reader("Qty"), 0)
                                .UOM = NzString(reader("UOM"), "", True)
                                .CurrItemName = NzString(reader("CurrItemName"), "", True)
                                .WoodType = NzString(reader("WoodType"), "", True)
                                .Finish = NzString(reader("Finish"), "", True)
                                .Sheen = NzString(reader("Sheen"), "", True)
                                .Spatter = NzString(reader("Spatter"), "", True)
                                .Distressing = NzString(reader("Distressing"), "", True)
                                .ScheduleNumber = NzString(reader("ScheduleNumber"), "", True)
                                .CompletedByDate = NzDate(reader("CompletedByDate"), Date.MinValue)
                                .WorkOrder = NzString(reader("WorkOrder"), "", True)
                                .ItemType = NzString(reader("ItemType"), "", True)
                                .MNum = NzInt(reader("MNum"), 0)
                            End With
                            lcr.Add(vt_lcr)
                        End While
                    End Using
                    Trace.WriteLine(sqlCmd.Parameters("@ReturnValue").Value)
                    ' Success is set only after every row has been read and the return value
                    ' written to the trace.
                    ret = True
                Catch ex As Exception
                    ' This inner handler covers parameter setup and reading, and the outer one
                    ' covers command creation. Either way the function returns False.
                    Logger.LogMessage(Logger.LogLevel.Exception, "Failed to read the misc label data: {0}", ex.Message)
                End Try
            End Using
        Catch ex As Exception
            ' This needs to return instead of throw to prevent the error toast showing client side.
            Logger.LogMessage(Logger.LogLevel.Exception, "Failed to load the misc label data: {0}", ex.Message)
        End Try
        Return ret
    End Function

End Class
