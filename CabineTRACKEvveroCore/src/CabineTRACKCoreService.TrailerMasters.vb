' Reads trailer master rows from SQL Server into a TrailerMaster object, either by trailer number
' or by a filter and a last-refresh date. Both methods run a command on the caller's connection,
' so the connection must already be open. They map each row onto a fresh object in the ByRef
' Trailer. On any exception they return False, hand back the message and log it.
Imports Westwind.Utilities
Imports System.Data.SqlClient
Imports RenleTro.RFID.EPCglobal
Imports System.Xml.Serialization
Imports RenleTro.CabineTRACK.Mouser.Core
Imports RenleTro.CabineTRACK.Mouser
Imports RenleTro.Logger

Partial Public Class CabineTRACKCoreService
    Implements ICoreService


#Region "Trailer Master"


    ''' <summary>
    ''' Returns True when the query runs, whether or not a row matches. With no rows, Trailer keeps
    ''' whatever value the caller passed in.
    ''' </summary>
    Private Function GetTrailerMasters(ByVal Conn As SqlConnection, ByVal TrailerNumber As String, ByRef Trailer As TrailerMaster, ByRef ErrorMessage As String) As Boolean
        Dim Success As Boolean = True

        ' Cleared up front so that a successful call never hands back a message left over from an
        ' earlier call.
        ErrorMessage = Nothing
        Try
            Using SqlCmd As SqlCommand = Conn.CreateCommand
                SqlCmd.CommandText = CMD_GET_TRAILER_MASTERS

                'Parameters:
                SqlCmd.Parameters.Add(New SqlParameter(PARAM_TRAILER_NUMBER, TrailerNumber))

                Using Reader As SqlDataReader = SqlCmd.ExecuteReader

                    ' Each row replaces Trailer with a new object, so if the query returns several
                    ' rows only the last one read reaches the caller. For example, rows A then B
                    ' leave Trailer holding B.
                    Do While Reader.Read
                        Trailer = New TrailerMaster
                        With Trailer
                            .RecordId = GetId(Reader.Item(FIELD_RECORD_ID))
                            .Trailer = GetString(Reader.Item(FIELD_TRAILER))
                            .ShipDate = GetDate(Reader.Item(FIELD_SHIP_DATE))
                            .Status = GetString(Reader.Item(FIELD_STATUS), "")
                            .Opened = GetBoolean(Reader.Item(FIELD_OPENED))
                            .OpenBy = GetString(Reader.Item(FIELD_OPEN_BY))
                            .OpenByBase = GetString(Reader.Item(FIELD_OPEN_BY_BASE))
                            .Closed = GetBoolean(Reader.Item(FIELD_CLOSED))
                            .ClosedBy = GetString(Reader.Item(FIELD_CLOSED_BY))
                            .ClosedDate = GetDate(Reader.Item(FIELD_CLOSED_DATE))
                            .LastRefresh = GetDate(Reader.Item(FIELD_LAST_REFRESH))
                        End With
                        Success = True
                    Loop

                End Using
            End Using

        Catch ex As Exception
            ' Any failure, including a field conversion error partway through a row, lands here.
            ' Trailer may then already have been replaced by a partly filled object.
            ErrorMessage = ex.Message
            Success = False
            ' Log the Exception
            Log(LogLevel.Error, EXCEPTION_GETTING_RECORD, ex.Message)
        End Try

        Return Success
    End Function

    ''' <summary>
    ''' Works like GetTrailerMasters, but selects rows with a filter string and a refresh date
    ''' instead of a trailer number, and logs a different message on failure.
    ''' </summary>
    Private Function LoadTrailersSince(ByVal Conn As SqlConnection, ByVal Filter As String, ByVal LastRefresh As Date, ByRef Trailer As TrailerMaster, ByRef ErrorMessage As String) As Boolean
        Dim Success As Boolean = True

        ErrorMessage = Nothing
        Try
            Using SqlCmd As SqlCommand = Conn.CreateCommand
                SqlCmd.CommandText = CMD_GET_TRAILER_MASTERS_FROM_DATE

                'Parameters:
                SqlCmd.Parameters.Add(New SqlParameter(PARAM_FILTER, Filter))
                ' The date is sent as given, so how it is compared with stored refresh times is
                ' decided by the command text.
                SqlCmd.Parameters.Add(New SqlParameter(PARAM_LAST_REFRESH, LastRefresh))

                Using Reader As SqlDataReader = SqlCmd.ExecuteReader

                    ' As in GetTrailerMasters, only the last row read survives in Trailer. With no
                    ' rows, Trailer is left unchanged and the method still returns True.
                    Do While Reader.Read
                        Trailer = New TrailerMaster
                        With Trailer
                            .RecordId = GetId(Reader.Item(FIELD_RECORD_ID))
                            .Trailer = GetString(Reader.Item(FIELD_TRAILER))
                            .ShipDate = GetDate(Reader.Item(FIELD_SHIP_DATE))
                            .Status = GetString(Reader.Item(FIELD_STATUS), "")
                            .Opened = GetBoolean(Reader.Item(FIELD_OPENED))
                            .OpenBy = GetString(Reader.Item(FIELD_OPEN_BY))
                            .OpenByBase = GetString(Reader.Item(FIELD_OPEN_BY_BASE))
                            .Closed = GetBoolean(Reader.Item(FIELD_CLOSED))
                            .ClosedBy = GetString(Reader.Item(FIELD_CLOSED_BY))
                            .ClosedDate = GetDate(Reader.Item(FIELD_CLOSED_DATE))
                            .LastRefresh = GetDate(Reader.Item(FIELD_LAST_REFRESH))
                        End With
                        Success = True
                    Loop

                End Using
            End Using

        Catch ex As Exception
            ' A False result means ErrorMessage holds the exception text. Trailer may hold a row
            ' from before the failure.
            ErrorMessage = ex.Message
            Success = False
            ' Log the Exception
            Log(LogLevel.Error, EXCEPTION_GETTING_TRAILERS, ex.Message)
        End Try

        Return Success
    End Function

#End Region

End Class
