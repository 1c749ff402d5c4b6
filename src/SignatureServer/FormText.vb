Namespace SignatureServer
''' <summary>
''' Text input for a text field of the document; OK and Abbrechen set the DialogResult.
''' </summary>
Public Class FormText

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
