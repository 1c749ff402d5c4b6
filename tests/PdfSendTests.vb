' FormDocument's toolbar (issue 5): example/'s document and XML opened as the program's start does,
' a TcpListener on loopback as the sign server, the boxes answered through Ui. "Ende" is
' OwnTests.Ende_OpensSettingsFile_MessageWhenNoEditorTakesIt.
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml
Imports Ionic.Zip
Imports MideTro
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports SignatureServer

Public Class PdfSendTests
    Private Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared ReadOnly Example As String = Path.GetFullPath(Path.Combine(Bin, "..", "..", "..", "..", "example"))
    Private Const Flags = BindingFlags.NonPublic Or BindingFlags.Instance
    Private Const Sent = "Übertragung: Das Dokument wurde erfolgreich übertragen."
    Private Const Retry = "Daten speichern: Das Dokument wurde nicht übertragen. Möchten Sie es erneut versuchen?"
    Private Const Unsigned = "Daten speichern: Möchten Sie das Dokument ohne Unterschrift abschließen?"
    Private Const BadPort = "Übertragung: Ungültiger Port: "

    ''' <summary>FormDocument on example/ as Program.Main builds it, shown; the INI's port and host replaced.</summary>
    Private Shared Function Open(port As String, Optional host As String = "localhost", Optional pfx As String = "zertifikat.pfx") As FormDocument
        Dim info = File.ReadAllText(Path.Combine(Example, "info.ini")).Replace("WCF_Receiver1=47110", "WCF_Receiver1=" & port).Replace("=localhost", "=" & host)
        Dim doc As New FormDocument With {.infoData = info}
        doc.controlTextView.infoData = info
        doc.controlTextView.Document_LoadFromFile(Path.Combine(Example, "document.tx"))
        doc.controlTextView.xmlDocument.Load(Path.Combine(Example, "fields.xml"))
        doc.controlTextView.CheckForKiosk()
        ' The window looks for its certificate beside the running exe, here the test runner.
        GetType(FormDocument).GetField("path_pfx", Flags).SetValue(doc, Path.Combine(Bin, pfx))
        doc.Show()
        Return doc
    End Function

    Private Shared Function Click(doc As FormDocument, name As String) As Action
        Return Sub() Ui.All(doc).OfType(Of ToolStrip).First().Items(name).PerformClick()
    End Function

    ''' <summary>The sign server: takes one package on loopback and returns its entries by name.</summary>
    Private Shared Function Receive(ByRef port As Integer) As Tasks.Task(Of Dictionary(Of String, Byte()))
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        port = CType(l.LocalEndpoint, IPEndPoint).Port
        Return Tasks.Task.Run(Function()
                                  Dim entries As New Dictionary(Of String, Byte())
                                  Using c = l.AcceptTcpClient(), ms As New MemoryStream
                                      c.GetStream().CopyTo(ms)
                                      l.Stop()
                                      ms.Position = 0
                                      For Each e In ZipFile.Read(ms)
                                          Dim o As New MemoryStream
                                          e.ExtractWithPassword(o, Global.My.Resources.Resource.pw_zip)
                                          entries(e.FileName) = o.ToArray()
                                      Next
                                  End Using
                                  Return entries
                              End Function)
    End Function

    Private Shared Function Udf(entries As Dictionary(Of String, Byte())) As Ini.IniFile
        Dim text = Encoding.UTF8.GetString(entries("UDF"))
        Assert.EndsWith(vbNullChar, text)
        Return New Ini.IniFile With {.Text = text.TrimEnd(vbNullChar)}
    End Function

    ''' <summary>A mouse stroke through pts on c, as the mouse gives it.</summary>
    Private Shared Sub Stroke(c As Control, ParamArray pts As Point())
        For i = 0 To pts.Length - 1
            Dim name = If(i = 0, "OnMouseDown", If(i = pts.Length - 1, "OnMouseUp", "OnMouseMove"))
            GetType(Control).GetMethod(name, Flags).Invoke(c, {New MouseEventArgs(MouseButtons.Left, 1, pts(i).X, pts(i).Y, 0)})
        Next
    End Sub

    ' Job 1: the signature field signed in FormSign, the checkbox checked with its note, "Beruf"
    ' filled in the XML: "Konfig" sends UDF, DOC and SIGN, shows the success message and closes.
    <Fact>
    Public Sub Konfig_SendsUdfDocAndSign_AndCloses()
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
        field("S19127EinwilligungS19147").Text = "Allergie"
        Dim signature = CType(GetType(FormDocument).GetField("lstDataStamp", Flags).GetValue(doc), List(Of FormDocument.SignatureData)).Single().dataXML

        Assert.Equal({Sent}, Ui.Answer(Click(doc, "btnKonfiguration")))
        Assert.True(doc.IsDisposed)
        Assert.True(got.Wait(10000))
        Dim e = got.Result
        Assert.Equal({"UDF", "DOC", "SIGN"}, e.Keys)
        Dim u = Udf(e)
        Assert.Equal({"localhost", "1", "Behandlungsvertrag", "Max Mustermann", "1", SystemInformation.ComputerName},
                     {u.ReadString("PrinterSender", "MessageHost", ""), u.ReadString("General", "PageCount", ""), u.ReadString("General", "Type", ""),
                      u.ReadString("General", "Name1", ""), u.ReadString("Signature", "Json", ""), u.ReadString("Computer", "Name", "")})
        Dim boxes = Enumerable.Range(0, 6).Select(Function(i) Encoding.GetEncoding(28591).GetString(Convert.FromBase64String(u.ReadString("TextBox", i.ToString, "")))).ToList()
        Assert.Equal("Einwilligung: Allergie", boxes(0))
        Assert.Contains("Beruf: Lehrer", boxes)
        Dim xml As New XmlDocument
        xml.Load(New MemoryStream(e("SIGN")))
        Assert.Equal(doc.controlTextView.xmlDocument.OuterXml, xml.OuterXml)

        ' DOC: AES-256, readers may copy and print; a valid PKCS#7 signature over the byte ranges by zertifikat.pfx.
        Dim raw = Encoding.GetEncoding(28591).GetString(e("DOC"))
        Assert.Matches("/AESV3", raw)
        Assert.Matches("/P -1324\b", raw)
        Dim r = Regex.Match(raw, "/ByteRange\s*\[\s*(\d+) (\d+) (\d+) (\d+)")
        Dim n = Enumerable.Range(1, 4).Select(Function(i) CInt(r.Groups(i).Value)).ToArray()
        Dim pkcs7 = Enumerable.Range(0, (n(2) - n(1) - 2) \ 2).Select(Function(i) Convert.ToByte(raw.Substring(n(1) + 1 + i * 2, 2), 16)).ToArray()
        Dim cms As New Pkcs.SignedCms(New Pkcs.ContentInfo(e("DOC").Take(n(1)).Concat(e("DOC").Skip(n(2)).Take(n(3))).ToArray()), True)
        cms.Decode(pkcs7.Take(4 + pkcs7(2) * 256 + pkcs7(3)).ToArray())
        cms.CheckSignature(True)
        Assert.Equal(New X509Certificates.X509Certificate2(Path.Combine(Bin, "zertifikat.pfx"), AppConstants.PrimaryValue).Thumbprint, cms.SignerInfos(0).Certificate.Thumbprint)

        ' PDFsharp would decrypt the signature's plain hex string too, so it reads a copy without it.
        Dim copy = e("DOC").ToArray()
        Encoding.ASCII.GetBytes("<>".PadRight(n(2) - n(1))).CopyTo(copy, n(1))
        Dim pdf = PdfReader.Open(New MemoryStream(copy), PdfDocumentOpenMode.Import)
        Assert.Equal({"Signaturprotokoll Max Mustermann", "SignatureServer", "Durchgeführte Signaturen und Zeitstempel"}, {pdf.Info.Title, pdf.Info.Author, pdf.Info.Subject})
        Dim stamp = pdf.Pages(0).Annotations.Cast(Of PdfDictionary).Single(Function(a) a.Elements.GetName("/Subtype") = "/Stamp")
        Assert.Equal(34, stamp.Elements.GetInteger("/F"))
        Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(AppConstants.SecondaryValue))
            Assert.Equal(Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(signature))), stamp.Elements.GetString("/Contents"))
        End Using
    End Sub

    ' Job 2: "Signieren" asks first; No keeps the window, Yes sends UDF only, marked not executed,
    ' and closes it.
    <Fact>
    Public Sub Signieren_NoKeepsWindow_YesSendsUdfOnlyAndCloses()
        Dim port As Integer
        Dim got = Receive(port)
        Dim doc = Open(port.ToString)
        Assert.StartsWith(Unsigned, Ui.Answer(Click(doc, "btnSend"), Ui.Press(DialogResult.No)).Single())
        Assert.False(doc.IsDisposed)
        Assert.StartsWith(Unsigned, Ui.Answer(Click(doc, "btnSend"), Ui.Press(DialogResult.Yes)).Single())
        Assert.True(doc.IsDisposed)
        Assert.True(got.Wait(10000))
        Assert.Equal({"UDF"}, got.Result.Keys)
        Dim u = Udf(got.Result)
        Assert.Equal({"0", "Max Mustermann", SystemInformation.ComputerName, ""},
                     {u.ReadString("Signature", "IsExecuted", ""), u.ReadString("Subject", "Type", ""), u.ReadString("Computer", "Name", ""), u.ReadString("Signature", "Json", "")})
    End Sub

    ' Job 4: "Drawing" (shown with EnableDrawing) opens FormDrawing on the first image as the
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

    ' "Konfig": a port that is not a number gives its message and the retry question, Yes builds
    ' and asks again, No closes; no host, or no port, goes straight to the retry question; nobody
    ' listening gives the send error, its message and the question. "Signieren" with a port that
    ' is not a number shows the message and keeps the window.
    <Fact>
    Public Sub PortHostAndSendErrorRules()
        Dim doc = Open("x1")
        Assert.Equal({BadPort & "x1", Retry, BadPort & "x1", Retry},
                     Ui.Answer(Click(doc, "btnKonfiguration"), Ui.Press(DialogResult.OK), Ui.Press(DialogResult.Yes), Ui.Press(DialogResult.OK), Ui.Press(DialogResult.No)))
        Assert.True(doc.IsDisposed)
        For Each d In {Open("1", host:=""), Open("")}
            Assert.Equal({Retry}, Ui.Answer(Click(d, "btnKonfiguration"), Ui.Press(DialogResult.No)))
            Assert.True(d.IsDisposed)
        Next

        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim free = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        doc = Open(free.ToString)
        Dim boxes = Ui.Answer(Click(doc, "btnKonfiguration"), Ui.Press(DialogResult.OK), Ui.Press(DialogResult.OK), Ui.Press(DialogResult.No))
        Assert.StartsWith("Sende-Fehler: ", boxes(0))
        Assert.Equal({"Übertragung: Das Dokument konnte nicht übertragen werden.", Retry}, boxes.Skip(1))

        doc = Open("x1")
        Assert.Equal({Unsigned, BadPort & "x1"}, Ui.Answer(Click(doc, "btnSend"), Ui.Press(DialogResult.Yes), Ui.Press(DialogResult.OK)).Select(Function(c) If(c.StartsWith(Unsigned), Unsigned, c)))
        Assert.False(doc.IsDisposed)
        doc.Close()
    End Sub

    ' The certificate is read before anything is stamped: a missing file, or one whose password
    ' is not AppConstants.PrimaryValue, throws out of "Konfig" with nothing sent and the window open.
    <Fact>
    Public Sub Konfig_MissingCertificateOrWrongPasswordThrows()
        Dim locked = Path.Combine(Bin, "locked.pfx")
        Dim cert As New X509Certificates.X509Certificate2(Path.Combine(Bin, "zertifikat.pfx"), AppConstants.PrimaryValue, X509Certificates.X509KeyStorageFlags.Exportable)
        File.WriteAllBytes(locked, cert.Export(X509Certificates.X509ContentType.Pfx, "geheim"))
        For Each c In {("fehlt.pfx", GetType(FileNotFoundException)), ("locked.pfx", GetType(CryptographicException))}
            Dim doc = Open("1", pfx:=c.Item1)
            Assert.IsType(c.Item2, Record.Exception(Click(doc, "btnKonfiguration")))
            Assert.False(doc.IsDisposed)
            doc.Close()
        Next
        File.Delete(locked)
    End Sub
End Class
