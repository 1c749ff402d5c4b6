' Stand-in for the word-processor control (namespace TXTextControl): the file formats of the plain
' model. Not the real product. InternalUnicodeFormat is the stand-in's own hand-writable text
' format (.tx, described in the README); plain text, HTML and RTF keep the text only; AdobePDF is
' drawn with PDFsharp; WordprocessingML is a small .docx package with the text and images.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Namespace TXTextControl

    Friend Module Formats

        Public Function TypeOfFile(fileName As String) As StreamType
            Select Case Path.GetExtension(fileName).ToLowerInvariant()
                Case ".tx" : Return StreamType.InternalUnicodeFormat
                Case ".rtf" : Return StreamType.RichTextFormat
                Case ".htm", ".html" : Return StreamType.HTMLFormat
                Case ".docx" : Return StreamType.WordprocessingML
                Case ".pdf" : Return StreamType.AdobePDF
                Case Else : Return StreamType.PlainText
            End Select
        End Function

        Private Function Ansi() As Encoding
            Return Encoding.GetEncoding(1252)
        End Function

        Public Sub LoadFile(doc As Document, fileName As String, format As StreamType)
            Select Case format
                Case StreamType.WordprocessingML, StreamType.AdobePDF
                    Load(doc, File.ReadAllBytes(fileName), format, Path.GetDirectoryName(Path.GetFullPath(fileName)))
                Case StreamType.PlainAnsiText
                    Load(doc, Ansi().GetBytes(File.ReadAllText(fileName, Ansi())), StreamType.PlainText, Nothing)
                Case Else
                    Load(doc, File.ReadAllBytes(fileName), format, Path.GetDirectoryName(Path.GetFullPath(fileName)))
            End Select
        End Sub

        Public Sub SaveFile(doc As Document, fileName As String, format As StreamType)
            If format = StreamType.PlainAnsiText Then
                File.WriteAllText(fileName, Plain(doc), Ansi())
            Else
                File.WriteAllBytes(fileName, Save(doc, format))
            End If
        End Sub

        Public Function ToStreamType(format As BinaryStreamType) As StreamType
            Select Case format
                Case BinaryStreamType.AdobePDF : Return StreamType.AdobePDF
                Case BinaryStreamType.WordprocessingML : Return StreamType.WordprocessingML
                Case Else : Return StreamType.InternalUnicodeFormat
            End Select
        End Function

        Public Function ToStreamType(format As StringStreamType) As StreamType
            Select Case format
                Case StringStreamType.HTMLFormat : Return StreamType.HTMLFormat
                Case StringStreamType.RichTextFormat : Return StreamType.RichTextFormat
                Case Else : Return StreamType.PlainText
            End Select
        End Function

        Public Function SaveBytes(doc As Document, format As BinaryStreamType) As Byte()
            Return Save(doc, ToStreamType(format))
        End Function

        ''' <summary>Text formats are UTF-8 bytes.</summary>
        Public Function Save(doc As Document, format As StreamType) As Byte()
            Select Case format
                Case StreamType.AdobePDF : Return Pdf(doc)
                Case StreamType.WordprocessingML : Return Docx(doc)
                Case StreamType.HTMLFormat : Return Encoding.UTF8.GetBytes(Html(doc))
                Case StreamType.RichTextFormat : Return Encoding.UTF8.GetBytes(Rtf(doc))
                Case StreamType.PlainText, StreamType.PlainAnsiText : Return Encoding.UTF8.GetBytes(Plain(doc))
                Case Else : Return Encoding.UTF8.GetBytes(WriteTx(doc))
            End Select
        End Function

        Public Sub Load(doc As Document, data As Byte(), format As StreamType, baseDir As String)
            Select Case format
                Case StreamType.AdobePDF
                    Throw New NotSupportedException("PDF kann nicht geladen werden.")
                Case StreamType.WordprocessingML
                    ReadDocx(doc, data)
                    Return
            End Select
            Dim s = Encoding.UTF8.GetString(data).TrimStart(ChrW(&HFEFF)).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            Select Case format
                Case StreamType.HTMLFormat : SetPlain(doc, FromHtml(s))
                Case StreamType.RichTextFormat : SetPlain(doc, FromRtf(s))
                Case StreamType.PlainText, StreamType.PlainAnsiText : SetPlain(doc, s)
                Case Else : ReadTx(doc, s, baseDir)
            End Select
        End Sub

        Private Sub Append(part As TextPart, s As String, fmt As CharFormat)
            part.Chars.Append(s)
            part.Fmts.AddRange(Enumerable.Repeat(fmt, s.Length))
        End Sub

        Private Sub SetPlain(doc As Document, s As String)
            doc.Reset()
            Append(doc.Main, s, doc.Main.DefaultFormat)
            doc.Changed()
        End Sub

        Public Function Plain(doc As Document) As String
            Return doc.Main.Text.Replace(vbLf, vbCrLf)
        End Function

#Region "InternalUnicodeFormat (.tx)"

        Private Function Esc(s As String) As String
            Return s.Replace("&", "&amp;").Replace("""", "&quot;").Replace("|", "&#124;").Replace("[", "&#91;").Replace("]", "&#93;").Replace(vbLf, "&#10;").Replace(ControlChars.FormFeed, "&#12;")
        End Function

        Private Function Hex(c As Color) As String
            Return String.Format("#{0:X2}{1:X2}{2:X2}", c.R, c.G, c.B)
        End Function

        Private Function FormatToken(f As CharFormat) As String
            Dim d As New CharFormat, sb As New StringBuilder("[[format")
            If f.FontName <> d.FontName Then sb.Append(" font=""" & Esc(f.FontName) & """")
            If f.FontSize <> d.FontSize Then sb.Append(" size=""" & f.FontSize & """")
            If f.ForeColor <> d.ForeColor Then sb.Append(" color=""" & Hex(f.ForeColor) & """")
            If Not f.BackColor.IsEmpty Then sb.Append(" back=""" & Hex(f.BackColor) & """")
            If f.ListType <> d.ListType Then sb.Append(" list=""" & f.ListType.ToString() & """")
            If f.NumberFormat <> d.NumberFormat Then sb.Append(" number=""" & f.NumberFormat.ToString() & """")
            If f.Level <> d.Level Then sb.Append(" level=""" & f.Level & """")
            If f.LeftIndent <> d.LeftIndent Then sb.Append(" indent=""" & f.LeftIndent & """")
            If f.HangingIndent <> d.HangingIndent Then sb.Append(" hanging=""" & f.HangingIndent & """")
            Return sb.Append("]]").ToString()
        End Function

        Private Function ImageToken(im As Image) As String
            Dim sb As New StringBuilder("[[image")
            sb.Append(" name=""" & Esc(im.Name) & """ id=""" & im.ID & """")
            If im.HorizontalScaling <> 100 Then sb.Append(" hscale=""" & im.HorizontalScaling & """")
            If im.VerticalScaling <> 100 Then sb.Append(" vscale=""" & im.VerticalScaling & """")
            If im.Alignment <> HorizontalAlignment.Left Then sb.Append(" align=""" & im.Alignment.ToString() & """")
            If im.Absolute Then sb.Append(" x=""" & im.mLocation.X & """ y=""" & im.mLocation.Y & """ page=""" & im.AbsPage & """")
            sb.Append(" data=""" & Convert.ToBase64String(Png(im)) & """]]")
            Return sb.ToString()
        End Function

        Public Function Png(im As Image) As Byte()
            Using ms As New MemoryStream()
                Dim bmp = If(im.Bmp, New Bitmap(20, 20))
                bmp.Save(ms, Imaging.ImageFormat.Png)
                Return ms.ToArray()
            End Using
        End Function

        Public Function WriteTx(doc As Document) As String
            Dim sb As New StringBuilder()
            WritePart(sb, doc.Main, 0, doc.Main.Chars.Length)
            For Each hf In New HeaderFooter() {doc.Header, doc.Footer}
                If hf Is Nothing Then Continue For
                sb.Append(vbLf & If(hf Is doc.Header, "@header", "@footer") & vbLf)
                WritePart(sb, hf, 0, hf.Chars.Length)
            Next
            For Each owner In New TextPart() {doc.Main, doc.Header, doc.Footer}
                If owner Is Nothing Then Continue For
                For Each fr In owner.Frames
                    sb.Append(vbLf & "@frame pos=""" & fr.AnchorPos & """ width=""" & fr.Size.Width & """ height=""" & fr.Size.Height & """")
                    If owner IsNot doc.Main Then sb.Append(" in=""" & If(owner Is doc.Header, "header", "footer") & """")
                    sb.Append(vbLf)
                    WritePart(sb, fr, 0, fr.Chars.Length)
                Next
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Writes the characters s..e of a part with tokens for formats, fields, images and tables.</summary>
        Public Sub WritePart(sb As StringBuilder, part As TextPart, s As Integer, e As Integer)
            Dim fmt As New CharFormat
            Dim lineStart = True
            Dim done As New HashSet(Of TextField)
            Dim p = s
            Do
                If p < e OrElse e = part.Chars.Length Then
                    For Each im In part.Pics.Where(Function(i) Not i.Absolute AndAlso i.mPos = p)
                        sb.Append(ImageToken(im))
                        lineStart = False
                    Next
                    For Each t In part.TableList.Where(Function(x) x.mPos = p)
                        sb.Append("[[table")
                        For Each row In t.Grid
                            sb.Append(" row=""" & String.Join("|", row.Select(Function(x) Esc(x.Text))) & """")
                            If row.Any(Function(x) x.Span > 1) Then sb.Append(" spans=""" & String.Join(",", row.Select(Function(x) x.Span)) & """")
                        Next
                        For r = 0 To t.Grid.Count - 1
                            For k = 0 To t.Grid(r).Count - 1
                                For Each im In t.Grid(r)(k).Pics
                                    sb.Append(" image=""" & r & "," & k & "," & im.HorizontalScaling & "," & im.VerticalScaling & "," & Convert.ToBase64String(Png(im)) & """")
                                Next
                            Next
                        Next
                        sb.Append("]]")
                        lineStart = False
                    Next
                End If
                Dim f = part.Fields.FirstOrDefault(Function(x) x.mStart = p AndAlso x.mStart + x.mLength <= e AndAlso Not done.Contains(x))
                If f IsNot Nothing Then
                    done.Add(f)
                    If f.mLength > 0 AndAlso Not part.Fmts(p).SameAs(fmt) Then
                        fmt = part.Fmts(p)
                        sb.Append(FormatToken(fmt))
                    End If
                    Dim af = TryCast(f, ApplicationField)
                    If af Is Nothing Then
                        sb.Append(If(DirectCast(f, PageNumberField).ShowNumberOfPages, "[[pages", "[[page"))
                    Else
                        sb.Append(If(af.TypeName = DocumentServer.Fields.FormCheckBox.FieldTypeName, "[[checkbox", "[[text"))
                        sb.Append(" name=""" & Esc(af.Name) & """")
                        If af.ID <> 0 Then sb.Append(" id=""" & af.ID & """")
                        If af.HelpText <> "" Then sb.Append(" help=""" & Esc(af.HelpText) & """")
                        If af.StatusText <> "" Then sb.Append(" status=""" & Esc(af.StatusText) & """")
                        If af.Checked Then sb.Append(" checked=""1""")
                        If Not af.Enabled Then sb.Append(" enabled=""0""")
                        If Not af.Editable Then sb.Append(" editable=""0""")
                    End If
                    sb.Append("|" & Esc(f.Text) & "]]")
                    p = f.mStart + f.mLength
                    lineStart = False
                    Continue Do
                End If
                If p >= e Then Exit Do
                Dim c = part.Chars(p)
                If Not part.Fmts(p).SameAs(fmt) Then
                    fmt = part.Fmts(p)
                    sb.Append(FormatToken(fmt))
                    lineStart = False
                End If
                If c = vbLf Then
                    sb.Append(vbLf)
                    lineStart = True
                ElseIf c = ControlChars.FormFeed Then
                    sb.Append("[[pagebreak]]" & vbLf)
                    lineStart = True
                ElseIf c = "["c AndAlso p + 1 < e AndAlso part.Chars(p + 1) = "["c Then
                    sb.Append("[[lb]]")
                    p += 1
                    lineStart = False
                Else
                    If c = "@"c AndAlso lineStart Then sb.Append("@")
                    sb.Append(c)
                    lineStart = False
                End If
                p += 1
            Loop
            If s = 0 AndAlso e = part.Chars.Length Then
                For Each im In part.Pics.Where(Function(i) i.Absolute)
                    sb.Append(ImageToken(im))
                Next
            End If
        End Sub

        Private Function Attrs(head As String) As List(Of KeyValuePair(Of String, String))
            Return Regex.Matches(head, "(\w+)=""([^""]*)""").Cast(Of Match).Select(Function(m) New KeyValuePair(Of String, String)(m.Groups(1).Value, m.Groups(2).Value)).ToList()
        End Function

        Private Function Attr(a As List(Of KeyValuePair(Of String, String)), name As String, Optional def As String = "") As String
            For Each kv In a
                If kv.Key = name Then Return WebUtility.HtmlDecode(kv.Value)
            Next
            Return def
        End Function

        ''' <summary>Reads the .tx text into the document (see the README for the format).</summary>
        Public Sub ReadTx(doc As Document, s As String, baseDir As String)
            doc.Reset()
            Dim part As TextPart = doc.Main
            Dim started As New HashSet(Of TextPart)
            Dim fmt As New CharFormat
            Dim glue = False
            For Each line In s.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
                If line.StartsWith("@") AndAlso Not line.StartsWith("@@") Then
                    Dim a = Attrs(line)
                    Select Case line.Split(" "c)(0)
                        Case "@main" : part = doc.Main
                        Case "@header" : doc.Header = New HeaderFooter(doc, HeaderFooterType.Header) : part = doc.Header
                        Case "@footer" : doc.Footer = New HeaderFooter(doc, HeaderFooterType.Footer) : part = doc.Footer
                        Case "@frame"
                            Dim owner As TextPart = If(Attr(a, "in") = "header", doc.Header, If(Attr(a, "in") = "footer", doc.Footer, doc.Main))
                            Dim fr As New TextFrame(New Size(CInt(Attr(a, "width", "2268")), CInt(Attr(a, "height", "2268")))) With {.Doc = doc, .AnchorPos = CInt(Attr(a, "pos", "0"))}
                            owner.Frames.Add(fr)
                            part = fr
                        Case Else : Throw New FormatException("Unbekannte Zeile: " & line)
                    End Select
                    fmt = New CharFormat
                    glue = False
                    Continue For
                End If
                If line.StartsWith("@@") Then line = line.Substring(1)
                If started.Contains(part) AndAlso Not glue Then Append(part, vbLf, fmt)
                started.Add(part)
                Dim i = 0
                While i < line.Length
                    Dim j = line.IndexOf("[[", i, StringComparison.Ordinal)
                    If j < 0 Then j = line.Length
                    Append(part, line.Substring(i, j - i), fmt)
                    If j = line.Length Then Exit While
                    Dim k = line.IndexOf("]]", j + 2, StringComparison.Ordinal)
                    If k < 0 Then Throw New FormatException("[[ ohne ]]: " & line)
                    ReadToken(part, line.Substring(j + 2, k - j - 2), fmt, baseDir)
                    i = k + 2
                End While
                glue = line.EndsWith("[[pagebreak]]")
            Next
            doc.Changed()
        End Sub

        Private Sub ReadToken(part As TextPart, token As String, ByRef fmt As CharFormat, baseDir As String)
            Dim kind = Regex.Match(token, "^\w+").Value
            Dim bar = If(kind = "table", -1, token.IndexOf("|"c))
            Dim head = If(bar < 0, token, token.Substring(0, bar))
            Dim body = If(bar < 0, "", WebUtility.HtmlDecode(token.Substring(bar + 1)))
            Dim a = Attrs(head)
            Select Case kind
                Case "lb" : Append(part, "[[", fmt)
                Case "pagebreak" : Append(part, ControlChars.FormFeed, fmt)
                Case "format"
                    fmt = New CharFormat
                    fmt.FontName = Attr(a, "font", fmt.FontName)
                    fmt.FontSize = CInt(Attr(a, "size", CStr(fmt.FontSize)))
                    fmt.ForeColor = ColorTranslator.FromHtml(Attr(a, "color", "#000000"))
                    If Attr(a, "back") <> "" Then fmt.BackColor = ColorTranslator.FromHtml(Attr(a, "back"))
                    fmt.ListType = CType([Enum].Parse(GetType(ListType), Attr(a, "list", "None")), ListType)
                    fmt.NumberFormat = CType([Enum].Parse(GetType(NumberFormat), Attr(a, "number", "ArabicNumbers")), NumberFormat)
                    fmt.Level = CInt(Attr(a, "level", "1"))
                    fmt.LeftIndent = CInt(Attr(a, "indent", "0"))
                    fmt.HangingIndent = CInt(Attr(a, "hanging", "360"))
                Case "text", "checkbox", "page", "pages"
                    Dim f As TextField
                    If kind.StartsWith("page") Then
                        f = New PageNumberField(1, NumberFormat.ArabicNumbers) With {.ShowNumberOfPages = (kind = "pages")}
                        If body = "" Then body = "1"
                    Else
                        f = New ApplicationField(If(kind = "text", DocumentServer.Fields.FormText.FieldTypeName, DocumentServer.Fields.FormCheckBox.FieldTypeName)) With {
                            .Name = Attr(a, "name"), .ID = CInt(Attr(a, "id", "0")), .HelpText = Attr(a, "help"), .StatusText = Attr(a, "status"),
                            .Checked = Attr(a, "checked") = "1", .Enabled = Attr(a, "enabled") <> "0", .Editable = Attr(a, "editable") <> "0"}
                    End If
                    f.Owner = part
                    f.mStart = part.Chars.Length
                    f.mLength = body.Length
                    Append(part, body, fmt)
                    part.Fields.Add(f)
                Case "image"
                    Dim bmp As Drawing.Image
                    If Attr(a, "file") <> "" Then
                        bmp = New Bitmap(Drawing.Image.FromFile(Path.Combine(If(baseDir, ""), Attr(a, "file"))))
                    Else
                        bmp = New Bitmap(New MemoryStream(Convert.FromBase64String(Attr(a, "data"))))
                    End If
                    Dim im As New Image(bmp) With {.Name = Attr(a, "name"), .ID = CInt(Attr(a, "id", "0")), .HorizontalScaling = CInt(Attr(a, "hscale", "100")),
                        .VerticalScaling = CInt(Attr(a, "vscale", "100")), .SaveMode = ImageSaveMode.SaveAsData,
                        .Alignment = CType([Enum].Parse(GetType(HorizontalAlignment), Attr(a, "align", "Left")), HorizontalAlignment)}
                    im.Owner = part
                    im.mPos = part.Chars.Length
                    If Attr(a, "x") <> "" Then
                        im.Absolute = True
                        im.mLocation = New Point(CInt(Attr(a, "x")), CInt(Attr(a, "y", "0")))
                        im.AbsPage = CInt(Attr(a, "page", "1"))
                    End If
                    part.Pics.Add(im)
                Case "table"
                    Dim t As New Table(0, 0) With {.Owner = part, .mPos = part.Chars.Length}
                    For Each kv In a
                        If kv.Key = "row" Then
                            t.Grid.Add(kv.Value.Split("|"c).Select(Function(c) New TableCell(t) With {.Text = WebUtility.HtmlDecode(c)}).ToList())
                        ElseIf kv.Key = "image" Then
                            Dim v = kv.Value.Split(","c)
                            t.Grid(CInt(v(0)))(CInt(v(1))).Pics.Add(New Image(New Bitmap(New MemoryStream(Convert.FromBase64String(v(4))))) With {
                                .HorizontalScaling = CInt(v(2)), .VerticalScaling = CInt(v(3)), .SaveMode = ImageSaveMode.SaveAsData, .Owner = part, .mPos = t.mPos})
                        ElseIf kv.Key = "spans" AndAlso t.Grid.Count > 0 Then
                            Dim spans = kv.Value.Split(","c)
                            For c = 0 To Math.Min(spans.Length, t.Grid.Last.Count) - 1
                                t.Grid.Last()(c).Span = CInt(spans(c))
                            Next
                        End If
                    Next
                    If t.Grid.Count > 0 Then part.TableList.Add(t)
                Case Else
                    Throw New FormatException("Unbekanntes Element: [[" & token & "]]")
            End Select
        End Sub

