Imports System.Security.Cryptography
Imports System.Text

Namespace RenleTro

    ''' <summary>
    ''' Reads a station licence: Base64 of "product;stationkey" and Base64 of its RSA signature
    ''' (PKCS#1 v1.5, SHA-256), joined by '.'. StationKey is set only when the product matches and
    ''' the signature verifies against the product's public key; otherwise it stays Nothing.
    ''' The key blob holds a 3-byte header, then the modulus and the exponent, each behind its
    ''' length as a little-endian 16-bit number.
    ''' </summary>
    Public Class LicenseContext

        Public ReadOnly Property StationKey As String

        Public Sub New(ByVal License As String, ByVal Product As String, ByVal PublicKeyBlob As String)
            Try
                Dim Parts() As String = License.Trim().Split("."c)
                If Parts.Length <> 2 Then Return
                Dim Data() As Byte = Convert.FromBase64String(Parts(0))
                Dim Signature() As Byte = Convert.FromBase64String(Parts(1))
                Using Rsa As New RSACryptoServiceProvider()
                    Rsa.ImportParameters(ReadKey(Convert.FromBase64String(PublicKeyBlob)))
                    If Not Rsa.VerifyData(Data, CryptoConfig.MapNameToOID("SHA256"), Signature) Then Return
                End Using
                Dim Fields() As String = Encoding.UTF8.GetString(Data).Split(";"c)
                If Fields.Length < 2 OrElse Fields(0) <> Product OrElse String.IsNullOrEmpty(Fields(1)) Then Return
                _StationKey = Fields(1)
            Catch ex As Exception
                Logger.Log(Logger.LogLevel.Warn, "Licence not readable: {0}", ex.Message)
            End Try
        End Sub

        Private Shared Function ReadKey(ByVal Blob() As Byte) As RSAParameters
            Dim Pos As Integer = 3
            Dim Key As New RSAParameters()
            Key.Modulus = ReadField(Blob, Pos)
            Key.Exponent = ReadField(Blob, Pos)
            Return Key
        End Function

        Private Shared Function ReadField(ByVal Blob() As Byte, ByRef Pos As Integer) As Byte()
            Dim Length As Integer = Blob(Pos) Or (CInt(Blob(Pos + 1)) << 8)
            Dim Field(Length - 1) As Byte
            Array.Copy(Blob, Pos + 2, Field, 0, Length)
            Pos += 2 + Length
            Return Field
        End Function

    End Class

End Namespace
