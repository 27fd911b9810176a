Imports System.Data.SqlClient
Imports RenleTro.Logger

''' <summary>
''' Messages, names and the small parameter, reader and response helpers the core service parts
''' share.
''' </summary>
Partial Public Class CabineTRACKCoreService

#Region "Names"

    ''' <summary>
    ''' These user-facing texts go into response errors next to an ErrorCode. For example,
    ''' TXT_UNKNOWN_STATION pairs with ERR_AUTH_UNKNOWN_STATION in LoadStationByCode, and
    ''' TXT_INACTIVE_DEVICE pairs with ERR_AUTH_STATION_DISABLED in both station loaders.
    ''' </summary>
    Private Const TXT_DATABASE_UNAVAILABLE As String = "The database is unavailable."
    Private Const TXT_UNABLE_TO_AUTHENTICATE As String = "Unable to authenticate the station."
    Private Const TXT_INACTIVE_DEVICE As String = "The station is not active."
    Private Const TXT_INVALID_ACTIVATION_KEY As String = "The activation key is not valid for this station."
    Private Const TXT_UNABLE_TO_UPDATE_CLIENT As String = "Unable to store the station's authorization."
    Private Const TXT_UNKNOWN_STATION As String = "No station has this activation key."
    ''' <summary>
    ''' The LOG_ texts are composite format strings, so the number of arguments passed when logging
    ''' must cover every placeholder; LOG_AUTHSTATION, for instance, needs three, {0} to {2}.
    ''' </summary>
    Private Const LOG_DISABLED_DEVICE As String = "Disabled station at {0} tried to sign in with key {1}"
    Private Const LOG_VALIDATE_LOCAL As String = "Station at {0} signed in with key {1}, licence {2}"
    Private Const LOG_UNABLE_TO_VALIDATE_LOCAL As String = "Station at {0}: key {1} does not match licence {2}"
    Private Const LOG_AUTHSTATION As String = "AuthenticateStation from {0} with key {1} took {2} ms"
    Private Const LOG_UNABLE_LOGOUT As String = "Station {0} signed off, but its authorization was not found"
    Private Const DefaultErrorMsg As String = "The request was not processed."
    Private Const MinEmployeesAcceptedByClients As Integer = 1

    Private Const TRAILERS As String = "Trailers"
    Private Const TRAILERITEMS As String = "TrailerDetail"
    Private Const TRAILER_STAMP_DELETE As String = "DELETE FROM TrailerDetail WHERE Load_Id = @lngFkey"
    Private Const CMD_GET_TRAILER_MASTERS As String = "SELECT RecordId, Trailer, ShipDate, Status, Opened, OpenBy, OpenByBase, Closed, ClosedBy, ClosedDate, LastRefresh FROM Trailers WHERE Trailer = @TrailerNumber"
    Private Const CMD_GET_TRAILER_MASTERS_FROM_DATE As String = "SELECT RecordId, Trailer, ShipDate, Status, Opened, OpenBy, OpenByBase, Closed, ClosedBy, ClosedDate, LastRefresh FROM Trailers WHERE Trailer LIKE @Filter AND LastRefresh > @LastRefresh"
    ''' <summary>
    ''' These names include the @ prefix and must match the placeholders in the query texts above
    ''' exactly, or the query fails with an undeclared variable.
    ''' </summary>
    Private Const PARAM_TRAILER_NUMBER As String = "@TrailerNumber"
    Private Const PARAM_FILTER As String = "@Filter"
    Private Const PARAM_LAST_REFRESH As String = "@LastRefresh"
    ''' <summary>
    ''' Each FIELD_ constant names one column of the trailer SELECT lists above, so a column renamed
    ''' in one place must be renamed in the other.
    ''' </summary>
    Private Const FIELD_RECORD_ID As String = "RecordId"
    Private Const FIELD_TRAILER As String = "Trailer"
    Private Const FIELD_SHIP_DATE As String = "ShipDate"
    Private Const FIELD_STATUS As String = "Status"
    Private Const FIELD_OPENED As String = "Opened"
    Private Const FIELD_OPEN_BY As String = "OpenBy"
    Private Const FIELD_OPEN_BY_BASE As String = "OpenByBase"
    Private Const FIELD_CLOSED As String = "Closed"
    Private Const FIELD_CLOSED_BY As String = "ClosedBy"
    Private Const FIELD_CLOSED_DATE As String = "ClosedDate"
    Private Const FIELD_LAST_REFRESH As String = "LastRefresh"
    Private Const EXCEPTION_GETTING_RECORD As String = "Reading the trailer failed: {0}"
    Private Const EXCEPTION_GETTING_TRAILERS As String = "Reading the trailers failed: {0}"

    ''' <summary>
    ''' The text ends in "WHERE " with a trailing space so ReadStation can append a condition
    ''' directly; the column list must stay in step with the fields ReadStation maps.
    ''' </summary>
    Private Const StationColumns As String = "SELECT StationId, Name, Description, CreationDate, ActivationKey, LicenseKey, MachineId, AuthId, AuthToken, AuthTimestamp, Enabled FROM StationMaster WHERE "

    ''' <summary>
    ''' Calls BuildCabineTrackConnection on every read; this class keeps no copy of the result.
    ''' </summary>
    Private Shared ReadOnly Property DBConnection As String
        Get
            Return Global.Core.DatabasePaths.BuildCabineTrackConnection()
        End Get
    End Property

    ''' <summary>
    ''' Same pattern for the second database, through BuildEvveroConnection, kept apart from
    ''' DBConnection.
    ''' </summary>
    Private Shared ReadOnly Property STSDBConnection As String
        Get
            Return Global.Core.DatabasePaths.BuildEvveroConnection()
        End Get
    End Property

