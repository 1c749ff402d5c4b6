Namespace SignatureServer
Public Class FormSign
    ''' <summary>The signature as drawn (black on white); Nothing when the window closed without strokes.</summary>
    Public mPrintBitmap As Bitmap = Nothing

    Public WriteOnly Property Caption() As String
        Set(ByVal value As String)
            Me.labelCaption.Text = value
        End Set
    End Property

    Public WriteOnly Property SignedBy() As String
        Set(ByVal value As String)
            Me.labelSignedBy.Text = value
        End Set
    End Property

    Private Sub buttonOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        mPrintBitmap = inkSecureSignature1.ToBitmap()
    End Sub

    Private Sub buttonClear_Click(ByVal sender As Object, ByVal e As EventArgs)
        inkSecureSignature1.Clear()
    End Sub

    ''' <summary>A copy of bitmap with its white background made transparent.</summary>
    Public Shared Function MakeTransparent(ByVal bitmap As Bitmap) As Bitmap
        Dim result As New Bitmap(bitmap)
        result.MakeTransparent(Color.White)
        Return result
    End Function
End Class
End Namespace
