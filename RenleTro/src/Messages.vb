Namespace RenleTro.CabineTRACK.Evvero.Core

    ''' <summary>
    ''' NOERROR (0) is the only value CoreMessage.IsError treats as success; the others are numbered
    ''' in order from 1, so inserting a member shifts the number of every member after it.
    ''' </summary>
    Public Enum ErrorCode
        NOERROR = 0
        Unknown
        REQ_INIT_FLAG
        ERR_AUTH_UNABLE_TO_AUTHENTICATE
        ERR_AUTH_UNKNOWN_STATION
        ERR_AUTH_STATION_DISABLED
        ERR_AUTH_NO_CLIENT
        ERR_AUTH_UPDATE_CLIENT_FAILED
        ERR_AUTH_INVALID_TOKEN
        ERR_DATABASE_UNABLE_TO_CONNECT
        SQL_CONN_FAIL
        SQL_EXEC_FAIL
        CONTENT_APPEND_FAIL
        FailedInsert
        NullReference
        SetOverallFailure
        UnknownServerException
        LimitedRecordsAvailableDueToCache
        DatastoreAccessFailure
        TrailersRetrieveFromStagingFailure
        PartDefinitionsRetrievedFailureDueToNoDefs
        TooFewEmployees
        GetEmployeesFromHistoricalSystemFailure
        PartDescriptionsRetrieveFromHistoricalSystemFailure
        NoRecordsReturned
        MiscLabelRetrieveFailure
        MiscLabelDataByMnumRetrieveFailure
    End Enum

    ''' <summary>
    ''' Carries an error code and message; NOERROR means success.
    ''' </summary>
    Public Class CoreMessage

        ''' <summary>
        ''' A message made with the parameterless constructor has ErrCode 0, so it reads as success
        ''' until SetError is called; ErrMsg is Nothing in that case.
        ''' </summary>
        Public Property ErrCode As ErrorCode
        Public Property ErrMsg As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal Code As ErrorCode, ByVal Message As String)
            SetError(Code, Message)
        End Sub

        ''' <summary>
        ''' Overwrites both code and message; nothing checks that the message fits the code.
        ''' </summary>
        Public Sub SetError(ByVal Code As ErrorCode, ByVal Message As String)
            ErrCode = Code
            ErrMsg = Message
        End Sub

        ''' <summary>
        ''' Success leaves ErrMsg as an empty string, not Nothing.
        ''' </summary>
        Public Sub SetOK()
            SetError(ErrorCode.NOERROR, "")
        End Sub

        Public Sub Success()
            SetOK()
        End Sub

        Public Function IsError() As Boolean
            Return ErrCode <> ErrorCode.NOERROR
        End Function

        ''' <summary>
        ''' Nothing gives False, the same as a successful message, so this overload cannot tell a
        ''' missing response from a good one.
        ''' </summary>
        Public Shared Function IsError(ByVal Message As CoreMessage) As Boolean
            Return Message IsNot Nothing AndAlso Message.IsError()
        End Function

    End Class

    Public Class CoreResponse
        Inherits CoreMessage
        ''' <summary>
        ''' No constructor sets CurrentTime; it stays the zero Date until a caller fills it.
        ''' </summary>
        Public Property CurrentTime As Date
        Public Sub New()
        End Sub
        Public Sub New(ByVal Code As ErrorCode, ByVal Message As String)
            MyBase.New(Code, Message)
        End Sub
    End Class

    Public Class CoreAuthResponse
        Inherits CoreResponse
        Public Property AuthToken As String
        Public Sub New()
        End Sub
        Public Sub New(ByVal Code As ErrorCode, ByVal Message As String)
            MyBase.New(Code, Message)
        End Sub
    End Class

    Public Class ChildLabelResponse
        Inherits CoreResponse
        ''' <summary>
        ''' Created empty with the response, so it is never Nothing unless a caller replaces it.
        ''' </summary>
        Public Property ChildLabels As New List(Of ChildLabelRecord)
        Public Property Identifier As Integer
        Public Property ItemNumber As String
        Public Sub New()
        End Sub
        Public Sub New(ByVal Code As ErrorCode, ByVal Message As String)
            MyBase.New(Code, Message)
        End Sub
    End Class

    Public Class MiscLabelCountResponse
        Inherits CoreResponse
        ''' <summary>
        ''' Nothing until assigned; check it before reading LabelCount.
        ''' </summary>
        Public Property MiscLabelCount As MiscLabelCountRecord
        Public Sub New()
        End Sub
        Public Sub New(ByVal Code As ErrorCode, ByVal Message As String)
            MyBase.New(Code, Message)
        End Sub
    End Class

    Public Class TrailerListResponse
        Inherits CoreResponse
        ''' <summary>
        ''' Starts as an empty list like the other list responses above and below, except MiscLabel
        ''' and MiscLabelDataList.
        ''' </summary>
        Public Property Trailers As New List(Of String)
        Public Sub New()
        End Sub
        Public Sub New(ByVal Code As ErrorCode, ByVal Message As String)
            MyBase.New(Code, Message)
        End Sub
    End Class

    Public Class EmployeeListResponse
        Inherits CoreResponse
        Public Property Employees As New List(Of Employee)
        Public Sub New()
        End Sub
        Public Sub New(ByVal Code As ErrorCode, ByVal Message As String)
            MyBase.New(Code, Message)
        End Sub
    End Class

    Public Class PartDescriptionResponse
        Inherits CoreResponse
        Public Property PartDescriptions As New List(Of PartDescriptionRecord)
        Public Sub New()
        End Sub
        Public Sub New(ByVal Code As ErrorCode, ByVal Message As String)
            MyBase.New(Code, Message)
        End Sub
    End Class

    Public Class MiscLabelResponse
        Inherits CoreResponse
        ''' <summary>
        ''' Not initialised, unlike ChildLabels, Trailers, Employees and PartDescriptions, so it is
        ''' Nothing until a caller assigns a list.
        ''' </summary>
        Public Property MiscLabel As List(Of MiscLabelRecord)
        Public Sub New()
        End Sub
        Public Sub New(ByVal Code As ErrorCode, ByVal Message As String)
            MyBase.New(Code, Message)
        End Sub
    End Class

    Public Class MiscLabelDataResponse
        Inherits CoreResponse
        ''' <summary>
        ''' Also Nothing until assigned.
        ''' </summary>
        Public Property MiscLabelDataList As List(Of MiscLabelDataRecord)
        Public Sub New()
        End Sub
        Public Sub New(ByVal Code As ErrorCode, ByVal Message As String)
            MyBase.New(Code, Message)
        End Sub
    End Class

    Public Class MiscLabelDataItemResponse
        Inherits CoreResponse
        ''' <summary>
        ''' A single record, Nothing until assigned.
        ''' </summary>
        Public Property MiscLabelDataItem As MiscLabelDataRecord
        Public Sub New()
        End Sub
        Public Sub New(ByVal Code As ErrorCode, ByVal Message As String)
            MyBase.New(Code, Message)
        End Sub
    End Class

    Public Class MiscLabelCountRecord
        Public Property LabelCount As Integer
    End Class

    Public Class Employee
        Public Property UserId As String
        Public Property Name As String
        Public Property Active As Boolean
    End Class

    Public Class PartDescriptionRecord
        ''' <summary>
        ''' A 16-bit Short, so IDs beyond 32767 cannot be held.
        ''' </summary>
        Public Property ID As Short
        Public Property PartItemName As String
        Public Property Component As Boolean
        Public Property Visible As Boolean
    End Class

    Public Class MiscLabelRecord
        Public Property RecId As Integer
        Public Property WorkOrder As String
        Public Property PackageNumber As Integer
        Public Property Quantity As Integer
        ''' <summary>
        ''' ItemNumber is an Integer here, while ChildLabelResponse.ItemNumber is a String, so
        ''' passing one to the other needs a conversion.
        ''' </summary>
        Public Property ItemNumber As Integer
        Public Property Identifier As Integer
        Public Property PartsItemType As Short
        Public Property PartsID As Short
        Public Property RFIDEPC As String
        Public Property CreateTime As Date
    End Class

    Public Class MiscLabelDataRecord
        Public Property RecId As Integer
        ''' <summary>
        ''' ProductionNumber, PackageNumber, Qty and MNum are Integers; the descriptive fields are
        ''' free text.
        ''' </summary>
        Public Property ProductionNumber As Integer
        Public Property PackageNumber As Integer
        Public Property ItemName As String
        Public Property Qty As Integer
        Public Property UOM As String
        Public Property CurrItemName As String
        Public Property WoodType As String
        Public Property Finish As String
        Public Property Sheen As String
        Public Property Spatter As String
        Public Property Distressing As String
        Public Property ScheduleNumber As String
        ''' <summary>
        ''' Reads as the zero Date when the source gives no date.
        ''' </summary>
        Public Property CompletedByDate As Date
        Public Property WorkOrder As String
        Public Property ItemType As String
        Public Property MNum As Integer
    End Class

    Public Class ChildLabelRecord
        Public Property OrderNumber As String
        Public Property ChildNumber As Integer
        Public Property Quantity As Integer
        Public Property ItemNumber As Integer
        Public Property Identifier As Integer
        Public Property RFIDEPC As String
        Public Property CreateTime As Date
        Public Property PlantItemName As String
        Public Property ProductionNumber As Integer
        Public Property OrderQuantity As Integer
        Public Property UnitOfMeasure As String
    End Class

    ''' <summary>
    ''' Reads the CTypeSON payload of a label observation: fields separated by ';', the first
    ''' being the item number, the second the child count and the third the quantity.
    ''' </summary>
    Public Class CoreRequest

        ''' <summary>
        ''' Obs must not be Nothing; a Nothing payload becomes "" and yields one empty field, e.g.
        ''' "1234;2;5" gives {"1234","2","5"} and an empty payload gives {""}.
        ''' </summary>
        Public Shared Function ParseCTypeSON(ByVal Obs As Observation) As String()
            Return If(Obs.Payload, "").Split(";"c)
        End Function

        Public Shared Function DeserializeCTypeSON(ByVal Fields() As String) As String
            ' Returns the item number field; output of ParseCTypeSON always has at least one
            ' element, but an empty array would throw IndexOutOfRangeException.
            Return Fields(0)
        End Function

    End Class

End Namespace
