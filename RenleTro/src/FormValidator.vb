Imports System.Windows.Forms

Namespace RenleTro.Windows.Forms

    ''' <summary>
    ''' Checks the entry controls of a form as they are typed. Each check fills its control with the
    ''' value it is set up against, validates the control on every TextChanged and raises
    ''' ControlValidated, whose bValid is True only while every registered entry is valid. An
    ''' invalid entry shows its error message beside the control.
    ''' </summary>
    Public Class FormValidator

        Public Delegate Function CustomValidator(ByVal Ctrl As Control) As Boolean

        Public Event ControlValidated(ByVal Ctrl As Control, ByVal bValid As Boolean)

        Private Class Entry
            Public InitialValue As String
            Public ErrorMessage As String
            Public Check As CustomValidator
            Public IsValid As Boolean
        End Class

        Private ReadOnly m_Entries As New Dictionary(Of Control, Entry)
        Private ReadOnly m_ErrorProvider As New ErrorProvider()

        ''' <summary>
        ''' A required entry must hold more than white space; one that is not required may be left
        ''' empty and is only watched for changes.
        ''' </summary>
        Public Sub IsNotEmpty(ByVal Ctrl As Control, ByVal InitialValue As String, ByVal ErrorMessage As String, ByVal Required As Boolean)
            Register(Ctrl, InitialValue, ErrorMessage, Function(C) Not Required OrElse Not String.IsNullOrWhiteSpace(C.Text))
        End Sub

        ''' <summary>
        ''' An IPv4 address in dotted form, for example "192.168.1.20", or nothing.
        ''' </summary>
        Public Sub IsIPAddress(ByVal Ctrl As Control, ByVal InitialValue As String)
            Register(Ctrl, InitialValue, "Enter an IP address such as 192.168.1.20, or leave it empty.", AddressOf IsBlankOrIPv4)
        End Sub

        ''' <summary>
        ''' An empty entry is valid unless it is required; any other text must pass the validator.
        ''' </summary>
        Public Sub CustomRegEx(ByVal Ctrl As Control, ByVal InitialValue As String, ByVal Validator As CustomValidator, ByVal Required As Boolean)
            Register(Ctrl, InitialValue, "The entry is not valid.", Function(C) If(String.IsNullOrWhiteSpace(C.Text), Not Required, Validator(C)))
        End Sub

        ''' <summary>
        ''' True when any entry differs from the value it was set up against.
        ''' </summary>
        Public Function HasChanged() As Boolean
            Return m_Entries.Any(Function(E) E.Key.Text <> E.Value.InitialValue)
        End Function

        Private Sub Register(ByVal Ctrl As Control, ByVal InitialValue As String, ByVal ErrorMessage As String, ByVal Check As CustomValidator)
            m_Entries(Ctrl) = New Entry With {.InitialValue = If(InitialValue, String.Empty), .ErrorMessage = ErrorMessage, .Check = Check}
            Ctrl.Text = m_Entries(Ctrl).InitialValue
            AddHandler Ctrl.TextChanged, AddressOf HandleTextChanged
            ValidateControl(Ctrl)
        End Sub

        Private Sub HandleTextChanged(ByVal sender As Object, ByVal e As EventArgs)
            ValidateControl(DirectCast(sender, Control))
        End Sub

        Private Sub ValidateControl(ByVal Ctrl As Control)
            Dim Item As Entry = m_Entries(Ctrl)
            Item.IsValid = Item.Check(Ctrl)
            m_ErrorProvider.SetError(Ctrl, If(Item.IsValid, String.Empty, Item.ErrorMessage))
            RaiseEvent ControlValidated(Ctrl, m_Entries.Values.All(Function(E) E.IsValid))
        End Sub

        Private Shared Function IsBlankOrIPv4(ByVal Ctrl As Control) As Boolean
            Dim Text As String = Ctrl.Text.Trim()
            If Text.Length = 0 Then Return True
            Dim Parts As String() = Text.Split("."c)
            Dim Part As Byte
            Return Parts.Length = 4 AndAlso Parts.All(Function(P) P.Length > 0 AndAlso P.All(Function(Ch) Ch >= "0"c AndAlso Ch <= "9"c) AndAlso Byte.TryParse(P, Part))
        End Function

    End Class

End Namespace
