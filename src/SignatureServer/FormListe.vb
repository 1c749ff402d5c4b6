' OK and Cancel set DialogResult, which closes a form shown with ShowDialog and returns that
' choice to the caller. Caption passes straight through to label1's text, and ListBoxItem pairs
' the displayed text with a separate index string.
Namespace SignatureServer
Public Class FormListe

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Public Property Caption As String
        Get
            Return label1.Text
        End Get
        Set(value As String)
            label1.Text = value

        End Set
    End Property

    ''' <summary>
    ''' Index is never displayed; only Text is shown.
    ''' </summary>
    Public Class ListBoxItem
        Public Text As String = ""
        Public Index As String = ""

        ''' <summary>
        ''' When Index is omitted it stays an empty string.
        ''' </summary>
        Sub New(ByVal Text As String, Optional ByVal Index As String = "")
            Me.Text = Text
            Me.Index = Index
        End Sub

        ''' <summary>
        ''' ListBox calls ToString to draw each item, so the list shows Text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Text.ToString
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            ' Matches a String equal to Text, and the item itself.
            Return Text.Equals(obj) OrElse MyBase.Equals(obj)
        End Function
    End Class
End Class
End Namespace
