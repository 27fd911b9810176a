' Label records are written to the database and lists of string values are read back, using SQL
' commands whose text, command type, parameter names and options all come from StringTable and
' ConstantLookup. Both methods use nested Try blocks: the inner one covers building and running
' the command, and the outer one covers creating, configuring and disposing it. Each block logs
' failures with its own message, and neither block rethrows.
Imports RenleTro.CabineTRACK.Evvero.Core
Imports RenleTro
Imports RenleTro.Extensions
Imports System.ServiceProcess
Imports System.ServiceModel
Imports System.ServiceModel.Discovery

Imports System.Configuration
Imports System.Text
Imports System.Windows.Forms
Imports Core
Imports Containing = RenleTro.Extensions.StringExtensions

Partial Public Class CabineTRACKCoreService

#Region "Label"

    ''' <summary>
    ''' Writes one label record through a stored procedure; failures are logged, never rethrown. The
    ''' return value is the looked-up initial value, or False once a failure is caught.
    ''' </summary>
    Private Function InsertMiscLabelRecord(command As SqlClient.SqlCommand, labelSource As String,
                                           record As MiscLabelRecord) As Boolean

        Dim result As Boolean = ConstantLookup.GetValue(1756) <> 0

        Try
            ' The Using block disposes the command that the caller passed in, so the caller must
            ' not reuse it after this call.
            Using command
                With command
                    .CommandText = StringTable.GetString(12855)
                    .CommandType = CType(ConstantLookup.GetValue(1760), CommandType)

                    Try
                        ' Work order, RFID EPC and user id go through CreateParameter with
                        ' looked-up extra arguments. The other fields use the SqlParameter(name,
                        ' value) constructor, which infers the SQL type from each value's runtime
                        ' type.
                        .Parameters.Add(CreateParameter(StringTable.GetString(7909), record.WorkOrder, ConstantLookup.GetValue(1764), ConstantLookup.GetValue(1768) <> 0))
                        .Parameters.Add(New SqlClient.SqlParameter(StringTable.GetString(13403), record.PackageNumber))

                        .Parameters.Add(New SqlClient.SqlParameter(StringTable.GetString(7947), record.Quantity))
                        .Parameters.Add(New SqlClient.SqlParameter(StringTable.GetString(8907), record.ItemNumber))
                        .Parameters.Add(New SqlClient.SqlParameter(StringTable.GetString(8930), record.Identifier))

                        .Parameters.Add(New SqlClient.SqlParameter(StringTable.GetString(7852), record.PartsItemType))
                        .Parameters.Add(New SqlClient.SqlParameter(StringTable.GetString(7966), record.PartsID))
                        .Parameters.Add(CreateParameter(StringTable.GetString(6198), record.RFIDEPC, ConstantLookup.GetValue(1772), ConstantLookup.GetValue(1776) <> 0))
                        .Parameters.Add(CreateParameter(StringTable.GetString(6723), CurrentUserId(), ConstantLookup.GetValue(1780) <> 0))
                        ' The affected-row count is discarded, so success depends only on no
                        ' exception being raised.
                        .ExecuteNonQuery()

                    Catch ex As Exception
                        result = False
                        LogEvent(Of CabineTRACKCoreService)(CType(ConstantLookup.GetValue(1784), Logger.LogLevel), StringTable.GetString(13432), ex.Message)
                    End Try

                End With
            End Using

        Catch ex As Exception
            result = False
            LogEvent(Of CabineTRACKCoreService)(CType(ConstantLookup.GetValue(1796), Logger.LogLevel), StringTable.GetString(13586), ex.Message)
        End Try

        Return result

    End Function

    Private Function FetchValues(connection As SqlClient.SqlConnection, ByRef values As List(Of String)) As Boolean
        Dim result As Boolean = ConstantLookup.GetValue(1808) <> 0
        ' The list is replaced before any database work, so the caller always gets a non-null
        ' list. If reading fails partway, the list may hold only some of the rows.
        values = New List(Of String)()

        Try

            Using command As SqlClient.SqlCommand = connection.CreateCommand()

                With command
                    ' The configured schema prefix is placed before the command name.
                    .CommandText = App.Configuration.SchemaPrefix & StringTable.GetString(13726)
                    .CommandType = CType(ConstantLookup.GetValue(1812), CommandType)
                    .CommandTimeout = ConstantLookup.GetValue(1816)

                    Try
                        .Parameters.Add(StringTable.GetString(10493), CType(ConstantLookup.GetValue(1820), SqlDbType))
                        .Parameters(StringTable.GetString(10493)).Direction = CType(ConstantLookup.GetValue(1824), ParameterDirection)

                        Using rd As SqlClient.SqlDataReader = .ExecuteReader()
                            Do While rd.Read
                                ' Each row contributes one string from the named column, with
                                ' Nothing as the fallback passed to ToStringOrDefault.
                                values.Add(ToStringOrDefault(rd(StringTable.GetString(13767)), Nothing, ConstantLookup.GetValue(1828) <> 0))
                            Loop
                        End Using

                        ' The parameter is read only after the reader has been disposed, because
                        ' SqlClient fills output and return values only once the reader is closed.
                        Dim iCount As Integer = CInt(.Parameters(StringTable.GetString(10493)).Value)

                        ' result is set only after every row and the parameter have been read. If
                        ' the inner block catches an error, result keeps its initial looked-up
                        ' value.
                        result = ConstantLookup.GetValue(1832) <> 0

                    Catch ex As Exception
                        LogEvent(Of CabineTRACKCoreService)(CType(ConstantLookup.GetValue(1836), Logger.LogLevel), .CommandText & StringTable.GetString(10199), ex)
                    End Try

                End With
            End Using

        Catch ex As Exception
            result = ConstantLookup.GetValue(1848) <> 0
            LogEvent(Of CabineTRACKCoreService)(CType(ConstantLookup.GetValue(1852), Logger.LogLevel), StringTable.GetString(13782), ex.Message)
        End Try

        Return result

    End Function

#End Region

End Class
