' Stand-in for the word-processor control (namespace TXTextControl): the on-screen TextControl and
' the ServerTextControl. A plain model written from the callers, not the real product: the control
' draws the laid-out pages plainly (fields marked, images), scrolls, takes drops, and raises
' TextFieldClicked, ImageClicked, PageChanged, Changed and VScroll; dialogs WinForms has (font, print
' preview) are shown, the others answer Cancel.
Imports System.Drawing.Printing

Namespace TXTextControl

    Public Class TextControl
        Inherits ScrollableControl

        Friend ReadOnly Doc As Document
        Private mZoom As Integer = 100
        Private mLastPage As Integer = 1

        Public Event TextFieldClicked As TextFieldEventHandler
        Public Event ImageClicked As ImageEventHandler
        Public Event PageChanged As EventHandler
        ''' <summary>An edit changed the document (text, a field's text, images, tables).</summary>
        Public Event Changed As EventHandler
        Public Event VScroll As EventHandler
        Private mScrollY As Integer

        Public Sub New()
            Doc = New Document(Me)
            DoubleBuffered = True
            ResizeRedraw = True
            AutoScroll = True
            BackColor = Color.White
            SetStyle(ControlStyles.Selectable, True)
            AllowDrop = True
        End Sub

        Public Property EditMode As EditMode = EditMode.Edit
        Public Property FormattingPrinter As String = ""
        Public Property UserNames As String()
        Public Property IsHyphenationEnabled As Boolean
        Public Property IsSpellCheckingEnabled As Boolean
        Public Property PageUnit As MeasuringUnit
        Public Property PageSize As New PageSize(210, 297)

        Private mViewMode As ViewMode = ViewMode.PageView
        Public Property ViewMode As ViewMode
            Get
                Return mViewMode
            End Get
            Set(value As ViewMode)
                mViewMode = value
                Invalidate()
            End Set
        End Property

        ''' <summary>Percent.</summary>
        Public Property ZoomFactor As Integer
            Get
                Return mZoom
            End Get
            Set(value As Integer)
                mZoom = value
                Invalidate()
            End Set
        End Property

        ''' <summary>Pixels per twip on screen.</summary>
        Private ReadOnly Property Scale As Single
            Get
                Return Math.Max(10, mZoom) / 100.0F / 15.0F
            End Get
        End Property

        ''' <summary>Top left of the view in twips.</summary>
        Public Property ScrollLocation As Point
            Get
                Return New Point(CInt(-AutoScrollPosition.X / Scale), CInt(-AutoScrollPosition.Y / Scale))
            End Get
            Set(value As Point)
                AutoScrollPosition = New Point(CInt(Math.Max(0, value.X) * Scale), CInt(Math.Max(0, value.Y) * Scale))
                Invalidate()
                CheckVScroll()
            End Set
        End Property

        Public Overrides Property Text As String
            Get
                Return If(Doc Is Nothing, "", Doc.Main.Text)
            End Get
            Set(value As String)
                If Doc Is Nothing Then Return
                Dim m = Doc.Main
                m.Fields.Clear()
                m.Pics.Clear()
                m.Frames.Clear()
                m.TableList.Clear()
                m.Edit(0, m.Chars.Length, If(value, ""), m.DefaultFormat, False)
                Doc.Main.Selection.Start = 0
            End Set
        End Property

        Public ReadOnly Property Selection As Selection
            Get
                Return Doc.Active.Selection
            End Get
        End Property

        Public ReadOnly Property Sections As SectionCollection
            Get
                Return New SectionCollection(Doc)
            End Get
        End Property

        Public ReadOnly Property TextParts As TextPartCollection
            Get
                Return New TextPartCollection(Doc)
            End Get
        End Property

        Public ReadOnly Property Images As ImageCollection
            Get
                Return Doc.Main.Images
            End Get
        End Property

        Public ReadOnly Property ApplicationFields As ApplicationFieldCollection
            Get
                Return Doc.Main.ApplicationFields
            End Get
        End Property

        Public ReadOnly Property TextFrames As TextFrameCollection
            Get
                Return New TextFrameCollection(Doc.Main)
            End Get
        End Property

        Public ReadOnly Property Tables As TableCollection
            Get
                Return New TableCollection(Doc)
            End Get
        End Property

        Public ReadOnly Property Paragraphs As ParagraphCollection
            Get
                Return New ParagraphCollection(Me)
            End Get
        End Property

        Public ReadOnly Property TextChars As TextCharCollection
            Get
                Return New TextCharCollection(Me)
            End Get
        End Property

        Public ReadOnly Property Pages As Integer
            Get
                Return Doc.GetLayout().PageCount
            End Get
        End Property

        Public Function GetPages() As PageCollection
            Dim lay = Doc.GetLayout()
            Return New PageCollection(Enumerable.Range(1, lay.PageCount).Select(Function(n) New Page(n, lay.PageStarts(n - 1), New Rectangle(0, (n - 1) * Document.PageHeight, Document.PageWidth, Document.PageHeight))).ToList())
        End Function

        ''' <summary>The main text's input position; setting it raises PageChanged when the page changes.</summary>
        Public Property InputPosition As InputPosition
            Get
                Return Doc.GetInputPosition()
            End Get
            Set(value As InputPosition)
                Doc.Main.Selection.Start = Doc.PositionOf(value)
                CheckPage()
            End Set
        End Property

        Private Sub CheckPage()
            Dim p = Doc.PageOf(Doc.Main, Doc.Main.Selection.Start)
            If p <> mLastPage Then
                mLastPage = p
                RaiseEvent PageChanged(Me, EventArgs.Empty)
            End If
        End Sub

        Friend Sub DocumentChanged(edit As Boolean)
            Invalidate()
            If edit Then RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Public Sub Clear()
            Selection.Text = ""
        End Sub

        Public Sub ResetContents()
            Doc.Reset()
            mLastPage = 1
        End Sub

        Public Sub SelectAll()
            Selection.Start = 0
            Selection.Length = Doc.Active.Chars.Length
        End Sub

        Public Sub [Select](start As Integer, length As Integer)
            Selection.Start = start
            Selection.Length = length
        End Sub

        Public Sub Undo()
            Doc.UndoRedo(True)
        End Sub

        Public Sub Redo()
            Doc.UndoRedo(False)
        End Sub

        Public Sub Copy()
            ' Only plain text goes to the clipboard in this stub, and only when something is
            ' selected, unlike the library's control, which also places formatted content there.
            If Selection.Length > 0 Then Clipboard.SetText(Selection.Text)
        End Sub

        Public Sub Cut()
            Copy()
            If Selection.Length > 0 Then Selection.Text = ""
        End Sub

        Public Sub Paste()
            ' Only plain clipboard text is pasted in this stub, with CR LF turned into LF, unlike
            ' the library's control, which also pastes formatted content.
            If Clipboard.ContainsText() Then Selection.Text = Clipboard.GetText().Replace(vbCrLf, vbLf)
        End Sub

#Region "Load and save"

        Public Sub Load(fileName As String, format As StreamType)
            Formats.LoadFile(Doc, fileName, format)
            mLastPage = 1
        End Sub

        Public Sub Load(data As Byte(), format As BinaryStreamType)
            Formats.Load(Doc, data, Formats.ToStreamType(format), Nothing)
            mLastPage = 1
        End Sub

        Public Sub Load(text As String, format As StringStreamType)
            Formats.Load(Doc, System.Text.Encoding.UTF8.GetBytes(text), Formats.ToStreamType(format), Nothing)
            mLastPage = 1
        End Sub

        Public Sub Save(fileName As String, format As StreamType)
            Formats.SaveFile(Doc, fileName, format)
        End Sub

        Public Sub Save(ByRef data As Byte(), format As BinaryStreamType)
            data = Formats.SaveBytes(Doc, format)
        End Sub

        Public Sub Save(ByRef text As String, format As StringStreamType)
            text = System.Text.Encoding.UTF8.GetString(Formats.Save(Doc, Formats.ToStreamType(format)))
        End Sub

#End Region

#Region "Dialogs"

        Public Function FontDialog() As DialogResult
            Using dlg As New System.Windows.Forms.FontDialog With {.Font = New Font(Selection.FontName, Selection.FontSize)}
                Dim r = dlg.ShowDialog(Me)
                If r = DialogResult.OK Then
                    Selection.FontName = dlg.Font.Name
                    Selection.FontSize = CInt(dlg.Font.SizeInPoints)
                End If
                Return r
            End Using
        End Function

        ''' <summary>Shows the pages in the WinForms print preview (which needs an installed printer).</summary>
        Public Sub PrintPreview(printDocument As PrintDocument)
            If PrinterSettings.InstalledPrinters.Count = 0 Then
                MessageBox.Show("Kein Drucker installiert: die Seitenansicht ist nicht möglich.", "Seitenansicht")
                Return
            End If
            Dim page = 0
            AddHandler printDocument.BeginPrint, Sub() page = 0
            AddHandler printDocument.PrintPage,
                Sub(s, e)
                    page += 1
                    e.Graphics.ScaleTransform(100.0F / 1440.0F, 100.0F / 1440.0F)
                    RenderPage(e.Graphics, Doc.GetLayout(), page)
                    e.HasMorePages = page < Pages
                End Sub
            Using dlg As New PrintPreviewDialog With {.Document = printDocument}
                dlg.ShowDialog(Me)
            End Using
        End Sub

        Public Function Find() As DialogResult
            Return DialogResult.Cancel
        End Function

        Public Function Replace() As DialogResult
            Return DialogResult.Cancel
        End Function

        Public Function SectionFormatDialog(page As Integer) As DialogResult
            Return DialogResult.Cancel
        End Function

        Public Function ParagraphFormatDialog() As DialogResult
            Return DialogResult.Cancel
        End Function

        Public Function TabDialog() As DialogResult
            Return DialogResult.Cancel
        End Function

        Public Function ListFormatDialog() As DialogResult
            Return DialogResult.Cancel
        End Function

        Public Function FormattingStylesDialog() As DialogResult
            Return DialogResult.Cancel
        End Function

        Public Function ImageAttributesDialog() As DialogResult
            Return DialogResult.Cancel
        End Function

        Public Function TextFrameAttributesDialog() As DialogResult
            Return DialogResult.Cancel
        End Function

        Public Function TableFormatDialog() As DialogResult
            Return DialogResult.Cancel
        End Function

