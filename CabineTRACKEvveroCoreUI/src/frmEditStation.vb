Imports RenleTro.Windows.Forms
Imports System.Text
Imports RenleTro.CabineTRACK.Evvero.Core

Public Class frmEditStation

#Region " Constants "

    ''' <summary>
    ''' A letter followed by up to 17 letters, digits, '_' or '-', so 18 characters at most; for
    ''' example "Bay_01" matches and "1Bay" does not.
    ''' </summary>
    Private Const ValidStationNameRegEx As String = "^[A-Za-z][A-Za-z0-9_-]{0,17}$"
    Private Const ValidPrivateKeyRegEx As String = "^[A-Za-z0-9/+]{1,100}$"
    Private Const ValidPublicKeyRegEx As String = "^[A-Za-z0-9+/=]{1,1250}$"

#End Region

#Region " Private Variables "

    Private m_StnConfig As StationMaster
    Private ReadOnly m_StnList As List(Of StationMaster)
    Private m_FormValidator As FormValidator

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Pass Nothing as StnConfig to add a station. StnList must hold every existing station,
    ''' including the one being edited, because the duplicate checks scan it.
    ''' </summary>
    Public Sub New(ByVal StnConfig As StationMaster, ByVal StnList As List(Of StationMaster))

        ' This call is required by the designer.
        InitializeComponent()

        ' And set the local station.
        m_StnConfig = StnConfig
        m_StnList = StnList

    End Sub

#End Region

#Region " Properties "

    Public Property StnConfig() As StationMaster
        Get
            Return m_StnConfig
        End Get
        Set(value As StationMaster)
            m_StnConfig = value
        End Set
    End Property

#End Region

#Region " Event Handlers "

    Protected Overrides Sub OnLoad(e As System.EventArgs)
        MyBase.OnLoad(e)

        ' Set the title.
        Me.Text = String.Format((If(m_StnConfig IsNot Nothing, My.Resources.strEditStationTitle, My.Resources.strNewStationTitle)), Application.ProductName)

        ' And set up the validators.
        SetupValidators()

    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click

        ' Has anything changed?
        If m_FormValidator.HasChanged() Then

            ' Does the entered station name already exist?
            If ConfirmUniqueStation() Then

                ' Store the station config.
                StoreStationConfig()

                ' And update the status.
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()

            End If
        End If

    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub HandleControlValidated(Ctrl As Control, bValid As Boolean)

        ' Only allow the entries to be accepted when they are valid.
        btnOK.Enabled = bValid

    End Sub

#End Region

