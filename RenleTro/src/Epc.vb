Namespace RenleTro.RFID.EPCglobal

    ''' <summary>
    ''' A 128-bit EPC, shown as 32 hex digits.
    ''' </summary>
    Public Class Epc128

        Protected ReadOnly Bytes As New List(Of Byte)

        ''' <summary>
        ''' Appends the low bytes of each value, most significant first, until 16 bytes are held.
        ''' </summary>
        Protected Sub Pack(ByVal Width As Integer, ByVal Value As Long)
            For Shift As Integer = (Width - 1) * 8 To 0 Step -8
                Bytes.Add(CByte((Value >> Shift) And &HFF))
            Next
        End Sub

        ''' <summary>
        ''' The digits of an order or work order number, e.g. 1001 for "WO-1001".
        ''' </summary>
        Protected Shared Function Digits(ByVal Text As String) As Long
            Dim Only As String = New String(If(Text, "").Where(AddressOf Char.IsDigit).ToArray())
            Return If(Only = "", 0, CLng(Val(Only)) And &HFFFFFFFFL)
        End Function

        Public Overrides Function ToString() As String
            Return String.Concat(Bytes.Select(Function(B) B.ToString("X2")))
        End Function

    End Class

    Public Class EpcClientHelper128
        ''' <summary>
        ''' The hex digits in groups of four, as the stations show them.
        ''' </summary>
        Public Shared Function FormatForClient(ByVal Epc As Epc128) As String
            Dim Hex As String = Epc.ToString()
            Return String.Join("-", Enumerable.Range(0, Hex.Length \ 4).Select(Function(I) Hex.Substring(I * 4, 4)))
        End Function
    End Class

    Public Class UidHelper
        ''' <summary>
        ''' A trailer item's unique id: load id in the high half, identifier in the low half.
        ''' </summary>
        Public Shared Function CreateUid(ByVal Record As CabineTRACK.Evvero.TrailerDetailRecord) As Long
            Return (Record.Load_Id << 32) Or (CLng(Record.Identifier) And &HFFFFFFFFL)
        End Function
    End Class

End Namespace

Namespace RenleTro.CabineTRACK.Evvero

    ''' <summary>
    ''' EPC of a misc label: filter, part type and id, work order, package, quantity, item and
    ''' identifier.
    ''' </summary>
    Public Class EvveroP128
        Inherits RFID.EPCglobal.Epc128

        Public Enum FilterValues
            SetAll = 0
        End Enum

        Public Sub New(ByVal Filter As FilterValues, ByVal PartsItemType As Short, ByVal PartsID As Short, ByVal WorkOrder As String,
                       ByVal PackageNumber As Integer, ByVal Quantity As Integer, ByVal ItemNumber As Integer, ByVal Identifier As Integer)
            Pack(1, Filter)
            Pack(1, PartsItemType)
            Pack(2, PartsID)
            Pack(4, Digits(WorkOrder))
            Pack(2, PackageNumber)
            Pack(2, Quantity)
            Pack(2, ItemNumber)
            Pack(2, Identifier)
        End Sub

    End Class

End Namespace

Namespace RenleTro.CabineTRACK.Mouser

    ''' <summary>
    ''' EPC of a trailer item: filter, order, production number, item and identifier.
    ''' </summary>
    Public Class Mouser128
        Inherits RFID.EPCglobal.Epc128

        Public Enum FilterValues
            Trailer = 3
        End Enum

        Private Sub New()
        End Sub

        Public Shared Function CreateEpc128(ByVal Filter As FilterValues, ByVal OrderNumber As String, ByVal ProductionNumber As Integer,
                                            ByVal ItemNumber As Integer, ByVal Identifier As Integer) As Mouser128
            Dim Epc As New Mouser128()
            Epc.Pack(2, Filter)
            Epc.Pack(4, Digits(OrderNumber))
            Epc.Pack(4, ProductionNumber)
            Epc.Pack(2, ItemNumber)
            Epc.Pack(4, Identifier)
            Return Epc
        End Function

    End Class

End Namespace

Namespace RenleTro.Common

    Public Class Number
        Public Shared Function DbTranslate(ByVal Value As Object) As Long
            Return If(Value Is Nothing OrElse IsDBNull(Value), 0L, CLng(Value))
        End Function
    End Class

    Public Class Text
        Public Shared Function DbTranslate(ByVal Value As Object) As String
            Return If(Value Is Nothing OrElse IsDBNull(Value), "", CStr(Value))
        End Function
    End Class

End Namespace