#End Region

#Region "Stations"

    ''' <summary>
    ''' The station with this activation key. Never Nothing: an unknown or blank key and a
    ''' disabled station come back as a StationMaster carrying the error.
    ''' </summary>
    Private Shared Function LoadStationByCode(ByVal Conn As SqlConnection, ByVal ActivationKey As String) As StationMaster
        Dim Station As StationMaster = Nothing
        ' A blank or whitespace-only key skips the query and falls through to the unknown-station
        ' result below.
        If Not String.IsNullOrWhiteSpace(ActivationKey) Then Station = ReadStation(Conn, "ActivationKey = @Key", ActivationKey)
        ' The not-found and blank-key cases both end here, so callers check ErrCode rather than
        ' testing for Nothing.
        If Station Is Nothing Then Return New StationMaster With {.ErrCode = ErrorCode.ERR_AUTH_UNKNOWN_STATION, .ErrMsg = TXT_UNKNOWN_STATION}
        ' A disabled station still comes back with every field filled; only the error marks it.
        If Not Station.Enabled Then Station.SetError(ErrorCode.ERR_AUTH_STATION_DISABLED, TXT_INACTIVE_DEVICE)
        Return Station
    End Function

    ''' <summary>
    ''' The station holding this token; Nothing for a token that is not a GUID or that no station
    ''' holds. A disabled station comes back carrying the error.
    ''' </summary>
    Private Shared Function LoadStationByToken(ByVal Conn As SqlConnection, ByVal AuthToken As String) As StationMaster
        ' Passing Nothing as the out argument discards the parsed GUID, so only validity matters
        ' and the original text is what gets queried. TryParse returns False for Nothing or an
        ' empty text, so these never reach the database.
        If Not Guid.TryParse(AuthToken, Nothing) Then Return Nothing
        ' Unlike LoadStationByCode, a token no station holds yields Nothing, so callers must test
        ' for Nothing before reading fields.
        Dim Station As StationMaster = ReadStation(Conn, "AuthToken = @Key", AuthToken)
        If Station IsNot Nothing AndAlso Not Station.Enabled Then Station.SetError(ErrorCode.ERR_AUTH_STATION_DISABLED, TXT_INACTIVE_DEVICE)
        Return Station
    End Function

    Private Shared Function ReadStation(ByVal Conn As SqlConnection, ByVal Condition As String, ByVal Key As String) As StationMaster
        Using Cmd As New SqlCommand(StationColumns & Condition, Conn)
            Cmd.Parameters.AddWithValue("@Key", Key)
            Using Rdr As SqlDataReader = Cmd.ExecuteReader()
                ' Only the first row is mapped. If several stations match, the rest are ignored,
                ' and with no ORDER BY the database decides which row comes first.
                If Not Rdr.Read() Then Return Nothing
                ' NULL columns fall back to 0 for ids, Nothing for texts, Date.MinValue for dates
                ' and False for Enabled, so a NULL Enabled reads as a disabled station.
                Return New StationMaster With {
                    .StationId = DbInt(Rdr("StationId")), .Name = DbStr(Rdr("Name")), .Description = DbStr(Rdr("Description")),
                    .CreationDate = GetDate(Rdr("CreationDate")), .ActivationKey = DbStr(Rdr("ActivationKey")),
                    .LicenseKey = DbStr(Rdr("LicenseKey")), .MachineId = DbStr(Rdr("MachineId")), .AuthId = DbInt(Rdr("AuthId")),
                    .AuthToken = DbStr(Rdr("AuthToken")), .AuthTimestamp = GetDate(Rdr("AuthTimestamp")), .Enabled = DbBool(Rdr("Enabled"))}
            End Using
        End Using
    End Function

