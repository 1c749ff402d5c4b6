' The jobs of ControlTextView and TXReplaceContainer on the word-processor stand-in,
' through the program's own members: one test per job, then their rules.
Imports SignatureServer
Imports TextEditor
Imports TXTextControl

''' <summary>
''' Tests ControlTextView and TXReplaceContainer by calling their members directly. Each test builds
''' a view, or a bare TextControl inside a TXReplaceContainer, and checks the result through the
''' control's Text, the saved internal markup (TxOf), the application fields and the images. Every
''' modal window goes through Ui.Answer, so each test runs on the calling thread without hanging.
''' </summary>
Public Class WordProcessorTests

    ''' <summary>
    ''' Gives a new path in the temp folder but does not create the file. The GUID in "N" format is
    ''' 32 hex digits without hyphens, for example wp_&lt;32 hex&gt;.tx, so names from different
    ''' tests cannot clash.
    ''' </summary>
    Private Shared Function Tmp(ext As String) As String
        Return Path.Combine(Path.GetTempPath(), "wp_" & Guid.NewGuid().ToString("N") & ext)
    End Function

    ''' <summary>
    ''' Encodes a blank w×h bitmap as PNG and returns it as base64, ready for the data attribute of
    ''' a hand-written [[image ...]] tag.
    ''' </summary>
    Private Shared Function Png64(w As Integer, h As Integer) As String
        Using b As New Bitmap(w, h), ms As New MemoryStream()
            b.Save(ms, Imaging.ImageFormat.Png)
            Return Convert.ToBase64String(ms.ToArray())
        End Using
    End Function

    ''' <summary>A view on a hand-written .tx file.</summary>
    Private Shared Function View(tx As String) As ControlTextView
        Dim f = Tmp(".tx")
        File.WriteAllText(f, tx)
        Dim v As New ControlTextView()
        ' The load is asserted here, so a .tx text that fails to parse stops the test at this
        ' point rather than at a later check.
        Assert.True(v.Document_LoadFromFile(f))
        Return v
    End Function

    ''' <summary>
    ''' Saves the whole document in the internal format and decodes it as UTF-8. This gives the
    ''' bracketed markup (rows, spans, page fields, images), which holds more than Text does. Tests
    ''' search it with regexes or compare two documents with it.
    ''' </summary>
    Private Shared Function TxOf(tx As TextControl) As String
        Dim b As Byte() = Nothing
        tx.Save(b, BinaryStreamType.InternalUnicodeFormat)
        Return Text.Encoding.UTF8.GetString(b)
    End Function

    Private Shared Function Fields(tx As TextControl) As List(Of ApplicationField)
        ' Copies the collection into a list, so later edits to the control do not change what a
        ' test has already taken.
        Return tx.ApplicationFields.Cast(Of ApplicationField).ToList()
    End Function

    <Fact>
    Public Sub Files_NewLoadSaveAndChangedQuestion()
        ' The text field is shown by the part after its bar. The Text check on the next line shows
        ' that the @header line and "Kopf" are not part of the main text.
        Dim v = View("Hallo [[text name=""S17455"" id=""3""|S17455]]" & vbLf & "@header" & vbLf & "Kopf")
        Assert.Equal("Hallo S17455", v.textControl1.Text)
        Dim path = Tmp(".tx")
        Assert.True(v.Document_SaveAs(path))
        Assert.Equal(path, v.Document_FileName)
        Dim w As New ControlTextView()
        Assert.True(w.Document_LoadFromFile(path))
        ' After a save and reload, the markup is identical and the field keeps its id 3.
        Assert.Equal(TxOf(v.textControl1), TxOf(w.textControl1))
        Assert.Equal(3, Fields(w.textControl1).Single().ID)
        File.WriteAllText(path, "[[unbekannt]]")
        ' An unknown tag makes loading fail with False instead of an exception.
        Assert.False(w.Document_LoadFromFile(path))
        ' Loading from memory renumbers the images 0, 1, ...
        Dim img = "[[image id=""7"" data=""" & Png64(2, 2) & """]]"
        ' Both image tags carry id 7; after loading from memory the ids are 0 and 1.
        Assert.True(w.Document_LoadFromMemory(Text.Encoding.UTF8.GetBytes("a" & img & "b" & img), BinaryStreamType.InternalUnicodeFormat))
        Assert.Equal({0, 1}, w.textControl1.Images.Cast(Of TXTextControl.Image).Select(Function(i) i.ID))
        Assert.False(w.Document_LoadFromMemory(Nothing, BinaryStreamType.InternalUnicodeFormat))
        ' Loaded, not edited: a new document asks nothing.
        Assert.Empty(Ui.Answer(Sub() w.Document_New()))
        ' Save needs a folder in the name.
        w.Document_FileName = "ohne.tx"
        ' A bare file name with no folder makes Document_Save return False. The same call succeeds
        ' once the name holds a full path.
        Assert.False(w.Document_Save())
        w.Document_FileName = path
        w.textControl1.Text = "neu"
        Assert.True(w.Document_Save())
        ' A plain-text document is saved as exactly its text, with no markup around it.
        Assert.Equal("neu", File.ReadAllText(path))
        ' An edit asks first; No discards.
        w.textControl1.Selection.Text = "!"
        Assert.Equal({"Warnung!: Änderungen vorhanden!" & vbLf & "Dokument speichern?"}, Ui.Answer(Sub() w.Document_New(), Ui.Press(DialogResult.No)))
        Assert.Equal("", w.textControl1.Text)
        Assert.Equal("S19981", w.Document_FileName)
        ' Document_New clears the flag, so loading asks nothing.
        Assert.Equal({"Fehler: Dokument /nicht/da.tx konnte nicht geöffnet werden!"},
                     Ui.Answer(Sub() Assert.False(w.Document_Load("/nicht/da.tx")), Ui.Press(DialogResult.OK)))
    End Sub

    <Fact>
    Public Sub Insertions_HeaderFooterMainFrameCheckboxPagebreak()
        Dim v As New ControlTextView()
        Dim tx = v.textControl1
        v.InsertTextInMain("Haupt")
        v.InsertTextInHeader("Kopf")
        v.InsertTextInFooter("Fuß")
        ' Shown header: InsertTextInSelection writes there, not in the main text.
        v.Document_ShowHeader()
        ' While the header is shown, the insert goes at the end of "Kopf", so the header becomes
        ' "Kopf!" and the main text stays "Haupt".
        v.InsertTextInSelection("!")
        Dim hf = tx.Sections.GetItem().HeadersAndFooters
        Assert.Equal(0, hf.GetItem(HeaderFooterType.Header).Find("Kopf!", 0, FindOptions.MatchCase))
        Assert.Equal(0, hf.GetItem(HeaderFooterType.Footer).Find("Fuß", 0, FindOptions.MatchCase))
        Assert.Equal("Haupt", tx.Text)
        ' Position 5 is just after the five characters of "Haupt", so " Text" is appended there,
        ' giving "Haupt Text".
        tx.InputPosition = New InputPosition(5)
        v.InsertTextInSelection(" Text")
        v.Document_InsertTextFrame()
        Assert.Single(tx.TextFrames.Cast(Of TextFrame))
        v.Document_InsertCheckbox()
        Dim cb = Fields(tx).Single()
        Assert.Equal("TXClasses.Components.FormatComponents.FormCheckBox", cb.TypeName)
        ' The text frame adds no characters to Text. The checkbox field adds the label of
        ' FontInstaller's font info.
        Assert.Equal("Haupt Text" & New FontInstaller().GetFontInfo().Label, tx.Text)
        ' Images come from the file the dialog gives.
        Dim bmp = Tmp(".bmp")
        Call New Bitmap(30, 20).Save(bmp, Imaging.ImageFormat.Bmp)
        Dim choose = Sub(f As Form)
                         ' Writes the path into the open-file dialog's editable combo box, matched
                         ' by exact type and DropDown style, then presses Open. The ampersand is
                         ' stripped because button texts may carry a mnemonic marker.
                         Ui.All(f).OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = bmp
                         Ui.All(f).OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Open").PerformClick()
                     End Sub
        Dim index = 1, folder = ""
        ' This overload passes the folder of the chosen file back through its argument, as the
        ' next assertion shows.
        Ui.Answer(Sub() Assert.True(v.Document_InsertImage(index, folder)), choose)
        Assert.Equal(System.IO.Path.GetDirectoryName(bmp), folder)
        Ui.Answer(Sub() Assert.True(v.Document_InsertImage()), choose)
        Assert.Equal(2, tx.Images.Count)
        Assert.Equal(1, tx.Pages)
        ' A manual page break asks for confirmation first: OK adds a page (1 to 2), and Cancel
        ' leaves the page count at 2.
        Ui.Answer(Sub() v.Document_InsertManuellPagechange(), Ui.Press(DialogResult.OK))
        Assert.Equal(2, tx.Pages)
        Ui.Answer(Sub() v.Document_InsertManuellPagechange(), Ui.Press(DialogResult.Cancel))
        Assert.Equal(2, tx.Pages)
    End Sub

    <Fact>
    Public Sub Tables_InsertChangeRemoveOnlyAtInputPosition()
        Dim v As New ControlTextView()
        Dim tx = v.textControl1
        v.InsertTextInMain("Vor" & vbLf)
        ' For each row attribute in the markup, counts the cells by splitting on "|". For example
        ' row="a|b" counts 2, so {2, 2, 2} means three rows of two cells.
        Dim rows = Function() System.Text.RegularExpressions.Regex.Matches(TxOf(tx), "row=""([^""]*)""").Cast(Of System.Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value.Split("|"c).Length).ToArray()
        Ui.Answer(Sub() v.Document_TabelleEinfuegen_Tabelle(),
                  Sub(f)
                      ' TopNumeric sets the number of rows and BottomNumeric the number of
                      ' columns, as the {2, 2, 2} result below shows.
                      DirectCast(f, FormInsertTable).TopNumeric.Value = 3
                      DirectCast(f, FormInsertTable).BottomNumeric.Value = 2
                      Ui.Press(DialogResult.OK)(f)
                  End Sub)
        Assert.Equal({2, 2, 2}, rows())
        v.Document_TabelleEinfuegen_SpalteRechts()
        v.Document_TabelleEinfuegen_ZeileUnterhalb()
        ' A column to the right and a row below turn the 3×2 table into four rows of three cells.
        Assert.Equal({3, 3, 3, 3}, rows())
        v.Document_TabelleAuswaehlen_Zeile()
        v.Document_TabelleZellenVerbinden()
        Assert.Contains("spans=""3""", TxOf(tx))
        ' The merged cell is as wide as three columns: 9638 \ 3 = 3212, times 3 = 9636, which is 2
        ' twips short of 9638 because of the integer division.
        Assert.Equal(9638 \ 3 * 3, tx.Tables.GetItem().Cells.GetItem().Width)
        v.Document_TabelleZellenSpalten()
        Assert.Equal({3, 3, 3, 3}, rows())
        v.Document_TabelleSpalten_Unterhalb()
        Assert.Equal({3, 3, 3, 3}, rows())
        ' Splitting below keeps every row but divides them into two tables, so the markup holds
        ' two table tags.
        Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(TxOf(tx), "\[\[table").Count)
        v.Document_TabelleLoeschen_Spalte()
        v.Document_TabelleLoeschen_Zelle()
        ' After deleting the column and then the cell, the first row has one cell and the other
        ' three rows keep three.
        Assert.Equal({1, 3, 3, 3}, rows())
        v.Document_TabelleLoeschen_Tabelle()
        ' Only the table holding the input position is removed: the one-cell row goes, and the
        ' other table's three rows remain.
        Assert.Equal({3, 3, 3}, rows())
        v.Document_TabelleGitter()
        Assert.False(tx.Tables.GridLines)
        ' Away from a table every command leaves the document alone.
        tx.InputPosition = New InputPosition(0)
        ' Position 0 lies in "Vor", before any table. The whole markup is kept so the check can
        ' show that none of the following commands changed anything.
        Dim before = TxOf(tx)
        v.Document_TabelleEinfuegen_SpalteLinks()
        v.Document_TabelleEinfuegen_ZeileOberhalb()
        v.Document_TabelleLoeschen_Zeile()
        v.Document_TabelleLoeschen_Tabelle()
        v.Document_TabelleAuswaehlen_Tabelle()
        v.Document_TabelleZellenVerbinden()
        v.Document_TabelleSpalten_Oberhalb()
        v.Document_TabelleEigenschaften()
        Assert.Equal(before, TxOf(tx))
    End Sub

    <Fact>
    Public Sub ListsIndentAndColours()
        Dim v As New ControlTextView()
        Dim tx = v.textControl1
        v.InsertTextInMain("eins" & vbLf & "zwei")
        tx.SelectAll()
        Dim lf = tx.Selection.ListFormat
        v.Document_Format123()
        Assert.Equal(ListType.Numbered, lf.Type)
        Assert.Equal(NumberFormat.ArabicNumbers, lf.NumberFormat)
        v.Document_FormatI_II_III()
        Assert.Equal(NumberFormat.CapitalRomanNumbers, lf.NumberFormat)
        v.Document_FormatABC2()
        Assert.Equal(NumberFormat.Letters, lf.NumberFormat)
        v.Document_FormatEinruecken()
        ' Indenting raises the list level from 1 to 2 and sets the left indent equal to the
        ' hanging indent.
        Assert.Equal(2, lf.Level)
        Assert.Equal(lf.HangingIndent, lf.LeftIndent)
        v.Document_FormatAusrücken()
        v.Document_FormatAusrücken()
        ' Two outdents after one indent still leave level 1 and a left indent of 0, so outdenting
        ' stops at level 1.
        Assert.Equal(1, lf.Level)
        Assert.Equal(0, lf.LeftIndent)
        v.Document_FormatBullets()
        Assert.Equal(ListType.Bulleted, lf.Type)
        ' The colour dialog's choice (the n-th base colour, clicked) goes to the selection.
        Dim picked As Color
        ' pick(n) takes the n-th colour swatch in the dialog, skipping swatches whose colour is
        ' not fully opaque. It records that colour in picked, raises the swatch's protected
        ' OnClick through reflection, then presses OK.
        Dim pick = Function(n As Integer) CType(Sub(f As Form)
                                                    Dim colorOf = Function(x As Control) CType(x.GetType().GetProperty("InternalColor").GetValue(x), Color)
                                                    Dim c = Ui.All(f).Where(Function(x) x.GetType().Name = "SmallColorControl" AndAlso colorOf(x).A = 255).ElementAt(n)
                                                    picked = colorOf(c)
                                                    GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
                                                    Ui.All(f).OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick()
                                                End Sub, Action(Of Form))
        Ui.Answer(Sub() v.Document_FormatTextfarbe(), pick(1))
        Dim fore = picked
        Assert.Equal(fore.ToArgb(), tx.Selection.ForeColor.ToArgb())
        Ui.Answer(Sub() v.Document_FormatTexthintergrundfarbe(), pick(2))
        Assert.Equal(picked.ToArgb(), tx.Selection.TextBackColor.ToArgb())
        Assert.NotEqual(fore.ToArgb(), picked.ToArgb())
        ' Cancelling the colour dialog leaves the earlier foreground colour in place.
        Ui.Answer(Sub() v.Document_FormatTextfarbe(), Ui.Press(DialogResult.Cancel))
        Assert.Equal(fore.ToArgb(), tx.Selection.ForeColor.ToArgb())
    End Sub

    <Fact>
    Public Sub GotoPageAndModes()
        Dim v = View("Seite eins[[pagebreak]]" & vbLf & "Seite zwei")
        Dim tx = v.textControl1
        Assert.Equal(2, tx.Pages)
        ' Shown and painted, so that the view can scroll.
        Dim shown As New Form()
        shown.Controls.Add(v)
        shown.Show()
        tx.Refresh()
        Dim changed = 0, scrolled = 0
        ' These counters show that one GotoPage call raises each event exactly once.
        v.OnPageChanged = Sub(s, e) changed += 1
        v.OnVScroll = Sub(s, e) scrolled += 1
        v.GotoPage(2)
        Assert.Equal(2, tx.InputPosition.Page)
        ' "Seite eins" has 10 characters; together with the page break, page 2 starts at text
        ' position 11.
        Assert.Equal(11, tx.InputPosition.TextPosition)
        Assert.Equal(1, changed)
        Assert.Equal(1, scrolled)
        ' Pages 3 and 0 are out of range. The message box has an empty caption, so its entry
        ' starts with ": ".
        Assert.Equal({": Keine Seite gefunden."}, Ui.Answer(Sub() v.GotoPage(3)))
        Assert.Equal({": Keine Seite gefunden."}, Ui.Answer(Sub() v.GotoPage(0)))
        v.ViewMode = ControlTextView.ViewModeEnum.Email
        ' Email maps to SimpleControl and Word maps to PageView.
        Assert.Equal(ViewMode.SimpleControl, tx.ViewMode)
        v.ViewMode = ControlTextView.ViewModeEnum.Word
        Assert.Equal(ViewMode.PageView, tx.ViewMode)
        ' The print preview needs a printer; the font dialog's choice goes to the selection.
        Assert.Equal({"Seitenansicht: Kein Drucker installiert: die Seitenansicht ist nicht möglich."}, Ui.Answer(Sub() v.Document_Seitenansicht()))
        tx.SelectAll()
        Ui.Answer(Sub() v.Document_FormatZeichen(),
                  Sub(f)
                      ' The size list is found by its current text "10", and "20" is selected by
                      ' its index among the items.
                      Dim sizes = Ui.All(f).OfType(Of ListBox).First(Function(l) l.Text = "10")
                      sizes.SelectedIndex = sizes.Items.Cast(Of Object).Select(Function(o) o.ToString()).ToList().IndexOf("20")
                      Ui.All(f).OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
                  End Sub)
        Assert.Equal(20, tx.Selection.FontSize)
        tx.EditMode = EditMode.Edit
        v.DisableEditing()
        ' DisableEditing switches the control from Edit to ReadAndSelect.
        Assert.Equal(EditMode.ReadAndSelect, tx.EditMode)
        shown.Dispose()
    End Sub

    <Fact>
    Public Sub Drop_ImageFileBehindALineAndIntoATableCell()
        ' A table with one row of two cells sits between two lines of text.
        Dim v = View("Erste Zeile" & vbLf & "[[table row=""a|b""]]" & vbLf & "Ende")
        Dim tx = v.textControl1
        Dim png = Tmp(".png")
        Call New Bitmap(40, 20).Save(png, Imaging.ImageFormat.Png)
        Using f As New Form()
            f.Controls.Add(v)
            f.Show()
            ' The file dropped at a point of page 1 (twips): the cursor goes there, then the drop.
            Dim drop = Sub(x As Integer, y As Integer)
                           ' The DragEventArgs carry the same screen coordinates as the cursor, so
                           ' the control sees one consistent drop point.
                           Cursor.Position = tx.PointToScreen(FieldTests.ClientPoint(tx, x, y))
                           GetType(Control).GetMethod("OnDragDrop", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(tx,
                               {New DragEventArgs(New DataObject(DataFormats.FileDrop, {png}), 0, Cursor.Position.X, Cursor.Position.Y, DragDropEffects.All, DragDropEffects.All)})
                       End Sub
            ' Behind the end of the first line: the image sits right of its last character.
            drop(9000, 1200)
            Dim last = tx.TextChars(10).Bounds
            ' The image's location equals the top-right corner of that character's bounds.
            Assert.Equal(New Point(last.Right, last.Top), tx.Images.Cast(Of TXTextControl.Image).Single().Location)
            ' On the table's second cell (its row starts 600 twips under the first line): into that cell.
            drop(9000, 1134 + 700)
            Assert.Contains(" image=""0,1,", TxOf(tx))
        End Using
    End Sub

    <Fact>
    Public Sub SendResults_CheckboxesRemarksAnamneseAndClearing()
        ' Of the three checkboxes, only the first is both checked and named. "Leer" is unchecked,
        ' and the blank-named one is left out, as GetCheckboxText shows. The remark is looked up
        ' through a text field whose name contains "Einwilligung".
        Dim v = View("[[checkbox name=""Einwilligung"" checked=""1""|x]][[checkbox name=""Leer""|x]][[checkbox name="" "" checked=""1""|x]]" & vbLf &
                     "[[text name=""S19127EinwilligungS19147""|Keine Allergien]] [[text name=""Bemerkung"" id=""2""|Lehrer]] [[text name=""S17455""|S17455]] [[text name=""S17436""|S17436]]")
        v.xmlDocument.LoadXml("<S18957><e S19047=""""><S18948>2</S18948><S18971>S19061</S18971><S18961>Beruf</S18961><S19005 S18992="""">Lehrer</S19005></e></S18957>")
        Assert.Equal({"Einwilligung"}, v.GetCheckboxText())
        Assert.Equal("Keine Allergien", v.GetBemerkungText("Einwilligung"))
        ' A name with no matching field gives "", not an exception.
        Assert.Equal("", v.GetBemerkungText("Fehlt"))
        ' The anamnese lines come from the view's xmlDocument, not from the text.
        Assert.Equal({"Beruf: Lehrer"}, v.GetAnamneseText())
        v.ClearFormTextApplicationFields()
        ' After clearing, the first two form text fields keep their text and the last two are
        ' empty.
        Assert.Equal({"Keine Allergien", "Lehrer", "", ""}, Fields(v.textControl1).Where(Function(f) f.TypeName.EndsWith("FormTextField")).Select(Function(f) f.Text))
    End Sub

    <Fact>
    Public Sub Kiosk_StepsThroughSectionsKeepsEditsAndBuildsOneDocument()
        ' Two sections are marked between $PRG_SAA## and $_PRG_SAA##. The kiosk view shows only
        ' the text inside them.
        Dim v = View("Intro $PRG_SAA##Teil eins.$_PRG_SAA## Mitte $PRG_SAA##Teil zwei.$_PRG_SAA## Ende")
        Dim tx = v.textControl1
        Using f As New Form()
            f.Controls.Add(v)
            f.Show()
            v.CheckForKiosk()
            Assert.True(v.kioskMode)
            Assert.True(Ui.Find(Of Panel)(v, "S21699").Visible)
            Assert.Equal("Teil eins.", tx.Text)
            ' "Teil eins." is 10 characters, so start 9 is just before the period, and " neu"
            ' gives "Teil eins neu.", as checked further down.
            tx.Selection.Start = 9
            tx.Selection.Text = " neu"
            Ui.Find(Of Button)(v, "S21729").PerformClick()
            Assert.Equal("Teil zwei.", tx.Text)
            Ui.Find(Of Button)(v, "S21729").PerformClick()
            ' Pressing forward on the last section stays on it.
            Assert.Equal("Teil zwei.", tx.Text)
            Ui.Find(Of Button)(v, "S21518").PerformClick()
            ' Going back keeps the edit made before moving on.
            Assert.Equal("Teil eins neu.", tx.Text)
            Dim joined As Byte() = Nothing
            v.BuildDocument(joined, BinaryStreamType.InternalUnicodeFormat)
            ' The built document joins the sections in order, with no text from outside the
            ' markers.
            Assert.Equal("Teil eins neu.Teil zwei.", Text.Encoding.UTF8.GetString(joined))
            v.BuildDocument(joined, BinaryStreamType.AdobePDF)
            Assert.Equal(1, PdfSharp.Pdf.IO.PdfReader.Open(New MemoryStream(joined), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import).PageCount)
        End Using
        ' Without marked sections nothing changes.
        Dim w = View("ohne Abschnitte")
        ' With no markers, kiosk mode stays off and the text is unchanged.
        w.CheckForKiosk()
        Assert.False(w.kioskMode)
        Assert.Equal("ohne Abschnitte", w.textControl1.Text)
    End Sub

    <Fact>
    Public Sub ReplaceText_EachTypeSectionAndCount()
        Dim tx As New TextControl With {.Text = "Hallo <N>, <N>! PIN <P>. <B> <S> <S> <X> <X> <X>"}
        tx.Sections.GetItem().HeadersAndFooters.Add(HeaderFooterType.Header)
        tx.Sections.GetItem().HeadersAndFooters.GetItem(HeaderFooterType.Header).Selection.Text = "<N> Seite <#>"
        Dim rc As New TXReplaceContainer With {.serverTextControl = tx}
        Dim replace = Function(p As ReplaceTextParameters) rc.ReplaceText(p)
        ' Limited to the main text, the call replaces both occurrences there, and the header's <N>
        ' remains.
        Assert.Equal(2, replace(New ReplaceTextParameters With {.findText = "<N>", .newText = "Max", .SectionType = ReplaceSectionType.SectionMainText}))
        Assert.StartsWith("Hallo Max, Max!", tx.Text)
        Assert.Contains("<N> Seite", TxOf(tx))
        ' With no section given, the one remaining <N>, in the header, is replaced.
        Assert.Equal(1, replace(New ReplaceTextParameters With {.findText = "<N>", .newText = "Max"}))
        Assert.Equal(1, replace(New ReplaceTextParameters With {.findText = "<P>", .newText = "1234", .Visible = False}))
        tx.Selection.Start = tx.Text.IndexOf("1234")
        tx.Selection.Length = 4
        ' Hidden replacement text gets a foreground colour equal to the control's background
        ' colour.
        Assert.Equal(tx.BackColor, tx.Selection.ForeColor)
        Assert.Equal(1, replace(New ReplaceTextParameters With {.findText = "<B>", .Type = ReplaceTextType.Bitmap, .Bitmap = New Bitmap(10, 10), .ScaleWidth = 50, .ScaleHeight = 40}))
        Dim im = tx.Images.Cast(Of TXTextControl.Image).Single()
        ' "PIN 1234. " is 10 characters, so the image sits where <B> began, and the tag text is
        ' removed. The scaling is 50 % by 40 %.
        Assert.Equal({50, 40, tx.Text.IndexOf("PIN") + 10}, {im.HorizontalScaling, im.VerticalScaling, im.TextPosition})
        Assert.Equal(2, replace(New ReplaceTextParameters With {.findText = "<S>", .Type = ReplaceTextType.Signature, .newText = "Max M."}))
        ' Each signature becomes a field with ids counted from 0, and newText is stored as the
        ' field's help text.
        Assert.Equal({"S17436:S17436:0:Max M.", "S17436:S17436:1:Max M."}, Fields(tx).Select(Function(f) f.Name & ":" & f.Text & ":" & f.ID & ":" & New DocumentServer.Fields.FormText(f).HelpText))
        Assert.Equal(1, replace(New ReplaceTextParameters With {.findText = "<#>", .Type = ReplaceTextType.PageNumber}))
        ' A page-number replacement puts both a page field and a pages field into the header and
        ' counts as 1.
        Assert.Contains("[[page|1]]", TxOf(tx))
        Assert.Contains("[[pages|1]]", TxOf(tx))
        Assert.Equal(2, replace(New ReplaceTextParameters With {.findText = "<X>", .newText = "x", .ReplaceCount = 2}))
        ' ReplaceCount 2 replaces only the first two of the three <X>.
        Assert.EndsWith("x x <X>", tx.Text)
        Assert.Equal(1, replace(New ReplaceTextParameters With {.findText = "<X>", .newText = "DUPLIKAT", .Type = ReplaceTextType.Duplikat, .duplikatPosition = DuplikatPosition.DuplikatText}))
        ' With the DuplikatText position, the last <X> becomes a field, added last in the field
        ' list.
        Assert.Equal("S176351", Fields(tx).Last().Name)
        ' The rest on a second template: file image, duplex text, watermark, remark field, bitmap at 100 %.
        Dim bmp = Tmp(".bmp")
        Call New Bitmap(4, 4).Save(bmp, Imaging.ImageFormat.Bmp)
        ' Assigning Text replaces the whole content. The field and image checks below show that
        ' the earlier fields and image are gone too.
        tx.Text = "<I>|<D>|<W>|<R>|<B>|<F>"
        Assert.Equal(1, replace(New ReplaceTextParameters With {.findText = "<I>", .Type = ReplaceTextType.ImageFromFile, .FileName = bmp}))
        Assert.Equal(1, replace(New ReplaceTextParameters With {.findText = "<D>", .newText = "Duplex", .Type = ReplaceTextType.Duplex}))
        Assert.Equal(1, replace(New ReplaceTextParameters With {.findText = "<W>", .newText = "DUPLIKAT", .Type = ReplaceTextType.Duplikat}))
        Assert.Equal(1, replace(New ReplaceTextParameters With {.findText = "<R>", .newText = "Hinweis", .Type = ReplaceTextType.Signature, .replaceFieldType = ReplaceFieldType.Bemerkung}))
        Assert.Equal(1, replace(New ReplaceTextParameters With {.findText = "<B>", .Type = ReplaceTextType.Bitmap, .Bitmap = New Bitmap(4, 4)}))
        ' A file whose extension is none of the (hidden) listed ones is not loaded and not counted.
        Assert.Equal(0, replace(New ReplaceTextParameters With {.findText = "<F>", .newText = "", .Type = ReplaceTextType.File, .FileName = bmp}))
        ' Duplex leaves its text visible. The image, watermark, bitmap and tag-free file
        ' replacements leave no characters, and the remark field shows "Hinweis".
        Assert.Equal("|Duplex||Hinweis||", tx.Text)
        Assert.Equal({"S17455:Hinweis:0"}, Fields(tx).Select(Function(f) f.Name & ":" & f.Text & ":" & f.ID))
        ' The image from the file and the unscaled bitmap are both at 100 %.
        Assert.Equal({100, 100}, tx.Images.Cast(Of TXTextControl.Image).Select(Function(i) i.VerticalScaling))
    End Sub

    <Fact>
    Public Sub FindTextHtmlAndFileHelpers()
        Dim tx As New TextControl With {.Text = "{a} {b} {a} aaa"}
        Dim rc As New TXReplaceContainer With {.serverTextControl = tx}
        Dim list As New List(Of String)
        ' The call counts every {…} occurrence (3) but lists each distinct one only once, in order
        ' of first appearance.
        Assert.Equal(3, rc.FindText("{", "}", list))
        Assert.Equal({"{a}", "{b}"}, list)
        ' "aa" gives 2 in "aaa", so overlapping matches are counted; counting without overlap
        ' would give 1.
        Assert.Equal(2, rc.FindText("aa"))
        Dim found As New List(Of String)
        rc.FindVariablen(New List(Of String) From {"{b}", "{c}"}, found)
        ' Only the names that occur in the text are returned; {c} is absent.
        Assert.Equal({"{b}"}, found)
        Assert.Equal("Wert", rc.ExtractParameter("Name<Wert>"))
        ' Without angle brackets the parameter is "".
        Assert.Equal("", rc.ExtractParameter("Name"))
        Dim s = "x {1} {1}"
        Dim simple As New List(Of String)
        Assert.Equal(2, TXReplaceContainer.FindText_SimpleText(s, "{", "}", simple))
        Assert.Equal({"{1}"}, simple)
        TXReplaceContainer.FindVariablen_SimpleText(s, New List(Of String) From {"{1}", "{2}"}, found)
        ' found now holds only this call's match, not the earlier {b}.
        Assert.Equal({"{1}"}, found)
        rc.SetHTML("<html><body><p>Eins</p><p>Zwei &amp; drei</p></body></html>")
        ' The paragraphs come back joined with CRLF, and the entity is decoded.
        Assert.Equal("Eins" & vbCrLf & "Zwei & drei", rc.GetText())
        Assert.Contains("<p>Zwei &amp; drei</p>", rc.GetHTML())
        Dim path = Tmp(".pdf")
        Assert.True(rc.ByteArrayToFile(path, {1, 2}))
        ' Signing a two-byte file that is not a PDF returns False and opens exactly one modal
        ' window.
        Assert.Single(Ui.Answer(Sub() Assert.False(rc.SaveSignedPDF(path))))
        ' On this system, the native font calls are expected to throw EntryPointNotFoundException.
        Assert.Throws(Of EntryPointNotFoundException)(Function() rc.AddNeccesaryFont("/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf"))
        Assert.Throws(Of EntryPointNotFoundException)(Function() rc.RemoveNeccesaryFont("/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf"))
    End Sub
End Class