#End Region

#Region "Screen"

        ''' <summary>Top left of a page on screen, in pixels.</summary>
        Friend Function PageOrigin(page As Integer) As PointF
            Dim s = Scale
            Dim x = Math.Max(10.0F, (ClientSize.Width - Document.PageWidth * s) / 2)
            Return New PointF(x + AutoScrollPosition.X, 10 + (page - 1) * (Document.PageHeight * s + 10) + AutoScrollPosition.Y)
        End Function

        ''' <summary>The page and twip point under a client point, page 0 when none.</summary>
        Friend Function ToTwips(pt As Point, ByRef page As Integer) As Point
            For p = 1 To Pages
                Dim o = PageOrigin(p)
                Dim t As New Point(CInt((pt.X - o.X) / Scale), CInt((pt.Y - o.Y) / Scale))
                If t.Y >= 0 AndAlso t.Y <= Document.PageHeight Then
                    page = p
                    Return t
                End If
            Next
            page = 0
            Return Point.Empty
        End Function

        Friend Shared Sub RenderPage(g As Graphics, lay As Layout, page As Integer)
            For Each b In lay.Boxes.Where(Function(x) x.Page = page)
                Select Case b.Kind
                    Case BoxKind.FieldMark
                        Using br As New SolidBrush(Color.FromArgb(70, Color.SteelBlue))
                            g.FillRectangle(br, b.R)
                        End Using
                    Case BoxKind.Text
                        If Not b.Fmt.BackColor.IsEmpty Then
                            Using br As New SolidBrush(b.Fmt.BackColor)
                                g.FillRectangle(br, b.R)
                            End Using
                        End If
                        Using br As New SolidBrush(b.Fmt.ForeColor)
                            If b.Xs Is Nothing Then
                                g.DrawString(b.Text, Measure.WorldFont(b.Fmt), br, b.R.X, b.R.Y, Measure.TypoFormat)
                            Else
                                For i = 0 To b.Text.Length - 1
                                    g.DrawString(b.Text(i), Measure.WorldFont(b.Fmt), br, b.Xs(i), b.R.Y, Measure.TypoFormat)
                                Next
                            End If
                        End Using
                    Case BoxKind.Picture
                        If b.Img.Bmp IsNot Nothing Then g.DrawImage(b.Img.Bmp, b.R)
                    Case BoxKind.Cell
                        If b.Selected Then g.FillRectangle(Brushes.LightBlue, b.R)
                        If b.Cell.Table.Owner.Doc Is Nothing OrElse b.Cell.Table.Owner.Doc.GridLines Then
                            Using pen As New Pen(Color.Gray, 0)
                                g.DrawRectangle(pen, b.R)
                            End Using
                        End If
                        g.DrawString(b.Text, Measure.WorldFont(b.Fmt), Brushes.Black, b.R.X + 60, b.R.Y + 40, Measure.TypoFormat)
                    Case BoxKind.Frame
                        Using pen As New Pen(Color.DarkGray, 0)
                            g.DrawRectangle(pen, b.R)
                        End Using
                End Select
            Next
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            ' Every view mode lays out the same pages in this stub and changes only the background
            ' colour, unlike the library's control, whose layout changes with the view mode.
            g.Clear(If(mViewMode = ViewMode.PageView, SystemColors.AppWorkspace, BackColor))
            Dim lay = Doc.GetLayout()
            Dim s = Scale
            Dim size As New Size(CInt(Document.PageWidth * s) + 20, CInt(lay.PageCount * (Document.PageHeight * s + 10)) + 10)
            If AutoScrollMinSize <> size Then AutoScrollMinSize = size
            Dim sel = Doc.Main.Selection
            For p = 1 To lay.PageCount
                Dim o = PageOrigin(p)
                If o.Y > ClientSize.Height OrElse o.Y + Document.PageHeight * s < 0 Then Continue For
                Using br As New SolidBrush(BackColor)
                    g.FillRectangle(br, o.X, o.Y, Document.PageWidth * s, Document.PageHeight * s)
                End Using
                Dim state = g.Save()
                g.TranslateTransform(o.X, o.Y)
                g.ScaleTransform(s, s)
                RenderPage(g, lay, p)
                For Each l In lay.Lines.Where(Function(x) x.Page = p)
                    Dim a = Math.Max(sel.Start, l.Start) - l.Start, z = Math.Min(sel.Start + sel.Length, l.Start + l.Length) - l.Start
                    If sel.Length > 0 AndAlso z > a Then
                        Using br As New SolidBrush(Color.FromArgb(80, Color.RoyalBlue))
                            g.FillRectangle(br, l.Xs(a), l.Y, l.Xs(z) - l.Xs(a), l.Height)
                        End Using
                    ElseIf Focused AndAlso sel.Length = 0 AndAlso Doc.Active Is Doc.Main AndAlso l Is Doc.LineOf(sel.Start) Then
                        Using pen As New Pen(Color.Black, 0)
                            g.DrawLine(pen, l.Xs(sel.Start - l.Start), l.Y, l.Xs(sel.Start - l.Start), l.Y + l.Height)
                        End Using
                    End If
                Next
                g.Restore(state)
            Next
        End Sub

        ''' <summary>A click on an image raises ImageClicked, on a field TextFieldClicked, elsewhere it moves the input position.</summary>
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Focus()
            Dim page As Integer
            Dim t = ToTwips(e.Location, page)
            If page = 0 Then Return
            Dim hit = Doc.GetLayout().Boxes.LastOrDefault(Function(b) b.Page = page AndAlso b.R.Contains(t) AndAlso b.Kind <> BoxKind.Text AndAlso b.Kind <> BoxKind.Frame)
            If hit IsNot Nothing AndAlso hit.Kind = BoxKind.Cell Then
                Dim tbl = hit.Cell.Table
                hit.Cell.MakeCurrent()
                If tbl.Owner Is Doc.Main Then InputPosition = New InputPosition(tbl.mPos)
                Return
            End If
            If hit Is Nothing OrElse hit.Kind = BoxKind.Picture OrElse hit.Field.Owner Is Doc.Main Then
                InputPosition = New InputPosition(Doc.PositionAt(page, t))
            End If
            If hit Is Nothing Then Return
            If hit.Kind = BoxKind.Picture Then
                RaiseEvent ImageClicked(Me, New ImageEventArgs(hit.Img))
            Else
                RaiseEvent TextFieldClicked(Me, New TextFieldEventArgs(hit.Field))
            End If
        End Sub

        ''' <summary>A drop on a table cell makes it the current cell, as a click does, then DragDrop is raised.</summary>
        Protected Overrides Sub OnDragDrop(e As DragEventArgs)
            Dim page As Integer
            Dim t = ToTwips(PointToClient(New Point(e.X, e.Y)), page)
            Dim hit = Doc.GetLayout().Boxes.LastOrDefault(Function(b) b.Page = page AndAlso b.Kind = BoxKind.Cell AndAlso b.R.Contains(t))
            If hit IsNot Nothing Then hit.Cell.MakeCurrent()
            MyBase.OnDragDrop(e)
        End Sub

        Protected Overrides Sub OnScroll(se As ScrollEventArgs)
            MyBase.OnScroll(se)
            CheckVScroll()
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            CheckVScroll()
        End Sub

        ''' <summary>Raises VScroll when the view has scrolled vertically.</summary>
        Private Sub CheckVScroll()
            If AutoScrollPosition.Y = mScrollY Then Return
            mScrollY = AutoScrollPosition.Y
            RaiseEvent VScroll(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
            ' Only Left and Right are claimed as input keys and handled. Up, Down, Home, End and
            ' the page keys therefore do not move the input position in this stub, unlike the
            ' library's control.
            Return keyData = Keys.Left OrElse keyData = Keys.Right OrElse MyBase.IsInputKey(keyData)
        End Function

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            Dim sel = Selection
            Select Case e.KeyCode
                Case Keys.Left : sel.Start -= 1
                Case Keys.Right : sel.Start += 1
                Case Keys.Delete
                    If EditMode <> EditMode.Edit Then Return
                    If sel.Length = 0 Then sel.Length = 1
                    sel.Text = ""
                Case Else : Return
            End Select
            CheckPage()
        End Sub

        ''' <summary>Typing replaces the selection (Edit mode only).</summary>
        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            MyBase.OnKeyPress(e)
            If EditMode <> EditMode.Edit Then Return
            Dim sel = Selection
            If e.KeyChar = ControlChars.Back Then
                If sel.Length = 0 AndAlso sel.Start > 0 Then
                    sel.Start -= 1
                    sel.Length = 1
                End If
                sel.Text = ""
            ElseIf e.KeyChar = ControlChars.Cr Then
                sel.Text = vbLf
            ElseIf e.KeyChar >= " "c Then
                sel.Text = e.KeyChar
            End If
            CheckPage()
        End Sub

