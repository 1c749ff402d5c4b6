Imports System.Text.RegularExpressions

Namespace SignatureServer
Public Class FormPlzOrt
    Private formHelper As PathHelper.FormState = New PathHelper.FormState()

    Public Sub New()
        InitializeComponent()
        formHelper.ReadKeyboard()
        txtBoxPlz.Focus()

        ' Each time the form is activated, it is raised and focus returns to the postal code box.
        AddHandler Me.Activated, AddressOf BrieffensterInVordergrund

    End Sub

    Private Sub BrieffensterInVordergrund(ByVal sender As Object, ByVal e As EventArgs)

        Me.BringToFront()
        Me.Focus()
        Me.txtBoxPlz.Focus()
    End Sub

    Public Property Caption() As String
        Get
            Return Me.labelInfo.Text
        End Get
        Set(ByVal value As String)
            labelInfo.Text = value
        End Set
    End Property

    Private Sub buttonOK_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' OK needs a trimmed postal code of 4 or 5 digits and a non-blank town: "1010" with "Wien"
        ' passes, while "123" fails. The same message appears when only the town is blank.
        If System.Text.RegularExpressions.Regex.IsMatch(txtBoxPlz.Text.Trim, "^[0-9]{4,5}$") AndAlso textBoxOrt.Text.Trim.Length > 0 Then
            DialogResult = DialogResult.OK
        Else
            MessageBox.Show("Postleitzahl muss eine 4-5 stellige Nummer sein.", "Ungültige Postleitzahl", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    Private Sub buttonCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Public Property PlzOrt As String
        Get
            ' The trimmed parts are joined by one space, so "1000" and "Wien" give "1000 Wien".
            Return txtBoxPlz.Text.Trim & " " & textBoxOrt.Text.Trim

        End Get
        Set(value As String)
            ' The value is split on single spaces; a value with no space leaves both boxes as they
            ' were.
            Dim splitstringArray As String() = value.Split(" "c)
            ' If the first token is all digits, it becomes the postal code and the rest, leading
            ' space included, becomes the town: "1000 Wien" gives "1000" and " Wien", and the
            ' getter trims that space. A first token of any length of digits is accepted here; the
            ' 4 to 5 digit rule is applied only on OK. Otherwise the postal code is cleared and
            ' the whole value goes to the town.
            If splitstringArray.Length > 1 Then
                '1000 Wien

                If System.Text.RegularExpressions.Regex.IsMatch(splitstringArray(0).Trim, "^[0-9]+$") Then
                    txtBoxPlz.Text = splitstringArray(0).Trim
                    textBoxOrt.Text = value.Remove(0, splitstringArray(0).Length)
                Else
                    txtBoxPlz.Text = ""
                    textBoxOrt.Text = value
                End If
            End If
        End Set
    End Property


    Private Sub FormPlzOrt_FormClosed(sender As Object, e As FormClosedEventArgs)
        ' The keyboard is closed whatever result the dialog ends with.
        formHelper.CloseKeyboard()
    End Sub

    Private Sub FormPlzOrt_Click(sender As Object, e As EventArgs)
    End Sub

    Private Sub btn_RefreshPic_Click(sender As Object, e As EventArgs)
        formHelper.ShowKeyboard()
    End Sub


    Private Sub txtBoxPlz_KeyPress(sender As Object, e As KeyPressEventArgs)
        If e.KeyChar = vbCr Then
            e.Handled = True
            ' Enter in the postal code box shows the keyboard again rather than confirming the
            ' dialog.
            btn_RefreshPic_Click(sender, Nothing)
        End If
    End Sub

    Private Sub textBoxOrt_KeyPress(sender As Object, e As KeyPressEventArgs)
        If e.KeyChar = vbCr Then
            e.Handled = True
            ' Enter in the town box also shows the keyboard again instead of pressing OK.
            btn_RefreshPic_Click(sender, Nothing)
        End If
    End Sub

End Class
End Namespace
