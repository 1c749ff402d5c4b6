' The field jobs of the form-document window: example/'s document and fields XML opened
' as the program's start does, a field clicked through the word-processor stand-in's own mouse
' handling, the dialog answered through Ui. One test per job (the signature with a HelpText is
' PenTests'), then the rules.
Imports System.Reflection
Imports System.Xml
Imports MideTro
Imports SignatureServer
Imports TXTextControl

Public Class FieldTests
    Private Shared ReadOnly Example As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "example"))
    Private Const Flags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>FormDocument with the example opened, as Program.Main does.</summary>
    Private Shared Function Open() As FormDocument
        Dim doc As New FormDocument With {.infoData = File.ReadAllText(Path.Combine(Example, "info.ini"))}
        doc.controlTextView.infoData = doc.infoData
        doc.controlTextView.Document_LoadFromFile(Path.Combine(Example, "document.tx"))
        doc.controlTextView.xmlDocument.Load(Path.Combine(Example, "fields.xml"))
        Return doc
    End Function

    Private Shared Function Field(doc As FormDocument, name As String, Optional id As Integer = 0) As ApplicationField
        Return doc.controlTextView.textControl1.ApplicationFields.Cast(Of ApplicationField).First(Function(f) f.Name = name AndAlso f.ID = id)
    End Function

    Private Shared Function Entry(doc As FormDocument, id As Integer) As XmlElement
        Return CType(doc.controlTextView.xmlDocument.SelectSingleNode("/S18957/entry[S18948='" & id & "']"), XmlElement)
    End Function

    ''' <summary>The client point of a point in twips on page 1, as the stand-in lays the page out.</summary>
    Friend Shared Function ClientPoint(tx As TextControl, x As Double, y As Double) As Point
        Dim o = CType(GetType(TextControl).GetMethod("PageOrigin", Flags).Invoke(tx, {1}), PointF)
        Dim s = CSng(GetType(TextControl).GetProperty("Scale", Flags).GetValue(tx))
        Return New Point(CInt(o.X + x * s), CInt(o.Y + y * s))
    End Function

    ''' <summary>A mouse press in the middle of r (twips on page 1), as the stand-in takes it from the mouse.</summary>
    Private Shared Sub Press(tx As TextControl, r As Rectangle)
        Dim p = ClientPoint(tx, r.X + r.Width / 2, r.Y + r.Height / 2)
        GetType(TextControl).GetMethod("OnMouseDown", Flags).Invoke(tx, {New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0)})
    End Sub

    ''' <summary>Clicks the field and answers the dialogs; returns their captions.</summary>
    Private Shared Function Click(doc As FormDocument, f As ApplicationField, ParamArray answers As Action(Of Form)()) As List(Of String)
        Return Ui.Answer(Sub() Press(doc.controlTextView.textControl1, f.Bounds), answers)
    End Function

    Private Shared Function Combo(f As Form) As ComboBox
        Return Ui.Find(Of ComboBox)(f, "comboBoxSelect")
    End Function

    ' The placeholder text opens the box empty; OK with blanks leaves the field, text and
    ' Enter set it, and the next click shows it. A note named prefix 19127 + name + suffix 19147
    ' is read back by GetBemerkungText.
    <Fact>
    Public Sub NoteField_EnterSetsText_BlanksLeaveIt()
        Using doc = Open()
            Dim name = Field(doc, "S17455")
            Dim shown As String = Nothing
            Dim box = Function(f As Form) Ui.All(f).OfType(Of RichTextBox).Single()
            Click(doc, name, Sub(f)
                                 shown = box(f).Text
                                 box(f).Text = "   "
                                 Ui.Click("S22251")(f)
                             End Sub)
            Assert.Equal({"", "S17455"}, {shown, name.Text})
            Click(doc, name, Sub(f)
                                 box(f).Text = "Mustermann, Max"
                                 GetType(Control).GetMethod("OnKeyPress", Flags).Invoke(box(f), {New KeyPressEventArgs(ChrW(13))})
                             End Sub)
            Assert.Equal("Mustermann, Max", name.Text)
            Click(doc, name, Sub(f)
                                 shown = box(f).Text
                                 f.Close()
                             End Sub)
            Assert.Equal("Mustermann, Max", shown)

            Click(doc, Field(doc, "S19127EinwilligungS19147"), Sub(f)
                                                                   box(f).Text = "keine Allergien"
                                                                   Ui.Click("S22251")(f)
                                                               End Sub)
            Assert.Equal("keine Allergien", doc.controlTextView.GetBemerkungText("Einwilligung"))
        End Using
    End Sub

    ' Without a HelpText: the signer is "last, first" from the info INI's section 19177.
    <Fact>
    Public Sub SignatureField_SignerFromInfoIni()
        Using doc = Open()
            Dim sign = Field(doc, "S17436")
            Dim view As New DocumentServer.Fields.FormText(sign) With {.HelpText = ""}
            Dim signer As String = Nothing
            Assert.Equal({"Unterschrift"}, Click(doc, sign, Sub(f)
                                                                signer = Ui.Find(Of InkSecureSignature)(f, "inkSecureSignature1").Signer
                                                                Ui.Press(DialogResult.Cancel)(f)
                                                            End Sub))
            Assert.Equal("Mustermann, Max", signer)
            Assert.Contains(sign, doc.controlTextView.textControl1.ApplicationFields.Cast(Of ApplicationField))
        End Using
    End Sub

    ' The entry with the default flag preselects by its index; OK writes the chosen text,
    ' the status and the chosen index; the next click preselects that index.
    <Fact>
    Public Sub ListEntry_PreselectsByIndex_OkWritesTextStatusIndex()
        Using doc = Open()
            Dim fld = Field(doc, "Bemerkung", 1)
            Dim selected As String = Nothing
            Dim shown = Click(doc, fld, Sub(f)
                                            Dim fl = CType(f, FormListe)
                                            selected = fl.listBox1.SelectedItem.ToString()
                                            fl.listBox1.SelectedIndex = fl.listBox1.Items.IndexOf("privat")
                                            Ui.Click("ButtonOK")(f)
                                        End Sub)
            Assert.Equal({"Versicherung", "gesetzlich", "privat"}, {shown.Single(), selected, fld.Text})
            Dim e = Entry(doc, 1)
            Assert.Equal({"S19032", "2"}, {e.GetAttribute("S19047"), e.GetAttribute("S19053")})
            Click(doc, fld, Sub(f)
                                selected = CType(f, FormListe).listBox1.SelectedItem.ToString()
                                f.Close()
                            End Sub)
            Assert.Equal("privat", selected)
        End Using
    End Sub

    ' FormText shows the first value; OK writes the field and the values' text; the next
    ' click shows the field's text.
    <Fact>
    Public Sub TextEntry_OkWritesFieldAndValues()
        Using doc = Open()
            Dim fld = Field(doc, "Bemerkung", 2)
            Dim shown As String = Nothing
            Click(doc, fld, Sub(f)
                                Dim t = CType(f, FormText)
                                shown = t.textBox1.Text
                                t.textBox1.Text = "Lehrerin"
                                Ui.Press(DialogResult.OK)(f)
                            End Sub)
            Assert.Equal({"Lehrer", "Lehrerin"}, {shown, fld.Text})
            Assert.Equal({"S19032", "Lehrerin"}, {Entry(doc, 2).GetAttribute("S19047"), Entry(doc, 2)("S19005").InnerText})
            fld.Text = "Lehrerin i.R."
            Click(doc, fld, Sub(f)
                                shown = CType(f, FormText).textBox1.Text
                                Ui.Press(DialogResult.Cancel)(f)
                            End Sub)
            Assert.Equal("Lehrerin i.R.", shown)
        End Using
    End Sub

    ' FormPlzOrt shows the values' postcode; OK writes "postcode place" to the field and
    ' the values.
    <Fact>
    Public Sub PostcodeEntry_OkWritesPostcodePlace()
        Using doc = Open()
            Dim fld = Field(doc, "Bemerkung", 3)
            Dim plz As String = Nothing
            Dim shown = Click(doc, fld, Sub(f)
                                            plz = Ui.Find(Of TextBox)(f, "txtBoxPlz").Text
                                            Ui.Find(Of TextBox)(f, "txtBoxPlz").Text = "54321"
                                            Ui.Find(Of TextBox)(f, "textBoxOrt").Text = "Berlin"
                                            Ui.Click("buttonOK")(f)
                                        End Sub)
            Assert.Equal({"PLZ und Ort"}, shown)
            Assert.Equal({"12345", "54321 Berlin", "54321 Berlin"}, {plz, fld.Text, Entry(doc, 3)("S19005").InnerText})
        End Using
    End Sub

    ' FormGender preselects from the values' "[..=26509]"; its Value is the wrapped form
    ' the caller strips and stores, so the field gets the bare choice.
    <Fact>
    Public Sub SalutationEntry_FieldGetsChoice_XmlTheWrappedForm()
        Using doc = Open()
            Dim fld = Field(doc, "Bemerkung", 4)
            Dim selected As String = Nothing
            Click(doc, fld, Sub(f)
                                selected = Combo(f).Text
                                Combo(f).SelectedItem = "Herr"
                                Ui.Click("buttonOK")(f)
                            End Sub)
            Assert.Equal({"Frau", "Herr"}, {selected, fld.Text})
            Assert.Equal({"S19032", "[S19347Herr]"}, {Entry(doc, 4).GetAttribute("S19047"), Entry(doc, 4).GetAttribute("S19353")})
        End Using
    End Sub

    ' FormRecall in the same wrapped form with text 19361; the stored value preselects the
    ' next time.
    <Fact>
    Public Sub RecallEntry_FieldGetsChoice_StoredValuePreselects()
        Using doc = Open()
            Dim fld = Field(doc, "Bemerkung", 5)
            Dim selected As String = Nothing
            Click(doc, fld, Sub(f)
                                selected = Combo(f).Text
                                Combo(f).SelectedItem = "Nein"
                                Ui.Press(DialogResult.OK)(f)
                            End Sub)
            Assert.Equal({"Ja", "Nein", "[S19361Nein]"}, {selected, fld.Text, Entry(doc, 5).GetAttribute("S19353")})
            Click(doc, fld, Sub(f)
                                selected = Combo(f).Text
                                Ui.Press(DialogResult.Cancel)(f)
                            End Sub)
            Assert.Equal("Nein", selected)
        End Using
    End Sub

    ' FormDatum shows the date of the values' "[19377 description#date]"; OK writes the
    ' short date to the field and the XML, which the next click shows.
    <Fact>
    Public Sub DateEntry_OkWritesShortDate()
        Using doc = Open()
            Dim fld = Field(doc, "Bemerkung", 6)
            Dim shown As Date
            Dim answer = Sub(f As Form)
                             Dim p = Ui.Find(Of DateTimePicker)(f, "dateTimePicker1")
                             shown = p.Value
                             p.Value = p.Value.AddDays(1)
                             Ui.Press(DialogResult.OK)(f)
                         End Sub
            Click(doc, fld, answer)
            Dim d = New Date(2024, 5, 18).ToShortDateString()
            Assert.Equal(New Date(2024, 5, 17), shown)
            Assert.Equal({d, d}, {fld.Text, Entry(doc, 6).GetAttribute("S19353")})
            Click(doc, fld, answer)
            Assert.Equal(New Date(2024, 5, 18), shown)
        End Using
    End Sub

    ' A drawing put in as an image with the field's ID; a click on it reopens the last
    ' drawing and replaces the image (an entry without ID is skipped). The values' Base64 image is
    ' the background.
    <Fact>
    Public Sub DrawingEntry_InsertedAsImage_ImageClickReplacesIt()
        Using doc = Open()
            Dim tx = doc.controlTextView.textControl1
            Dim draw = Function(a As Point, b As Point) New Action(Of Form)(Sub(f)
                                                                               Stroke(CType(f, FormDrawing).pictureBox1, a, b)
                                                                               Ui.Click("S22251")(f)
                                                                           End Sub)
            Dim start = Field(doc, "Bemerkung", 7).Start
            Assert.Equal({"Skizze"}, Click(doc, Field(doc, "Bemerkung", 7), draw(New Point(20, 20), New Point(200, 20))))
            Assert.Equal({"", "S19032"}, {Field(doc, "Bemerkung", 7).Text, Entry(doc, 7).GetAttribute("S19047")})
            Dim img = tx.Images.Cast(Of TXTextControl.Image).Single(Function(i) i.ID = 7)
            ' At the field's place: Start counts from 1, a text position from 0.
            Assert.Equal(start - 1, img.TextPosition)

            Dim background As Bitmap = Nothing
            doc.controlTextView.xmlDocument.DocumentElement.PrependChild(doc.controlTextView.xmlDocument.CreateElement("entry"))
            Ui.Answer(Sub() Press(tx, New Rectangle(img.Location, New Size(300, 300))),
                      Sub(f)
                          background = CType(CType(f, FormDrawing).BackgroundImage.Clone(), Bitmap)
                          draw(New Point(20, 100), New Point(200, 100))(f)
                      End Sub)
            Assert.Contains(Color.Red.ToArgb(), Enumerable.Range(10, 20).Select(Function(y) background.GetPixel(100, y).ToArgb()))
            Assert.NotSame(img, tx.Images.Cast(Of TXTextControl.Image).Single(Function(i) i.ID = 7))

            Using png As New Bitmap(40, 30), ms As New MemoryStream()
                png.Save(ms, Imaging.ImageFormat.Png)
                Entry(doc, 7)("S19005").InnerText = Convert.ToBase64String(ms.ToArray())
            End Using
            Dim size As Size
            Click(doc, Field(doc, "Bemerkung", 7), Sub(f)
                                                       size = CType(f, FormDrawing).BackgroundImage.Size
                                                       f.Close()
                                                   End Sub)
            Assert.Equal(New Size(40, 30), size)
        End Using
    End Sub

    ' A click toggles an enabled checkbox (font info's source file when checked, its label
    ' when not); GetCheckboxText lists the checked ones; a disabled one stays.
    <Fact>
    Public Sub Checkbox_ClickTogglesWhenEnabled()
        Using doc = Open()
            Dim cb As New DocumentServer.Fields.FormCheckBox(Field(doc, "Einwilligung"))
            Dim info = New FontInstaller().GetFontInfo()
            Click(doc, cb.ApplicationField)
            Assert.Equal({"True", info.SourceFile}, {cb.Checked.ToString(), cb.Text})
            Assert.Equal({"Einwilligung"}, doc.controlTextView.GetCheckboxText())
            Click(doc, cb.ApplicationField)
            Assert.Equal({"False", info.Label}, {cb.Checked.ToString(), cb.Text})
            Assert.Empty(doc.controlTextView.GetCheckboxText())
            cb.Enabled = False
            Click(doc, cb.ApplicationField)
            Assert.False(cb.Checked)
        End Using
    End Sub

    ' Rules: a field whose ID has no XML entry, or Abbrechen, changes nothing; without the default
    ' flag an edited list entry preselects by the field's text.
    <Fact>
    Public Sub NoEntryOrCancelChangesNothing_ListWithoutFlagPreselectsByText()
        Using doc = Open()
            Dim fld = Field(doc, "Bemerkung", 1)
            Dim xml = doc.controlTextView.xmlDocument.OuterXml
            fld.ID = 99
            Assert.Empty(Click(doc, fld))
            fld.ID = 1
            Assert.Equal({"Versicherung"}, Click(doc, fld, Ui.Click("ButtonCancel")))
            Assert.Equal({"bitte wählen", xml}, {fld.Text, doc.controlTextView.xmlDocument.OuterXml})

            Entry(doc, 1)("S19005").RemoveAttribute("S19013")
            Dim selected As New List(Of String)
            For Each choice In {"gesetzlich", "privat"}
                Click(doc, fld, Sub(f)
                                    Dim fl = CType(f, FormListe)
                                    selected.Add(If(fl.listBox1.SelectedItem?.ToString(), "-"))
                                    fl.listBox1.SelectedIndex = fl.listBox1.Items.IndexOf(choice)
                                    Ui.Click("ButtonOK")(f)
                                End Sub)
            Next
            Assert.Equal({"-", "gesetzlich"}, selected)
        End Using
    End Sub
End Class
