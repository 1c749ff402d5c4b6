' Tests of the small dialogs, each shown modally and answered through Ui:
' one test per dialog's job, then its rules. Keys and mouse reach a control through its own
' On... method, as a real key press or mouse drag would.
Imports System.Globalization
Imports System.Reflection
Imports System.Threading
Imports SignatureServer

Public Class DialogTests

    Private Shared Sub Raise(c As Control, method As String, e As EventArgs)
        ' GetMethod on Control finds the protected On... method and Invoke dispatches it
        ' virtually. An override in the control's class therefore runs, and the base method raises
        ' the event to the handlers, as with real input.
        GetType(Control).GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {e})
    End Sub

    Private Shared Sub PressEnter(c As Control)
        ' ChrW(13) is the character a KeyPress for the Enter key carries.
        Raise(c, "OnKeyPress", New KeyPressEventArgs(ChrW(13)))
    End Sub

    Private Shared Sub Click(f As Control, name As String)
        Ui.Find(Of Button)(f, name).PerformClick()
    End Sub

    Private Shared Sub PenWidth(f As Form, w As String)
        ' the width list's own entries are hidden strings here, so a number is added
        Dim list = Ui.All(f).OfType(Of ComboBox).Single()
        ' Items.Add returns the new entry's index, so assigning it selects the added width and
        ' raises SelectedIndexChanged.
        list.SelectedIndex = list.Items.Add(w)
    End Sub

    ''' <summary>Drags the mouse on the box from x = 10 to the middle at height y.</summary>
    Private Shared Sub Drag(pb As PictureBox, y As Integer)
        ' There is one move between press and release, because a press and release alone draw
        ' nothing, as the tap in the next test shows.
        Raise(pb, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 10, y, 0))
        Raise(pb, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, pb.Width \ 2, y, 0))
        Raise(pb, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, pb.Width \ 2, y, 0))
    End Sub

    Private Shared Function Show(f As Form, ParamArray answers As Action(Of Form)()) As DialogResult
        Dim r = DialogResult.None
        ' Ui.Answer runs ShowDialog and hands each answer the open dialog. r takes the result once
        ' an answer has closed it.
        Ui.Answer(Sub() r = f.ShowDialog(), answers)
        Return r
    End Function

    ' The password is [Settings] Password of SignatureServer.ini: without it (or empty) no entry
    ' passes, the weekday reversed never does.
    <Fact>
    Public Sub FormPassword_OkForConfiguredPasswordOnly()
        ' The culture is saved because the test switches the thread to de-DE for the German
        ' abbreviation below; the Finally restores it.
        Dim culture = Thread.CurrentThread.CurrentCulture
        Dim stillOpen As New List(Of Boolean)
        File.Delete(OwnTests.Ini)
        Try
            Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            ' DayOfWeek counts from Sunday = 0 and indexes the German names, so on a Monday word
            ' is "gatnoM".
            Dim word = StrReverse({"Sonntag", "Montag", "Dienstag", "Mittwoch", "Donnerstag", "Freitag", "Samstag"}(DateTime.Now.DayOfWeek))
            Using f As New FormPassword()
                Assert.Equal(DialogResult.OK, Show(f, Sub(d)
                                                          Dim tb = Ui.Find(Of TextBox)(d, "textBoxPassword")
                                                          Dim enter = Sub(entry As String)
                                                                          tb.Text = entry
                                                                          Click(d, "buttonOK")
                                                                          stillOpen.Add(d.DialogResult = DialogResult.None)
                                                                      End Sub
                                                          enter(word)
                                                          ' The ini is rewritten while the dialog stays open
                                                          ' and the results follow each write, so the password
                                                          ' is read at the OK click and not when the dialog
                                                          ' opens.
                                                          File.WriteAllText(OwnTests.Ini, "[Settings]" & vbCrLf & "Password=" & vbCrLf)
                                                          enter("")
                                                          File.WriteAllText(OwnTests.Ini, "[Settings]" & vbCrLf & "Password=Geheim 7" & vbCrLf)
                                                          enter(word)
                                                          ' The reversed de-DE abbreviation, ".oM" on a
                                                          ' Monday, is refused as well.
                                                          enter(StrReverse(DateTime.Now.ToString("ddd")))
                                                          enter("Geheim 7")
                                                          ' Closing a dialog that is still open lets
                                                          ' ShowDialog return, so a refused last entry fails
                                                          ' the assert instead of hanging the test.
                                                          If d.DialogResult = DialogResult.None Then d.Close()
                                                      End Sub))
            End Using
        Finally
            Thread.CurrentThread.CurrentCulture = culture
            File.Delete(OwnTests.Ini)
        End Try
        ' Only the last entry closes the dialog. No file, an empty password, the reversed weekday
        ' and its reversed abbreviation all leave it open.
        Assert.Equal({True, True, True, True, False}, stillOpen)
    End Sub

    <Fact>
    Public Sub FormPassword_WrongWordStaysOpen_Enter_Abbrechen()
        Dim stillOpen = False
        File.WriteAllText(OwnTests.Ini, "[Settings]" & vbCrLf & "Password=Geheim 7" & vbCrLf)
        Try
            Using f As New FormPassword()
                Assert.Equal(DialogResult.OK, Show(f, Sub(d)
                                                          Dim tb = Ui.Find(Of TextBox)(d, "textBoxPassword")
                                                          tb.Text = "Geheim"
                                                          Click(d, "buttonOK")
                                                          ' A wrong word leaves DialogResult at None, so the
                                                          ' dialog stays open.
                                                          stillOpen = d.DialogResult = DialogResult.None
                                                          tb.Text = "Geheim 7"
                                                          ' Enter in the password box accepts the password
                                                          ' like OK, as the expected OK result shows.
                                                          PressEnter(tb)
                                                          If d.DialogResult = DialogResult.None Then d.Close()
                                                      End Sub))
            End Using
        Finally
            File.Delete(OwnTests.Ini)
        End Try
        Assert.True(stillOpen)
        Using f As New FormPassword()
            ' The ini is gone by now, and Cancel still closes with Cancel without any password.
            Assert.Equal(DialogResult.Cancel, Show(f, Sub(d) Click(d, "buttonCancel")))
        End Using
    End Sub

    <Fact>
    Public Sub FormDrawing_StrokesUndoRedoAndCompleteImage()
        Dim bg As New Bitmap(1304, 676)
        Using g = Graphics.FromImage(bg)
            g.Clear(Color.Yellow)
        End Using
        Dim seen As New List(Of Color)
        ' at reads x 300 of the finished image at the row matching box row y, scaled by bg.Height
        ' over the box height. With a box 338 high, box row 169 reads image row 338.
        Dim at As Func(Of FormDrawing, Integer, Color) = Function(d, y) d.GetCompleteImage().GetPixel(300, CInt(y * bg.Height / d.pictureBox1.Height))
        Using d As New FormDrawing With {.BackgroundImage = bg}
            Dim y1 = 0, y2 = 0, y3 = 0
            Assert.Equal(DialogResult.OK, Show(d, Sub(f)
                                                      Dim pb = d.pictureBox1
                                                      y1 = pb.Height \ 5 : y2 = pb.Height \ 2 : y3 = pb.Height * 4 \ 5
                                                      ' The first stroke comes before any colour is
                                                      ' chosen, in the default red the final assert
                                                      ' expects at y1.
                                                      PenWidth(f, "9")
                                                      Drag(pb, y1)
                                                      ' The colour panel's BackColor is the pen colour for
                                                      ' the next strokes.
                                                      Ui.All(f).OfType(Of Panel).Single().BackColor = Color.Blue
                                                      Drag(pb, y2)
                                                      ' The button with text 24480 takes back the last
                                                      ' stroke and 24499 restores it, as the Yellow and
                                                      ' then Blue read at y2 show.
                                                      Click(f, ResourceStrings.LookupString(24480))
                                                      seen.Add(at(d, y2))
                                                      Click(f, ResourceStrings.LookupString(24499))
                                                      seen.Add(at(d, y2))
                                                      Click(f, ResourceStrings.LookupString(24480))
                                                      ' A new stroke after an undo drops the undone one.
                                                      ' The redo that follows leaves y2 yellow, and y3
                                                      ' gets this blue stroke.
                                                      Drag(pb, y3)
                                                      Click(f, ResourceStrings.LookupString(24499))
                                                      Click(f, ResourceStrings.LookupString(22251))
                                                  End Sub))
            Dim img = d.GetCompleteImage()
            Assert.Equal(bg.Size, img.Size)
            ' Ten box rows above the first line is outside the width-9 pen and stays yellow.
            seen.AddRange({at(d, y1), at(d, y2), at(d, y3), at(d, y1 - 10)})
            Assert.Equal({Color.Yellow, Color.Blue, Color.Red, Color.Yellow, Color.Blue, Color.Yellow}.Select(Function(c) c.ToArgb()), seen.Select(Function(c) c.ToArgb()))
            ' The same form can be shown again, and the button with text 22208 closes it with
            ' Cancel.
            Assert.Equal(DialogResult.Cancel, Show(d, Sub(f) Click(f, ResourceStrings.LookupString(22208))))
        End Using
    End Sub

    <Fact>
    Public Sub FormDrawing_UndoRedoClampAndNoBackground()
        Using d As New FormDrawing()
            ' Without a background the finished image has the picture box's size.
            Assert.Equal(d.pictureBox1.Size, d.GetCompleteImage().Size)
            Dim bg As New Bitmap(200, 100)
            d.BackgroundImage = bg
            Dim colors As New List(Of Integer)
            Show(d, Sub(f)
                        PenWidth(f, "5")
                        ' a tap without moving draws nothing
                        Raise(d.pictureBox1, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 50, 50, 0))
                        Raise(d.pictureBox1, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 50, 50, 0))
                        colors.Add(d.GetCompleteImage().GetPixel(16, 16).ToArgb())
                        ' The box's middle row maps to row 50 of the 100-high background, so pixel
                        ' (50, 50) lies on this red stroke.
                        Drag(d.pictureBox1, d.pictureBox1.Height \ 2)
                        ' undo past the first stroke and redo past the last are clamped
                        For Each id In {24480, 24480, 24499, 24499, 24480}
                            Click(f, ResourceStrings.LookupString(id))
                            colors.Add(d.GetCompleteImage().GetPixel(50, 50).ToArgb())
                        Next
                        Click(f, ResourceStrings.LookupString(22208))
                    End Sub)
            Dim w = Color.White.ToArgb(), r = Color.Red.ToArgb()
            ' Traced: the tap leaves white. Then undo gives white, a second undo stays white, redo
            ' gives red, a second redo stays red and a last undo gives white.
            Assert.Equal({w, w, w, r, r, w}, colors)
        End Using
    End Sub

    <Fact>
    Public Sub FormEingabe_OkAndCloseGivesCancel()
        Using f As New FormEingabe()
            Assert.Equal(DialogResult.OK, Show(f, Sub(d) Click(d, ResourceStrings.LookupString(22251))))
        End Using
        Using f As New FormEingabe()
            ' With no answer the dialog is closed without a button, and WinForms then gives
            ' Cancel.
            Assert.Equal(DialogResult.Cancel, Show(f))
        End Using
    End Sub

    <Fact>
    Public Sub FormPlzOrt_PlzOrtAndCheckedOk()
        Using p As New FormPlzOrt()
            ' The setter splits "1010 Wien" at the space into the Plz and Ort boxes, and the
            ' getter joins them back.
            p.PlzOrt = "1010 Wien"
            Assert.Equal("1010", Ui.Find(Of TextBox)(p, "txtBoxPlz").Text)
            Assert.Equal("1010 Wien", p.PlzOrt)
            Dim r = DialogResult.None
            ' The answer only posts its steps with BeginInvoke and returns. The message box that
            ' the first OK opens is then answered by the next action, Ui.Press(OK).
            Dim shown = Ui.Answer(Sub() r = p.ShowDialog(),
                                  Sub(d) d.BeginInvoke(Sub()
                                                           ' Wien is not a 4 or 5 digit number, so OK shows the
                                                           ' message and the dialog stays open.
                                                           Ui.Find(Of TextBox)(d, "txtBoxPlz").Text = "Wien"
                                                           Click(d, "buttonOK")
                                                           ' The blanks around 1020 do not count against it: OK
                                                           ' closes, and PlzOrt gives "1020 Wien".
                                                           Ui.Find(Of TextBox)(d, "txtBoxPlz").Text = " 1020 "
                                                           Click(d, "buttonOK")
                                                       End Sub),
                                  Ui.Press(DialogResult.OK))
            ' Only the dialog's title and one message box were shown, so only the first OK was
            ' refused.
            Assert.Equal({"Wohnort", "Ungültige Postleitzahl: Postleitzahl muss eine 4-5 stellige Nummer sein."}, shown)
            Assert.Equal(DialogResult.OK, r)
            Assert.Equal("1020 Wien", p.PlzOrt)
        End Using
    End Sub

    <Fact>
    Public Sub FormPlzOrt_SetterRulesAndAbbrechen()
        Using p As New FormPlzOrt()
            ' With no leading number the whole value goes to the Ort box and the Plz stays empty,
            ' hence the leading space.
            p.PlzOrt = "Wien Mitte"
            Assert.Equal(" Wien Mitte", p.PlzOrt)
            ' A value without a space changes nothing.
            p.PlzOrt = "Graz"
            Assert.Equal(" Wien Mitte", p.PlzOrt)
            Assert.Equal(DialogResult.Cancel, Show(p, Sub(d) Click(d, "buttonCancel")))
        End Using
    End Sub

    <Fact>
    Public Sub FormGender_ValueSelectsAndOk()
        Using g As New FormGender()
            Dim cb = Ui.Find(Of ComboBox)(g, "comboBoxSelect")
            ' A prompt entry comes first and is selected at the start.
            Assert.Equal({"<Bitte auswählen>", "Frau", "Herr"}, cb.Items.Cast(Of String))
            Assert.Equal(0, cb.SelectedIndex)
            ' Value reads the word between "[Anrede=" and "]", and resource text 26507 selects
            ' Herr here.
            g.Value = "[Anrede=" & ResourceStrings.LookupString(26507) & "]"
            Assert.Equal("Herr", cb.SelectedItem)
            g.Value = "[Anrede=Frau]"
            Assert.Equal("Frau", cb.SelectedItem)
            ' Values not in the form [Anrede=...], here "Herr", "[Herr]" and "", leave Frau
            ' selected.
            g.Value = "Herr"
            g.Value = "[Herr]"
            g.Value = ""
            Assert.Equal("Frau", cb.SelectedItem)
            g.Value = "[Anrede=Kind]"
            ' An unknown salutation clears the selection to -1 instead of going back to the
            ' prompt.
            Assert.Equal(-1, cb.SelectedIndex)
            Assert.Equal(DialogResult.OK, Show(g, Sub(d)
                                                      cb.SelectedIndex = 2
                                                      Click(d, "buttonOK")
                                                  End Sub))
            Assert.Equal("Herr", cb.SelectedItem)
            Assert.Equal(DialogResult.Cancel, Show(g, Sub(d) Click(d, "buttonCancel")))
        End Using
    End Sub

    <Fact>
    Public Sub FormListe_SortedItemsAndChoice()
        Using fl As New FormListe With {.Caption = "Farbe"}
            ' The list sorts by text, so Rot, added first, ends at index 2 after Blau and Grün.
            fl.listBox1.Items.Add(New FormListe.ListBoxItem("Rot", "1"))
            fl.listBox1.Items.Add(New FormListe.ListBoxItem("Blau", "2"))
            fl.listBox1.Items.Add(New FormListe.ListBoxItem("Grün"))
            Assert.Equal({"Blau", "Grün", "Rot"}, fl.listBox1.Items.Cast(Of Object).Select(Function(i) i.ToString()))
            ' A plain string finds the ListBoxItem with that text.
            Assert.Equal(2, fl.listBox1.Items.IndexOf("Rot"))
            Assert.Equal(DialogResult.OK, Show(fl, Sub(d)
                                                       fl.listBox1.SelectedIndex = 2
                                                       Click(d, "ButtonOK")
                                                   End Sub))
            ' The selected item keeps its text and the index string it was made with.
            Dim li = CType(fl.listBox1.SelectedItem, FormListe.ListBoxItem)
            Assert.Equal({"Rot", "1"}, {li.Text, li.Index})
            ' Items(1) is Grün, made without an index, so its Index is empty.
            Assert.Equal("", CType(fl.listBox1.Items(1), FormListe.ListBoxItem).Index)
            Assert.Equal(DialogResult.Cancel, Show(fl, Sub(d) Click(d, "ButtonCancel")))
        End Using
    End Sub

    <Fact>
    Public Sub FormInsertTable_RowsColumnsOkAndAbbrechen()
        Using t As New FormInsertTable()
            Assert.Equal(DialogResult.OK, Show(t, Sub(d)
                                                      ' The numbers are set directly, and the action from
                                                      ' Ui.Press is called at once on the dialog to close
                                                      ' it with OK.
                                                      t.TopNumeric.Value = 3
                                                      t.BottomNumeric.Value = 4
                                                      Ui.Press(DialogResult.OK)(d)
                                                  End Sub))
            ' NumericUpDown.Value is Decimal, hence 3D and 4D.
            Assert.Equal({3D, 4D}, {t.TopNumeric.Value, t.BottomNumeric.Value})
            Assert.Equal(DialogResult.Cancel, Show(t, Ui.Press(DialogResult.Cancel)))
        End Using
    End Sub

End Class