#Region " Methods "

    Private Sub SetupValidators()

        ' Create the form validator and the validated event handler.
        m_FormValidator = New FormValidator()
        AddHandler m_FormValidator.ControlValidated, AddressOf HandleControlValidated

        ' << ***** Checks Specific To The Station Name Control Box ***** >>

        ' The station name can only be entered for a new station.
        txtName.Enabled = (m_StnConfig Is Nothing)

        ' We will need this when it's time to validate and bind the fields.
        Dim ValidateAgainst As StationMaster = New StationMaster()
        ' An edit validates against the stored values, so HasChanged compares with them. A new
        ' station compares with a blank StationMaster.
        If m_StnConfig IsNot Nothing Then
            ValidateAgainst = m_StnConfig
        End If

        m_FormValidator.IsNotEmpty(Me.txtName, ValidateAgainst.Name, My.Resources.strRequiredFieldErrorMessage, True)

        ' << ***** Checks Specific To The Description Control Box ***** >>

        m_FormValidator.IsNotEmpty(Me.txtDescription, ValidateAgainst.Description, My.Resources.strRequiredFieldErrorMessage, False)

        ' << ***** Checks Specific To The IP Address Control Boxes ***** >>

        m_FormValidator.IsIPAddress(Me.txtIPAddress, ValidateAgainst.IPAddress)

        ' << ***** Checks Specific To The Activation Key Control Box ***** >>

        ' Setup a custom validator.
        m_FormValidator.CustomRegEx(Me.rtxActivationKey, ValidateAgainst.ActivationKey, New FormValidator.CustomValidator(AddressOf ValidateActivationKey), False)

        ' << ***** Checks Specific To The Evaluation Key Control Box ***** >>

        ' Actually bound - could be left empty
        m_FormValidator.IsNotEmpty(Me.rtxLicenseKey, ValidateAgainst.LicenseKey, My.Resources.strRequiredFieldErrorMessage, False)

    End Sub

    Protected Function ValidateActivationKey(ByVal Ctrl As Control) As Boolean

        ' A blank activation key is accepted because the field is optional.
        If String.IsNullOrWhiteSpace(Ctrl.Text) Then
            Return True
        Else

            ' Extract the text from the given control.
            Dim strActivationKey As String = Trim(Ctrl.Text)

            ' And check the decoded key for validity.
            Ctrl.Text = strActivationKey
            ' The trimmed text is written back into the control because StoreStationConfig saves
            ' the activation key without trimming it. The key is rejected when the first field of
            ' the decoded text is blank or decoding fails.
            If String.IsNullOrWhiteSpace(DecodeActivationKey(strActivationKey)) Then
                Return False
            Else
                Return True
            End If

        End If

    End Function

    Private Function DecodeActivationKey(ByVal strActivation As String) As String

        Dim strResult As String = Nothing

        ' Text that is not Base64 throws here, gets logged, and yields Nothing, so the key is
        ' rejected instead of the error propagating.
        Try

            ' Get the Base64 encoded data.
            Dim DecodedKey As Byte() = Convert.FromBase64String(strActivation)

            ' And now decode it into the parameters.
            Dim strParameters As String = ASCIIEncoding.ASCII.GetString(DecodedKey)

            Dim SplitPattern As Char() = New Char(0) {}
            SplitPattern(0) = ";"c

            Dim Parameters As String() = strParameters.Split(SplitPattern)

            If Parameters.Count > 0 Then
                ' The first field is the text before the first ';'. For example, decoded text
                ' "abc;def" gives "abc".
                strResult = Parameters(0)
            Else
                strResult = Nothing
            End If

        Catch ex As Exception
            RenleTro.Logger.Log(RenleTro.Logger.LogLevel.Error, "Error decoding activation Key '{0}'.{1}", strActivation, ex.Message)
        End Try

        Return strResult

    End Function

    Private Function ConfirmUniqueStation() As Boolean

        ' Get the entered station name and system address.
        Dim strTargetStation As String = Trim(txtName.Text)
        Dim strTargetSystem As String

        ' A new station must not reuse the name of an existing one.
        If txtName.Enabled Then

            ' Check for the new target name in the master list.
            For Each ScanStation As StationMaster In Me.m_StnList

                ' Names are compared without regard to case, so "Bay1" clashes with "BAY1".
                If (String.Compare(strTargetStation, ScanStation.Name, True) = 0) Then
                    MessageBox.Show(String.Format(My.Resources.strStationAlreadyDefined, strTargetStation), My.Resources.strErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
            Next

        End If

        ' And no other station may use the same system address.
        strTargetSystem = Trim(txtIPAddress.Text)
        ' A blank address is never checked for duplicates.
        If String.Compare(strTargetSystem, String.Empty, True) <> 0 Then

            For Each OtherStation As StationMaster In Me.m_StnList

                ' Stations with the entered name are skipped, so an edited station does not clash
                ' with its own stored address.
                If (String.Compare(strTargetStation, OtherStation.Name, True) <> 0) Then
                    If (String.Compare(strTargetSystem, OtherStation.IPAddress, True) = 0) Then
                        MessageBox.Show(String.Format("The IP address '{0}' is already in use by another station and cannot be assigned to '{1}'.", strTargetSystem, strTargetStation), My.Resources.strErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return False
                    End If
                End If
            Next

        End If

        ' And we're done.
        Return True

    End Function

    ''' <summary>
    ''' This replaces m_StnConfig with a new instance rather than updating the one passed in.
    ''' Callers must read StnConfig afterwards.
    ''' </summary>
    Private Sub StoreStationConfig()

        ' Make sure that we return an appropriate status.
        If m_FormValidator.HasChanged() Then

            ' Allocate a new master.
            m_StnConfig = New StationMaster()

            ' And store the properties.
            m_StnConfig.Name = Trim(txtName.Text)
            m_StnConfig.Description = Trim(txtDescription.Text)
            m_StnConfig.IPAddress = Trim(txtIPAddress.Text)

            m_StnConfig.ActivationKey = (rtxActivationKey.Text)
            m_StnConfig.LicenseKey = (rtxLicenseKey.Text)

        End If

    End Sub

#End Region

End Class
