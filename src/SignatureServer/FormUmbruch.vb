Namespace SignatureServer
Public Class FormUmbruch

    ''' <summary>Das Textfeld, in das der Umbruch eingefügt wird.</summary>
    Public tx As TXTextControl.TextControl

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs)
        ' Der Seitenumbruch wird an der Eingabeposition eingefügt und ersetzt keinen markierten Text.
        tx.Selection.Length = 0
        tx.Selection.Text = ControlChars.FormFeed
    End Sub

End Class
End Namespace
