Namespace RenleTro.CabineTRACK.Evvero.Core

    ''' <summary>
    ''' One scan or reading a station reports.
    ''' </summary>
    Public Class Observation

        ''' <summary>
        ''' Members are numbered from 0 in order, so adding one in the middle changes the numbers of
        ''' those after it.
        ''' </summary>
        Public Enum ObservationType
            RFIDEPC = 0
            RFIDLabel
            BC2DLabel
            Close
            MiscLabelAdd
            MiscLabelRemove
        End Enum

        Public Class LocationRecord
            Public Property Name As String
            Public Property Identifier As Integer
            Public Property Records As String
            Public Property Timestamp As Date
            Public Property Quantity As Integer
            Public Property Description As String
        End Class

        ''' <summary>
        ''' Used for both Reading and Measurement; each stays Nothing until set.
        ''' </summary>
        Public Class ReadingRecord
            Public Property Code As Integer
            Public Property Description As String
            Public Property ObservedDate As Date
            Public Property Unit As String
            Public Property Value As Double
            Public Property Name As String
            Public Property Status As String
            Public Property Remarks As String
        End Class

        Public Property ObsType As ObservationType
        ''' <summary>
        ''' Set when the object is made, by either constructor, not when the scan happened.
        ''' </summary>
        Public Property Timestamp As Date = Date.Now
        Public Property StationName As String
        Public Property ReaderName As String
        Public Property Antenna As Integer
        Public Property ReadCount As Integer
        Public Property Identifier As Integer
        Public Property RFIDEPC As String
        Public Property SerializedTID As String
        Public Property Payload As String
        Public Property Status As Integer
        Public Property Code1 As String
        Public Property FoundUser As String
        Public Property OurUser As String
        Public Property UserId As String
        Public Property ErrorCode As Integer
        Public Property ComponentWidth As Double
        Public Property ComponentHeight As Double
        Public Property Location As LocationRecord
        Public Property Reading As ReadingRecord
        Public Property Measurement As ReadingRecord

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Only Antenna, RFIDEPC, ReadCount and ObsType are filled; Epc must not be Nothing, and
        ''' RFIDEPC keeps whatever its ToString returns.
        ''' </summary>
        Public Sub New(ByVal AntennaPort As Integer, ByVal Epc As Evvero.EvveroP128, ByVal Count As Integer, ByVal Type As ObservationType)
            Antenna = AntennaPort
            RFIDEPC = Epc.ToString()
            ReadCount = Count
            ObsType = Type
        End Sub

        Public Overrides Function ToString() As String
            ' Unset fields print as empty text and Timestamp uses the current culture, e.g.
            ' "RFIDLabel Dock1 <epc text> <date and time>".
            Return String.Format("{0} {1} {2} {3}", ObsType, StationName, RFIDEPC, Timestamp)
        End Function

    End Class

End Namespace
