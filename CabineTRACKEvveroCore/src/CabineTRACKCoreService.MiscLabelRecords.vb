' Reads label rows from SQL Server into MiscLabelRecord objects, either every row whose layout has
' a given name or the rows a stored procedure matches by work order, package, quantity, item and
' identifier. Both functions use the caller's connection, which must already be open for
' ExecuteReader to run. Both append to a list the caller supplies, so the list must exist
' beforehand and rows add to whatever it already holds. Each column is read through the GetSafe
' helpers, and a True result means the reader was read through to its end.
Imports Westwind.Utilities
Imports System.Data.SqlClient
Imports RenleTro.RFID.EPCglobal
Imports System.ServiceModel
Imports System.ServiceModel.Discovery
Imports System.ServiceProcess
Imports RenleTro.CabineTRACK.Evvero
Imports RenleTro.CabineTRACK.Evvero.Core
Imports RenleTro.Logger
Imports System.ServiceModel.Description

Partial Public Class CabineTRACKCoreService
    Implements ICoreService

    ''' <summary>
    ''' Returns True only after every row has been appended. Failures while running or reading the
    ''' command are caught by the inner handler and return False, but any rows already added stay in
    ''' the list.
    ''' </summary>
    Private Function LoadLabelRecords(ByVal cn As SqlConnection, ByVal layoutName As String, ByRef result As List(Of MiscLabelRecord)) As Boolean
        LoadLabelRecords = False
        Try
            Dim singleResult As MiscLabelRecord = Nothing

            ' Using disposes the command, and the reader inside it, on both the success path and
            ' the failure path.
            Using selectCmd = cn.CreateCommand
                selectCmd.CommandText = "Select Fields.RecId, Fields.WorkOrder, Fields.PackageNumber, Fields.Quantity, " +
                                        "Fields.ItemNumber, Fields.Identifier, Fields.PartsItemType, Fields.PartsID," +
                                        "Fields.RFIDEPC, Fields.CreateTime " +
                                        "FROM Fields " +
                                        "INNER JOIN Layouts ON Fields.LayoutId = Layouts.RecId " +
                                        "WHERE Layouts.Name =@layoutName"
                selectCmd.CommandType = CommandType.Text
                Try
                    ' The layout name goes in as a parameter, so its text is never joined into the
                    ' SQL string.
                    selectCmd.Parameters.AddWithValue("@layoutName", layoutName)
                    Using reader = selectCmd.ExecuteReader()
                        While reader.Read()
                            singleResult = New MiscLabelRecord()
                            With singleResult
                                .RecId = GetSafeIntegerValue(reader.Item("RecId"))
                                .WorkOrder = GetSafeStringValue(reader.Item("WorkOrder"))
                                .PackageNumber = GetSafeIntegerValue(reader.Item("PackageNumber"))
                                .Quantity = GetSafeIntegerValue(reader.Item("Quantity"))
                                .ItemNumber = GetSafeIntegerValue(reader.Item("ItemNumber"))
                                .Identifier = GetSafeIntegerValue(reader.Item("Identifier"))
                                ' CShort throws an OverflowException when the stored value falls
                                ' outside -32768..32767, for example 40000. The inner handler
                                ' catches it, leaving a False result and a partly filled list.
                                .PartsItemType = CShort(GetSafeIntegerValue(reader.Item("PartsItemType")))
                                .PartsID = CShort(GetSafeIntegerValue(reader.Item("PartsID")))
                                .RFIDEPC = GetSafeStringValue(reader.Item("RFIDEPC"))
                                .CreateTime = GetSafeDateTimeValue(reader.Item("CreateTime"))
                            End With
                            result.Add(singleResult)

                        End While
                        ' This is set only after the While loop finishes, so an exception on any
                        ' row keeps the result False.
                        LoadLabelRecords = True

                    End Using
                Catch ex As Exception
                    ' The log entry includes the full SQL text to show which query failed.
                    LogError(LogLevel.Error, selectCmd.CommandText + " {0}", ex)
                End Try
            End Using
        Catch ex As Exception
            LoadLabelRecords = False
            ' Because result is ByRef, this replaces the caller's list reference with Nothing.
            result = Nothing
            LogError(LogLevel.Error, "GetOpenWorkOrderForAlarmModule: {0}", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Works like LoadLabelRecords but calls a stored procedure that takes five filter values
    ''' instead of a layout name. It fills the same columns into the same caller-supplied list.
    ''' </summary>
    Private Function LoadFilteredLabelRecords(ByVal cn As SqlConnection, ByVal workOrder As String,
                                              ByVal packageNumber As Integer, ByVal quantity As Integer,
                                              ByVal itemNumber As Short, ByVal identifier As Integer, ByRef result As List(Of MiscLabelRecord)) As Boolean

        LoadFilteredLabelRecords = False
        Dim singleResult As MiscLabelRecord = Nothing
        Try
            Using selectCmd = cn.CreateCommand

                selectCmd.CommandText = "spSelectLabelByLayoutWosPkgQtyItemIdentifier"
                ' With StoredProcedure, CommandText is treated as a procedure name, and the
                ' parameters below are matched to the procedure's parameters by name.
                selectCmd.CommandType = CommandType.StoredProcedure
                Try
                    selectCmd.Parameters.AddWithValue("@workOrder", workOrder)
                    selectCmd.Parameters.AddWithValue("@packageNumber", packageNumber)
                    selectCmd.Parameters.AddWithValue("@quantity", quantity)
                    ' AddWithValue infers the SQL type from the .NET type, so this Short goes in
                    ' as a smallint parameter.
                    selectCmd.Parameters.AddWithValue("@itemNumber", itemNumber)
                    selectCmd.Parameters.AddWithValue("@identifier", identifier)

                    Using reader = selectCmd.ExecuteReader()
                        While reader.Read()
                            singleResult = New MiscLabelRecord()
                            With singleResult
                                .RecId = GetSafeIntegerValue(reader.Item("RecId"))
                                .WorkOrder = GetSafeStringValue(reader.Item("WorkOrder"))
                                .PackageNumber = GetSafeIntegerValue(reader.Item("PackageNumber"))
                                .Quantity = GetSafeIntegerValue(reader.Item("Quantity"))
                                .ItemNumber = GetSafeIntegerValue(reader.Item("ItemNumber"))
                                .Identifier = GetSafeIntegerValue(reader.Item("Identifier"))
                                .PartsItemType = CShort(GetSafeIntegerValue(reader.Item("PartsItemType")))
                                .PartsID = CShort(GetSafeIntegerValue(reader.Item("PartsID")))
                                .RFIDEPC = GetSafeStringValue(reader.Item("RFIDEPC"))
                                .CreateTime = GetSafeDateTimeValue(reader.Item("CreateTime"))
                            End With
                            result.Add(singleResult)

                        End While
                        ' As in LoadLabelRecords, this is reached only once every row returned by
                        ' the procedure has been added.
                        LoadFilteredLabelRecords = True

                    End Using
                Catch ex As Exception
                    LogError(LogLevel.Error, "GetInventoryItemByDNAID " + selectCmd.CommandText + " {0}", ex)
                End Try
            End Using
        Catch ex As Exception
            LoadFilteredLabelRecords = False
            ' This handler clears only the local record variable. The caller's list keeps any rows
            ' added so far, unlike LoadLabelRecords, which sets the list to Nothing.
            singleResult = Nothing
            LogError(LogLevel.Error, "GetOpenWorkOrderForAlarmModule: {0}", ex.Message)
        End Try
    End Function

End Class