#End Region

#Region "HTML and RTF (text only)"

        Public Function Html(doc As Document) As String
            Dim part = doc.Main
            Dim sb As New StringBuilder("<html><head><meta charset=""utf-8""></head><body>" & vbLf & "<p>")
            For p = 0 To part.Chars.Length
                For Each im In part.Pics.Where(Function(i) i.mPos = p)
                    If im.SaveMode = ImageSaveMode.SaveAsData Then
                        sb.Append("<img src=""data:image/png;base64," & Convert.ToBase64String(Png(im)) & """ />")
                    Else
                        sb.Append("<img src=""" & WebUtility.HtmlEncode(im.FileName) & """ />")
                    End If
                Next
                If p = part.Chars.Length Then Exit For
                Dim c = part.Chars(p)
                If c = vbLf Then
                    sb.Append("</p>" & vbLf & "<p>")
                ElseIf c = ControlChars.FormFeed Then
                    sb.Append("</p>" & vbLf & "<p style=""page-break-before:always"">")
                Else
                    sb.Append(WebUtility.HtmlEncode(c))
                End If
            Next
            Return sb.Append("</p>" & vbLf & "</body></html>").ToString()
        End Function

        Public Function FromHtml(s As String) As String
            s = Regex.Replace(s, "<head.*?</head>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            s = Regex.Replace(s, ">\s*\n\s*<", "><")
            s = Regex.Replace(s, "<p style=""page-break-before:always"">", ControlChars.FormFeed, RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "<br\s*/?>|</p>\s*(?=<p)", vbLf, RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "<[^>]*>", "")
            Return WebUtility.HtmlDecode(s)
        End Function

        Public Function Rtf(doc As Document) As String
            Dim sb As New StringBuilder("{\rtf1\ansi\ansicpg1252\deff0{\fonttbl{\f0 Arial;}}" & vbLf)
            For Each c In doc.Main.Text
                Select Case c
                    Case "\"c, "{"c, "}"c : sb.Append("\" & c)
                    Case ControlChars.Lf : sb.Append("\par" & vbLf)
                    Case ControlChars.FormFeed : sb.Append("\page" & vbLf)
                    Case ControlChars.Tab : sb.Append("\tab ")
                    Case Else
                        If AscW(c) > 127 Then sb.Append("\u" & CShort(AscW(c) - If(AscW(c) > 32767, 65536, 0)) & "?") Else sb.Append(c)
                End Select
            Next
            Return sb.Append("}").ToString()
        End Function

        Public Function FromRtf(s As String) As String
            Dim sb As New StringBuilder()
            Dim depth = 0, skip = -1, i = 0
            While i < s.Length
                Dim c = s(i)
                If c = "{"c Then
                    depth += 1
                    If skip < 0 AndAlso Regex.IsMatch(s.Substring(i + 1, Math.Min(12, s.Length - i - 1)), "^\\(\*|fonttbl|colortbl|stylesheet|info)") Then skip = depth
                    i += 1
                ElseIf c = "}"c Then
                    If depth = skip Then skip = -1
                    depth -= 1
                    i += 1
                ElseIf c = "\"c AndAlso i + 1 < s.Length Then
                    Dim m = Regex.Match(s.Substring(i), "^\\([a-z]+)(-?\d+)? ?|^\\'([0-9a-fA-F]{2})|^\\(.)", RegexOptions.Singleline)
                    Dim t = ""
                    If m.Groups(1).Success Then
                        Select Case m.Groups(1).Value
                            Case "par", "line" : t = vbLf
                            Case "page" : t = ControlChars.FormFeed
                            Case "tab" : t = vbTab
                            Case "u"
                                t = ChrW(CInt(m.Groups(2).Value) And &HFFFF)
                                If i + m.Length < s.Length AndAlso s(i + m.Length) = "?"c Then i += 1
                        End Select
                    ElseIf m.Groups(3).Success Then
                        t = Ansi().GetString({Convert.ToByte(m.Groups(3).Value, 16)})
                    ElseIf m.Groups(4).Value = vbLf Then
                        t = vbLf
                    Else
                        t = m.Groups(4).Value
                    End If
                    If skip < 0 Then sb.Append(t)
                    i += m.Length
                Else
                    If skip < 0 AndAlso c <> vbLf Then sb.Append(c)
                    i += 1
                End If
            End While
            Return sb.ToString()
        End Function

#End Region

#Region "AdobePDF (PDFsharp)"

        ''' <summary>Serves DejaVu Sans for every font family.</summary>
        Private Class DejaVuFontResolver
            Implements IFontResolver
            ''' <summary>
            ''' Every family maps to DejaVu Sans, or DejaVu Sans Bold when bold is asked for, read
            ''' from a fixed system font folder, and italic is ignored; the real control's PDF
            ''' export uses the document's own fonts.
            ''' </summary>
            Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
                Return New FontResolverInfo(If(bold, "DejaVuSans-Bold", "DejaVuSans"))
            End Function
            Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
                Return File.ReadAllBytes("/usr/share/fonts/truetype/dejavu/" & faceName & ".ttf")
            End Function
        End Class

        ''' <summary>The pages as the layout gives them: text, images, table cells and frames.</summary>
        Public Function Pdf(doc As Document) As Byte()
            If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New DejaVuFontResolver()
            Dim lay = doc.GetLayout()
            Using pdfDoc As New PdfDocument()
                For n = 1 To lay.PageCount
                    Dim page = pdfDoc.AddPage()
                    page.Width = XUnit.FromPoint(Document.PageWidth / 20)
                    page.Height = XUnit.FromPoint(Document.PageHeight / 20)
                    Using gfx = XGraphics.FromPdfPage(page)
                        For Each b In lay.Boxes.Where(Function(x) x.Page = n)
                            Dim r As New XRect(b.R.X / 20, b.R.Y / 20, b.R.Width / 20, b.R.Height / 20)
                            Select Case b.Kind
                                Case BoxKind.Text
                                    If Not b.Fmt.BackColor.IsEmpty Then gfx.DrawRectangle(New XSolidBrush(XColor.FromArgb(b.Fmt.BackColor.ToArgb())), r)
                                    ' The PDF font may be wider than the screen font the layout measured: squeeze the run into its place.
                                    Dim font As New XFont(b.Fmt.FontName, b.Fmt.FontSize)
                                    Dim w = gfx.MeasureString(b.Text, font).Width
                                    Dim state = gfx.Save()
                                    If w > r.Width AndAlso r.Width > 0 Then gfx.ScaleAtTransform(r.Width / w, 1, New XPoint(r.X, r.Y))
                                    gfx.DrawString(b.Text, font, New XSolidBrush(XColor.FromArgb(b.Fmt.ForeColor.ToArgb())), r.X, r.Y, XStringFormats.TopLeft)
                                    gfx.Restore(state)
                                Case BoxKind.Picture
                                    Using ms As New MemoryStream(Png(b.Img))
                                        gfx.DrawImage(XImage.FromStream(ms), r)
                                    End Using
                                Case BoxKind.Cell
                                    If doc.GridLines Then gfx.DrawRectangle(New XPen(XColors.Gray, 0.5), r)
                                    gfx.DrawString(b.Text, New XFont(b.Fmt.FontName, b.Fmt.FontSize), XBrushes.Black, r.X + 3, r.Y + 2, XStringFormats.TopLeft)
                                Case BoxKind.Frame
                                    gfx.DrawRectangle(New XPen(XColors.DarkGray, 0.5), r)
                            End Select
                        Next
                    End Using
                Next
                Using ms As New MemoryStream()
                    pdfDoc.Save(ms, False)
                    Return ms.ToArray()
                End Using
            End Using
        End Function

#End Region

#Region "WordprocessingML (.docx)"

        Private Const NsW As String = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
        Private Const NsR As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Private Const NsA As String = "http://schemas.openxmlformats.org/drawingml/2006/main"

        ''' <summary>
        ''' A .docx of the main text: a paragraph per line, and per image a w:drawing whose attribute
        ''' drawingIDChars is the image's Name and whose a:blip r:embed the relationships map to
        ''' /media/imageN.png (stored as word/media/imageN.png).
        ''' </summary>
        Public Function Docx(doc As Document) As Byte()
            ' Only the main text is written here, as plain runs. Headers, footers, frames, tables,
            ' fields and character formats are dropped, while the real control's DOCX export keeps
            ' them.
            Dim part = doc.Main
            Dim body As New StringBuilder(), rels As New StringBuilder(), media As New List(Of Byte())
            Dim run As New StringBuilder()
            Dim flush = Sub()
                            If run.Length > 0 Then body.Append("<w:r><w:t xml:space=""preserve"">" & System.Security.SecurityElement.Escape(run.ToString()) & "</w:t></w:r>")
                            run.Clear()
                        End Sub
            body.Append("<w:p>")
            For p = 0 To part.Chars.Length
                For Each im In part.Pics.Where(Function(i) i.mPos = p)
                    flush()
                    media.Add(Png(im))
                    Dim n = media.Count, sz = im.SizeTwips
                    Dim name = System.Security.SecurityElement.Escape(im.Name)
                    rels.Append("<Relationship Id=""rIdImg" & n & """ Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/image"" Target=""/media/image" & n & ".png""/>")
                    body.Append("<w:r><w:drawing drawingIDChars=""" & name & """><wp:inline><wp:extent cx=""" & sz.Width * 635 & """ cy=""" & sz.Height * 635 & """/>" &
                        "<wp:docPr id=""" & n & """ name=""" & name & """/><a:graphic><a:graphicData uri=""http://schemas.openxmlformats.org/drawingml/2006/picture"">" &
                        "<pic:pic><pic:nvPicPr><pic:cNvPr id=""" & n & """ name=""" & name & """/><pic:cNvPicPr/></pic:nvPicPr><pic:blipFill><a:blip r:embed=""rIdImg" & n & """/>" &
                        "<a:stretch><a:fillRect/></a:stretch></pic:blipFill><pic:spPr><a:xfrm><a:off x=""0"" y=""0""/><a:ext cx=""" & sz.Width * 635 & """ cy=""" & sz.Height * 635 & """/></a:xfrm>" &
                        "<a:prstGeom prst=""rect""/></pic:spPr></pic:pic></a:graphicData></a:graphic></wp:inline></w:drawing></w:r>")
                Next
                If p = part.Chars.Length Then Exit For
                Dim c = part.Chars(p)
                If c = vbLf OrElse c = ControlChars.FormFeed Then
                    flush()
                    If c = ControlChars.FormFeed Then body.Append("<w:r><w:br w:type=""page""/></w:r>")
                    body.Append("</w:p><w:p>")
                ElseIf c = vbTab Then
                    flush()
                    body.Append("<w:r><w:tab/></w:r>")
                Else
                    run.Append(c)
                End If
            Next
            flush()
            body.Append("</w:p>")
            Using ms As New MemoryStream()
                Using zip As New ZipArchive(ms, ZipArchiveMode.Create, True)
                    Dim add = Sub(name As String, data As Byte())
                                  Using s = zip.CreateEntry(name).Open()
                                      s.Write(data, 0, data.Length)
                                  End Using
                              End Sub
                    Dim u = Function(t As String) Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" & t)
                    add("[Content_Types].xml", u("<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Default Extension=""png"" ContentType=""image/png""/><Override PartName=""/word/document.xml"" ContentType=""application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml""/></Types>"))
                    add("_rels/.rels", u("<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""word/document.xml""/></Relationships>"))
                    add("word/document.xml", u("<w:document xmlns:w=""" & NsW & """ xmlns:r=""" & NsR & """ xmlns:wp=""http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"" xmlns:a=""" & NsA & """ xmlns:pic=""http://schemas.openxmlformats.org/drawingml/2006/picture""><w:body>" & body.ToString() & "</w:body></w:document>"))
                    add("word/_rels/document.xml.rels", u("<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">" & rels.ToString() & "</Relationships>"))
                    For i = 0 To media.Count - 1
                        add("word/media/image" & (i + 1) & ".png", media(i))
                    Next
                End Using
                Return ms.ToArray()
            End Using
        End Function

        Private Sub ReadDocx(doc As Document, data As Byte())
            ' Only paragraph text, tabs, page breaks and inline images come back. Run formatting,
            ' tables, headers and footers in the package are ignored, unlike the real control's
            ' DOCX import.
            doc.Reset()
            Dim part = doc.Main
            Using zip As New ZipArchive(New MemoryStream(data), ZipArchiveMode.Read)
                Dim read = Function(name As String) As Xml.XmlDocument
                               Dim x As New Xml.XmlDocument()
                               Dim entry = zip.GetEntry(name)
                               If entry IsNot Nothing Then x.Load(entry.Open())
                               Return x
                           End Function
                Dim xml = read("word/document.xml")
                Dim rels = read("word/_rels/document.xml.rels")
                Dim fmt = part.DefaultFormat
                Dim first = True
                For Each para As Xml.XmlElement In xml.GetElementsByTagName("p", NsW)
                    If Not first AndAlso Not part.Text.EndsWith(ControlChars.FormFeed) Then Append(part, vbLf, fmt)
                    first = False
                    For Each n As Xml.XmlElement In para.SelectNodes(".//*")
                        If n.NamespaceURI = NsW AndAlso n.LocalName = "t" Then
                            Append(part, n.InnerText, fmt)
                        ElseIf n.NamespaceURI = NsW AndAlso n.LocalName = "tab" Then
                            Append(part, vbTab, fmt)
                        ElseIf n.NamespaceURI = NsW AndAlso n.LocalName = "br" AndAlso n.GetAttribute("type", NsW) = "page" Then
                            Append(part, ControlChars.FormFeed, fmt)
                        ElseIf n.NamespaceURI = NsA AndAlso n.LocalName = "blip" Then
                            Dim id = n.GetAttribute("embed", NsR)
                            Dim target = rels.DocumentElement.ChildNodes.Cast(Of Xml.XmlElement).First(Function(r) r.GetAttribute("Id") = id).GetAttribute("Target")
                            Dim entry = zip.GetEntry(If(target.StartsWith("/"), "word" & target, "word/" & target))
                            Dim ms As New MemoryStream()
                            entry.Open().CopyTo(ms)
                            Dim drawing = DirectCast(n.SelectSingleNode("ancestor::*[local-name()='drawing']"), Xml.XmlElement)
                            Dim im As New Image(New Bitmap(ms)) With {.Owner = part, .mPos = part.Chars.Length, .SaveMode = ImageSaveMode.SaveAsData}
                            If drawing IsNot Nothing Then im.Name = drawing.GetAttribute("drawingIDChars")
                            Dim ext = DirectCast(n.SelectSingleNode("ancestor::*[local-name()='inline' or local-name()='anchor']/*[local-name()='extent']"), Xml.XmlElement)
                            If ext IsNot Nothing AndAlso im.Bmp.Width > 0 Then
                                im.HorizontalScaling = CInt(CLng(ext.GetAttribute("cx")) / 635 / 15 * 100 / im.Bmp.Width)
                                im.VerticalScaling = CInt(CLng(ext.GetAttribute("cy")) / 635 / 15 * 100 / im.Bmp.Height)
                            End If
                            part.Pics.Add(im)
                        End If
                    Next
                Next
            End Using
            doc.Changed()
        End Sub

#End Region

    End Module

End Namespace
