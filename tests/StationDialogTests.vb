Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms
Imports CabineTRACK.Evvero.CoreUI
Imports RenleTro.CabineTRACK.Evvero.Core

''' <summary>
''' The rules of the station dialog, worked through the form itself as a user would: each test
''' opens frmEditStation on a thread of its own (WinForms keeps its UI on one thread), fills its
''' boxes and clicks OK. A warning box that OK opens is closed by a timer, which notes its caption.
''' </summary>
Public Class StationDialogTests

    ''' <summary>
    ''' Builds a fresh list on each call, so no test sees another test's changes. The duplicate test
    ''' collides with both entries: with Bay_01 by name and with Bay_03 by address 192.168.1.23.
    ''' </summary>
    Private Shared Function Stations() As List(Of StationMaster)
        Return New List(Of StationMaster) From {
            New StationMaster With {.Name = "Bay_01", .Description = "Loading bay 1", .IPAddress = "192.168.1.21"},
            New StationMaster With {.Name = "Bay_03", .Description = "Loading bay 3", .IPAddress = "192.168.1.23"}}
    End Function

    ''' <summary>
    ''' Opens the dialog for a new station (EditIndex -1) or to edit one of Stations() and runs the
    ''' steps on the dialog's own thread.
    ''' </summary>
    Private Shared Sub WithDialog(ByVal EditIndex As Integer, ByVal Steps As Action(Of frmEditStation, List(Of StationMaster)))
        ' Assertions thrown inside the steps surface on the UI thread. They are captured here and
        ' rethrown at the end on the test thread, keeping their original stack, so the test fails
        ' with the real assertion.
        Dim Failure As ExceptionDispatchInfo = Nothing
        Dim UiThread As New Thread(Sub()
                                       Try
                                           Dim List As List(Of StationMaster) = Stations()
                                           ' For an edit, the station passed in is the same object
                                           ' held in List. That is why the edit test can assert,
                                           ' with Assert.Same, that nothing was copied.
                                           Using Dlg As New frmEditStation(If(EditIndex < 0, Nothing, List(EditIndex)), List)
                                               ' Show is non-modal and returns at once, so the
                                               ' steps run against the open form. The Using block
                                               ' disposes the form after the steps end, even when
                                               ' they throw.
                                               Dlg.Show()
                                               Steps(Dlg, List)
                                           End Using
                                       Catch ex As Exception
                                           Failure = ExceptionDispatchInfo.Capture(ex)
                                       End Try
                                   End Sub)
        ' WinForms controls need a single-threaded apartment, and the thread has to be set to it
        ' before Start.
        UiThread.SetApartmentState(ApartmentState.STA)
        UiThread.Start()
        ' Join blocks until the steps have finished, so Failure is complete when it is read on the
        ' next line.
        UiThread.Join()
        If Failure IsNot Nothing Then Failure.Throw()
    End Sub

    Private Shared Function Box(ByVal Dlg As Form, ByVal Name As String) As Control
        ' Looks the control up by its Name among the form's direct children; a name that isn't
        ' found there gives Nothing.
        Return Dlg.Controls(Name)
    End Function

    Private Shared Sub Enter(ByVal Dlg As Form, ByVal ParamArray NamesAndTexts() As String)
        ' Reads the arguments as name/text pairs. For example, ("txtName", "Bay_02") sets txtName
        ' to Bay_02. An odd count would index past the end.
        For i As Integer = 0 To NamesAndTexts.Length - 1 Step 2
            Box(Dlg, NamesAndTexts(i)).Text = NamesAndTexts(i + 1)
        Next
    End Sub

    Private Shared Function OKEnabled(ByVal Dlg As Form) As Boolean
        Return Box(Dlg, "btnOK").Enabled
    End Function

    ''' <summary>
    ''' Clicks OK and returns the caption of the message box it opened, or Nothing.
    ''' </summary>
    Private Shared Function ClickOK(ByVal Dlg As Form) As String
        Dim Caption As String = Nothing
        ' A WinForms timer ticks only while this thread pumps messages. A modal box opened by OK
        ' runs its own message loop, so the tick fires there, closes the box, and PerformClick can
        ' return.
        Using Watch As New System.Windows.Forms.Timer With {.Interval = 50}
            AddHandler Watch.Tick, Sub()
                                       ' Only modal forms other than the dialog count. ToList
                                       ' copies the matches first, because Close changes OpenForms
                                       ' while it is being walked.
                                       For Each Shown As Form In Application.OpenForms.Cast(Of Form).Where(Function(F) F IsNot Dlg AndAlso F.Modal).ToList()
                                           Caption = Shown.Text
                                           Shown.Close()
                                       Next
                                   End Sub
            Watch.Start()
            DirectCast(Box(Dlg, "btnOK"), Button).PerformClick()
        End Using
        ' Stays Nothing when no modal form appeared before the Using block disposed the timer.
        Return Caption
    End Function

    <Fact>
    Public Sub NewStationIsReturnedAsEntered()
        WithDialog(-1, Sub(Dlg, List)
                           Enter(Dlg, "txtName", "Bay_02", "txtDescription", "Loading bay 2", "txtIPAddress", "192.168.1.22")
                           Assert.Null(ClickOK(Dlg))
                           Assert.Equal(DialogResult.OK, Dlg.DialogResult)
                           Dim Stn As StationMaster = Dlg.StnConfig
                           ' A new station entered with no keys comes back with empty strings for
                           ' ActivationKey and LicenseKey.
                           Assert.Equal({"Bay_02", "Loading bay 2", "192.168.1.22", "", ""}, {Stn.Name, Stn.Description, Stn.IPAddress, Stn.ActivationKey, Stn.LicenseKey})
                       End Sub)
    End Sub

    <Fact>
    Public Sub OKIsEnabledOnlyWhileNameAndAddressAreValid()
        WithDialog(-1, Sub(Dlg, List)
                           Assert.False(OKEnabled(Dlg))
                           Enter(Dlg, "txtName", "Bay_02")
                           Assert.True(OKEnabled(Dlg))
                           ' An address with only three dotted parts turns OK off again even
                           ' though the name is still valid.
                           Enter(Dlg, "txtIPAddress", "192.168.1")
                           Assert.False(OKEnabled(Dlg))
                           ' A name made only of spaces counts as empty.
                           Enter(Dlg, "txtIPAddress", "192.168.1.22", "txtName", "  ")
                           Assert.False(OKEnabled(Dlg))
                       End Sub)
    End Sub

    <Fact>
    Public Sub ActivationKeyMustBeBase64WithAFirstField()
        WithDialog(-1, Sub(Dlg, List)
                           Enter(Dlg, "txtName", "Bay_02", "rtxActivationKey", "not a key!")
                           Assert.False(OKEnabled(Dlg))
                           ' The text is valid base64, but its decoded text has nothing before the
                           ' first semicolon, so it is still refused.
                           Enter(Dlg, "rtxActivationKey", Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(";2030-01-01")))
                           Assert.False(OKEnabled(Dlg))
                           Dim Key As String = Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("BAY02;2030-01-01"))
                           ' Spaces around the key are accepted, and the stored key is the trimmed
                           ' one, as the assertion on Key below shows.
                           Enter(Dlg, "rtxActivationKey", " " & Key & " ")
                           Assert.True(OKEnabled(Dlg))
                           Assert.Null(ClickOK(Dlg))
                           Assert.Equal(Key, Dlg.StnConfig.ActivationKey)
                       End Sub)
    End Sub

    <Fact>
    Public Sub DuplicateNameOrAddressIsRefusedWithAWarning()
        WithDialog(-1, Sub(Dlg, List)
                           ' BAY_01 differs from Bay_01 only in case, yet it is still refused as a
                           ' duplicate.
                           Enter(Dlg, "txtName", "BAY_01")
                           Assert.Equal("Error", ClickOK(Dlg))
                           Enter(Dlg, "txtName", "Bay_02", "txtIPAddress", "192.168.1.23")
                           Assert.Equal("Error", ClickOK(Dlg))
                           ' After a refused OK, the dialog stays open, its result stays None and
                           ' StnConfig stays Nothing.
                           Assert.True(Dlg.Visible)
                           Assert.Equal(DialogResult.None, Dlg.DialogResult)
                           Assert.Null(Dlg.StnConfig)
                       End Sub)
    End Sub

    <Fact>
    Public Sub EditLocksTheNameAndStoresOnlyAChange()
        WithDialog(0, Sub(Dlg, List)
                          ' When editing, the name box is disabled, so the name can't be changed.
                          Assert.False(Box(Dlg, "txtName").Enabled)
                          Assert.Equal({"Bay_01", "Loading bay 1", "192.168.1.21"}, {"txtName", "txtDescription", "txtIPAddress"}.Select(Function(N) Box(Dlg, N).Text))
                          ' Clicking OK with nothing changed opens no box and leaves the dialog
                          ' open. StnConfig stays the original object.
                          Assert.Null(ClickOK(Dlg))
                          Assert.True(Dlg.Visible)
                          Assert.Same(List(0), Dlg.StnConfig)
                          ' Changing only the description is enough for OK to close with
                          ' DialogResult.OK.
                          Enter(Dlg, "txtDescription", "Bay one")
                          Assert.Null(ClickOK(Dlg))
                          Assert.Equal(DialogResult.OK, Dlg.DialogResult)
                          Assert.Equal({"Bay_01", "Bay one", "192.168.1.21"}, {Dlg.StnConfig.Name, Dlg.StnConfig.Description, Dlg.StnConfig.IPAddress})
                      End Sub)
    End Sub

End Class
