' The OK handler only closes the form and leaves DialogResult unset.
Namespace SignatureServer
Public Class FormInsertTable

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

End Class
End Namespace
