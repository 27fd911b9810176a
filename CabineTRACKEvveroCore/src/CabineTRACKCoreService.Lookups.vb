' Loads lookup data from SQL Server over a connection that the caller supplies and has already
' opened: one build-label row through a stored procedure, and the whole employee and
' part-description tables through plain SELECTs. Each loader fills a ByRef result and returns a
' success flag instead of throwing. Any exception is logged with a stack trace. Columns are read
' through USUSN_Item, EMWD and PARNTVND members rather than literal names.
Imports RenleTro.CabineTRACK.Evvero
Imports RenleTro.Logger.LogLevel
Imports RenleTro.CabineTRACK.Evvero.Core

Partial Public Class CabineTRACKCoreService

    Implements ICoreService

    ''' <summary>
    ''' Runs the stored procedure named in configuration and maps only the first row. If no row
    ''' comes back, result stays Nothing. The function still returns True whenever the command runs
    ''' without an exception, even with zero rows, so callers must check result as well as the flag.
    ''' </summary>
    Private Function LoadChildLabel(ByVal conn As SqlClient.SqlConnection, ByVal USUSN_ItemNo As String, ByVal OrderQuantity As Integer, ByRef result As ChildLabelRecord) As Boolean

        Dim f As Boolean = False

        result = Nothing

        Try

            Using cmd As SqlClient.SqlCommand = conn.CreateCommand
                cmd.CommandText = CfgFileRecord.GetItem.GP_USP_IVMDGetBuildLabelData
                cmd.CommandType = CommandType.StoredProcedure

                ' The inner handler catches query and mapping errors and logs the whole exception.
                ' The outer one catches failures in creating the command and logs only the
                ' message.
                Try

                    cmd.Parameters.AddWithValue("@USUSN_ItemNo", USUSN_ItemNo)
                    cmd.Parameters.AddWithValue("@OrderQuantity", OrderQuantity)

                    cmd.Parameters.Add("@ReturnValue", SqlDbType.Int)
                    cmd.Parameters.Item("@ReturnValue").Direction = ParameterDirection.ReturnValue

                    Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader

                        If dr.Read Then

                            result = New ChildLabelRecord
                            With result

                                .OrderNumber = DbStr(dr.Item(USUSN_Item.USUSN_CustomerPONumber))

                                .ItemNumber = DbInt(dr.Item(USUSN_Item.USUSN_ItemNo))
                                .Identifier = DbInt(dr.Item(USUSN_Item.USUSN_UserDefined1))

                                .PlantItemName = DbStr(dr.Item(USUSN_Item.ITMD_ShortDesc))

                                ' Debug.Assert runs only in debug builds, so a zero quantity is
                                ' not rejected in release builds.
                                Diagnostics.Debug.Assert(0 <> OrderQuantity)

                                .ProductionNumber = DbInt(dr.Item(USUSN_Item.USUSN_QtyToBuild))
                                .OrderQuantity = DbInt(dr.Item(USUSN_Item.USUSN_QtyOrdered))

                                .UnitOfMeasure = DbStr(dr.Item(USUSN_Item.UNOM_UOfM))

                            End With

                            f = True

                        End If 'have first record only

                    End Using

                    ' The return parameter is read only after the reader is disposed, because
                    ' ADO.NET fills return values only once the reader is closed.
                    Dim returnValue As Integer = CInt(cmd.Parameters.Item("@ReturnValue").Value)
                    f = True

                Catch ex As Exception
                    Logger.Add(RenleTro.Logger.LogLevel.Error, "LoadChildLabel query failed: {0}", ex)
                    Logger.LogStackTrace()
                End Try

            End Using

        Catch ex As Exception
            Logger.Add(RenleTro.Logger.LogLevel.Error, "LoadChildLabel failed: {0}", ex.Message)
            Logger.LogStackTrace()
        End Try

        Return f

    End Function

    Private Function LoadEmployees(ByVal conn As SqlClient.SqlConnection, ByRef result As List(Of Employee)) As Boolean

        Dim f As Boolean = False

        ' The list is created before the Try, so result is never Nothing. After a failure it may
        ' hold the employees read before the error.
        result = New List(Of Employee)

        Try

            Using cmd As SqlClient.SqlCommand = conn.CreateCommand
                cmd.CommandText = "SELECT EMWD_ID, EMWD_First_Name, EMWD_Last_Name, EMWD_Inactive  FROM EMWD"

                Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader

                    While dr.Read

                        Dim emp As New Employee

                        emp.UserId = DbStr(dr.Item(EMWD.EMWD_ID), "")
                        emp.Name = DbStr(dr.Item(EMWD.EMWD_First_Name), "")

                        ' The table stores an inactive flag, so the value is inverted. For
                        ' example, an EMWD_Inactive of True gives Active = False.
                        emp.Active = Not DbBool(dr.Item(EMWD.EMWD_Inactive))
                        result.Add(emp)

                    End While

                    f = True

                End Using

            End Using

        Catch ex As Exception
            f = False
            Logger.Add(RenleTro.Logger.LogLevel.Error, "LoadEmployees failed: {0}", ex.Message)
            Logger.LogStackTrace()
        End Try

        Return f

    End Function

    Private Function LoadPartDescriptions(ByVal conn As SqlClient.SqlConnection, ByRef result As List(Of PartDescriptionRecord)) As Boolean

        Dim f As Boolean = False

        ' As with employees, result is always a list, and it may be partial on failure.
        result = New List(Of PartDescriptionRecord)

        Try

            Using cmd As SqlClient.SqlCommand = conn.CreateCommand
                cmd.CommandText = "SELECT PARNTVND_ID, PARNTVND_ItemText, _Component, Visible FROM PARNTVND"

                Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader

                    While dr.Read

                        Dim part As New PartDescriptionRecord

                        ' CShort throws OverflowException for an ID outside -32768 to 32767. The
                        ' Catch below turns that into a False return.
                        part.ID = CShort(DbInt(dr.Item(PARNTVND.PARNTVND_ID)))
                        part.PartItemName = DbStr(dr.Item(PARNTVND.PARNTVND_ItemText), "")

                        part.Component = DbBool(dr.Item(PARNTVND.PARNTVND_Component))
                        part.Visible = DbBool(dr.Item(PARNTVND.PARNTVND_Visible))

                        result.Add(part)

                    End While

                    f = True

                End Using

            End Using

        Catch ex As Exception
            f = False
            Logger.Add(RenleTro.Logger.LogLevel.Error, "LoadPartDescriptions failed: {0}", ex.Message)
            Logger.LogStackTrace()
        End Try

        Return f

    End Function

End Class