#End Region

#Region "Responses"

    Private Shared Function MakeStatus(ByVal Name As String, ByVal IsOpen As Boolean, ByVal ErrMsg As String) As ServiceStatus
        Return New ServiceStatus(Name, IsOpen, ErrMsg)
    End Function

    Private Shared Function MakeCoreAuthResponse(ByVal Code As ErrorCode, ByVal Message As String) As CoreAuthResponse
        Return New CoreAuthResponse(Code, Message)
    End Function

    Private Shared Sub SetResponse(ByVal Response As CoreMessage, ByVal Code As ErrorCode, ByVal Message As String)
        Response.SetError(Code, Message)
    End Sub

    ''' <summary>
    ''' T is passed through to Logger.LogEvent; the label methods use CabineTRACKCoreService for it.
    ''' </summary>
    Private Shared Sub LogEvent(Of T)(ByVal Level As LogLevel, ByVal Format As String, ByVal ParamArray Args() As Object)
        Logger.LogEvent(Of T)(Level, Format, Args)
    End Sub

    ''' <summary>
    ''' Marks a response that no path has given an error as successful, and logs it.
    ''' </summary>
    Private Shared Sub LogResponse(ByVal Response As CoreMessage)
        ' Only a response still holding REQ_INIT_FLAG is switched to OK, and any other code stays
        ' as set. This must therefore run after every error path has had its chance to set a code.
        If Response.ErrCode = ErrorCode.REQ_INIT_FLAG Then Response.SetOK()
        Log(LogLevel.Debug, "{0}: {1} {2}", Response.GetType().Name, Response.ErrCode, Response.ErrMsg)
    End Sub

    Private Shared Function AssembleMP128(ByVal Filter As EvveroP128.FilterValues, ByVal PartsItemType As Short, ByVal PartsID As Short,
                                          ByVal WorkOrder As String, ByVal PackageNumber As Integer, ByVal Quantity As Integer,
                                          ByVal ItemNumber As Integer, ByVal Identifier As Integer) As EvveroP128
        Return New EvveroP128(Filter, PartsItemType, PartsID, WorkOrder, PackageNumber, Quantity, ItemNumber, Identifier)
    End Function

    Private Shared Function ParseObsPayloadToEPC(ByVal Obs As Observation) As String
        Return Obs.RFIDEPC
    End Function

    ''' <summary>
    ''' Fields(1) holds the count and Fields(2) the quantity. Val reads a leading number and gives 0
    ''' for text it cannot parse ("12abc" gives 12, "x" gives 0), and a missing field also gives 0.
    ''' CInt rounds to even, so "2.5" becomes 2.
    ''' </summary>
    Private Shared Function ParseCTypeSONChildCount(ByVal Fields() As String) As Integer
        Return If(Fields.Length > 1, CInt(Val(Fields(1))), 0)
    End Function

    Private Shared Function ParseCTypeSONQty(ByVal Fields() As String) As Integer
        Return If(Fields.Length > 2, CInt(Val(Fields(2))), 0)
    End Function

    ''' <summary>
    ''' This is the account running this process; InsertMiscLabelRecord sends it as the user
    ''' parameter.
    ''' </summary>
    Private Shared Function CurrentUserId() As String
        Return Environment.UserName
    End Function

    ''' <summary>
    ''' Messages are joined with single spaces from outermost to innermost, so "Save failed"
    ''' wrapping "Timeout" gives "Save failed Timeout". Ex is ByVal, so walking the chain leaves the
    ''' caller's reference untouched.
    ''' </summary>
    Private Shared Function GetFullExceptionMessage(ByVal Ex As Exception) As String
        Dim Text As String = Ex.Message
        While Ex.InnerException IsNot Nothing
            Ex = Ex.InnerException
            Text &= " " & Ex.Message
        End While
        Return Text
    End Function

    Private Shared Function ExceptionToCodeLocationAndText(ByVal Ex As Exception) As String
        ' Frame 0 of the exception's own trace is the method that threw. For an exception that was
        ' never thrown the frame is Nothing, so only the message chain is returned, with no
        ' prefix.
        Dim Frame As StackFrame = New StackTrace(Ex, False).GetFrame(0)
        Return If(Frame Is Nothing OrElse Frame.GetMethod() Is Nothing, "", Frame.GetMethod().Name & ": ") & GetFullExceptionMessage(Ex)
    End Function

