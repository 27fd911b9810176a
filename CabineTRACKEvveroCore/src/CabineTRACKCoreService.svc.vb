' Reads the detail rows of one trailer load from a stored procedure into the TrailerLoad passed by
' reference. Each row is mapped into a TrailerDetailRecord, and the RFID EPC and UID are built
' from that row's own fields.
Imports RenleTro.Common.ObjectExtensions

Imports RenleTro.CabineTRACK.Mouser
Imports RenleTro.CabineTRACK.Mouser.Core
Imports RenleTro.Common
Imports RenleTro.RFID.EPCglobal

Imports System.Data.SqlClient
Imports System.Collections.ObjectModel
Imports RenleTro.Logger

Imports System.ServiceModel

Partial Public Class CabineTRACKCoreService
	Implements ICoreService

#Region "Load"

	Private Function TryLoadTrailer(connection As SqlConnection,
																		 ByRef trailerLoad As TrailerLoad) As Boolean
		Dim success As Boolean = False
		' The list is replaced before querying, so a failed load leaves an empty list rather than
		' old items.
		trailerLoad.TrailerItems = New ObservableCollection(Of TrailerDetailRecord)()
		Try
			'get the details
			Using cmd = connection.CreateCommand
				cmd.CommandText = String.Concat(App.Configuration.StoredProcedurePrefix, "trailerLoadDetailList")
				cmd.CommandType = CommandType.StoredProcedure
				Try
					cmd.Parameters.AddWithValue("@TrailerId", trailerLoad.Trailer)
					cmd.Parameters.AddWithValue("@ShipDate", trailerLoad.ShipDate)

					' In ADO.NET this output value is filled only after the reader is closed.
					cmd.Parameters.Add("@LoadId", SqlDbType.BigInt)
					cmd.Parameters.Item("@LoadId").Direction = ParameterDirection.Output

					Using rdr As SqlDataReader = cmd.ExecuteReader
						'Fill the datalist
						While rdr.Read
							Dim detailRecord As TrailerDetailRecord = New TrailerDetailRecord()
							With detailRecord

								.Load_Id = Number.DbTranslate(rdr.Item("TrailerLoadId"))
								.Identifier = Number.DbTranslate(rdr.Item("TrailerLoadIdentifier"))
								.Trailer_Id = Number.DbTranslate(rdr.Item("TrailerId"))
								.OrderNumber = Text.DbTranslate(rdr.Item("OrderNumber"))
								.PlantItemName = Text.DbTranslate(rdr.Item("PlantItemName"))
								.ProductionNumber = Number.DbTranslate(rdr.Item("ProductionNumber"))
								.ItemNumber = Number.DbTranslate(rdr.Item("ItemNumber"))
								.Quantity = Number.DbTranslate(rdr.Item("Quantity"))
								.UnitOfMeasure = Text.DbTranslate(rdr.Item("UnitOfMeasure"))
								.ScheduleNumber = Text.DbTranslate(rdr.Item("ScheduleNumber"))
								' This must follow the assignments above, because the EPC reads
								' OrderNumber, ProductionNumber, ItemNumber and Identifier back
								' from the record.
								.RFIDEPC = EpcClientHelper128.FormatForClient(Mouser128.CreateEpc128(
																						Mouser128.FilterValues.Trailer,
																						detailRecord.OrderNumber,
																						detailRecord.ProductionNumber,
																						detailRecord.ItemNumber,
																						detailRecord.Identifier))
								' This reads the already filled record, so it must stay last in
								' the block.
								.RFIDUID = UidHelper.CreateUid(detailRecord)

							End With
							trailerLoad.TrailerItems.Add(detailRecord)
						End While
					End Using
					' This runs after the reader's Using block so the output value is set. If it
					' is DBNull, CInt throws, the catch logs it and success stays False.
					Dim loadId As Integer = CInt(cmd.Parameters.Item("@LoadId").Value)
					success = True
				Catch ex As Exception
					Log(LogLevel.Error, cmd.CommandText & " failed ({0})", ex)
				End Try
			End Using
		Catch ex As Exception
			Log(LogLevel.Error, "Error getting trailer details ({0})", ex.Message)
		End Try
		Return success
	End Function

#End Region


End Class
