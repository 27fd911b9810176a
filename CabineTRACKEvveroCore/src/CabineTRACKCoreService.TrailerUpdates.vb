' Writes trailer data to SQL Server through a connection the caller supplies and keeps open;
' neither method opens or closes it. UpdateTrailerMaster sends one trailer's header fields as
' parameters, and SaveTrailerItems builds a single multi-row insert for all detail records of a
' load. Both report success as a Boolean. On an exception they put the full message in the ByRef
' message, log it and return False instead of rethrowing.
Imports RenleTro.CabineTRACK.Evvero
Imports RenleTro.CabineTRACK.Evvero.Core
Imports System.Data.SqlClient
Imports RenleTro.Logger
Imports System.Windows.Forms
Imports RenleTro.RFID
Imports System.Transactions
Imports System.ServiceModel
Imports Microsoft.Win32
Imports System.Net.Mail
Imports System.ServiceModel.Discovery
Imports System.IO.Ports
Imports RenleTro.IO
Imports RenleTro.Security
Imports System.ServiceModel.Description

Partial Public Class CabineTRACKCoreService
    Implements ICoreService

#Region "Methods"
    ''' <summary>
    ''' Counts as success only when the command affects exactly one row, so matching no record or
    ''' several records both return False.
    ''' </summary>
    Private Function UpdateTrailerMaster(ByVal cn As SqlConnection, ByVal item As TrailerMaster, ByRef message As String) As Boolean
        Dim ret As Boolean = False
        message = Nothing
        Try
            Using cmd = cn.CreateCommand()
                ' The command text comes from a resource, and the record identifier is passed as
                ' the ID parameter next to the status, open and close fields.
                cmd.CommandText = My.Resources.SP_CreateTrailer
                cmd.Parameters.Add(CreateParameter("Status", item.Status, 10, True))
                cmd.Parameters.Add(New SqlParameter("Opened", item.Opened))
                cmd.Parameters.Add(CreateParameter("OpenBy", item.OpenBy, 50, True))
                cmd.Parameters.Add(CreateParameter("OpenByBase", item.OpenByBase, 50, True))
                cmd.Parameters.Add(New SqlParameter("Closed", item.Closed))
                cmd.Parameters.Add(CreateParameter("ClosedBy", item.ClosedBy, 50, True))
                cmd.Parameters.Add(CreateParameter("ClosedDate", item.ClosedDate, True))
                cmd.Parameters.Add(CreateParameter("LastRefresh", item.LastRefresh, True))
                cmd.Parameters.AddWithValue("ID", item.RecordId)
                ret = cmd.ExecuteNonQuery() = 1
            End Using
        Catch ex As Exception
            ' Clearing message at the start and filling it here lets callers treat a Nothing
            ' message as no error.
            message = GetFullExceptionMessage(ex)
            ret = False
            Logger.Log(LogLevel.Error, My.Resources.Message_CreateTrailerItemRecordsError, GetFullExceptionMessage(ex))
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Builds one statement with a values block per detail record and returns True only if the
    ''' affected row count equals the number of items.
    ''' </summary>
    Private Function SaveTrailerItems(ByVal cn As SqlConnection, ByVal load_id As Long, ByRef item As TrailerLoad, ByRef message As String) As Boolean
        Dim ret As Boolean = False
        Dim record_count As Integer = 0
        Dim insert_str As String = Nothing
        message = Nothing
        Try
            ' The count is taken before the loop so the final row check compares against the items
            ' that were sent.
            record_count = item.TrailerItems.Count
            insert_str = My.Resources.Message_InsertIntoTrailerDetail
            Using cmd = cn.CreateCommand()
                Dim row As Integer = 0
                For Each td As TrailerDetailRecord In item.TrailerItems
                    ' Overwrites each detail record's RecordId with load_id in the caller's
                    ' collection, and this value is formatted into that row's text.
                    td.RecordId = load_id
                    ' The row index makes parameter names unique within the shared command; for
                    ' example, the third item uses @p2_OrderNumber and @p2_UserId.
                    Dim prefix As String = String.Concat("p", row.ToString(), "_")
                    ' Numbers and dates are formatted straight into the text, while the free-text
                    ' and RFID fields appear only as parameter placeholders.
                    insert_str = String.Concat(insert_str, String.Format(My.Resources.Message_InsertIntoTrailerDetailValue, td.RecordId,
                                                                         td.Load_Id, td.Trailer_Id, td.Identifier,
                                                                         "@" & prefix & "OrderNumber",
                                                                         "@" & prefix & "PlantItemName",
                                                                         td.ProductionNumber, td.ItemNumber, td.Quantity,
                                                                         "@" & prefix & "UnitOfMeasure",
                                                                         "@" & prefix & "ScheduleNumber",
                                                                         "@" & prefix & "RFIDEPC",
                                                                         td.DateIssued.ToSqlDatetime(), "@" & prefix & "RFIDTID",
                                                                         td.Loaded.ToSqlDatetime, td.Unloaded.ToSqlDatetime, td.Exception.ToSqlDatetime, td.ManualOverride.ToSqlDatetime,
                                                                         td.BackOrdered.ToSqlDatetime,
                                                                         "@" & prefix & "BackOrderReason",
                                                                         "@" & prefix & "UserId",
                                                                         "@" & prefix & "UserId2"))
                    ' These parameters must use the same prefixed names as the placeholders
                    ' formatted into this row's text.
                    cmd.Parameters.Add(CreateParameter(prefix & "OrderNumber", td.OrderNumber, 20, True))
                    cmd.Parameters.Add(CreateParameter(prefix & "PlantItemName", td.PlantItemName, 50, True))
                    cmd.Parameters.Add(CreateParameter(prefix & "UnitOfMeasure", td.UnitOfMeasure, 10, True))
                    cmd.Parameters.Add(CreateParameter(prefix & "ScheduleNumber", td.ScheduleNumber, 20, True))
                    cmd.Parameters.Add(CreateParameter(prefix & "RFIDEPC", td.RFIDEPC, 24, True))
                    cmd.Parameters.Add(CreateParameter(prefix & "RFIDTID", td.RFIDTID, 24, True))
                    cmd.Parameters.Add(CreateParameter(prefix & "BackOrderReason", td.BackOrderReason, 255, True))
                    cmd.Parameters.Add(CreateParameter(prefix & "UserId", td.UserId, 50, True))
                    cmd.Parameters.Add(CreateParameter(prefix & "UserId2", td.UserId2, 50, True))
                    row += 1
                Next
                ' Cuts the last character from the combined text before it becomes the command.
                insert_str = insert_str.Substring(0, insert_str.Length - 1)
                cmd.CommandText = insert_str
                ' A single ExecuteNonQuery sends every row, so one failing row raises an exception
                ' and lands in the handler below.
                ret = cmd.ExecuteNonQuery() = record_count
            End Using
        Catch ex As Exception
            ' Returns the same full exception text to the caller that is written to the log.
            message = GetFullExceptionMessage(ex)
            ret = False
            Logger.Log(LogLevel.Error, My.Resources.Message_CreateTrailerLoadItemRecordsError, GetFullExceptionMessage(ex))
        End Try
        Return ret
    End Function
#End Region

End Class