#End Region

    End Class

    ''' <summary>Paragraph at a client point of the control.</summary>
    Public Class ParagraphCollection
        Private ReadOnly mTx As TextControl
        Friend Sub New(tx As TextControl)
            mTx = tx
        End Sub
        Public Function GetItem(location As Point) As Paragraph
            Dim page As Integer
            Dim t = mTx.ToTwips(location, page)
            Dim m = mTx.Doc.Main
            Dim pos = If(page = 0, m.Chars.Length, mTx.Doc.PositionAt(page, t))
            Dim s = m.ParaStart(pos)
            Return New Paragraph(s, m.ParaEnd(pos) - s)
        End Function
    End Class

    ''' <summary>Characters of the main text with their bounds (twips).</summary>
    Public Class TextCharCollection
        Private ReadOnly mTx As TextControl
        Friend Sub New(tx As TextControl)
            mTx = tx
        End Sub
        Default Public ReadOnly Property Item(textPosition As Integer) As TextChar
            Get
                Dim l = mTx.Doc.LineOf(textPosition)
                If l Is Nothing OrElse textPosition < 0 OrElse textPosition >= l.Start + l.Length Then Return Nothing
                Dim c = textPosition - l.Start
                Return New TextChar(textPosition, New Rectangle(l.Xs(c), l.Y, l.Xs(c + 1) - l.Xs(c), l.Height))
            End Get
        End Property
        ''' <summary>The character at a client point; with nearest, behind a line's end its last character.</summary>
        Public Function GetItem(location As Point, nearest As Boolean) As TextChar
            Dim page As Integer
            Dim t = mTx.ToTwips(location, page)
            If page = 0 Then Return Nothing
            Dim pos = mTx.Doc.PositionAt(page, t)
            Dim l = mTx.Doc.LineAt(page, t)
            If nearest AndAlso l IsNot Nothing AndAlso l.Length > 0 Then pos = Math.Min(pos, l.Start + l.Length - 1)
            Return Item(pos)
        End Function
    End Class

    ''' <summary>A document without a window: built, appended to and saved.</summary>
    Public Class ServerTextControl
        Implements IDisposable
        Friend ReadOnly Doc As New Document(Nothing)

        Public Sub Create()
            Doc.Reset()
        End Sub

        ''' <summary>Appends the document's main text at the end.</summary>
        Public Sub Append(data As Byte(), format As BinaryStreamType, settings As AppendSettings)
            ' The settings argument is ignored, so the loaded main text is simply copied onto the
            ' end of the current main text, unlike the library, which applies the given
            ' AppendSettings.
            Dim d As New Document(Nothing)
            Formats.Load(d, data, Formats.ToStreamType(format), Nothing)
            Document.CopyRange(d.Main, 0, d.Main.Chars.Length, Doc.Main, Doc.Main.Chars.Length)
        End Sub

        Public Sub Save(ByRef data As Byte(), format As BinaryStreamType)
            data = Formats.SaveBytes(Doc, format)
        End Sub

        ''' <summary>
        ''' Dispose releases nothing in this stub, unlike the library's ServerTextControl, which
        ''' frees its resources here.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
