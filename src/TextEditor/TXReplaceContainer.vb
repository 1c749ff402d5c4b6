' Fills placeholders in a TX Text Control document held in serverTextControl, which the caller
' must assign before any method that touches the document runs. ReplaceText walks the main text
' and text frames from TextParts, then every section's headers and footers and the frames inside
' them. At each match of the search string it writes text, an image, a loaded file, a form field
' or page number fields, chosen by the parameter object's Type. The FindText, FindVariablen and
' FindText_SimpleText members only count or collect placeholders, either in the control or in a
' plain string. The remaining members add a centered signature mark to each page, move HTML and
' plain text in and out, register a process-private font through GDI and write PdfData to disk,
' while duplikatCount carries over across all ReplaceText calls on one instance.
Imports TXTextControl
Imports TXTextControl.DocumentServer.Fields
Imports System.IO
Namespace TextEditor
''' <summary>
''' Replace-Methods for the TXTextControl
''' </summary>
Public Class TXReplaceContainer
    'http://www.pinvoke.net/default.aspx/gdi32/AddFontResourceEx.html 
    ' from here
    Private Const FR_PRIVATE As Integer = &H10
    Private Const FR_NOT_ENUM As Integer = &H20

    ''' <summary>
    ''' GDI returns the number of fonts it added from the file, so 0 means nothing was registered;
    ''' the reserved pdv argument is always passed as IntPtr.Zero.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("gdi32.dll")>
    Private Shared Function AddFontResourceEx(ByVal lpFileName As String,
    ByVal fl As UInt32, ByVal pdv As IntPtr) As Int32

    End Function

    ''' <summary>
    ''' GDI reports nonzero on success; the flags must equal those used when the font was added,
    ''' which is why both wrappers pass FR_PRIVATE.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("gdi32.dll")>
    Private Shared Function RemoveFontResourceEx(ByVal lpFileName As String,
    ByVal fl As UInt32, ByVal pdv As IntPtr) As Boolean

    End Function

    ''' <summary>
    ''' Registers the font file for this process only (FR_PRIVATE), so other programs cannot
    ''' enumerate or use it and GDI drops it when the process ends; callers then create fonts by
    ''' family name as usual.
    ''' </summary>
    Public Function AddNeccesaryFont(ByVal FontFileName As String) As Boolean

        ' True only when GDI reports at least one font taken from the file, e.g. a missing file or
        ' an unreadable format yields 0 and False.
        If AddFontResourceEx(FontFileName, FR_PRIVATE, IntPtr.Zero) > 0 Then Return True Else Return False

    End Function

    ''' <summary>
    ''' Counterpart of AddNeccesaryFont; pass the same file name that was added so GDI can match the
    ''' private registration.
    ''' </summary>
    Public Function RemoveNeccesaryFont(ByVal FontFileName As String) As Boolean

        ' The Boolean from GDI is passed through unchanged, so False means the path did not match
        ' a font this process registered privately.
        If RemoveFontResourceEx(FontFileName, FR_PRIVATE, IntPtr.Zero) Then Return True Else Return False

    End Function

    ' to here 


    Private Shared Function PixelsToTwips(ByVal nPixel As Int32) As Int32
        ' Converts a pixel length to twips (1440 per inch) at the screen's horizontal DPI, e.g.
        ' 400 px at 96 DPI gives 400 * 15 = 6000 twips.
        Dim hdc As IntPtr
        Dim scaleFact As Single
        Dim gr As Graphics
        Dim nResult As Int32

        ' hdc is never assigned, so it holds IntPtr.Zero and FromHwnd returns a Graphics for the
        ' whole screen, whose DpiX is the screen resolution.
        gr = Graphics.FromHwnd(hdc)
        scaleFact = 1440 / gr.DpiX
        ' Only DpiX is needed, so the Graphics is released before the arithmetic.
        gr.Dispose()
        ' Truncate drops the fraction, e.g. 10 px at 110 DPI is 10 * 13.09 = 130.9, returned as
        ' 130.
        nResult = CInt(Math.Truncate(nPixel * scaleFact))
        Return nResult
    End Function


    Public HasSignature As Boolean = False
    Public PDFSignatureFound As Boolean = False
    ''' <summary>
    ''' The bytes that SaveSignedPDF writes as they stand; while Nothing, saving fails with an error
    ''' message.
    ''' </summary>
    Public PdfData() As Byte = Nothing
    Public RemoveEmptyPages As Boolean = True
    ''' <summary>
    ''' Finds marks only by the exact name "Signature Mark", the name AddSignatureMark gives each
    ''' mark image.
    ''' </summary>
    Private Sub RemoveSignatureMark(tx As TXTextControl.TextControl)
        Dim images As New List(Of TXTextControl.Image)
        For Each item As TXTextControl.Image In tx.Images
            If item.Name = "Signature Mark" Then images.Add(item)
        Next
        ' Images are collected first and removed afterwards, because removing from tx.Images
        ' inside the first For Each would change the collection while it is being enumerated.
        For Each image As TXTextControl.Image In images
            tx.Images.Remove(image)
        Next
    End Sub
    ''' <summary>
    ''' Clears older marks first so that repeated calls leave one mark per page rather than stacking
    ''' them, then adds one mark image to each page returned by GetPages.
    ''' </summary>
    Private Sub AddSignatureMark()
        RemoveSignatureMark(serverTextControl)

        For Each p As Page In serverTextControl.GetPages
            ' A fresh bitmap per page, since each TX image keeps its own data (SaveAsData) inside
            ' the document.
            Dim bmp As Bitmap = CreateSignatureMark()
            Dim textImage As New TXTextControl.Image(bmp)
            textImage.Name = "Signature Mark"
            ' Neither sizeable nor moveable, so a user editing the document cannot shrink or shift
            ' the mark.
            textImage.Sizeable = False
            textImage.Moveable = False
            textImage.SaveMode = ImageSaveMode.SaveAsData
            ' Centers the mark by subtracting half the bitmap size, converted to twips, from half
            ' the page bounds, e.g. a 12240-wide page and a 400 px bitmap at 96 DPI give 6120 -
            ' 3000 = 3120; the flags pin the image to page p.Number and let it displace whole text
            ' lines it covers.
            serverTextControl.Images.Add(textImage, p.Number, New Point(p.Bounds.Width \ 2 - PixelsToTwips(bmp.Size.Width) \ 2, p.Bounds.Height \ 2 - PixelsToTwips(bmp.Size.Height) \ 2), TXTextControl.ImageInsertionMode.FixedOnPage Or TXTextControl.ImageInsertionMode.DisplaceCompleteLines)
        Next

    End Sub
    ''' <summary>
    ''' Builds a 400 x 400 pixel white bitmap with resource string 17635 drawn in its center; the
    ''' caller owns and keeps the returned bitmap.
    ''' </summary>
    Private Function CreateSignatureMark() As Bitmap
        ' The text of the mark comes from the resource table and is drawn unchanged.
        Dim s As String = ResourceStrings.LookupString(17635)
        Dim b As New Bitmap(400, 400)
        Using g As Graphics = Graphics.FromImage(b)
            Dim unit As GraphicsUnit = GraphicsUnit.Pixel
            ' White fill rather than transparency, so the mark covers whatever lies beneath it on
            ' the page.
            g.Clear(Color.White)
            Using sf As New StringFormat
                ' Centered both ways inside the full bitmap rectangle taken from GetBounds.
                sf.Alignment = StringAlignment.Center
                sf.LineAlignment = StringAlignment.Center

                ' Size 90 is in pixels because of GraphicsUnit.Pixel, independent of DPI; alpha 64
                ' of 255 gives black at about a quarter opacity, which shows as light gray on
                ' white.
                Using font As New System.Drawing.Font("Arial", 90, FontStyle.Bold, GraphicsUnit.Pixel), brush As New SolidBrush(Color.FromArgb(64, Color.Black))
                    ' DrawString wraps at word breaks to fit the 400-pixel-wide rectangle.
                    g.DrawString(s, font, brush, b.GetBounds(unit), sf)
                End Using
            End Using
        End Using
        Return b
    End Function
    ''' <summary>
    ''' Counter for the names of duplicate-marker fields; it belongs to the instance and is never
    ''' reset, so numbering runs on across ReplaceText calls.
    ''' </summary>
    Private duplikatCount As Integer = 0
    ''' <summary>
    ''' Filled from the INI file in the constructor.
    ''' </summary>
    Private settings As New Ini.IniFile()
    ''' <summary>
    ''' Must be assigned before ReplaceText, FindText, GetHTML, SetHTML, GetText, AddSignatureMark
    ''' or the header and footer helpers run, since each uses it directly.
    ''' </summary>
    Public serverTextControl As TextControl = Nothing
    Public replaceProgress As ReplaceProgress = Nothing
    ''' <summary>
    ''' Resets the signature flag, disables the optional printer and loads settings next to the
    ''' executable.
    ''' </summary>
    Public Sub New()
        HasSignature = False
        OptionalPrinter.Enabled = False

        ' Same folder and base name as the executable with the extension swapped, e.g. Editor.exe
        ' becomes Editor.ini.
        Dim sIniFile As String = System.IO.Path.ChangeExtension(Application.ExecutablePath, "ini")
        settings.LoadFromFile(sIniFile)

    End Sub
    Protected Overrides Sub Finalize()
        MyBase.Finalize()
    End Sub
    Public OptionalPrinter As OptionalPrinterVariable


    Public FontSize_Duplikat As Integer = 16
    Public FontName_Duplikat As String = "Arial"
    Public Position_Duplikat As Integer = 0
    Public PageOrientation_Landscape As Boolean = False

    ' es wird der HTML-Text aus dem serverTextControl übergeben
    Public Function GetHTML() As String
        ' Images are switched to SaveAsData first so that their data go out with the HTML rather
        ' than as file references.
        Dim html As String = ""
        For Each im As TXTextControl.Image In serverTextControl.Images
            im.SaveMode = TXTextControl.ImageSaveMode.SaveAsData
        Next
        ' The string overload of Save fills html through its ByRef parameter.
        serverTextControl.Save(html, TXTextControl.StringStreamType.HTMLFormat)
        Return html
    End Function

    ' setzt den HTML-Text im serverTextControl
    Public Sub SetHTML(ByVal HtmlText As String)
        ' Loading replaces the entire document content of the control with the parsed HTML.
        serverTextControl.Load(HtmlText, TXTextControl.StringStreamType.HTMLFormat)
    End Sub

    ' gibt den Text-Text aus dem serverTextControl zurück
    Public Function GetText() As String
        Dim text As String = ""
        ' Plain text carries no formatting, images or field settings; field text only.
        serverTextControl.Save(text, TXTextControl.StringStreamType.PlainText)
        Return text
    End Function


    ' ersetzt einen Text im serverTextControl gemäss Replace Überschriften (<prefix>Stringname<appendix>)
    ' text = neuer Text
    ' findText = Textstelle die durch text ersetzt wird
    Public Function ReplaceText(ByVal replaceTextParameters As ReplaceTextParameters) As Integer

        ' Running total and the return value: each handled match adds 1, while a File match whose
        ' load fails first takes 1 back, so it adds 0.
        Dim ReplaceCount As Integer = 0

        ' Each text part is tried both as MainText and as TextFrame; SectionType decides which of
        ' the two is searched, and headers and footers are handled in a separate pass afterwards.
        For Each o In serverTextControl.TextParts
            Dim tp As TXTextControl.MainText = TryCast(o, TXTextControl.MainText)
            If tp IsNot Nothing AndAlso (replaceTextParameters.SectionType = ReplaceSectionType.SectionAll OrElse replaceTextParameters.SectionType = ReplaceSectionType.SectionMainText) Then
                ' Stays -1 if Find throws, so the Catch below makes this part be skipped.
                Dim pos As Integer = -1
                Try
                    ' Find selects the match it returns, so the Selection writes below overwrite
                    ' the placeholder itself.
                    pos = tp.Find(replaceTextParameters.findText, 0, TXTextControl.FindOptions.NoMessageBox)
                Catch
                    ' Shows only the length of the search string, then continues with the next
                    ' part.
                    MessageBox.Show(replaceTextParameters.findText.Length.ToString)
                End Try
                While pos <> -1
                    Select Case replaceTextParameters.Type
                        Case ReplaceTextType.Text
                            ' Colors are set before the text is written so the new text takes
                            ' them, matching the control's background and so not showing.
                            If replaceTextParameters.Visible = False Then
                                tp.Selection.ForeColor = serverTextControl.BackColor
                                tp.Selection.TextBackColor = serverTextControl.BackColor
                            End If
                            ' Writes newText in place of the selected placeholder.
                            tp.Selection.Text = replaceTextParameters.newText
                        Case ReplaceTextType.ImageFromFile
                            ' The placeholder is replaced by newText first; the image then goes in
                            ' at character index pos, where the match began.
                            tp.Selection.Text = replaceTextParameters.newText
                            Dim image1 As New TXTextControl.Image
                            image1.FileName = replaceTextParameters.FileName 'Bild Quelle
                            image1.Sizeable = True
                            image1.Moveable = True
                            ' 100 means unscaled in both directions.
                            image1.HorizontalScaling = 100
                            image1.VerticalScaling = 100
                            image1.SaveMode = ImageSaveMode.SaveAsData
                            tp.Images.Add(image1, pos)
                        Case ReplaceTextType.Bitmap
                            tp.Selection.Text = replaceTextParameters.newText
                            ' The image is built from the caller's Bitmap object rather than from
                            ' a file.
                            Dim image1 As New TXTextControl.Image(replaceTextParameters.Bitmap)
                            image1.Sizeable = True
                            image1.Moveable = True
                            ' Scaling applies only when both values are 0 or more, e.g. 50 and 50
                            ' halve the image while 50 and -1 fall back to 100 and 100.
                            If replaceTextParameters.ScaleWidth > -1 AndAlso replaceTextParameters.ScaleHeight > -1 Then
                                image1.HorizontalScaling = replaceTextParameters.ScaleWidth
                                image1.VerticalScaling = replaceTextParameters.ScaleHeight
                            Else
                                image1.HorizontalScaling = 100
                                image1.VerticalScaling = 100
                            End If
                            image1.SaveMode = ImageSaveMode.SaveAsData
                            ' Brought to the front before insertion so that it draws over
                            ' overlapping content.
                            image1.ChangeZOrder(TXTextControl.ZOrder.BringToFront)
                            tp.Images.Add(image1, pos)
                        ' Duplex placeholders are handled as plain text replacement.
                        Case ReplaceTextType.Duplex
                            tp.Selection.Text = replaceTextParameters.newText
                        Case ReplaceTextType.File
                            tp.Selection.Text = replaceTextParameters.newText
                            ' loaded becomes True only after a Load call returns. An unlisted
                            ' extension or a Load that throws leaves it False, and the match is
                            ' then not counted.
                            Dim loaded As Boolean = False
                            Try
                                ' Lowercased before matching, so each resource-string case has to
                                ' hold a lowercase extension with the leading dot that
                                ' GetExtension returns.
                                Dim ext As String = IO.Path.GetExtension(replaceTextParameters.FileName).ToLower
                                Select Case ext
                                    Case ResourceStrings.LookupString(17656)
                                        ' Selection.Load replaces the selection, which now holds
                                        ' newText, with the file's contents in the chosen format.
                                        tp.Selection.Load(replaceTextParameters.FileName, StreamType.InternalUnicodeFormat)
                                        loaded = True
                                    Case ResourceStrings.LookupString(17653)
                                        tp.Selection.Load(replaceTextParameters.FileName, StreamType.WordprocessingML)
                                        loaded = True
                                    Case ResourceStrings.LookupString(17423)
                                        tp.Selection.Load(replaceTextParameters.FileName, StreamType.PlainAnsiText)
                                        loaded = True
                                    Case ResourceStrings.LookupString(17416)
                                        tp.Selection.Load(replaceTextParameters.FileName, StreamType.RichTextFormat)
                                        loaded = True
                                    Case ResourceStrings.LookupString(17413)
                                        tp.Selection.Load(replaceTextParameters.FileName, StreamType.AdobePDF)
                                        loaded = True
                                End Select
                            Catch ex As Exception
                                ' The error is reported and the loop goes on with the next match.
                                MessageBox.Show(ex.ToString & vbCrLf & replaceTextParameters.FileName,
                                        Application.ProductName,
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Error)
                            End Try
                            If loaded = False Then
                                ReplaceCount -= 1
                            End If

                        Case ReplaceTextType.Duplikat
                            ' In the main text the watermark mode only deletes the placeholder and
                            ' adds nothing.
                            If replaceTextParameters.duplikatPosition = DuplikatPosition.DuplikatWatermark Then
                                tp.Selection.Text = ""
                            ElseIf replaceTextParameters.duplikatPosition = DuplikatPosition.DuplikatText Then
                                ' The text mode writes newText, then adds a locked form field
                                ' named with the running duplicate counter.
                                tp.Selection.Text = replaceTextParameters.newText
                                Dim fd As New TXTextControl.DocumentServer.Fields.FormText
                                ' duplikatCount is only ever incremented, so each duplicate-marker
                                ' field on this instance gets a distinct name, e.g. the third one
                                ' ends in "3".
                                Me.duplikatCount += 1
                                fd.ApplicationField.Name = ResourceStrings.LookupString(17635) & Me.duplikatCount.ToString
                                ' DoubledInputPosition gives the field an input position on each
                                ' side; together with not deletable and not editable, this leaves
                                ' the field in place while text can be typed around it.
                                fd.ApplicationField.DoubledInputPosition = True
                                fd.ApplicationField.Deleteable = False
                                fd.ApplicationField.Editable = False
                                fd.ApplicationField.ShowActivated = True
                                fd.ApplicationField.Text = ""
                                tp.ApplicationFields.Add(fd.ApplicationField)
                            End If
                        ' Nothing is written for page numbers in the main text, so the placeholder
                        ' stays, yet the match is still counted.
                        Case ReplaceTextType.PageNumber
                        Case ReplaceTextType.Signature
                            Dim fName As String = ""
                            Dim fText As String = ""
                            ' Unterschrift uses resource 17436 for both name and shown text,
                            ' Bemerkung uses 17455 as name and newText as text, and any other
                            ' field type leaves both empty.
                            If replaceTextParameters.replaceFieldType = ReplaceFieldType.Unterschrift Then
                                fName = ResourceStrings.LookupString(17436)
                                fText = ResourceStrings.LookupString(17436)
                            ElseIf replaceTextParameters.replaceFieldType = ReplaceFieldType.Bemerkung Then
                                fName = ResourceStrings.LookupString(17455)
                                fText = replaceTextParameters.newText
                            End If
                            ' In the main text and frames the placeholder is cleared; in headers
                            ' and footers it is replaced by newText instead.
                            tp.Selection.Text = ""
                            Dim fd As New TXTextControl.DocumentServer.Fields.FormText
                            fd.ApplicationField.Name = fName
                            fd.ApplicationField.DoubledInputPosition = True
                            fd.ApplicationField.Deleteable = False
                            fd.ApplicationField.Editable = False
                            fd.ApplicationField.ShowActivated = True
                            fd.ApplicationField.Text = ""
                            ' The field shows fText, while StatusText and HelpText both carry
                            ' newText.
                            fd.Text = fText
                            fd.StatusText = replaceTextParameters.newText
                            fd.HelpText = replaceTextParameters.newText
                            ' ID is the count before this match is added, e.g. the first signature
                            ' field gets 0.
                            fd.ID = ReplaceCount
                            tp.ApplicationFields.Add(fd.ApplicationField)
                    End Select
                    ReplaceCount += 1
                    ' An exact-equality limit: with a limit of 2 and three matches, the second
                    ' returns 2 at once and the third, plus every later part, stays untouched.
                    If ReplaceCount = replaceTextParameters.ReplaceCount Then
                        Return ReplaceCount
                    Else
                        ' Searching resumes one character past where the match began, in text that
                        ' now holds the replacement.
                        pos = tp.Find(replaceTextParameters.findText, pos + 1, TXTextControl.FindOptions.NoMessageBox)
                    End If
                End While
            End If
            ' The same part is also tested as a frame, independent of the MainText test above.
            Dim frame As TXTextControl.TextFrame = TryCast(o, TXTextControl.TextFrame)
            If frame IsNot Nothing AndAlso (replaceTextParameters.SectionType = ReplaceSectionType.SectionAll OrElse replaceTextParameters.SectionType = ReplaceSectionType.SectionTextFrame) Then
                ' Frames are searched from position 0 without the Try that guards the main-text
                ' Find.
                Dim pos As Integer = frame.Find(replaceTextParameters.findText, 0, TXTextControl.FindOptions.NoMessageBox)
                While pos <> -1
                    Select Case replaceTextParameters.Type
                        ' Unlike the main text, the frame branch writes newText without applying
                        ' the Visible colors.
                        Case ReplaceTextType.Text
                            frame.Selection.Text = replaceTextParameters.newText
                        Case ReplaceTextType.ImageFromFile
                            ' Same image-from-file handling as in the main text, inserted into the
                            ' frame at the match position.
                            frame.Selection.Text = replaceTextParameters.newText
                            Dim image1 As New TXTextControl.Image
                            image1.FileName = replaceTextParameters.FileName 'Bild Quelle
                            image1.Sizeable = True
                            image1.Moveable = True
                            image1.HorizontalScaling = 100
                            image1.VerticalScaling = 100
                            image1.SaveMode = ImageSaveMode.SaveAsData
                            frame.Images.Add(image1, pos)
                        Case ReplaceTextType.Bitmap
                            ' Same scaling rule as above: both scale values must be 0 or more,
                            ' otherwise 100 and 100.
                            frame.Selection.Text = replaceTextParameters.newText
                            Dim image1 As New TXTextControl.Image(replaceTextParameters.Bitmap)
                            image1.Sizeable = True
                            image1.Moveable = True
                            If replaceTextParameters.ScaleWidth > -1 AndAlso replaceTextParameters.ScaleHeight > -1 Then
                                image1.HorizontalScaling = replaceTextParameters.ScaleWidth
                                image1.VerticalScaling = replaceTextParameters.ScaleHeight
                            Else
                                image1.HorizontalScaling = 100
                                image1.VerticalScaling = 100
                            End If
                            image1.SaveMode = ImageSaveMode.SaveAsData
                            image1.ChangeZOrder(TXTextControl.ZOrder.BringToFront)
                            frame.Images.Add(image1, pos)
                        Case ReplaceTextType.Duplex
                            frame.Selection.Text = replaceTextParameters.newText
                        Case ReplaceTextType.File
                            ' Same extension table and failure accounting as the main-text branch.
                            frame.Selection.Text = replaceTextParameters.newText
                            Dim loaded As Boolean = False
                            Try
                                Dim ext As String = IO.Path.GetExtension(replaceTextParameters.FileName).ToLower
                                Select Case ext
                                    Case ResourceStrings.LookupString(17656)
                                        frame.Selection.Load(replaceTextParameters.FileName, StreamType.InternalUnicodeFormat)
                                        loaded = True
                                    Case ResourceStrings.LookupString(17653)
                                        frame.Selection.Load(replaceTextParameters.FileName, StreamType.WordprocessingML)
                                        loaded = True
                                    Case ResourceStrings.LookupString(17423)
                                        frame.Selection.Load(replaceTextParameters.FileName, StreamType.PlainAnsiText)
                                        loaded = True
                                    Case ResourceStrings.LookupString(17416)
                                        frame.Selection.Load(replaceTextParameters.FileName, StreamType.RichTextFormat)
                                        loaded = True
                                    Case ResourceStrings.LookupString(17413)
                                        frame.Selection.Load(replaceTextParameters.FileName, StreamType.AdobePDF)
                                        loaded = True
                                End Select
                            Catch ex As Exception
                                MessageBox.Show(ex.ToString & vbCrLf & replaceTextParameters.FileName,
                                       Application.ProductName,
                                       MessageBoxButtons.OK,
                                       MessageBoxIcon.Error)
                            End Try
                            If loaded = False Then
                                ReplaceCount -= 1
                            End If
                        Case ReplaceTextType.Duplikat
                            If replaceTextParameters.duplikatPosition = DuplikatPosition.DuplikatWatermark Then
                                ' In frames the watermark mode writes newText rather than clearing
                                ' the placeholder.
                                frame.Selection.Text = replaceTextParameters.newText
                            ElseIf replaceTextParameters.duplikatPosition = DuplikatPosition.DuplikatText Then

                                frame.Selection.Text = replaceTextParameters.newText
                                Dim fd As New TXTextControl.DocumentServer.Fields.FormText
                                ' Shares the instance counter with the main-text branch, so names
                                ' stay distinct across all parts.
                                Me.duplikatCount += 1
                                fd.ApplicationField.Name = ResourceStrings.LookupString(17635) & Me.duplikatCount.ToString
                                fd.ApplicationField.DoubledInputPosition = True
                                fd.ApplicationField.Deleteable = False
                                fd.ApplicationField.Editable = False
                                fd.ApplicationField.ShowActivated = True
                                fd.ApplicationField.Text = ""
                                frame.ApplicationFields.Add(fd.ApplicationField)
                            End If
                        ' Page numbers are not written inside frames; the placeholder stays and is
                        ' counted.
                        Case ReplaceTextType.PageNumber
                        Case ReplaceTextType.Signature
                            Dim fName As String = ""
                            Dim fText As String = ""
                            ' Same name and text choice as the main-text signature branch.
                            If replaceTextParameters.replaceFieldType = ReplaceFieldType.Unterschrift Then
                                fName = ResourceStrings.LookupString(17436)
                                fText = ResourceStrings.LookupString(17436)
                            ElseIf replaceTextParameters.replaceFieldType = ReplaceFieldType.Bemerkung Then
                                fName = ResourceStrings.LookupString(17455)
                                fText = replaceTextParameters.newText
                            End If
                            frame.Selection.Text = ""
                            Dim fd As New TXTextControl.DocumentServer.Fields.FormText
                            fd.ApplicationField.Name = fName
                            fd.ApplicationField.DoubledInputPosition = True
                            fd.ApplicationField.Deleteable = False
                            fd.ApplicationField.Editable = False
                            fd.ApplicationField.ShowActivated = True
                            fd.ApplicationField.Text = ""
                            fd.Text = fText
                            fd.StatusText = replaceTextParameters.newText
                            fd.HelpText = replaceTextParameters.newText
                            fd.ID = ReplaceCount ' kein Sinn - ID nicht benötigt 
                            frame.ApplicationFields.Add(fd.ApplicationField)
                    End Select
                    ' Same counting and early-return rule as for the main text.
                    ReplaceCount += 1
                    If ReplaceCount = replaceTextParameters.ReplaceCount Then
                        Return ReplaceCount
                    Else
                        pos = frame.Find(replaceTextParameters.findText, pos + 1, TXTextControl.FindOptions.NoMessageBox)
                    End If
                End While
            End If
        Next
        ' The header and footer pass runs for SectionAll or SectionHeaderFooter, after all
        ' TextParts have been handled.
        If replaceTextParameters.SectionType = ReplaceSectionType.SectionAll OrElse replaceTextParameters.SectionType = ReplaceSectionType.SectionHeaderFooter Then
            For Each section As TXTextControl.Section In serverTextControl.Sections
                ' Clears page-number restarts in every section visited, whether or not anything is
                ' found there, so numbering runs on across sections.
                section.Format.RestartPageNumbering = False
                For Each hf As TXTextControl.HeaderFooter In section.HeadersAndFooters
                    For Each fr As TXTextControl.TextFrame In hf.TextFrames
                        ' The outer test already requires SectionAll or SectionHeaderFooter, so
                        ' this test passes only for SectionAll: frames inside headers and footers
                        ' are not searched for SectionHeaderFooter alone.
                        If fr IsNot Nothing AndAlso (replaceTextParameters.SectionType = ReplaceSectionType.SectionAll OrElse replaceTextParameters.SectionType = ReplaceSectionType.SectionTextFrame) Then
                            Dim pos As Integer = fr.Find(replaceTextParameters.findText, 0, TXTextControl.FindOptions.NoMessageBox)
                            While pos <> -1
                                Select Case replaceTextParameters.Type
                                    Case ReplaceTextType.Text
                                        ' Plain replacement in a header or footer frame, likewise
                                        ' without the Visible colors.
                                        fr.Selection.Text = replaceTextParameters.newText
                                    Case ReplaceTextType.ImageFromFile
                                        fr.Selection.Text = replaceTextParameters.newText
                                        Dim image1 As New TXTextControl.Image
                                        image1.FileName = replaceTextParameters.FileName 'Bild Quelle
                                        image1.Sizeable = True
                                        image1.Moveable = True
                                        image1.HorizontalScaling = 100
                                        image1.VerticalScaling = 100
                                        image1.SaveMode = ImageSaveMode.SaveAsData
                                        ' The image is inserted into the header or footer frame at
                                        ' the match position.
                                        fr.Images.Add(image1, pos)
                                    Case ReplaceTextType.Bitmap
                                        fr.Selection.Text = replaceTextParameters.newText
                                        Dim image1 As New TXTextControl.Image(replaceTextParameters.Bitmap)
                                        image1.Sizeable = True
                                        image1.Moveable = True
                                        If replaceTextParameters.ScaleWidth > -1 AndAlso replaceTextParameters.ScaleHeight > -1 Then
                                            image1.HorizontalScaling = replaceTextParameters.ScaleWidth
                                            image1.VerticalScaling = replaceTextParameters.ScaleHeight
                                        Else
                                            image1.HorizontalScaling = 100
                                            image1.VerticalScaling = 100
                                        End If
                                        image1.SaveMode = ImageSaveMode.SaveAsData
                                        image1.ChangeZOrder(TXTextControl.ZOrder.BringToFront)
                                        fr.Images.Add(image1, pos)
                                    Case ReplaceTextType.Duplex
                                        fr.Selection.Text = replaceTextParameters.newText
                                    Case ReplaceTextType.File
                                        fr.Selection.Text = replaceTextParameters.newText
                                        ' Same load-or-uncount rule as in the other parts.
                                        Dim loaded As Boolean = False
                                        Try
                                            Dim ext As String = IO.Path.GetExtension(replaceTextParameters.FileName).ToLower
                                            Select Case ext
                                                Case ResourceStrings.LookupString(17656)
                                                    fr.Selection.Load(replaceTextParameters.FileName, StreamType.InternalUnicodeFormat)
                                                    loaded = True
                                                Case ResourceStrings.LookupString(17653)
                                                    fr.Selection.Load(replaceTextParameters.FileName, StreamType.WordprocessingML)
                                                    loaded = True
                                                Case ResourceStrings.LookupString(17423)
                                                    fr.Selection.Load(replaceTextParameters.FileName, StreamType.PlainAnsiText)
                                                    loaded = True
                                                Case ResourceStrings.LookupString(17416)
                                                    fr.Selection.Load(replaceTextParameters.FileName, StreamType.RichTextFormat)
                                                    loaded = True
                                                Case ResourceStrings.LookupString(17413)
                                                    fr.Selection.Load(replaceTextParameters.FileName, StreamType.AdobePDF)
                                                    loaded = True
                                            End Select
                                        Catch ex As Exception
                                            MessageBox.Show(ex.ToString & vbCrLf & replaceTextParameters.FileName,
                                                   Application.ProductName,
                                                   MessageBoxButtons.OK,
                                                   MessageBoxIcon.Error)
                                        End Try
                                        If loaded = False Then
                                            ReplaceCount -= 1
                                        End If
                                    Case ReplaceTextType.Duplikat
                                        If replaceTextParameters.duplikatPosition = DuplikatPosition.DuplikatWatermark Then
                                            ' As in other frames, the watermark mode writes
                                            ' newText.
                                            fr.Selection.Text = replaceTextParameters.newText
                                        ElseIf replaceTextParameters.duplikatPosition = DuplikatPosition.DuplikatText Then

                                            fr.Selection.Text = replaceTextParameters.newText
                                            Dim fd As New TXTextControl.DocumentServer.Fields.FormText
                                            Me.duplikatCount += 1
                                            fd.ApplicationField.Name = ResourceStrings.LookupString(17635) & Me.duplikatCount.ToString
                                            fd.ApplicationField.DoubledInputPosition = True
                                            fd.ApplicationField.Deleteable = False
                                            fd.ApplicationField.Editable = False
                                            fd.ApplicationField.ShowActivated = True
                                            fd.ApplicationField.Text = ""
                                            fr.ApplicationFields.Add(fd.ApplicationField)
                                        End If
                                    Case ReplaceTextType.PageNumber
                                    Case ReplaceTextType.Signature
                                        Dim fName As String = ""
                                        Dim fText As String = ""
                                        If replaceTextParameters.replaceFieldType = ReplaceFieldType.Unterschrift Then
                                            fName = ResourceStrings.LookupString(17436)
                                            fText = ResourceStrings.LookupString(17436)
                                        ElseIf replaceTextParameters.replaceFieldType = ReplaceFieldType.Bemerkung Then
                                            fName = ResourceStrings.LookupString(17455)
                                            fText = replaceTextParameters.newText
                                        End If
                                        fr.Selection.Text = ""
                                        Dim fd As New TXTextControl.DocumentServer.Fields.FormText
                                        fd.ApplicationField.Name = fName
                                        fd.ApplicationField.DoubledInputPosition = True
                                        fd.ApplicationField.Deleteable = False
                                        fd.ApplicationField.Editable = False
                                        fd.ApplicationField.ShowActivated = True
                                        fd.ApplicationField.Text = ""
                                        fd.Text = fText
                                        fd.StatusText = replaceTextParameters.newText
                                        fd.HelpText = replaceTextParameters.newText
                                        fd.ID = ReplaceCount
                                        fr.ApplicationFields.Add(fd.ApplicationField)
                                End Select
                                ' Header and footer frame matches count toward the same limit as
                                ' the earlier parts.
                                ReplaceCount += 1
                                If ReplaceCount = replaceTextParameters.ReplaceCount Then
                                    Return ReplaceCount
                                Else
                                    pos = fr.Find(replaceTextParameters.findText, pos + 1, TXTextControl.FindOptions.NoMessageBox)
                                End If
                            End While
                        End If
                    Next
                    ' The header or footer body text is searched after the frames it contains.
                    Dim pos2 As Integer = hf.Find(replaceTextParameters.findText, 0, TXTextControl.FindOptions.NoMessageBox)
                    While pos2 <> -1
                        Select Case replaceTextParameters.Type
                            Case ReplaceTextType.Text
                                ' Replaces the placeholder in the header or footer body.
                                hf.Selection.Text = replaceTextParameters.newText
                            Case ReplaceTextType.ImageFromFile
                                hf.Selection.Text = replaceTextParameters.newText
                                Dim image1 As New TXTextControl.Image
                                image1.FileName = replaceTextParameters.FileName 'Bild Quelle
                                image1.Sizeable = True
                                image1.Moveable = True
                                image1.HorizontalScaling = 100
                                image1.VerticalScaling = 100
                                image1.SaveMode = ImageSaveMode.SaveAsData
                                ' Image inserted at pos2, the start of the header or footer match.
                                hf.Images.Add(image1, pos2)
                            Case ReplaceTextType.Bitmap
                                hf.Selection.Text = replaceTextParameters.newText
                                Dim image1 As New TXTextControl.Image(replaceTextParameters.Bitmap)
                                image1.Sizeable = True
                                image1.Moveable = True
                                If replaceTextParameters.ScaleWidth > -1 AndAlso replaceTextParameters.ScaleHeight > -1 Then
                                    image1.HorizontalScaling = replaceTextParameters.ScaleWidth
                                    image1.VerticalScaling = replaceTextParameters.ScaleHeight
                                Else
                                    image1.HorizontalScaling = 100
                                    image1.VerticalScaling = 100
                                End If
                                image1.SaveMode = ImageSaveMode.SaveAsData
                                image1.ChangeZOrder(TXTextControl.ZOrder.BringToFront)
                                hf.Images.Add(image1, pos2)
                            Case ReplaceTextType.Duplex
                                hf.Selection.Text = replaceTextParameters.newText
                            Case ReplaceTextType.File
                                ' Same extension table and failure accounting as the other parts.
                                hf.Selection.Text = replaceTextParameters.newText
                                Dim loaded As Boolean = False
                                Try
                                    Dim ext As String = IO.Path.GetExtension(replaceTextParameters.FileName).ToLower
                                    Select Case ext
                                        Case ResourceStrings.LookupString(17656)
                                            hf.Selection.Load(replaceTextParameters.FileName, StreamType.InternalUnicodeFormat)
                                            loaded = True
                                        Case ResourceStrings.LookupString(17653)
                                            hf.Selection.Load(replaceTextParameters.FileName, StreamType.WordprocessingML)
                                            loaded = True
                                        Case ResourceStrings.LookupString(17423)
                                            hf.Selection.Load(replaceTextParameters.FileName, StreamType.PlainAnsiText)
                                            loaded = True
                                        Case ResourceStrings.LookupString(17416)
                                            hf.Selection.Load(replaceTextParameters.FileName, StreamType.RichTextFormat)
                                            loaded = True
                                        Case ResourceStrings.LookupString(17413)
                                            hf.Selection.Load(replaceTextParameters.FileName, StreamType.AdobePDF)
                                            loaded = True
                                    End Select
                                Catch ex As Exception
                                    MessageBox.Show(ex.ToString & vbCrLf & replaceTextParameters.FileName,
                                           Application.ProductName,
                                           MessageBoxButtons.OK,
                                           MessageBoxIcon.Error)
                                End Try
                                If loaded = False Then
                                    ReplaceCount -= 1
                                End If
                            Case ReplaceTextType.Duplikat
                                ' Clears the placeholder first; both modes then write newText, so
                                ' in headers and footers the watermark mode leaves newText behind.
                                hf.Selection.Text = ""
                                If replaceTextParameters.duplikatPosition = DuplikatPosition.DuplikatWatermark Then
                                    hf.Selection.Text = replaceTextParameters.newText
                                ElseIf replaceTextParameters.duplikatPosition = DuplikatPosition.DuplikatText Then

                                    hf.Selection.Text = replaceTextParameters.newText
                                    Dim fd As New TXTextControl.DocumentServer.Fields.FormText
                                    Me.duplikatCount += 1
                                    ' The same running counter names these fields, continuing the
                                    ' numbering from the main text and frames.
                                    fd.ApplicationField.Name = ResourceStrings.LookupString(17635) & Me.duplikatCount.ToString
                                    fd.ApplicationField.DoubledInputPosition = True
                                    fd.ApplicationField.Deleteable = False
                                    fd.ApplicationField.Editable = False
                                    fd.ApplicationField.ShowActivated = True
                                    fd.ApplicationField.Text = ""
                                    hf.ApplicationFields.Add(fd.ApplicationField)
                                End If
                            Case ReplaceTextType.PageNumber
                                ' Two Arabic page-number fields starting at 1: the first shows the
                                ' current page, the second, with ShowNumberOfPages, the total page
                                ' count.
                                Dim tfSeiten As New TXTextControl.PageNumberField(1, TXTextControl.NumberFormat.ArabicNumbers)
                                Dim tfSeitengesamt As New TXTextControl.PageNumberField(1, TXTextControl.NumberFormat.ArabicNumbers)
                                tfSeiten.DoubledInputPosition = True
                                tfSeiten.ShowNumberOfPages = False
                                tfSeitengesamt.ShowNumberOfPages = True
                                tfSeitengesamt.DoubledInputPosition = True

                                ' Equals pos2, because Find selected the placeholder.
                                Dim startPage As Integer = hf.Selection.Start
                                ' The seven-character literal " von ??" replaces the placeholder.
                                hf.Selection.Text = " von ??"
                                ' The first field goes in at startPage + 6 and the second at pos2
                                ' + 11, e.g. a match at 20 gives 26 and 31.
                                hf.Selection.Start = startPage + 6
                                hf.PageNumberFields.Add(tfSeiten)

                                hf.Selection.Start = pos2 + 11
                                hf.PageNumberFields.Add(tfSeitengesamt)
                            Case ReplaceTextType.Signature
                                ' Same name and text choice as in the other signature branches.
                                Dim fName As String = ""
                                Dim fText As String = ""
                                If replaceTextParameters.replaceFieldType = ReplaceFieldType.Unterschrift Then
                                    fName = ResourceStrings.LookupString(17436)
                                    fText = ResourceStrings.LookupString(17436)
                                ElseIf replaceTextParameters.replaceFieldType = ReplaceFieldType.Bemerkung Then
                                    fName = ResourceStrings.LookupString(17455)
                                    fText = replaceTextParameters.newText
                                End If
                                ' Unlike the main text and frames, the header or footer
                                ' placeholder is replaced by newText before the field is added.
                                hf.Selection.Text = replaceTextParameters.newText
                                Dim fd As New TXTextControl.DocumentServer.Fields.FormText
                                fd.ApplicationField.Name = fName
                                fd.ApplicationField.DoubledInputPosition = True
                                fd.ApplicationField.Deleteable = False
                                fd.ApplicationField.Editable = False
                                fd.ApplicationField.ShowActivated = True
                                fd.ApplicationField.Text = ""
                                fd.Text = fText
                                fd.StatusText = replaceTextParameters.newText
                                fd.HelpText = replaceTextParameters.newText
                                ' Pre-increment count again, the same value scheme as in the other
                                ' parts.
                                fd.ID = ReplaceCount
                                hf.ApplicationFields.Add(fd.ApplicationField)
                        End Select
                        ' Header and footer matches share the same total and limit.
                        ReplaceCount += 1
                        If ReplaceCount = replaceTextParameters.ReplaceCount Then
                            Return ReplaceCount
                        Else
                            pos2 = hf.Find(replaceTextParameters.findText, pos2 + 1, TXTextControl.FindOptions.NoMessageBox)
                        End If
                    End While
                Next
            Next
        End If
        ' Reached when the limit was never hit; 0 when nothing matched anywhere.
        Return ReplaceCount
    End Function
    Public Function FindText(findText_start As String,
                        findText_end As String,
                        ByRef list As List(Of String)) As Integer
        ' Collects spans from findText_start to findText_end; it moves the control's selection as
        ' a side effect and returns the number of spans found, counting repeats.
        Dim ReplaceCount As Integer = 0
        For Each o In serverTextControl.TextParts
            Dim tp As TXTextControl.MainText = TryCast(o, TXTextControl.MainText)
            If tp IsNot Nothing Then
                ' Each start match is followed by a search for the end token.
                Dim pos As Integer = tp.Find(findText_start, 0, TXTextControl.FindOptions.NoMessageBox)
                While pos <> -1
                    Dim posStart As Integer = pos
                    ' Length of the selected start token, so the end search begins right after it.
                    Dim posLen As Integer = tp.Selection.Length
                    pos = tp.Find(findText_end, pos + posLen, TXTextControl.FindOptions.NoMessageBox)
                    If pos <> -1 Then
                        tp.Selection.Start = posStart
                        ' The span runs from the start token through the first character of the
                        ' end token, e.g. "<Name>" at 10 with ">" at 15 gives length 6; a longer
                        ' end token contributes only its first character.
                        tp.Selection.Length = pos - posStart + 1
                        Dim contains As Boolean = False
                        ' Linear, exact comparison against what the list already holds, so each
                        ' distinct span appears once while repeats still count.
                        For Each s As String In list
                            If s = tp.Selection.Text Then
                                contains = True
                                Exit For
                            End If
                        Next
                        ' Appends to the caller's list without clearing it, so results from
                        ' earlier calls stay.
                        If contains = False Then list.Add(tp.Selection.Text)
                        ReplaceCount += 1
                    Else
                        ' A start token with no end token after it ends the search for this part.
                        Exit While
                    End If
                    ' The next start token is sought from one past the end match.
                    pos = tp.Find(findText_start, pos + 1, TXTextControl.FindOptions.NoMessageBox)
                End While
            End If
            Dim frame As TXTextControl.TextFrame = TryCast(o, TXTextControl.TextFrame)
            If frame IsNot Nothing Then
                ' Frames get the same span collection as the main text.
                Dim pos As Integer = frame.Find(findText_start, 0, TXTextControl.FindOptions.NoMessageBox)
                While pos <> -1
                    Dim posStart As Integer = pos
                    Dim posLen As Integer = frame.Selection.Length
                    pos = frame.Find(findText_end, pos + posLen, TXTextControl.FindOptions.NoMessageBox)
                    If pos <> -1 Then
                        frame.Selection.Start = posStart
                        frame.Selection.Length = pos - posStart + 1
                        Dim contains As Boolean = False
                        For Each s As String In list
                            If s = frame.Selection.Text Then
                                contains = True
                                Exit For
                            End If
                        Next
                        If contains = False Then list.Add(frame.Selection.Text)
                        ReplaceCount += 1
                    Else
                        Exit While
                    End If
                    pos = frame.Find(findText_start, pos + 1, TXTextControl.FindOptions.NoMessageBox)
                End While
            End If
        Next
        ' Headers and footers of every section are always searched here; this method has no
        ' section filter.
        For Each section As TXTextControl.Section In serverTextControl.Sections
            For Each hf As TXTextControl.HeaderFooter In section.HeadersAndFooters
                For Each fr As TXTextControl.TextFrame In hf.TextFrames
                    If fr IsNot Nothing Then
                        ' Frames inside each header or footer are searched before its body text.
                        Dim pos As Integer = fr.Find(findText_start, 0, TXTextControl.FindOptions.NoMessageBox)
                        While pos <> -1
                            Dim posStart As Integer = pos
                            Dim posLen As Integer = fr.Selection.Length
                            pos = fr.Find(findText_end, pos + posLen, TXTextControl.FindOptions.NoMessageBox)
                            If pos <> -1 Then
                                fr.Selection.Start = posStart
                                fr.Selection.Length = pos - posStart + 1
                                Dim contains As Boolean = False
                                For Each s As String In list
                                    If s = fr.Selection.Text Then
                                        contains = True
                                        Exit For
                                    End If
                                Next
                                If contains = False Then list.Add(fr.Selection.Text)
                                ReplaceCount += 1
                            Else
                                Exit While
                            End If
                            pos = fr.Find(findText_start, pos + 1, TXTextControl.FindOptions.NoMessageBox)
                        End While
                    End If
                Next
                ' Then the header or footer body text itself, using the same span rules.
                Dim pos2 As Integer = hf.Find(findText_start, 0, TXTextControl.FindOptions.NoMessageBox)
                While pos2 <> -1
                    Dim posStart As Integer = pos2
                    Dim posLen As Integer = hf.Selection.Length
                    pos2 = hf.Find(findText_end, pos2 + posLen, TXTextControl.FindOptions.NoMessageBox)
                    If pos2 <> -1 Then
                        hf.Selection.Start = posStart
                        hf.Selection.Length = pos2 - posStart + 1
                        Dim contains As Boolean = False
                        For Each s As String In list
                            If s = hf.Selection.Text Then
                                contains = True
                                Exit For
                            End If
                        Next
                        If contains = False Then list.Add(hf.Selection.Text)
                        ReplaceCount += 1
                    Else
                        Exit While
                    End If
                    pos2 = hf.Find(findText_start, pos2 + 1, TXTextControl.FindOptions.NoMessageBox)
                End While
            Next
        Next
        Return ReplaceCount
    End Function
    ' zählt die Vorkommen von findText_start in serverTextControl
    Public Function FindText(findText_start As String) As Integer
        ' Counts matches in main text, frames, headers, footers and their frames; advancing by one
        ' character means overlapping matches each count.
        Dim ReplaceCount As Integer = 0
        For Each o In serverTextControl.TextParts
            Dim tp As TXTextControl.MainText = TryCast(o, TXTextControl.MainText)
            If tp IsNot Nothing Then
                ' Each part is searched from position 0 to the end.
                Dim pos As Integer = tp.Find(findText_start, 0, TXTextControl.FindOptions.NoMessageBox)
                While pos <> -1
                    ReplaceCount += 1
                    pos = tp.Find(findText_start, pos + 1, TXTextControl.FindOptions.NoMessageBox)
                End While
            End If
            Dim frame As TXTextControl.TextFrame = TryCast(o, TXTextControl.TextFrame)
            If frame IsNot Nothing Then
                Dim pos As Integer = frame.Find(findText_start, 0, TXTextControl.FindOptions.NoMessageBox)
                While pos <> -1
                    ReplaceCount += 1
                    pos = frame.Find(findText_start, pos + 1, TXTextControl.FindOptions.NoMessageBox)
                End While
            End If
        Next
        ' Header and footer body text is counted before the frames inside it.
        For Each section As TXTextControl.Section In serverTextControl.Sections
            For Each hf As TXTextControl.HeaderFooter In section.HeadersAndFooters
                Dim pos As Integer = hf.Find(findText_start, 0, TXTextControl.FindOptions.NoMessageBox)
                While pos <> -1
                    ReplaceCount += 1
                    pos = hf.Find(findText_start, pos + 1, TXTextControl.FindOptions.NoMessageBox)
                End While
                For Each fr As TXTextControl.TextFrame In hf.TextFrames
                    Dim pos2 As Integer = fr.Find(findText_start, 0, TXTextControl.FindOptions.NoMessageBox)
                    While pos2 <> -1
                        ReplaceCount += 1
                        pos2 = fr.Find(findText_start, pos2 + 1, TXTextControl.FindOptions.NoMessageBox)
                    End While
                Next
            Next
        Next
        Return ReplaceCount
    End Function
    ' sucht alle in findTokens aufgelisteten Tokens im Document in serverTextControl und gibt die gefundenen in foundTokens zurück
    Public Sub FindVariablen(ByRef findTokens As List(Of String), ByRef foundTokens As List(Of String))
        ' Clears the output first; tokens are kept in findTokens order, and a token listed twice
        ' appears twice.
        foundTokens.Clear()
        For i As Integer = 0 To findTokens.Count - 1
            ' Each token costs a full scan of the document through FindText.
            If FindText(findTokens(i)) > 0 Then foundTokens.Add(findTokens(i))
        Next
    End Sub
    ''' <summary>
    ''' Returns the text between the first "&lt;" and the first "&gt;", e.g. "Hallo &lt;Name&gt; x"
    ''' gives "Name"; with either bracket missing it returns "".
    ''' </summary>
    Public Function ExtractParameter(ByVal Text As String) As String
        Dim start As Integer = Text.IndexOf("<"c)
        Dim ende As Integer = Text.IndexOf(">"c)
        If start > -1 AndAlso ende > -1 Then
            ' Callers must pass text whose first "<" comes before its first ">"; otherwise the
            ' length argument is negative and Substring throws.
            Return Text.Substring(start + 1, ende - start - 1)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' String version of the span collector, e.g. "A &lt;x&gt; B &lt;x&gt;" with "&lt;" and "&gt;"
    ''' adds "&lt;x&gt;" once and returns 2; Text is only read.
    ''' </summary>
    Public Shared Function FindText_SimpleText(ByRef Text As String,
                            findText_start As String, findText_end As String, ByRef list As List(Of String)) As Integer
        Dim ReplaceCount As Integer = 0
        Dim pos As Integer = Text.IndexOf(findText_start, 0)
        While pos <> -1
            Dim posStart As Integer = pos
            Dim posLen As Integer = findText_start.Length
            ' String.IndexOf with a string argument compares by the current culture, not
            ' ordinally.
            pos = Text.IndexOf(findText_end, pos + posLen)
            If pos <> -1 Then
                ' Like the control version, the span ends at the first character of the end token.
                Dim strText As String = Text.Substring(posStart, pos - posStart + 1)
                Dim contains As Boolean = False
                For Each s As String In list
                    If s = strText Then
                        contains = True
                        Exit For
                    End If
                Next
                ' New spans are appended to the caller's list, which is not cleared first.
                If contains = False Then list.Add(strText)
                ReplaceCount += 1
            Else
                Exit While
            End If
            ' Resumes one past the end token's position.
            pos = Text.IndexOf(findText_start, pos + 1)
        End While
        Return ReplaceCount
    End Function
    Public Shared Function FindText_SimpleText(ByRef Text As String,
                        findText_start As String) As Integer
        ' Counts overlapping matches, e.g. "aa" in "aaa" is found at 0 and at 1, giving 2.
        Dim ReplaceCount As Integer = 0
        Dim pos As Integer = Text.IndexOf(findText_start, 0)
        While pos <> -1
            ReplaceCount += 1
            pos = Text.IndexOf(findText_start, pos + 1)
        End While
        Return ReplaceCount
    End Function
    ' sucht alle in findTokens aufgelisteten Tokens im Document in serverTextControl und gibt die gefundenen in foundTokens zurück
    Public Shared Sub FindVariablen_SimpleText(ByVal Text As String, ByRef findTokens As List(Of String), ByRef foundTokens As List(Of String))
        ' Clears the output, then keeps each token that occurs at least once in Text, in
        ' findTokens order.
        foundTokens.Clear()
        For i As Integer = 0 To findTokens.Count - 1
            If FindText_SimpleText(Text, findTokens(i)) > 0 Then foundTokens.Add(findTokens(i))
        Next
    End Sub
    Private Sub InsertBodyFooter(ByVal txt As String)
        ' Creates a footer in the section returned by Sections.GetItem when it has none, so that
        ' the next line always finds one.
        If serverTextControl.Sections.GetItem.HeadersAndFooters.GetItem(HeaderFooterType.Footer) Is Nothing Then serverTextControl.Sections.GetItem.HeadersAndFooters.Add(HeaderFooterType.Footer)
        ' Replaces the footer's current selection with txt; in a new footer this inserts txt into
        ' an empty footer.
        serverTextControl.Sections.GetItem.HeadersAndFooters.GetItem(HeaderFooterType.Footer).Selection.Text = txt
    End Sub
    Private Sub InsertBodyHeader(ByVal txt As String)
        ' Creates a header in the same section if one is missing.
        If serverTextControl.Sections.GetItem.HeadersAndFooters.GetItem(HeaderFooterType.Header) Is Nothing Then serverTextControl.Sections.GetItem.HeadersAndFooters.Add(HeaderFooterType.Header)
        ' Writes txt over the header's current selection.
        serverTextControl.Sections.GetItem.HeadersAndFooters.GetItem(HeaderFooterType.Header).Selection.Text = txt
    End Sub

    Private Sub RemoveEmptyBodyPageOLD()
        ' Only applies to documents of two or more pages.
        If serverTextControl.Pages >= 2 Then

            serverTextControl.InputPosition = New TXTextControl.InputPosition(serverTextControl.Pages, 0, 0)
            ' Both branches exit, so the loop body runs once.
            While (True)
                Dim p As Integer = serverTextControl.InputPosition.TextPosition
                ' Selects up to 100000 characters from that position, taking the rest of the text
                ' for documents whose tail is shorter.
                serverTextControl.Select(p, 100000)
                ' If the tail holds any non-whitespace text, that text is kept and only the
                ' whitespace after it is deleted.
                If serverTextControl.Selection.Text.Trim <> "" Then
                    Dim s As String = serverTextControl.Selection.Text.TrimEnd
                    ' Starts the new selection right after the last visible character, so only
                    ' trailing whitespace is removed.
                    serverTextControl.Select(p + s.Length, 100000)
                    serverTextControl.Selection.Text = ""

                    Exit While
                Else

                    ' A tail of only whitespace is deleted entirely, removing the content of the
                    ' last page.
                    serverTextControl.Selection.Text = ""
                    Exit While
                End If

            End While
        End If
    End Sub

    ''' <summary>
    ''' Writes the array to FileName, replacing any existing file; True on success, False after an
    ''' error message.
    ''' </summary>
    Public Function ByteArrayToFile(ByVal FileName As String, ByVal ByteArray() As Byte) As Boolean
        Try
            ' FileMode.Create creates or truncates the file before anything is written, so a
            ' failing write can leave an empty file behind.
            Using fileStream As New System.IO.FileStream(FileName, IO.FileMode.Create, IO.FileAccess.Write)
                With fileStream
                    .Write(ByteArray, 0, ByteArray.Length)
                    fileStream.Close()
                End With
            End Using
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.ToString,
                    Application.ProductName,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes PdfData as is; when PdfData is still Nothing, ByteArrayToFile reports the error and
    ''' returns False.
    ''' </summary>
    Public Function SaveSignedPDF(ByVal FileName As String) As Boolean
        Return ByteArrayToFile(FileName, PdfData)
    End Function
End Class
End Namespace
