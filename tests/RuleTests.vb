Imports System.Security.Cryptography
Imports System.Text
Imports RenleTro
Imports RenleTro.CabineTRACK.Evvero.Core

Public Class RuleTests

    ''' <summary>
    ''' A licence gives a station key only when signed with the product's key: one signed with
    ''' another key, one for another product's name, and text that is no licence give none.
    ''' </summary>
    <Fact>
    Public Sub LicenseContext_RefusesLicencesItCannotVerify()
        Using Other As New RSACryptoServiceProvider(1024)
            Dim Data() As Byte = Encoding.UTF8.GetBytes("System;KEY-01")
            Dim Signed As String = Convert.ToBase64String(Data) & "." & Convert.ToBase64String(Other.SignData(Data, CryptoConfig.MapNameToOID("SHA256")))
            Dim Key As RSAParameters = Other.ExportParameters(False)
            Dim Blob As New List(Of Byte) From {0, 0, 2, CByte(Key.Modulus.Length And &HFF), CByte(Key.Modulus.Length >> 8)}
            Blob.AddRange(Key.Modulus)
            Blob.AddRange({CByte(Key.Exponent.Length), CByte(0)})
            Blob.AddRange(Key.Exponent)
            Dim OtherBlob As String = Convert.ToBase64String(Blob.ToArray())
            Assert.Equal("KEY-01", New LicenseContext(Signed, "System", OtherBlob).StationKey)
            Assert.Null(New LicenseContext(Signed, "Other", OtherBlob).StationKey)
            Assert.Null(New LicenseContext(Signed, "System", ProductKey).StationKey)
            Assert.Null(New LicenseContext("QUJD.REVG", "System", ProductKey).StationKey)
        End Using
    End Sub

    ''' <summary>
    ''' The product's public key, as the core service holds it.
    ''' </summary>
    Private Shared ReadOnly Property ProductKey As String
        Get
            Return CStr(GetType(CabineTRACK.Evvero.Core.CabineTRACKCoreService).GetField("EncodedBlob", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing))
        End Get
    End Property

    ''' <summary>
    ''' A status event keeps the old status even when the station's status object is then
    ''' updated, and tells which parts changed.
    ''' </summary>
    <Fact>
    Public Sub StationStatusEvent_ComparesWithTheStatusBeforeTheUpdate()
        Dim Current As New StationStatus With {.IsEnabled = True}
        Dim Change As New StationStatusEvent(New StationMaster(), Current, New StationStatus With {.IsEnabled = True, .IsOnLine = True})
        Current.Update(Change.NewStatus)
        Assert.True(Change.IsOnLineChanged)
        Assert.False(Change.IsEnabledChanged)
        Assert.True(Change.IsStatusChanged)
    End Sub

End Class
