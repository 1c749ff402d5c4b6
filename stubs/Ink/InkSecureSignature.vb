' Stand-in for the signature capture control built on the ink API and its data class
' (namespace MideTro, as BiometricEncryptionProviderForInk uses it): records mouse/pen strokes
' into an Ink, shows the signer's name, renders the strokes; not the real product.
Imports System.IO
Imports System.Xml.Serialization

Namespace MideTro

    ''' <summary>A captured signature: signer, signing time, the ink's bytes and the encryption results.</summary>
    Public Class InkSecureSignatureData
        Public Property Signer As String
        Public Property SignedOn As DateTime
        Public Property InkSecureSignature As Byte()
        Public Property InkWashedSignature As Byte()
        Public Property HardwareInfo As String
        Public Property BiometricEncryptionSubmittedOn As DateTime
        Public Property BiometricEncryptionCompletedOn As DateTime
        Public Property EncryptedBiometricData As Byte()
    End Class

    Public Class InkSecureSignature
        Inherits UserControl

        Private ReadOnly ink As New Microsoft.Ink.Ink
        Private current As List(Of Point)
        Private signedOn As DateTime
        Private mSigner As String = ""

        Public Sub New()
            BackColor = Color.White
            BorderStyle = BorderStyle.FixedSingle
            DoubleBuffered = True
        End Sub

        Public Property Signer As String
            Get
                Return mSigner
            End Get
            Set(value As String)
                mSigner = value
                Invalidate()
            End Set
        End Property

        ''' <summary>The signature as XML (XmlSerializer) of an InkSecureSignatureData.</summary>
        Public ReadOnly Property Value As String
            Get
                Dim data As New InkSecureSignatureData With {.Signer = mSigner, .SignedOn = signedOn,
                    .InkSecureSignature = ink.Save(Microsoft.Ink.PersistenceFormat.InkSerializedFormat, Microsoft.Ink.CompressionMode.Default)}
                Using sw As New StringWriter
                    Dim xs As New XmlSerializer(GetType(InkSecureSignatureData))
                    xs.Serialize(sw, data)
                    Return sw.ToString()
                End Using
            End Get
        End Property

        Public Sub Clear()
            ink.Strokes.Clear()
            Invalidate()
        End Sub

        ''' <summary>The strokes in black on white at the control's size; Nothing when nothing was drawn.</summary>
        Public Function ToBitmap() As Bitmap
            If ink.Strokes.Count = 0 Then Return Nothing
            Dim bmp As New Bitmap(ClientSize.Width, ClientSize.Height)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                DrawStrokes(g)
            End Using
            Return bmp
        End Function

        Private Sub DrawStrokes(g As Graphics)
            Using pen As New Pen(Color.Black, 2)
                For Each s In ink.Strokes
                    Dim pts = s.GetFlattenedBezierPoints(0)
                    If pts.Length > 1 Then g.DrawLines(pen, pts) Else g.FillRectangle(Brushes.Black, pts(0).X, pts(0).Y, 2, 2)
                Next
            End Using
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            If e.Button = MouseButtons.Left Then current = New List(Of Point) From {e.Location}
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            If current Is Nothing Then Return
            current.Add(e.Location)
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            If current Is Nothing Then Return
            ink.CreateStroke(current.ToArray())
            current = Nothing
            signedOn = DateTime.Now
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim y = ClientSize.Height - 24
            e.Graphics.DrawLine(Pens.Gray, 10, y, ClientSize.Width - 10, y)
            e.Graphics.DrawString(mSigner, Font, Brushes.Gray, 10, y + 4)
            DrawStrokes(e.Graphics)
            If current IsNot Nothing AndAlso current.Count > 1 Then e.Graphics.DrawLines(Pens.Black, current.ToArray())
        End Sub
    End Class

End Namespace
