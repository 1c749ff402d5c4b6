Namespace SignatureServer
Public Class FormPassword
    Private formHelper As PathHelper.FormState = New PathHelper.FormState()

    Public Sub New()
        InitializeComponent()
        ' The keyboard is shown when the form is constructed, before it is displayed.
        formHelper.ShowKeyboard()
        textBoxPassword.Focus()

        ' Each time the form is activated, it is raised and focus returns to the password box.
        AddHandler Me.Activated, AddressOf BrieffensterInVordergrund

    End Sub

    Private Sub BrieffensterInVordergrund(ByVal sender As Object, ByVal e As EventArgs)
        Me.BringToFront()
        Me.Focus()
        Me.textBoxPassword.Focus()
    End Sub

    Public WriteOnly Property Caption() As String
        Set(ByVal value As String)
            Me.label1.Text = value
        End Set
    End Property

    ''' <summary>
    ''' The password is [Settings] Password of SignatureServer.ini beside the executable; while it is
    ''' missing or empty, no entry is valid.
    ''' </summary>
    Private Function PasswordIsValid(ByVal ergebnis As String) As Boolean
        ' The ini file is read again on every check, so a changed password is used without
        ' restarting.
        Dim kennwort As String = New Ini.IniFile(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.ExecutablePath), "SignatureServer.ini")).ReadString("Settings", "Password", "")
        If kennwort <> "" AndAlso ergebnis = kennwort Then
            Return True
        End If
        Return False
    End Function

    Private Sub buttonOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' A wrong password leaves the dialog open with no message, so the user can try again.
        If PasswordIsValid(textBoxPassword.Text) = True Then
            Me.DialogResult = DialogResult.OK
        End If
    End Sub

    Private Sub buttonCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub textBoxPassword_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Enter is consumed and acts like OK, which again closes the dialog only on a match.
        If e.KeyChar = vbCr Then
            e.Handled = True
            buttonOK_Click(sender, Nothing)
        End If
    End Sub

    Private Sub btn_RefreshPic_Click(sender As Object, e As EventArgs)
        formHelper.ShowKeyboard()
        ' Showing the keyboard can take focus away, so the password box is focused again
        ' afterwards.
        textBoxPassword.Focus()
    End Sub

    Private Sub FormPassword_FormClosed(sender As Object, e As FormClosedEventArgs)
        ' The keyboard is closed whatever result the dialog ends with.
        formHelper.CloseKeyboard()
    End Sub

End Class
End Namespace
