' Searches for one trailer load by trailer number and ship date through a stored procedure, and
' fills the caller's objects from the rows it returns. The first row supplies the header, a
' TrailerMaster, and every row, the first included, becomes a TrailerDetailRecord added to
' load.TrailerItems. The Boolean result and errorMessage report success, and both failure paths
' log the error.
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports RenleTro.CabineTRACK.Evvero
Imports RenleTro.CabineTRACK.Evvero.Core
Imports RenleTro.Logger

Partial Public Class CabineTRACKCoreService
    Implements ICoreService

    ''' <summary>
    ''' The connection must already be open, because ExecuteReader fails on a closed one and that
    ''' failure ends in the inner Catch. Trailer and ShipDate are read from load, and the results
    ''' are written back through loadBase, load.RecordId and load.TrailerItems.
    ''' </summary>
    Private Function TryLoadTrailer(ByVal c As SqlConnection, ByRef loadBase As TrailerMaster, ByRef load As TrailerLoad, ByRef errorMessage As String) As Boolean
        TryLoadTrailer = False

        ' This runs outside both Try blocks, so an exception here reaches the caller. It replaces
        ' any existing item list, which drops the items from an earlier call before new rows are
        ' appended.
        load.TrailerItems = New List(Of TrailerDetailRecord)

        ' When no rows match, loadBase stays Nothing and the list stays empty, yet the function
        ' still returns True, so callers must check loadBase.
        loadBase = Nothing
        errorMessage = Nothing
        Try

            Using com As SqlCommand = c.CreateCommand()
                com.CommandText = "[Mobile.Start_LoadData_Order_GetBySearch]"
                com.CommandType = CommandType.StoredProcedure
                Try
                    ' AddWithValue infers each SQL parameter type from the .NET value held in
                    ' load.
                    com.Parameters.AddWithValue("@TrailerNumber", load.Trailer)
                    com.Parameters.AddWithValue("@ShipDate", load.ShipDate)
                    Using r As SqlDataReader = com.ExecuteReader()
                        Do While (r.Read())
                            ' The header and load.RecordId come from the first row only. Header
                            ' columns on later rows are ignored.
                            If loadBase Is Nothing Then
                                loadBase = New TrailerMaster()
                                With loadBase
                                    ' Direct GetInt32 calls throw on a DBNull value, and the inner
                                    ' Catch handles that, so these id columns must never be null.
                                    .RecordId = r.GetInt32(r.GetOrdinal("Load_Header_Id"))
                                    .Trailer = GetStringFromReader(r, "TrailerNumber")
                                    .ShipDate = GetDateFromReader(r, "ShipDate")
                                    .Status = GetStringFromReader(r, "LoadStatus")
                                    .CreateDate = GetDateFromReader(r, "Load_Header_CreatedDate")
                                    .Opened = GetBooleanFromReader(r, "Opened")
                                    .OpenBy = GetStringFromReader(r, "OpenBy")
                                    .OpenByBase = GetStringFromReader(r, "OpenByBase")
                                    .Closed = GetBooleanFromReader(r, "Closed")
                                    .ClosedBy = GetStringFromReader(r, "ClosedBy")
                                    .ClosedDate = GetDateFromReader(r, "ClosedDate")
                                    .LastRefresh = GetDateFromReader(r, "LastRefresh")
                                End With

                                load.RecordId = loadBase.RecordId

                            End If
                            Dim d As New TrailerDetailRecord
                            With d
                                .RecordId = r.GetInt32(r.GetOrdinal("Load_Header_Id"))
                                .Load_Id = r.GetInt32(r.GetOrdinal("LoadHeader_Id"))
                                .Trailer_Id = r.GetInt32(r.GetOrdinal("TrailerId"))
                                .Identifier = GetInt32FromReader(r, "Serial")
                                .OrderNumber = GetStringFromReader(r, "OrderID")

                                .PlantItemName = GetStringFromReader(r, "PlantItem")
                                .ProductionNumber = GetInt32FromReader(r, "ProductionNumber")
                                .ItemNumber = GetInt32FromReader(r, "ItemNumber")
                                .Quantity = GetInt32FromReader(r, "Quantity")
                                .UnitOfMeasure = GetStringFromReader(r, "UOM")
                                .ScheduleNumber = GetStringFromReader(r, "Schedule")

                                .RFIDEPC = GetStringFromReader(r, "RFIDEPC")
                                .RFIDUID = GetInt64FromReader(r, "RFIDUID")
                                .RFIDTID = GetStringFromReader(r, "RFIDTID")

                                .Loaded = GetBooleanFromReader(r, "Loaded")
                                .Unloaded = GetBooleanFromReader(r, "Unloaded")
                                .Exception = GetBooleanFromReader(r, "Exception")

                                .ManualOverride = GetBooleanFromReader(r, "ManualOverride")
                                .BackOrdered = GetBooleanFromReader(r, "BackOrdered")
                                .BackOrderReason = GetStringFromReader(r, "BackOrderReason")

                                .UserId = GetStringFromReader(r, "UserId")
                                .UserId2 = GetStringFromReader(r, "UserId2")

                            End With
                            ' If a later row throws, the items already added stay in the list
                            ' while the function returns False.
                            load.TrailerItems.Add(d)
                        Loop
                    End Using
                    ' This is reached only after every row has been read without error.
                    TryLoadTrailer = True
                Catch ex As Exception
                    errorMessage = ex.Message
                    TryLoadTrailer = False
                    ' Logs the full exception together with the procedure name.
                    Log(LogLevel.Error, com.CommandText & " failed with message {0}", ex)
                End Try
            End Using
        Catch ex As Exception
            ' Handles failures outside the command's inner Try, such as CreateCommand or setting
            ' its properties, and logs only the exception message.
            errorMessage = ex.Message
            TryLoadTrailer = False
            Log(LogLevel.Error, "An Error Occurred searching for load with message {0}", ex.Message)
        End Try

    End Function

End Class
