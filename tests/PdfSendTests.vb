' FormDocument's toolbar: example/'s document and XML opened as the program's start does,
' a TcpListener on loopback as the sign server, the boxes answered through Ui. "Konfig" is
' OwnTests.Konfig_OpensSettingsFile_MessageWhenNoEditorTakesIt.
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports MideTro
Imports PdfSharp.Pdf
Imports SignatureServer

Public Class PdfSendTests
    Private Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared ReadOnly Example As String = Path.GetFullPath(Path.Combine(Bin, "..", "..", "..", "..", "example"))
    Private Const Flags = BindingFlags.NonPublic Or BindingFlags.Instance
    Private Const Sent = "Übertragung: Das Dokument wurde erfolgreich übertragen."
    Private Const Retry = "Daten speichern: Das Dokument wurde nicht übertragen. Möchten Sie es erneut versuchen?"
    Private Const Unsigned = "Daten speichern: Möchten Sie das Dokument ohne Unterschrift abschließen?"
    Private Const BadPort = "Übertragung: Ungültiger Port: "

    ''' <summary>FormDocument on example/ as Program.Main builds it, shown; the INI's port replaced.</summary>
    Private Shared Function Open(port As String) As FormDocument
        Dim info = File.ReadAllText(Path.Combine(Example, "info.ini")).Replace("WCF_Receiver1=47110", "WCF_Receiver1=" & port)
        Dim doc As New FormDocument With {.infoData = info}
        doc.controlTextView.infoData = info
        doc.controlTextView.Document_LoadFromFile(Path.Combine(Example, "document.tx"))
        doc.controlTextView.xmlDocument.Load(Path.Combine(Example, "fields.xml"))
        doc.controlTextView.CheckForKiosk()
        ' The window looks for its certificate beside the running exe, here the test runner.
        GetType(FormDocument).GetField("path_pfx", Flags).SetValue(doc, Path.Combine(Bin, "zertifikat.pfx"))
        doc.Show()
        Return doc
    End Function

    Private Shared Function Click(doc As FormDocument, name As String) As Action
        Return Sub() Ui.All(doc).OfType(Of ToolStrip).First().Items(name).PerformClick()
    End Function

    ' The signature field signed in FormSign, the checkbox checked with its note (quotes and
    ' euro sign: code page 1252), "Beruf" filled in the XML: "Signieren" sends UDF, DOC and SIGN
    ' (AES-256 zip), shows the success message and closes; clearing the note fields starts no
    ' on-screen keyboard.
    <Fact>
    Public Sub Signieren_SendsUdfDocAndSign_AndCloses()
        Dim port As Integer
        Dim got = Receive(port)
        Dim doc = Open(port.ToString)
        Dim tx = doc.controlTextView.textControl1
        Dim field = Function(name As String) tx.ApplicationFields.Cast(Of TXTextControl.ApplicationField).First(Function(f) f.Name = name)
        Dim press = Sub(f As TXTextControl.ApplicationField) CType(GetType(TXTextControl.TextControl).GetField("TextFieldClickedEvent", Flags).GetValue(tx), TXTextControl.TextFieldEventHandler)(tx, New TXTextControl.TextFieldEventArgs(f))
        Ui.Answer(Sub() press(field("S17436")), Sub(f)
                                                    Stroke(Ui.Find(Of InkSecureSignature)(f, "inkSecureSignature1"), New Point(20, 80), New Point(80, 30), New Point(140, 90))
                                                    Ui.Press(DialogResult.OK)(f)
                                                End Sub)
        press(field("Einwilligung"))
        Dim note = "Allergie „Nüsse" & ChrW(&H201C) & " 5 €"
        field("S19127EinwilligungS19147").Text = note
        Dim signature = CType(GetType(FormDocument).GetField("lstDataStamp", Flags).GetValue(doc), List(Of FormDocument.SignatureData)).Single().dataXML

        Dim keys = Path.GetTempFileName()
        File.Delete(keys)
        Dim keyboard = OwnTests.Keyboard(keys)
        File.WriteAllText(OwnTests.Ini, "[Settings]" & vbCrLf & "Keyboard=" & keyboard & vbCrLf)
        Try
            Assert.Equal({Sent}, Ui.Answer(Click(doc, "btnSend")))
        Finally
            File.Delete(OwnTests.Ini)
        End Try
        Assert.True(doc.IsDisposed)
        Assert.True(got.Wait(10000))
        Dim e = got.Result
        Assert.Equal({"UDF", "DOC", "SIGN"}, e.Keys)
        Dim u = Udf(e)
        Assert.Equal({"localhost", "1", "Behandlungsvertrag", "Max Mustermann", "1", SystemInformation.ComputerName},
                     {u.ReadString("PrinterSender", "MessageHost", ""), u.ReadString("General", "PageCount", ""), u.ReadString("General", "Type", ""),
                      u.ReadString("General", "Name1", ""), u.ReadString("Signature", "Json", ""), u.ReadString("Computer", "Name", "")})
        Dim boxes = Enumerable.Range(0, 6).Select(Function(i) Encoding.GetEncoding(1252).GetString(Convert.FromBase64String(u.ReadString("TextBox", i.ToString, "")))).ToList()
        Assert.Equal("Einwilligung: " & note, boxes(0))
        Assert.Contains("Beruf: Lehrer", boxes)
        Dim xml As New XmlDocument
        xml.Load(New MemoryStream(e("SIGN")))
        Assert.Equal(doc.controlTextView.xmlDocument.OuterXml, xml.OuterXml)

        ' DOC: AES-256, readers may copy and print; a valid PKCS#7 signature over the byte ranges by zertifikat.pfx.
        Dim pdf = Signed(e("DOC"), "-1324", Path.Combine(Bin, "zertifikat.pfx"))
        Assert.Equal({"Signaturprotokoll Max Mustermann", "SignatureServer", "Durchgeführte Signaturen und Zeitstempel"}, {pdf.Info.Title, pdf.Info.Author, pdf.Info.Subject})
        Dim stamp = pdf.Pages(0).Annotations.Cast(Of PdfDictionary).Single(Function(a) a.Elements.GetName("/Subtype") = "/Stamp")
        Assert.Equal(34, stamp.Elements.GetInteger("/F"))
        Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(AppConstants.SignatureKey))
            Assert.Equal(Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(signature))), stamp.Elements.GetString("/Contents"))
        End Using
        Assert.False(File.Exists(keys))
        File.Delete(keyboard)
    End Sub

    ' "Ende" asks first; No keeps the window, Yes sends UDF only, marked not executed,
    ' and closes it.
    <Fact>
    Public Sub Ende_NoKeepsWindow_YesSendsUdfOnlyAndCloses()
        Dim port As Integer
        Dim got = Receive(port)
        Dim doc = Open(port.ToString)
        Assert.StartsWith(Unsigned, Ui.Answer(Click(doc, "btnEnd"), Ui.Press(DialogResult.No)).Single())
        Assert.False(doc.IsDisposed)
        Assert.StartsWith(Unsigned, Ui.Answer(Click(doc, "btnEnd"), Ui.Press(DialogResult.Yes)).Single())
        Assert.True(doc.IsDisposed)
        Assert.True(got.Wait(10000))
        Assert.Equal({"UDF"}, got.Result.Keys)
        Dim u = Udf(got.Result)
        Assert.Equal({"0", "Max Mustermann", SystemInformation.ComputerName, ""},
                     {u.ReadString("Signature", "IsExecuted", ""), u.ReadString("Subject", "Type", ""), u.ReadString("Computer", "Name", ""), u.ReadString("Signature", "Json", "")})
    End Sub

    ' "Drawing" (shown with EnableDrawing) opens FormDrawing on the first image as the
    ' WordprocessingML export holds it (example's logo, 96 x 32); Abbrechen leaves it, a drawing
    ' and OK replace it at the same place and scaling.
    <Fact>
    Public Sub Drawing_CancelLeavesImage_OkReplacesIt()
        Dim doc = Open("1")
        doc.EnableDrawing = True
        Dim image = Function() doc.controlTextView.textControl1.Images.Cast(Of TXTextControl.Image).Single()
        Dim logo = image()
        Dim size As Size
        Ui.Answer(Click(doc, "btnDrawing"), Sub(f)
                                                size = CType(f, FormDrawing).BackgroundImage.Size
                                                Ui.Click("S22208")(f)
                                            End Sub)
        Assert.Equal(New Size(96, 32), size)
        Assert.Same(logo, image())
        Dim place = {logo.Location.X, logo.Location.Y, logo.HorizontalScaling, logo.VerticalScaling}
        Ui.Answer(Click(doc, "btnDrawing"), Sub(f)
                                                Stroke(CType(f, FormDrawing).pictureBox1, New Point(10, 10), New Point(200, 100))
                                                Ui.Click("S22251")(f)
                                            End Sub)
        Dim drawn = image()
        Assert.NotSame(logo, drawn)
        Assert.Equal(place, {drawn.Location.X, drawn.Location.Y, drawn.HorizontalScaling, drawn.VerticalScaling})
        doc.Close()
    End Sub

    ' "Signieren": a port that is not a number gives its message and the retry question, Yes builds
    ' and asks again, No closes; no port (or no host) goes straight to the retry question; nobody
    ' listening gives the send error, its message and the question. "Ende" with a port that
    ' is not a number shows the message and keeps the window.
    <Fact>
    Public Sub PortHostAndSendErrorRules()
        Dim doc = Open("x1")
        Assert.Equal({BadPort & "x1", Retry, BadPort & "x1", Retry},
                     Ui.Answer(Click(doc, "btnSend"), Ui.Press(DialogResult.OK), Ui.Press(DialogResult.Yes), Ui.Press(DialogResult.OK), Ui.Press(DialogResult.No)))
        Assert.True(doc.IsDisposed)
        doc = Open("")
        Assert.Equal({Retry}, Ui.Answer(Click(doc, "btnSend"), Ui.Press(DialogResult.No)))
        Assert.True(doc.IsDisposed)

        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim free = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        doc = Open(free.ToString)
        Dim boxes = Ui.Answer(Click(doc, "btnSend"), Ui.Press(DialogResult.OK), Ui.Press(DialogResult.OK), Ui.Press(DialogResult.No))
        Assert.StartsWith("Sende-Fehler: ", boxes(0))
        Assert.Equal({"Übertragung: Das Dokument konnte nicht übertragen werden.", Retry}, boxes.Skip(1))

        doc = Open("x1")
        Assert.Equal({Unsigned, BadPort & "x1"}, Ui.Answer(Click(doc, "btnEnd"), Ui.Press(DialogResult.Yes), Ui.Press(DialogResult.OK)).Select(Function(c) If(c.StartsWith(Unsigned), Unsigned, c)))
        Assert.False(doc.IsDisposed)
        doc.Close()
    End Sub
End Class
