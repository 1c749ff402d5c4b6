Namespace SignatureServer
Public Class FormGender
    Private formHelper As PathHelper.FormState = New PathHelper.FormState()

    Public Sub New()
        InitializeComponent()
        ' The item order matters: index 0 is the placeholder, and the Value setter selects entries
        ' by their exact text, so these strings must match the texts it maps to.
        comboBoxSelect.Items.Clear()
        comboBoxSelect.Items.Add("<Bitte auswählen>")
        comboBoxSelect.Items.Add("Frau")
        comboBoxSelect.Items.Add("Herr")

        comboBoxSelect.SelectedIndex = 0
    End Sub

    Private Sub buttonOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub buttonCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Public Property Value() As String
        Get
            ' The result is the selected text between square brackets, after a looked-up resource
            ' string; with the placeholder selected, that placeholder text is returned too.
            Return "[" & ResourceStrings.LookupString(19347) & comboBoxSelect.Text & "]"
        End Get
        Set(ByVal value As String)
            ' Only a non-empty value that starts with "[", ends with "]" and has an "=" after its
            ' first character changes the selection; any other input leaves the current choice
            ' alone.
            If value.Length > 0 Then
                If value(0) = "[" AndAlso value(value.Length - 1) = "]" Then
                    If value.IndexOf("=") > 0 Then

                        ' This takes the text between the first "=" and the closing bracket: for
                        ' "[x=Frau]" the "=" is at 2 and the length is 8, so Substring(3, 4) gives
                        ' "Frau".
                        Dim checkstring As String = value.Substring(value.IndexOf("=") + 1, value.Length - value.IndexOf("=") - 2)
                        ' Three resource strings are translated to item texts; any other text is
                        ' looked up unchanged.
                        Select Case checkstring
                            Case ResourceStrings.LookupString(26511)
                                checkstring = "<Bitte auswählen>"
                            Case ResourceStrings.LookupString(26509)
                                checkstring = "Frau"
                            Case ResourceStrings.LookupString(26507)
                                checkstring = "Herr"
                        End Select
                        ' A text that is not an item gives -1, and setting SelectedIndex to -1
                        ' clears the selection.
                        Dim iindex As Integer = comboBoxSelect.Items.IndexOf(checkstring)
                        comboBoxSelect.SelectedIndex = iindex
                    End If
                End If
            End If
        End Set
    End Property


    Private Sub comboBoxSelect_KeyPress(sender As Object, e As KeyPressEventArgs)
        ' Enter is consumed so that the combo box does not handle it, and it acts like the OK
        ' button.
        If e.KeyChar = vbCr Then
            e.Handled = True
            buttonOK_Click(sender, Nothing)
        End If
    End Sub

    Private Sub btn_RefreshPic_Click(sender As Object, e As EventArgs)
        formHelper.ShowKeyboard()
    End Sub

    Public Property Caption() As String
        Get
            Return labelInfo.Text
        End Get
        Set(ByVal value As String)
            labelInfo.Text = value
        End Set
    End Property
End Class
End Namespace
