' Lets the user draw freehand strokes with the mouse over a background image, and returns the
' background and strokes flattened into one bitmap. MouseDown, MouseMove and MouseUp share the
' current path, the live Graphics and the scale factors, so they must run in that order. MouseUp
' records each finished stroke and repaints all kept strokes into the transparent overlay bitmap,
' which is shown as the picture box image. Undo and redo only move strokeIndex and repaint the
' strokes below it, and the next MouseDown discards those above it. Setting BackgroundImage
' resizes the box and the overlay to the image, and GetCompleteImage composes both layers.
Imports System.Drawing.Drawing2D

Namespace SignatureServer
Public Class FormDrawing
    ''' <summary>
    ''' Path is kept as PathData, the points and their types, so each repaint builds and disposes
    ''' its own GraphicsPath from it.
    ''' </summary>
    Private Structure Stroke
        Public Path As System.Drawing.Drawing2D.PathData
        Public PenColor As Color
        Public PenWidth As Integer
    End Structure

    Public Sub New()
        ' Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem Aufruf InitializeComponent() hinzu.

        cb_Brush.SelectedIndex = 4
        ' The panel's back colour is the pen colour read by the mouse handlers and preset in the
        ' colour dialog.
        panelColor.BackColor = Color.Red

        ' Overlay for strokes, sized to the box until a background image is set.
        my_Bitmap = New Bitmap(pictureBox1.Width, pictureBox1.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        pictureBox1.BackgroundImage = New Bitmap(pictureBox1.Width, pictureBox1.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        imageWidth = pictureBox1.Width : imageHeight = pictureBox1.Height
        Dim g As Graphics = Graphics.FromImage(pictureBox1.BackgroundImage)
        g.Clear(Color.White)
        g.Dispose()

        ' Until ShowCompleteImage runs, the box image is this opaque white bitmap, which hides the
        ' background; the first finished stroke or a new BackgroundImage replaces it with the
        ' transparent overlay.
        pictureBox1.Image = New Bitmap(pictureBox1.Width, pictureBox1.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        g = Graphics.FromImage(pictureBox1.Image)
        g.Clear(Color.White)
        g.Dispose()

    End Sub

    ''' <summary>
    ''' Runs only when the form is finalized, and releases the overlay and the last image handed out
    ''' by GetCompleteImage.
    ''' </summary>
    Protected Overrides Sub Finalize()
        If my_BitmapTemp IsNot Nothing Then
            my_BitmapTemp.Dispose()
            my_BitmapTemp = Nothing
        End If

        If my_Bitmap IsNot Nothing Then
            my_Bitmap.Dispose()
            my_Bitmap = Nothing
        End If

        MyBase.Finalize()
    End Sub

    Private my_Bitmap As Bitmap = Nothing
    Private my_BitmapTemp As Bitmap = Nothing

    ''' <summary>
    ''' Undo history in drawing order; strokes before strokeIndex are shown, and those from
    ''' strokeIndex on are kept for redo.
    ''' </summary>
    Private strokes As New List(Of Stroke)
    ''' <summary>
    ''' Size of the image GetCompleteImage produces; New sets it to the box size and the
    ''' BackgroundImage setter to the image size.
    ''' </summary>
    Private imageWidth As Integer = 0
    Private imageHeight As Integer = 0
    Private strokeIndex As Integer = 0
    ''' <summary>
    ''' Segments of the stroke in progress, in background-image pixel coordinates.
    ''' </summary>
    Private currentPath As Drawing2D.GraphicsPath = New GraphicsPath()
    ''' <summary>
    ''' Live surface on the picture box image, open from MouseDown to MouseUp.
    ''' </summary>
    Private drawGraphics As Graphics = Nothing
    Private isDrawing As Boolean = False

    Private Sub Pic_Box_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        Dim i As Integer

        ' Drops the undone strokes at index strokeIndex and above, so drawing after an undo ends
        ' the redo chain. Example: 5 strokes with strokeIndex 3 leaves strokes 0 to 2.
        For i = strokes.Count - 1 To 0 Step -1
            If strokeIndex <= i Then
                strokes.RemoveAt(i)
            End If
        Next

        isDrawing = True

        ' Maps box pixels to image pixels because the background is stretched. Example: an image
        ' 1000 wide in a box 676 wide gives scaleX about 1.479, so a click at x 101 starts at (101
        ' - 1) * 1.479, about 147.9.
        scaleX = CSng(pictureBox1.BackgroundImage.Width) / CSng(pictureBox1.Width)
        scaleY = CSng(pictureBox1.BackgroundImage.Height) / CSng(pictureBox1.Height)

        lastPoint = New PointF((e.X - 1) * scaleX,
                           (e.Y - 1) * scaleY)

        currentPath.Reset()

        ' Draws onto whatever the box currently shows: the white bitmap before the first stroke,
        ' the overlay after it.
        drawGraphics = Graphics.FromImage(pictureBox1.Image)
    End Sub

    Private Sub Pic_Box_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If isDrawing Then
            ' Each move extends the path from the previous point, and the same segment is painted
            ' at once so the line shows while dragging.
            currentPath.AddLine(lastPoint, New PointF(e.X * scaleX, e.Y * scaleY))
            Dim penWidth As Integer = 2
            ' The width comes from the brush combo text and is read again on each move and at
            ' MouseUp.
            Integer.TryParse(cb_Brush.Text, penWidth)
            Dim linePen As New Pen(panelColor.BackColor,
                            penWidth)
            drawGraphics.DrawLine(linePen,
                        lastPoint,
                        New PointF(e.X * scaleX, e.Y * scaleY))
            linePen.Dispose()

            lastPoint = New PointF(e.X * scaleX, e.Y * scaleY)
        End If

        ' Refreshes on every move, whether drawing or not.
        pictureBox1.Refresh()

    End Sub

    Private Sub Pic_Box_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        isDrawing = False

        ' Skips a release with no preceding press in this box, since drawGraphics is only made in
        ' MouseDown.
        If drawGraphics Is Nothing Then
            Exit Sub
        End If

        drawGraphics.Dispose()
        ' A tap without moving leaves an empty path, which GraphicsPath cannot be built from.
        If currentPath.PointCount = 0 Then Exit Sub

        Dim penWidth As Integer = 2
        Integer.TryParse(cb_Brush.Text, penWidth)

        ' The stroke keeps the colour and width in effect at release.
        Dim newStroke As New Stroke
        newStroke.Path = currentPath.PathData
        newStroke.PenColor = panelColor.BackColor
        newStroke.PenWidth = penWidth
        strokes.Add(newStroke)

        ' The overlay is cleared to transparent and every kept stroke repainted, which replaces
        ' the separate segments drawn during MouseMove with whole paths.
        Dim g As Graphics = Graphics.FromImage(my_Bitmap)
        If g IsNot Nothing Then
            g.Clear(Color.Transparent)
            Dim i As Integer
            For i = 0 To strokes.Count - 1
                Dim path As New GraphicsPath(strokes.Item(i).Path.Points, strokes.Item(i).Path.Types)
                Dim strokePen As New Pen(strokes.Item(i).PenColor, strokes.Item(i).PenWidth)
                g.DrawPath(strokePen,
                            path)
                strokePen.Dispose()
                path.Dispose()
            Next
            g.Dispose()
            g = Nothing
        End If

        ShowCompleteImage()

        pictureBox1.Refresh()

        ' The new stroke becomes the last shown one, so undo removes it first.
        strokeIndex = strokes.Count

    End Sub

    ''' <summary>
    ''' Makes the overlay the box image; the background image shows through its transparent pixels.
    ''' </summary>
    Private Sub ShowCompleteImage()

        pictureBox1.Image = my_Bitmap

    End Sub

    Private Sub bt_ZurueckSetzen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Hides the last shown stroke and repaints the rest; at 0 nothing is drawn. Example: with
        ' 3 strokes and strokeIndex 3, one undo gives 2 and repaints strokes 0 and 1.
        strokeIndex = strokeIndex - 1

        If strokeIndex < 0 Then
            strokeIndex = 0
        End If

        Dim g As Graphics = Graphics.FromImage(my_Bitmap)
        If g IsNot Nothing Then
            g.Clear(Color.Transparent)
            Dim i As Integer
            For i = 0 To strokes.Count - 1
                ' Only the first strokeIndex strokes are painted; the rest stay in the list for
                ' redo.
                If i >= strokeIndex Then
                    Exit For
                End If
                Dim path As New GraphicsPath(strokes.Item(i).Path.Points, strokes.Item(i).Path.Types)
                Dim strokePen As New Pen(strokes.Item(i).PenColor, strokes.Item(i).PenWidth)
                g.DrawPath(strokePen,
                            path)
                strokePen.Dispose()
                path.Dispose()
            Next

            g.Dispose()
            g = Nothing
        End If

        ShowCompleteImage()

        pictureBox1.Refresh()

    End Sub

    Private Sub bt_WiederHerstellen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Shows one more recorded stroke but never goes past the list end, so redo with nothing
        ' undone just repaints the same strokes.
        strokeIndex = strokeIndex + 1

        If strokeIndex > strokes.Count Then
            strokeIndex = strokes.Count
        End If

        Dim g As Graphics = Graphics.FromImage(my_Bitmap)
        If g IsNot Nothing Then
            g.Clear(Color.Transparent)
            Dim i As Integer
            For i = 0 To strokes.Count - 1
                If i >= strokeIndex Then
                    Exit For
                End If
                Dim path As New GraphicsPath(strokes.Item(i).Path.Points, strokes.Item(i).Path.Types)
                Dim strokePen As New Pen(strokes.Item(i).PenColor, strokes.Item(i).PenWidth)
                g.DrawPath(strokePen,
                            path)
                strokePen.Dispose()
                path.Dispose()
            Next

            g.Dispose()
            g = Nothing
        End If

        ShowCompleteImage()

        pictureBox1.Refresh()
    End Sub

    Private Sub FormDrawing_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' The form keeps 100 pixels below the picture box, and the box width follows the image
        ' aspect ratio. For example, an image 1000 by 500 in a box 338 high gives width 676.
        ' Auto-scaling in InitializeComponent resizes the box before it has a background image.
        If pictureBox1.BackgroundImage Is Nothing Then Exit Sub
        Dim formHeight As Integer = pictureBox1.Top + pictureBox1.Height + 100
        Me.Height = formHeight

        ' Here scaleY is box height over image height, the inverse of its meaning while drawing;
        ' MouseDown recomputes it before any stroke uses it.
        scaleY = CSng(pictureBox1.Height) / CSng(pictureBox1.BackgroundImage.Height)
        pictureBox1.Width = CInt(Fix(pictureBox1.BackgroundImage.Width * scaleY))

    End Sub

    ''' <summary>
    ''' The chosen colour goes into the panel's back colour, which later strokes use; cancelling
    ''' keeps the old colour.
    ''' </summary>
    Private Sub Pb_Color_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim arColor As New ColorDialog

        With arColor
            .AllowFullOpen = False
            .ShowHelp = True
            .Color = panelColor.BackColor
        End With

        If arColor.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            panelColor.BackColor = arColor.Color
        End If

        arColor.Dispose()

    End Sub

    ''' <summary>
    ''' Setting DialogResult closes the form when it was shown with ShowDialog.
    ''' </summary>
    Private Sub Bt_Ok_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub Bt_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    Private lastPoint As PointF
    Private scaleX As Single
    Private scaleY As Single

    Public Property Caption() As String
        Get
            Return labelInfo.Text
        End Get

        Set(ByVal value As String)
            labelInfo.Text = value
        End Set
    End Property

    ''' <summary>
    ''' This flattens the background and strokes into an opaque image at the background's size.
    ''' Without a BackgroundImage set, it has the size of the blank background made in New.
    ''' The result belongs to the form, and the next call disposes it.
    ''' </summary>
    Public Function GetCompleteImage() As Bitmap

        If my_BitmapTemp IsNot Nothing Then
            my_BitmapTemp.Dispose()
            my_BitmapTemp = Nothing
        End If

        ' 24 bits per pixel has no alpha, so the white clear shows wherever neither layer covers.
        my_BitmapTemp = New Bitmap(imageWidth, imageHeight, Imaging.PixelFormat.Format24bppRgb)
        Dim g As Graphics = Graphics.FromImage(my_BitmapTemp)
        g.Clear(Color.White)
        ' The background is copied 1:1 from its top-left corner, while the overlay below is scaled
        ' from its own size to the output size.
        g.DrawImage(pictureBox1.BackgroundImage, New Rectangle(0, 0, imageWidth, imageHeight), New Rectangle(0, 0, imageWidth, imageHeight), GraphicsUnit.Pixel)
        g.DrawImage(my_Bitmap, New Rectangle(0, 0, imageWidth, imageHeight), New Rectangle(0, 0, my_Bitmap.Width, my_Bitmap.Height), GraphicsUnit.Pixel)
        g.Dispose()

        Return my_BitmapTemp
    End Function

    ''' <summary>
    ''' Shadows the form's BackgroundImage, so the image goes to the picture box and the form's own
    ''' background is untouched.
    ''' </summary>
    Public Shadows Property BackgroundImage() As Image
        Get
            Return pictureBox1.BackgroundImage
        End Get

        Set(ByVal value As Image)

            pictureBox1.BackgroundImageLayout = ImageLayout.Stretch
            pictureBox1.BackgroundImage = value

            ' The box width stays and its height follows the image aspect ratio. Example: a box
            ' 676 wide with an image 1000 by 500 gives ratio 0.676 and height 338.
            Dim ratio As Single = CSng(pictureBox1.Width) / CSng(pictureBox1.BackgroundImage.Width)
            pictureBox1.Height = CInt(Fix(pictureBox1.BackgroundImage.Height * ratio))
            Me.Height = pictureBox1.Top + pictureBox1.Height + 100

            imageWidth = value.Width
            imageHeight = value.Height
            ' A new empty overlay at the image's full size replaces the old one; the stroke list
            ' is kept, so the next repaint draws earlier strokes onto it.
            If my_Bitmap IsNot Nothing Then
                my_Bitmap.Dispose()
                my_Bitmap = Nothing
            End If

            my_Bitmap = New Bitmap(value.Width, value.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)

            ' This also replaces the white cover bitmap, so the new background becomes visible.
            ShowCompleteImage()
        End Set
    End Property

End Class
End Namespace
