' Stand-in for the word-processor control (namespace TXTextControl): the document behind a control
' and its plain page layout. Not the real product. Pages are A4 in twips (1/1440 inch); a page
' holds LinesPerPage line slots of SlotHeight; a page break character (form feed) starts a new
' page. Lines wrap at the text width.
Namespace TXTextControl

    Friend Enum BoxKind
        Text
        FieldMark
        Picture
        Frame
        Cell
    End Enum

    ''' <summary>Something drawn: a rectangle in twips on a page.</summary>
    Friend Class Box
        Public Kind As BoxKind
        Public Page As Integer
        Public R As Rectangle
        Public Text As String
        Public Fmt As CharFormat
        Public Img As Image
        Public Field As TextField
        Public Cell As TableCell
        Public Selected As Boolean
        ''' <summary>Left edge of each character of Text (screen drawing places them one by one).</summary>
        Public Xs As Integer()
    End Class

    ''' <summary>A line of the main text: characters Start..Start+Length, Xs = left edge of each.</summary>
    Friend Class LineBox
        Public Start As Integer
        Public Length As Integer
        Public Page As Integer
        Public Y As Integer
        Public Height As Integer
        Public Xs As List(Of Integer)
    End Class

    Friend Class Layout
        Public ReadOnly Lines As New List(Of LineBox)
        Public ReadOnly Boxes As New List(Of Box)
        Public ReadOnly PageStarts As New List(Of Integer) From {0}
        Public Page As Integer = 1
        Public Slots As Integer
        Public ForceBreak As Boolean
        Public ReadOnly Property PageCount As Integer
            Get
                Return PageStarts.Count
            End Get
        End Property
    End Class

    Friend Class Document
        Public Const PageWidth As Integer = 11906
        Public Const PageHeight As Integer = 16838
        Public Const Margin As Integer = 1134
        Public Const TextWidth As Integer = PageWidth - 2 * Margin
        Public Const SlotHeight As Integer = 300
        Public Const LinesPerPage As Integer = 45
        Public Const RowHeight As Integer = 360

        Public Owner As TextControl
        Public Main As MainText
        Public Header As HeaderFooter
        Public Footer As HeaderFooter
        Public Active As TextPart
        Public GridLines As Boolean = True
        Public RestartPageNumbering As Boolean
        Private mLayout As Layout
        Private ReadOnly mUndo As New List(Of String)
        Private ReadOnly mRedo As New List(Of String)

        Public Sub New(owner As TextControl)
            Me.Owner = owner
            Reset()
        End Sub

        Public Sub Reset()
            Main = New MainText(Me)
            Header = Nothing
            Footer = Nothing
            Active = Main
            Changed()
        End Sub

        ''' <summary>Lays out anew; edit: an edit did it (the control raises Changed).</summary>
        Public Sub Changed(Optional edit As Boolean = False)
            mLayout = Nothing
            If Owner IsNot Nothing Then Owner.DocumentChanged(edit)
        End Sub

        Public Sub SelectionMoved(part As TextPart)
            If part Is Main Then Active = Main
            Changed()
        End Sub

        ''' <summary>Keeps the text before an edit (screen control only) for Undo.</summary>
        Public Sub Snapshot()
            If Owner Is Nothing Then Return
            mUndo.Add(Formats.WriteTx(Me))
            If mUndo.Count > 20 Then mUndo.RemoveAt(0)
            mRedo.Clear()
        End Sub

        Public Sub UndoRedo(undo As Boolean)
            Dim from = If(undo, mUndo, mRedo), other = If(undo, mRedo, mUndo)
            If from.Count = 0 Then Return
            other.Add(Formats.WriteTx(Me))
            Dim s = from(from.Count - 1)
            from.RemoveAt(from.Count - 1)
            Formats.ReadTx(Me, s, Nothing)
        End Sub

        Public Function GetLayout() As Layout
            If mLayout Is Nothing Then mLayout = MakeLayout()
            Return mLayout
        End Function

        Public Function PageOf(part As TextPart, pos As Integer) As Integer
            If part IsNot Main Then Return 1
            Return LineOf(pos).Page
        End Function

        ''' <summary>The (last) line that holds the position.</summary>
        Public Function LineOf(pos As Integer) As LineBox
            Return GetLayout().Lines.LastOrDefault(Function(l) l.Start <= pos)
        End Function

        Public Function GetInputPosition() As InputPosition
            Dim pos = Main.Selection.Start
            Dim l = LineOf(pos)
            Dim lineNo = GetLayout().Lines.Where(Function(x) x.Page = l.Page).ToList().IndexOf(l) + 1
            Dim col = Math.Min(pos - l.Start, l.Length)
            Return New InputPosition(pos, l.Page, lineNo, col, New Point(l.Xs(col), (l.Page - 1) * PageHeight + l.Y))
        End Function

        Public Function PositionOf(ip As InputPosition) As Integer
            If ip.TextPosition >= 0 Then Return ip.TextPosition
            Dim onPage = GetLayout().Lines.Where(Function(x) x.Page = ip.Page).ToList()
            If onPage.Count = 0 Then Return Main.Chars.Length
            Dim l = onPage(Math.Min(Math.Max(1, ip.Line), onPage.Count) - 1)
            Return l.Start + Math.Min(Math.Max(0, ip.Column), l.Length)
        End Function

        ''' <summary>The line at a point (twips) on a page: the last one from its top down, else the first; Nothing on an empty page.</summary>
        Public Function LineAt(page As Integer, pt As Point) As LineBox
            Dim onPage = GetLayout().Lines.Where(Function(x) x.Page = page).ToList()
            Return If(onPage.LastOrDefault(Function(x) x.Y <= pt.Y), onPage.FirstOrDefault())
        End Function

        ''' <summary>The text position nearest to a point (twips) on a page.</summary>
        Public Function PositionAt(page As Integer, pt As Point) As Integer
            Dim l = LineAt(page, pt)
            If l Is Nothing Then Return Main.Chars.Length
            Dim col = 0
            While col < l.Length AndAlso (l.Xs(col) + l.Xs(col + 1)) \ 2 < pt.X
                col += 1
            End While
            Return l.Start + col
        End Function

        Private Function MakeLayout() As Layout
            Dim lay As New Layout
            Dim y = 0
            LayPart(Main, lay, Margin, y, TextWidth, True, 0)
            For Each part In New TextPart() {Header, Footer}
                If part Is Nothing Then Continue For
                For p = 1 To lay.PageCount
                    ' In this stub the header sits at a fixed 500 twips from the top and the
                    ' footer 300 twips below the bottom margin. Each is laid out again for every
                    ' page so that page number fields show that page. The real control takes these
                    ' distances from the document's header and footer settings.
                    Dim py = If(part Is Header, 500, PageHeight - Margin + 300)
                    Dim pl As New Layout With {.Page = p}
                    LayPart(part, pl, Margin, py, TextWidth, False, lay.PageCount)
                    lay.Boxes.AddRange(pl.Boxes)
                Next
            Next
            Return lay
        End Function

        ''' <summary>An image's size, made smaller (same ratio) to fit the width and a page.</summary>
        Private Shared Function Fit(im As Image, width As Integer) As Size
            Dim sz = im.SizeTwips
            Dim f = Math.Min(1.0, Math.Min(width / sz.Width, (LinesPerPage - 2) * SlotHeight / sz.Height))
            Return New Size(CInt(sz.Width * f), CInt(sz.Height * f))
        End Function

        ''' <summary>A table row's height: a line of text, then under it the images of its tallest cell.</summary>
        Friend Shared Function RowH(row As List(Of TableCell)) As Integer
            Return RowHeight + row.Max(Function(c) c.Pics.Sum(Function(i) Fit(i, c.Width).Height))
        End Function

        Private Shared Function ImagesAt(part As TextPart, p As Integer) As IEnumerable(Of Image)
            Return part.Pics.Where(Function(i) Not i.Absolute AndAlso i.mPos = p)
        End Function

        ''' <summary>Lays out a part's paragraphs from y; the main text is paginated into line slots.</summary>
        Private Sub LayPart(part As TextPart, lay As Layout, x0 As Integer, ByRef y As Integer, width As Integer, paginate As Boolean, pageCount As Integer)
            Dim text = part.Text
            Dim pos = 0
            Dim counters As New List(Of Integer)
            Do
                Dim pe = pos
                While pe < text.Length AndAlso text(pe) <> vbLf AndAlso text(pe) <> ControlChars.FormFeed
                    pe += 1
                End While
                Dim pf = part.FormatAt(pos, If(pos < text.Length, 1, 0))
                Dim prefix = ""
                If pf.ListType = ListType.None Then
                    counters.Clear()
                Else
                    While counters.Count < pf.Level
                        counters.Add(0)
                    End While
                    counters.RemoveRange(pf.Level, counters.Count - pf.Level)
                    counters(pf.Level - 1) += 1
                    prefix = If(pf.ListType = ListType.Bulleted, ChrW(&H2022), ListLabel(counters(pf.Level - 1), pf.NumberFormat) & ".")
                End If
                Dim indent = pf.LeftIndent + If(prefix = "", 0, pf.HangingIndent)
                Dim ls = pos
                Do
                    ' Lay out characters until the line is full; break after the last space.
                    Dim xs As New List(Of Integer)
                    Dim x = x0 + If(ls = pos, indent, pf.LeftIndent + If(prefix = "", 0, pf.HangingIndent))
                    Dim p = ls
                    Dim wrapped = False
                    Do
                        x += ImagesAt(part, p).Sum(Function(i) Fit(i, width).Width)
                        xs.Add(x)
                        If p >= pe Then Exit Do
                        Dim w = Measure.CharWidth(text(p), part.Fmts(p))
                        If x + w > x0 + width AndAlso p > ls Then
                            Dim sp = text.LastIndexOf(" "c, p - 1, p - ls)
                            If sp >= ls Then
                                xs.RemoveRange(sp + 1 - ls + 1, xs.Count - (sp + 1 - ls + 1))
                                p = sp + 1
                            End If
                            xs(xs.Count - 1) -= ImagesAt(part, p).Sum(Function(i) Fit(i, width).Width)
                            wrapped = True
                            Exit Do
                        End If
                        x += w
                        p += 1
                    Loop
                    Dim le = p
                    Dim inLine = Function(a As Integer) a >= ls AndAlso (a < le OrElse (Not wrapped AndAlso a = le))
                    ' In this stub a line is as high as its largest font size times 24 twips (1.2
                    ' times the point size), and at least 240. For example, 12 pt gives 288 twips.
                    ' The real control takes line height from the font's metrics and the
                    ' paragraph's line spacing.
                    Dim textH = 240
                    For i = ls To le - 1
                        textH = Math.Max(textH, part.Fmts(i).FontSize * 24)
                    Next
                    If le = ls Then textH = Math.Max(textH, pf.FontSize * 24)
                    Dim pics = part.Pics.Where(Function(i) Not i.Absolute AndAlso inLine(i.mPos)).ToList()
                    Dim h = Math.Max(textH, If(pics.Count = 0, 0, pics.Max(Function(i) Fit(i, width).Height)))
                    Dim tables = part.TableList.Where(Function(t) inLine(t.mPos)).ToList()
                    Dim frames = part.Frames.Where(Function(f) inLine(f.AnchorPos)).ToList()
                    Dim blockH = tables.Sum(Function(t) t.Grid.Sum(AddressOf RowH) + 120) + frames.Sum(Function(f) f.Size.Height + 120)
                    Dim lineY = y
                    If paginate Then
                        ' In this stub every line takes whole slots of 300 twips, and a page holds
                        ' 45 slots. For example, a 12-point line (288 twips) takes one slot, while
                        ' a 14-point line (336 twips) takes two. The real control stacks lines at
                        ' their own heights rather than in fixed slots.
                        Dim slots = CInt(Math.Ceiling((h + blockH) / SlotHeight))
                        If lay.ForceBreak OrElse (lay.Slots + slots > LinesPerPage AndAlso lay.Slots > 0) Then
                            lay.Page += 1
                            lay.Slots = 0
                            lay.PageStarts.Add(ls)
                            lay.ForceBreak = False
                        End If
                        lineY = Margin + lay.Slots * SlotHeight
                        lay.Slots += slots
                    Else
                        y += h + blockH
                    End If
                    Dim page = lay.Page
                    If paginate Then lay.Lines.Add(New LineBox With {.Start = ls, .Length = le - ls, .Page = page, .Y = lineY, .Height = h, .Xs = xs})
                    If ls = pos AndAlso prefix <> "" Then
                        lay.Boxes.Add(New Box With {.Kind = BoxKind.Text, .Page = page, .R = New Rectangle(x0 + pf.LeftIndent, lineY, pf.HangingIndent, textH), .Text = prefix, .Fmt = pf})
                    End If
                    ' Field marks behind the text, then text runs (a run ends where the format or a page number field changes).
                    For Each f In part.Fields
                        Dim fe = f.mStart + f.mLength
                        If TypeOf f Is ApplicationField AndAlso fe >= ls AndAlso f.mStart <= le AndAlso Not (f.mStart = le AndAlso wrapped) Then
                            Dim a = xs(Math.Max(f.mStart, ls) - ls), b = xs(Math.Min(fe, le) - ls)
                            lay.Boxes.Add(New Box With {.Kind = BoxKind.FieldMark, .Page = page, .R = New Rectangle(a, lineY, Math.Max(150, b - a), textH), .Field = f})
                        End If
                    Next
                    Dim rs = ls
                    While rs < le
                        Dim pn = part.Fields.OfType(Of PageNumberField).FirstOrDefault(Function(f) f.mStart <= rs AndAlso rs < f.mStart + f.mLength)
                        Dim re = rs + 1
                        If pn IsNot Nothing Then
                            re = Math.Min(le, pn.mStart + pn.mLength)
                        Else
                            While re < le AndAlso part.Fmts(re) Is part.Fmts(rs) AndAlso Not part.Fields.Any(Function(f) TypeOf f Is PageNumberField AndAlso f.mStart = re)
                                re += 1
                            End While
                        End If
                        Dim s = If(pn Is Nothing, text.Substring(rs, re - rs), CStr(If(pn.ShowNumberOfPages, pageCount, lay.Page + pn.StartNumber - 1)))
                        lay.Boxes.Add(New Box With {.Kind = BoxKind.Text, .Page = page, .R = New Rectangle(xs(rs - ls), lineY, xs(re - ls) - xs(rs - ls), textH), .Text = s, .Fmt = part.Fmts(rs),
                                      .Xs = If(pn Is Nothing, xs.GetRange(rs - ls, re - rs).ToArray(), Nothing)})
                        rs = re
                    End While
                    For Each im In pics
                        Dim sz = Fit(im, width)
                        lay.Boxes.Add(New Box With {.Kind = BoxKind.Picture, .Page = page, .R = New Rectangle(xs(im.mPos - ls) - ImagesAt(part, im.mPos).SkipWhile(Function(i) i IsNot im).Sum(Function(i) Fit(i, width).Width), lineY, sz.Width, sz.Height), .Img = im})
                    Next
                    Dim by = lineY + h + 60
                    For Each t In tables
                        ' In this stub every table column gets an equal share of the full text
                        ' width, multiplied by its span, whatever width the cell has. The real
                        ' control lays columns out at their own cell widths.
                        Dim colW = TextWidth \ Math.Max(1, t.ColumnCount)
                        For r = 0 To t.Grid.Count - 1
                            Dim cx = x0
                            For c = 0 To t.Grid(r).Count - 1
                                Dim cell = t.Grid(r)(c)
                                Dim sel = t.SelR1 >= 0 AndAlso r >= t.SelR0 AndAlso r <= t.SelR1 AndAlso c >= t.SelC0 AndAlso c <= t.SelC1
                                lay.Boxes.Add(New Box With {.Kind = BoxKind.Cell, .Page = page, .R = New Rectangle(cx, by, colW * cell.Span, RowH(t.Grid(r))), .Text = cell.Text, .Cell = cell, .Fmt = pf, .Selected = sel})
                                Dim iy = by + RowHeight
                                For Each im In cell.Pics
                                    lay.Boxes.Add(New Box With {.Kind = BoxKind.Picture, .Page = page, .R = New Rectangle(New Point(cx, iy), Fit(im, cell.Width)), .Img = im})
                                    iy += Fit(im, cell.Width).Height
                                Next
                                cx += colW * cell.Span
                            Next
                            by += RowH(t.Grid(r))
                        Next
                        by += 120
                    Next
                    For Each fr In frames
                        lay.Boxes.Add(New Box With {.Kind = BoxKind.Frame, .Page = page, .R = New Rectangle(x0, by, fr.Size.Width, fr.Size.Height)})
                        Dim fl As New Layout With {.Page = page}
                        Dim fy = by + 60
                        LayPart(fr, fl, x0 + 60, fy, fr.Size.Width - 120, False, pageCount)
                        lay.Boxes.AddRange(fl.Boxes)
                        by += fr.Size.Height + 120
                    Next
                    ls = le
                    If Not wrapped Then Exit Do
                Loop
                If pe >= text.Length Then Exit Do
                If text(pe) = ControlChars.FormFeed AndAlso paginate Then lay.ForceBreak = True
                pos = pe + 1
            Loop
            For Each im In part.Pics.Where(Function(i) i.Absolute)
                lay.Boxes.Add(New Box With {.Kind = BoxKind.Picture, .Page = If(paginate, Math.Min(im.AbsPage, lay.PageCount), lay.Page), .R = New Rectangle(im.mLocation, im.SizeTwips), .Img = im})
            Next
        End Sub

        Public Shared Function ListLabel(n As Integer, f As NumberFormat) As String
            Select Case f
                Case NumberFormat.CapitalLetters, NumberFormat.Letters
                    Dim s = ""
                    While n > 0
                        s = ChrW(AscW("A"c) + (n - 1) Mod 26) & s
                        n = (n - 1) \ 26
                    End While
                    Return If(f = NumberFormat.Letters, s.ToLower(), s)
                Case NumberFormat.CapitalRomanNumbers, NumberFormat.RomanNumbers
                    Dim vals = {1000, 900, 500, 400, 100, 90, 50, 40, 10, 9, 5, 4, 1}
                    Dim syms = {"M", "CM", "D", "CD", "C", "XC", "L", "XL", "X", "IX", "V", "IV", "I"}
                    Dim s = ""
                    For i = 0 To vals.Length - 1
                        While n >= vals(i)
                            s &= syms(i)
                            n -= vals(i)
                        End While
                    Next
                    Return If(f = NumberFormat.RomanNumbers, s.ToLower(), s)
                Case Else
                    Return n.ToString()
            End Select
        End Function

        ''' <summary>Copies len characters at start of src, with their fields, images, tables and frames, to dst at dstPos.</summary>
        Public Shared Sub CopyRange(src As TextPart, start As Integer, len As Integer, dst As TextPart, dstPos As Integer)
            Dim e = start + len
            Dim whole = start = 0 AndAlso e = src.Chars.Length
            Dim inRange = Function(p As Integer) p >= start AndAlso (p < e OrElse (p = e AndAlso e = src.Chars.Length))
            dst.Edit(dstPos, 0, src.Chars.ToString(start, len), dst.DefaultFormat)
            For i = 0 To len - 1
                dst.Fmts(dstPos + i) = src.Fmts(start + i)
            Next
            For Each f In src.Fields.Where(Function(x) x.mStart >= start AndAlso x.mStart + x.mLength <= e).ToList()
                Dim c = f.CopyOf()
                c.Owner = dst
                c.mStart = dstPos + f.mStart - start
                dst.Fields.Add(c)
            Next
            For Each im In src.Pics.Where(Function(x) If(x.Absolute, whole, inRange(x.mPos))).ToList()
                Dim c = im.CopyOf()
                c.Owner = dst
                c.mPos = dstPos + im.mPos - start
                dst.Pics.Add(c)
            Next
            For Each t In src.TableList.Where(Function(x) inRange(x.mPos)).ToList()
                Dim c = t.CopyOf()
                c.Owner = dst
                c.mPos = dstPos + t.mPos - start
                dst.TableList.Add(c)
            Next
            For Each fr In src.Frames.Where(Function(x) inRange(x.AnchorPos)).ToList()
                Dim c As New TextFrame(fr.Size) With {.Doc = dst.Doc, .AnchorPos = dstPos + fr.AnchorPos - start}
                CopyRange(fr, 0, fr.Chars.Length, c, 0)
                dst.Frames.Add(c)
            Next
            If dst.Doc IsNot Nothing Then dst.Doc.Changed()
        End Sub
    End Class

    ''' <summary>Character widths in twips, measured once per font and character.</summary>
    Friend Module Measure
        Private ReadOnly G As Graphics = Graphics.FromImage(New Bitmap(1, 1))
        Private ReadOnly Widths As New Dictionary(Of String, Integer)
        Private ReadOnly Fonts As New Dictionary(Of String, Font)
        Private ReadOnly Typo As StringFormat = MakeFormat()

        Private Function MakeFormat() As StringFormat
            Dim f = DirectCast(StringFormat.GenericTypographic.Clone(), StringFormat)
            f.FormatFlags = f.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces
            Return f
        End Function

        ''' <summary>A font whose size is in twips (GraphicsUnit.World on a twip-scaled Graphics).</summary>
        Public Function WorldFont(f As CharFormat) As Font
            Dim key = f.FontName & "|" & f.FontSize
            Dim font As Font = Nothing
            If Not Fonts.TryGetValue(key, font) Then
                ' In this stub drawing fonts are always regular style, whatever the character
                ' format. The real control draws bold and italic text as such.
                font = New Font(f.FontName, Math.Max(1, f.FontSize) * 20.0F, FontStyle.Regular, GraphicsUnit.World)
                Fonts(key) = font
            End If
            Return font
        End Function

        Public ReadOnly Property TypoFormat As StringFormat
            Get
                Return Typo
            End Get
        End Property

        Public Function CharWidth(c As Char, f As CharFormat) As Integer
            ' In this stub a tab is always 720 twips (half an inch) wide, wherever it stands. The
            ' real control advances to the paragraph's next tab position.
            If c = vbTab Then Return 720
            Dim key = f.FontName & "|" & f.FontSize & "|" & c
            Dim w As Integer
            If Not Widths.TryGetValue(key, w) Then
                SyncLock G
                    ' In this stub widths are measured in regular style only, so bold or italic
                    ' text is wrapped as if it were regular. The real control measures the styled
                    ' text.
                    Using font As New Font(f.FontName, Math.Max(1, f.FontSize), FontStyle.Regular, GraphicsUnit.Point)
                        w = CInt(G.MeasureString(c, font, PointF.Empty, Typo).Width * 1440 / G.DpiX)
                    End Using
                End SyncLock
                Widths(key) = w
            End If
            Return w
        End Function
    End Module

End Namespace
