Namespace RenleTro.CabineTRACK.Evvero.Core

    Public Enum StationEventType
        AddedStationEvent
        UpdatedStationEvent
        ResetedStationEvent
        RemovedStationEvent
        OnLineChangedEvent
        ConnectedEvent
    End Enum

    ''' <summary>
    ''' Called with the kind of change and the station's current info.
    ''' </summary>
    Public Delegate Sub StationChangedDelegate(ByVal EventType As StationEventType, ByVal StnInfo As StationInfo)
    Public Delegate Sub ServiceStateChangedDelegate(ByVal Status As ServiceStatus)

    ''' <summary>
    ''' One row of the StationMaster table; also carries the error of a failed lookup.
    ''' </summary>
    Public Class StationMaster
        Inherits CoreMessage

        Public Property StationId As Integer
        Public Property Name As String
        Public Property Description As String
        Public Property IPAddress As String
        ''' <summary>
        ''' CreationDate and AuthTimestamp default to the moment the object is made, and Enabled
        ''' defaults to True.
        ''' </summary>
        Public Property CreationDate As Date = Date.Now
        Public Property ActivationKey As String
        Public Property LicenseKey As String
        Public Property MachineId As String
        Public Property AuthId As Integer
        Public Property AuthToken As String
        Public Property AuthTimestamp As Date = Date.Now
        Public Property Enabled As Boolean = True

        ''' <summary>
        ''' The same text as Name; there is no separate client code.
        ''' </summary>
        Public ReadOnly Property ClientCode As String
            Get
                Return Name
            End Get
        End Property

        ''' <summary>
        ''' Equal when the fields a station list reload copies are equal.
        ''' </summary>
        Public Shared Operator =(ByVal A As StationMaster, ByVal B As StationMaster) As Boolean
            ' Two Nothing values are equal and one Nothing is unequal; otherwise only IPAddress,
            ' Description, AuthToken, AuthTimestamp and LicenseKey are compared, so rows with
            ' different StationId, Name or Enabled can be equal. VB string comparison treats
            ' Nothing and "" as equal. Equals is not overridden, so collections still compare by
            ' reference.
            If A Is Nothing OrElse B Is Nothing Then Return A Is B
            Return A.IPAddress = B.IPAddress AndAlso A.Description = B.Description AndAlso A.AuthToken = B.AuthToken AndAlso
                   A.AuthTimestamp = B.AuthTimestamp AndAlso A.LicenseKey = B.LicenseKey
        End Operator

        Public Shared Operator <>(ByVal A As StationMaster, ByVal B As StationMaster) As Boolean
            Return Not A = B
        End Operator

    End Class

    Public Class StationStatus
        Public Property IsOnLine As Boolean
        Public Property IsEnabled As Boolean
        Public Property IsRunning As Boolean

        ''' <summary>
        ''' Copies the three flags by value; Other must not be Nothing.
        ''' </summary>
        Public Sub Update(ByVal Other As StationStatus)
            IsOnLine = Other.IsOnLine
            IsEnabled = Other.IsEnabled
            IsRunning = Other.IsRunning
        End Sub
    End Class

    ''' <summary>
    ''' A change of status; the old status is copied when the event is made.
    ''' </summary>
    Public Class StationStatusEvent

        Public ReadOnly Property StnMaster As StationMaster
        ''' <summary>
        ''' OldStatus and NewStatus are objects owned by the event and filled by Update, so later
        ''' changes to the objects passed in do not alter the event.
        ''' </summary>
        Public ReadOnly Property OldStatus As New StationStatus
        Public ReadOnly Property NewStatus As New StationStatus

        Public Sub New(ByVal Master As StationMaster, ByVal OldStnStatus As StationStatus, ByVal NewStnStatus As StationStatus)
            StnMaster = Master
            OldStatus.Update(OldStnStatus)
            NewStatus.Update(NewStnStatus)
        End Sub

        Public ReadOnly Property IsOnLineChanged As Boolean
            Get
                ' Example: old IsOnLine True and new False makes this True and therefore
                ' IsStatusChanged True.
                Return OldStatus.IsOnLine <> NewStatus.IsOnLine
            End Get
        End Property

        Public ReadOnly Property IsEnabledChanged As Boolean
            Get
                Return OldStatus.IsEnabled <> NewStatus.IsEnabled
            End Get
        End Property

        Public ReadOnly Property IsRunningChanged As Boolean
            Get
                Return OldStatus.IsRunning <> NewStatus.IsRunning
            End Get
        End Property

        Public ReadOnly Property IsStatusChanged As Boolean
            Get
                ' True if any of the three flags differs between old and new.
                Return IsOnLineChanged OrElse IsEnabledChanged OrElse IsRunningChanged
            End Get
        End Property

    End Class

    ''' <summary>
    ''' What the station manager knows of a station: its row, status and last transaction.
    ''' </summary>
    Public Class StationInfo

        Public Property StnMaster As StationMaster
        ''' <summary>
        ''' Starts as a new all-False status; StnMaster stays Nothing with the parameterless
        ''' constructor.
        ''' </summary>
        Public Property StnStatus As New StationStatus
        Public Property IsConnected As Boolean
        Public Property LastTxTime As Date
        Public Property LastTransaction As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal Master As StationMaster)
            StnMaster = Master
        End Sub

        ''' <summary>
        ''' Records the transaction text and stamps LastTxTime with the current time.
        ''' </summary>
        Public Sub ResetProductPtr(ByVal Transaction As String)
            LastTransaction = Transaction
            LastTxTime = Date.Now
        End Sub

        ''' <summary>
        ''' Also stamps LastTxTime, while BringLineOffLine leaves it alone, so it holds the time of
        ''' the last transaction or of going online.
        ''' </summary>
        Public Sub BringLineOnLine()
            IsConnected = True
            LastTxTime = Date.Now
        End Sub

        Public Sub BringLineOffLine()
            IsConnected = False
        End Sub

    End Class

    Public Class ServiceStatus

        Public Property ServiceName As String
        Public Property IsOpen As Boolean
        Public Property ErrMsg As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal Name As String, ByVal Open As Boolean, ByVal Message As String)
            ServiceName = Name
            ' Sets IsOpen and ErrMsg together, as Set does later.
            [Set](Open, Message)
        End Sub

        Public Sub [Set](ByVal Open As Boolean, ByVal Message As String)
            IsOpen = Open
            ErrMsg = Message
        End Sub

    End Class

End Namespace
