' Sends two kinds of records to SQL Server through a SqlCommand that the caller supplies: a
' detail's record id and RFIDUID, and an observation with its optional reading or measurement
' fields. Both methods clear and refill the command's parameters before each run, so one command
' can be reused for successive writes. Neither rethrows: each logs the exception and reports it
' through its return value and the ByRef error message. SQL text, parameter names and numeric
' settings all come from StringTable and ConstantLookup.
#Region "Imports"

Imports System.Data.SqlClient

Imports RenleTro.CabineTRACK.Evvero.Core
Imports RenleTro.CabineTRACK.Evvero
Imports RenleTro.Logger
Imports Core

#End Region

Partial Public Class CabineTRACKCoreService
	Implements ICoreService

#Region "Private Methods"

	''' <summary>
	''' Runs one non-query with the detail's RecordId and RFIDUID and turns the affected-row count
	''' into the result. The command's connection must already be open, and any transaction stays
	''' with the caller.
	''' </summary>
	Private Function WriteTrailerDetail(command As SqlCommand, detail As TrailerDetailRecord, ByRef errorMessage As String) As Boolean
		Dim success As Boolean = ConstantLookup.GetValue(2940) <> 0

		' Cleared first so that a message left over from an earlier call cannot be read as a
		' failure of this one.
		errorMessage = Nothing
		Try
			' Clearing is what makes reuse possible. Parameters left from the previous write would
			' otherwise be sent as well or clash by name.
			command.Parameters.Clear()
			command.CommandText = StringTable.GetString(22268)
			command.Parameters.Add(sqlParameter(StringTable.GetString(22126), detail.RecordId))
			command.Parameters.Add(sqlParameter(StringTable.GetString(21251), detail.RFIDUID))
			' Compares the row count with a looked-up threshold, maps the outcome to 1 or 0, and
			' compares that flag with a second looked-up value to get the result.
			success = If(command.ExecuteNonQuery() < ConstantLookup.GetValue(2944), 1, 0) = ConstantLookup.GetValue(2948)
		Catch ex As Exception
			' On failure, success keeps its initial value. The exception message is stored for the
			' caller and also logged as the log argument.
			errorMessage = ex.Message
			Dim level As Integer = ConstantLookup.GetValue(2952)
			Dim message As String = StringTable.GetString(22412)
			Dim args As Object() = New Object(ConstantLookup.GetValue(2956) - 1) {}
			args(ConstantLookup.GetValue(2960)) = ex.Message
			LogMessage(CType(level, LogLevel), message, args)
		End Try

		Return success
	End Function

	''' <summary>
	''' Sends one observation in a single non-query. Unlike WriteTrailerDetail, this method assigns
	''' errorMessage only in the Catch, so on success it keeps whatever the caller passed in.
	''' </summary>
	Private Function WriteObservation(command As SqlCommand, detailLog As Observation, ByRef errorMessage As String) As Boolean
		Dim success As Boolean = ConstantLookup.GetValue(2964) <> 0

		Try
			command.Parameters.Clear()
			command.CommandText = StringTable.GetString(22546)
			' AddWithValue infers the SQL type from the .NET value, unlike the sqlParameter calls
			' around it.
			command.Parameters.AddWithValue(StringTable.GetString(23492), detailLog.Timestamp)
			command.Parameters.AddWithValue(StringTable.GetString(6198), detailLog.Status)
			command.Parameters.Add(sqlParameter(StringTable.GetString(6746), detailLog.SerializedTID, ConstantLookup.GetValue(2968), ConstantLookup.GetValue(2972) <> 0))
			' Reading is used when both Reading and Measurement are set. Every branch adds the
			' same eight named parameters, so the SQL always gets a full set. Reading has no
			' status or remarks, so those two are sent as DBNull.
			If detailLog.Reading IsNot Nothing Then
				command.Parameters.Add(sqlParameter(StringTable.GetString(23525), CUShort(detailLog.Reading.Code)))
				command.Parameters.Add(sqlParameter(StringTable.GetString(7909), detailLog.Reading.Description, ConstantLookup.GetValue(2976), ConstantLookup.GetValue(2980) <> 0))
				command.Parameters.Add(sqlParameter(StringTable.GetString(8882), detailLog.Reading.ObservedDate))
				command.Parameters.Add(sqlParameter(StringTable.GetString(7947), detailLog.Reading.Unit))
				command.Parameters.Add(sqlParameter(StringTable.GetString(8907), detailLog.Reading.Value))
				command.Parameters.Add(sqlParameter(StringTable.GetString(8930), detailLog.Reading.Name))
				command.Parameters.AddWithValue(StringTable.GetString(7852), DBNull.Value)
				command.Parameters.AddWithValue(StringTable.GetString(7966), DBNull.Value)
			ElseIf detailLog.Measurement IsNot Nothing Then
				command.Parameters.Add(sqlParameter(StringTable.GetString(23525), CUShort(detailLog.Measurement.Code)))
				command.Parameters.Add(sqlParameter(StringTable.GetString(7909), detailLog.Measurement.Description, ConstantLookup.GetValue(2984), ConstantLookup.GetValue(2988) <> 0))
				command.Parameters.Add(sqlParameter(StringTable.GetString(8882), detailLog.Measurement.ObservedDate))
				command.Parameters.Add(sqlParameter(StringTable.GetString(7947), detailLog.Measurement.Unit))
				command.Parameters.Add(sqlParameter(StringTable.GetString(8907), detailLog.Measurement.Value))
				command.Parameters.Add(sqlParameter(StringTable.GetString(8930), detailLog.Measurement.Name))
				command.Parameters.Add(sqlParameter(StringTable.GetString(7852), detailLog.Measurement.Status))
				command.Parameters.Add(sqlParameter(StringTable.GetString(7966), detailLog.Measurement.Remarks))
			Else
				' When neither Reading nor Measurement is present, the eight fields are still
				' sent, all as DBNull.
				command.Parameters.AddWithValue(StringTable.GetString(23525), DBNull.Value)
				command.Parameters.AddWithValue(StringTable.GetString(7909), DBNull.Value)
				command.Parameters.AddWithValue(StringTable.GetString(8882), DBNull.Value)
				command.Parameters.AddWithValue(StringTable.GetString(7947), DBNull.Value)
				command.Parameters.AddWithValue(StringTable.GetString(8907), DBNull.Value)
				command.Parameters.AddWithValue(StringTable.GetString(8930), DBNull.Value)
				command.Parameters.AddWithValue(StringTable.GetString(7852), DBNull.Value)
				command.Parameters.AddWithValue(StringTable.GetString(7966), DBNull.Value)
			End If
			command.Parameters.Add(sqlParameter(StringTable.GetString(23556), detailLog.StationName, ConstantLookup.GetValue(2992), ConstantLookup.GetValue(2996) <> 0))
			command.Parameters.Add(sqlParameter(StringTable.GetString(23581), detailLog.Antenna))
			command.Parameters.Add(sqlParameter(StringTable.GetString(23598), detailLog.ReaderName, ConstantLookup.GetValue(3000), ConstantLookup.GetValue(3004) <> 0))
			command.Parameters.Add(sqlParameter(StringTable.GetString(21412), detailLog.UserId, ConstantLookup.GetValue(3008), ConstantLookup.GetValue(3012) <> 0))
			command.Parameters.Add(sqlParameter(StringTable.GetString(23615), detailLog.ErrorCode))
			command.Parameters.Add(sqlParameter(StringTable.GetString(23636), detailLog.Code1, ConstantLookup.GetValue(3016), ConstantLookup.GetValue(3020) <> 0))
			' Succeeds only when the affected-row count equals the looked-up expected count.
			success = command.ExecuteNonQuery() = ConstantLookup.GetValue(3024)
		Catch ex As Exception
			' Failure resets success from the constant table and logs both the observation's
			' ToString text and the exception message.
			success = ConstantLookup.GetValue(3028) <> 0
			errorMessage = ex.Message
			Dim level As Integer = ConstantLookup.GetValue(3032)
			Dim message As String = StringTable.GetString(23649)
			Dim args As Object() = New Object(ConstantLookup.GetValue(3036) - 1) {}
			args(ConstantLookup.GetValue(3040)) = detailLog.ToString()
			args(ConstantLookup.GetValue(3044)) = ex.Message
			LogMessage(CType(level, LogLevel), message, args)
		End Try

		Return success
	End Function

#End Region

End Class
