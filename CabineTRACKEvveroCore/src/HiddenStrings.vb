''' <summary>
''' The code's hidden strings and numbers. Their table is not part of this source, so every
''' lookup fails here; the operations that pass through them stop at that point.
''' </summary>
Friend NotInheritable Class StringTable
    Friend Shared Function GetString(ByVal Id As Integer) As String
        Throw New NotSupportedException("Hidden string " & Id & " is not available in this build.")
    End Function
End Class

Friend NotInheritable Class ConstantLookup
    Friend Shared Function GetValue(ByVal Id As Integer) As Integer
        Throw New NotSupportedException("Hidden constant " & Id & " is not available in this build.")
    End Function
End Class