#End Region

#Region "Readers"

    ''' <summary>
    ''' A column value, or the default when it is DBNull.
    ''' </summary>
    Private Shared Function DbValue(Of T)(ByVal Value As Object, ByVal DefaultValue As T) As T
        ' Nothing is treated like DBNull, so callers may pass a missing value as well as a NULL
        ' column.
        Return If(Value Is Nothing OrElse IsDBNull(Value), DefaultValue, CType(Value, T))
    End Function

    ''' <summary>
    ''' The wrappers below differ only in their fallback: texts fall back to Nothing here but to ""
    ''' in the GetSafe and FromReader variants.
    ''' </summary>
    Private Shared Function DbStr(ByVal Value As Object, Optional ByVal DefaultValue As String = Nothing) As String
        Return DbValue(Value, DefaultValue)
    End Function

    Private Shared Function DbInt(ByVal Value As Object) As Integer
        Return DbValue(Value, 0)
    End Function

    Private Shared Function DbBool(ByVal Value As Object) As Boolean
        Return DbValue(Value, False)
    End Function

    Private Shared Function NzInt(ByVal Value As Object, ByVal DefaultValue As Integer) As Integer
        Return DbValue(Value, DefaultValue)
    End Function

    Private Shared Function NzString(ByVal Value As Object, ByVal DefaultValue As String, ByVal Trimmed As Boolean) As String
        Dim Text As String = DbValue(Value, DefaultValue)
        ' Trimming runs after the fallback is applied, so a padded default is trimmed too, while
        ' Nothing stays Nothing.
        Return If(Trimmed AndAlso Text IsNot Nothing, Text.Trim(), Text)
    End Function

    Private Shared Function NzDate(ByVal Value As Object, ByVal DefaultValue As Date) As Date
        Return DbValue(Value, DefaultValue)
    End Function

    Private Shared Function GetInt(ByVal Value As Object) As Integer
        Return DbValue(Value, 0)
    End Function

    Private Shared Function GetId(ByVal Value As Object) As Integer
        Return DbValue(Value, 0)
    End Function

    ''' <summary>
    ''' Trimmed defaults to True here, so "  A12 " comes back as "A12" unless the caller opts out.
    ''' </summary>
    Private Shared Function GetString(ByVal Value As Object, Optional ByVal DefaultValue As String = Nothing, Optional ByVal Trimmed As Boolean = True) As String
        Return NzString(Value, DefaultValue, Trimmed)
    End Function

    Private Shared Function GetDateTime(ByVal Value As Object, ByVal DefaultValue As Date) As Date
        Return DbValue(Value, DefaultValue)
    End Function

    ''' <summary>
    ''' Date.MinValue stands for a NULL date, and the Boolean-flag CreateParameter overload turns it
    ''' back into DBNull, so an empty date can round-trip.
    ''' </summary>
    Private Shared Function GetDate(ByVal Value As Object) As Date
        Return DbValue(Value, Date.MinValue)
    End Function

    Private Shared Function GetBoolean(ByVal Value As Object) As Boolean
        Return DbValue(Value, False)
    End Function

    Private Shared Function GetSafeIntegerValue(ByVal Value As Object) As Integer
        Return DbValue(Value, 0)
    End Function

    ''' <summary>
    ''' Returns "" for NULL where DbStr returns Nothing; callers comparing with Nothing need the
    ''' right variant.
    ''' </summary>
    Private Shared Function GetSafeStringValue(ByVal Value As Object) As String
        Return DbValue(Value, "")
    End Function

    Private Shared Function GetSafeDateTimeValue(ByVal Value As Object) As Date
        Return DbValue(Value, Date.MinValue)
    End Function

    Private Shared Function GetStringFromReader(ByVal Rdr As SqlDataReader, ByVal Column As String) As String
        Return DbValue(Rdr(Column), "")
    End Function

    Private Shared Function GetDateFromReader(ByVal Rdr As SqlDataReader, ByVal Column As String) As Date
        Return DbValue(Rdr(Column), Date.MinValue)
    End Function

    Private Shared Function GetBooleanFromReader(ByVal Rdr As SqlDataReader, ByVal Column As String) As Boolean
        Return DbValue(Rdr(Column), False)
    End Function

    Private Shared Function GetInt32FromReader(ByVal Rdr As SqlDataReader, ByVal Column As String) As Integer
        Return DbValue(Rdr(Column), 0)
    End Function

    ''' <summary>
    ''' The 0L literal makes T Long, so the value is read as Long rather than Integer.
    ''' </summary>
    Private Shared Function GetInt64FromReader(ByVal Rdr As SqlDataReader, ByVal Column As String) As Long
        Return DbValue(Rdr(Column), 0L)
    End Function

    Private Shared Function ToStringOrDefault(ByVal Value As Object, ByVal DefaultValue As String, ByVal Trimmed As Boolean) As String
        Return NzString(Value, DefaultValue, Trimmed)
    End Function

    ''' <summary>
    ''' Any non-NULL value counts, including 0 and an empty text.
    ''' </summary>
    Private Shared Function RecordExists(ByVal Value As Object) As Boolean
        Return Value IsNot Nothing AndAlso Not IsDBNull(Value)
    End Function

#End Region

#Region "Parameters"

    ''' <summary>
    ''' A parameter of the value's type; Nothing goes as DBNull. Size limits a text value, and
    ''' a Nullable text parameter sends an empty text as DBNull.
    ''' </summary>
    Private Shared Function CreateParameter(ByVal Name As String, ByVal Value As Object, Optional ByVal Size As Integer = 0, Optional ByVal Nullable As Boolean = False) As SqlParameter
        ' With Size 5, "ABCDEFG" is sent as "ABCDE". Cutting comes before the Nullable check, so
        ' only an already empty text becomes NULL, and "   " is kept.
        If TypeOf Value Is String AndAlso Size > 0 AndAlso CStr(Value).Length > Size Then Value = CStr(Value).Substring(0, Size)
        If Nullable AndAlso TypeOf Value Is String AndAlso CStr(Value) = "" Then Value = Nothing
        ' DBNull replaces only Nothing; every other value keeps its own type.
        Dim Param As New SqlParameter(Name, If(Value, DBNull.Value))
        ' A null value gives SqlParameter no type to infer, so NVarChar is set explicitly.
        If Value Is Nothing Then Param.SqlDbType = SqlDbType.NVarChar
        If Size > 0 Then Param.Size = Size
        Return Param
    End Function

    ''' <summary>
    ''' A Nullable parameter sends an empty text or an unset date as DBNull.
    ''' </summary>
    Private Shared Function CreateParameter(ByVal Name As String, ByVal Value As Object, ByVal Nullable As Boolean) As SqlParameter
        ' Date.MinValue counts as unset only when Nullable is True. Delegating with Size 0 means
        ' no text is cut. Any call whose third argument is a Boolean resolves to this overload.
        If Nullable AndAlso TypeOf Value Is Date AndAlso CDate(Value) = Date.MinValue Then Value = Nothing
        Return CreateParameter(Name, Value, 0, Nullable)
    End Function

    Private Shared Function CreateNewParameter(ByVal Name As String, ByVal Value As Object, Optional ByVal Size As Integer = 0, Optional ByVal Nullable As Boolean = False) As SqlParameter
        Return CreateParameter(Name, Value, Size, Nullable)
    End Function

    Private Shared Function sqlParameter(ByVal Name As String, ByVal Value As Object, Optional ByVal Size As Integer = 0, Optional ByVal Nullable As Boolean = False) As SqlParameter
        Return CreateParameter(Name, Value, Size, Nullable)
    End Function

    ''' <summary>
    ''' The Boolean form routes to the date-aware overload, so sqlParameter(name, Date.MinValue,
    ''' True) sends DBNull, whereas sqlParameter(name, Date.MinValue, 0, True) sends the date
    ''' itself.
    ''' </summary>
    Private Shared Function sqlParameter(ByVal Name As String, ByVal Value As Object, ByVal Nullable As Boolean) As SqlParameter
        Return CreateParameter(Name, Value, Nullable)
    End Function

    ''' <summary>
    ''' A text as a quoted SQL literal, cut to Length; an empty text is NULL when Nullable.
    ''' </summary>
    Private Shared Function sqlEscape(ByVal Value As String, ByVal Length As Integer, ByVal Nullable As Boolean) As String
        ' Nothing and "" give the same result: NULL when Nullable, otherwise an empty quoted
        ' literal.
        If String.IsNullOrEmpty(Value) Then Return If(Nullable, "NULL", "''")
        ' Length counts characters before quotes are doubled, so "O'Brien" with Length 3 becomes
        ' N'O''B'.
        If Value.Length > Length Then Value = Value.Substring(0, Length)
        Return "N'" & Value.Replace("'", "''") & "'"
    End Function

    Private Shared Function sqlReal(ByVal Value As Double) As String
        ' Invariant culture keeps a dot as the decimal separator whatever the machine locale, so
        ' 1.5 stays "1.5" and never "1,5".
        Return Value.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function sqlBoolean(ByVal Value As Boolean) As String
        Return If(Value, "1", "0")
    End Function

#End Region

End Class

''' <summary>
''' Values formatted as SQL literals for statement text.
''' </summary>
Friend Module SqlLiteralExtensions

    <Runtime.CompilerServices.Extension>
    Friend Function ToSqlDatetime(ByVal Value As Date) As String
        ' The value is written in 24-hour form with three-digit milliseconds and
        ' culture-independent separators, wrapped in single quotes; its Kind is ignored and no
        ' time-zone conversion happens.
        Return "'" & Value.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture) & "'"
    End Function

    <Runtime.CompilerServices.Extension>
    Friend Function ToSqlDatetime(ByVal Value As Boolean) As String
        ' This overload shares the name but returns an unquoted 1 or 0, the same text as
        ' sqlBoolean.
        Return If(Value, "1", "0")
    End Function

End Module
