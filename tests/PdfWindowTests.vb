Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports MideTro
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports SignatureServer

' The PDF window: FormDocumentPDF on example/timestamp.pdf with the repo's web files (src/Web),
' the browser stand-in playing the viewer page, and a TcpListener on loopback as the sign server.
Public Class PdfWindowTests
    Private Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared ReadOnly Repo As String = Path.GetFullPath(Path.Combine(Bin, "..", "..", "..", ".."))
    Private Const Question = "Achtung, Dokument schließen: Leider konnte die Verbindung"
    Private Const Vorab = "Achtung, Dokument schließen: Das Dokument wurde noch nicht übertragen"

    Private Shared Function IniText(port As String) As String
        Return String.Join(vbCrLf, {"[signer]", "XG_ID=7", "XG_Vorname=Max", "XG_Nachname=Muster",
                                    "XG_Mailadresse=max@example.org", "[PrinterSender]", "MessageHost=localhost", "UseIPv6=0",
                                    "Folder=5000", "databuffer=Puffer", "[Connection]", "WCF_Receiver1=" & port, "WCF_Timeout=30", ""})
    End Function

    ''' <summary>Pumps the UI thread until done holds (20 s at most).</summary>
    Private Shared Sub Pump(done As Func(Of Boolean))
        Dim sw = Diagnostics.Stopwatch.StartNew()
        While Not done() AndAlso sw.ElapsedMilliseconds < 20000
            Application.DoEvents()
        End While
        Assert.True(done())
    End Sub

    ''' <summary>The viewer page's button for the Timestamp field; Nothing when the page has none.</summary>
    Private Shared Function Field(f As Form) As Button
        Return Ui.All(f).OfType(Of Button).FirstOrDefault(Function(b) b.Name = "Unterschrift_Timestamp")
    End Function

    ''' <summary>The boxes answered, each starting as given.</summary>
    Private Shared Sub Boxes(captions As List(Of String), ParamArray starts As String())
        Assert.Equal(starts.Length, captions.Count)
        For i = 0 To starts.Length - 1
            Assert.StartsWith(starts(i), captions(i))
        Next
    End Sub

    Private Shared Function Tool(f As Form, name As String) As ToolStripItem
        Return Ui.Find(Of ToolStrip)(f, "toolStrip2").Items(name)
    End Function

    ''' <summary>Shows the window as Program does (Application.Run's context) until its page lists the field.</summary>
    Private Shared Function Open(ini As String, Optional pdf As Byte() = Nothing) As FormDocumentPDF
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
        Dim f As New FormDocumentPDF With {.infoData = ini, .documentData = If(pdf, File.ReadAllBytes(Path.Combine(Repo, "example", "timestamp.pdf"))),
                                           .RootFolder = Path.Combine(Repo, "src"), .StartSite = Path.Combine(Repo, "src", "Web", "viewer.html")}
        ' The window looks for its certificate beside the running exe, here the test runner.
        GetType(FormDocumentPDF).GetField("pfxFileName", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(f, Path.Combine(Bin, "KeyStore", "ValvaLor.pfx"))
        f.Show()
        Pump(Function() Field(f) IsNot Nothing)
        Return f
    End Function

    ''' <summary>Clicks the field on the page and pumps until done holds.</summary>
    Private Shared Sub ClickField(f As Form, done As Func(Of Boolean))
        Field(f).PerformClick()
        Pump(done)
    End Sub

    ''' <summary>Answers FormSign: notes its signer, draws a stroke and presses OK (sign) or Abbrechen.</summary>
    Private Shared Function SignForm(signers As List(Of String), sign As Boolean) As Action(Of Form)
        Return Sub(w)
                   Dim ink = Ui.Find(Of InkSecureSignature)(w, "inkSecureSignature1")
                   signers.Add(ink.Signer)
                   If sign Then Stroke(ink, New Point(20, 80), New Point(80, 30), New Point(140, 90), New Point(200, 40))
                   Ui.Press(If(sign, DialogResult.OK, DialogResult.Cancel))(w)
               End Sub
    End Function

    Private Shared Function PageContent(page As PdfPage) As String
        Return Encoding.ASCII.GetString(page.Contents.CreateSingleContent().Stream.UnfilteredValue)
    End Function

    ' Load starts the viewer, Shown hands the PDF over; the page lists its field, no box.
    <Fact>
    Public Sub OpenHandsPdfToViewer()
        Dim f As FormDocumentPDF = Nothing
        Assert.Empty(Ui.Answer(Sub() f = Open(IniText("1"))))
        Assert.Equal("Seite 1: Unterschrift_Timestamp", Field(f).Text)
        f.Close()
    End Sub

    ' A click on the field opens FormSign once with the INI's signer; Abbrechen leaves the
    ' field, a signature is drawn over the field's top edge, as wide as the field also when it is
    ' wider than the signature, the field annotation goes (the page's next annotation stays), the
    ' click is remembered and the viewer is reloaded with the stamped PDF. On a PDF with an owner
    ' password (not to be changed) the stamping fails without a window and the click reports 0.
    <Fact>
    Public Sub SignTimestampField()
        Dim doc = PdfReader.Open(Path.Combine(Repo, "example", "timestamp.pdf"), PdfDocumentOpenMode.Modify)
        doc.Pages(0).Width = PdfSharp.Drawing.XUnit.FromPoint(842)
        doc.Pages(0).Annotations(0).Rectangle = New PdfRectangle(New PdfSharp.Drawing.XRect(72, 120, 700, 60))
        doc.Pages(0).Annotations.Add(New PdfSharp.Pdf.Annotations.PdfTextAnnotation With {.Rectangle = New PdfRectangle(New PdfSharp.Drawing.XRect(400, 600, 20, 20))})
        Dim pdf As New MemoryStream
        doc.Save(pdf)
        Dim f = Open(IniText("1"), pdf.ToArray())
        Dim lastClick = Function() GetType(FormDocumentPDF).GetField("oldJObject", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
        Dim signers As New List(Of String)
        Assert.Single(Ui.Answer(Sub() ClickField(f, Function() signers.Count = 1), SignForm(signers, False)))
        Assert.NotNull(Field(f))
        Dim cancelled = lastClick()
        Assert.Single(Ui.Answer(Sub() ClickField(f, Function() Field(f) Is Nothing), SignForm(signers, True)))
        Assert.Null(Field(f))
        Assert.Equal({"Max Muster", "Max Muster"}, signers)
        Assert.NotSame(cancelled, lastClick())

        Dim data As Byte() = Nothing
        Assert.True(f.SaveDocument(data))
        Dim page = PdfReader.Open(New MemoryStream(data), PdfDocumentOpenMode.Import).Pages(0)
        Assert.Equal("/Text", page.Annotations.Cast(Of PdfDictionary).Single().Elements.GetName("/Subtype"))
        ' Field [72 120 772 180] on a landscape page: the image is as wide as the field, at its left edge, its middle on y = 180.
        Dim m = Regex.Match(PageContent(page), "700 0 0 ([\d.]+) 72 ([\d.]+) cm /I\d+ Do")
        Assert.True(m.Success)
        Assert.Equal(180, Val(m.Groups(2).Value) + Val(m.Groups(1).Value) / 2, 1)
        f.Close()

        doc = PdfReader.Open(Path.Combine(Repo, "example", "timestamp.pdf"), PdfDocumentOpenMode.Modify)
        doc.SecuritySettings.OwnerPassword = "Besitzer"
        pdf = New MemoryStream
        doc.Save(pdf)
        f = Open(IniText("1"), pdf.ToArray())
        Dim readiness = Function() GetType(FormDocumentPDF).GetField("saveReadiness", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
        Assert.Empty(Ui.Answer(Sub() ClickField(f, Function() CInt(readiness()) <> -1)))
        Assert.Equal(0, readiness())
        f.Close()
    End Sub

    ' "Signieren" sends UDF (the INI, [Signature] IsExecuted=1, the computer), DOC (the
    ' stamped PDF with its texts, a hidden stamp holding the encrypted signature XML, signed by
    ' ValvaLor.pfx, AES-256 with accessibility and low-quality printing) and an empty SIGN.
    <Fact>
    Public Sub SignierenSendsSignedDocument()
        Dim port As Integer
        Dim got = Receive(port)
        Dim f = Open(IniText(port.ToString))
        Ui.Answer(Sub() ClickField(f, Function() Field(f) Is Nothing), SignForm(New List(Of String), True))
        Boxes(Ui.Answer(Sub() Tool(f, "btnSave").PerformClick()), "Alles erledigt: Alle Dokumente wurden hochgeladen")
        Assert.True(f.IsDisposed)
        Assert.True(got.Wait(10000))
        Dim e = got.Result
        Assert.Equal(0, e("SIGN").Length)
        Dim u = Udf(e)
        Assert.Equal({"1", "Max", "30", SystemInformation.ComputerName},
                     {u.ReadString("Signature", "IsExecuted", ""), u.ReadString("signer", "XG_Vorname", ""), u.ReadString("Connection", "WCF_Timeout", ""), u.ReadString("Computer", "Name", "")})

        ' The signature: PKCS#7 over the byte ranges, by ValvaLor.pfx's certificate.
        Dim doc = Signed(e("DOC"), "-3388", Path.Combine(Bin, "KeyStore", "ValvaLor.pfx"))
        Assert.Equal("Sign-App: 30", doc.Info.Title)
        Assert.Equal("Velnotor Signaturserver", doc.Info.Creator)
        Dim stamp = doc.Pages(0).Annotations.Cast(Of PdfDictionary).Single(Function(a) a.Elements.GetName("/Subtype") = "/Stamp")
        Assert.Equal(34, stamp.Elements.GetInteger("/F"))
        Dim box = Convert.FromBase64String(stamp.Elements.GetString("/Contents"))
        Using cipher = Aes.Create(), sha = SHA256.Create()
            cipher.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(AppConstants.SignatureKey))
            cipher.IV = box.Take(16).ToArray()
            Assert.Contains("Max Muster", Encoding.UTF8.GetString(cipher.CreateDecryptor().TransformFinalBlock(box, 16, box.Length - 16)))
        End Using
        Assert.Matches("228 0 0 [\d.]+ 72 [\d.]+ cm", PageContent(doc.Pages(0)))
    End Sub

    ' "Abschließen" asks first: No keeps the window; Yes sends UDF only (IsExecuted=0,
    ' XG_Daten from [PrinterSender] databuffer) and closes it.
    <Fact>
    Public Sub AbschliessenSendsUdfOnly()
        Dim port As Integer
        Dim got = Receive(port)
        Dim f = Open(IniText(port.ToString))
        Boxes(Ui.Answer(Sub() Tool(f, "btnStamp").PerformClick(), Ui.Press(DialogResult.No)), Vorab)
        Assert.True(f.Visible)
        Ui.Answer(Sub() Tool(f, "btnStamp").PerformClick(), Ui.Press(DialogResult.Yes))
        Assert.True(f.IsDisposed)
        Assert.True(got.Wait(10000))
        Assert.Equal({"UDF"}, got.Result.Keys)
        Dim u = Udf(got.Result)
        Assert.Equal({"0", "Puffer", "max@example.org"},
                     {u.ReadString("Signature", "IsExecuted", ""), u.ReadString("Signature", "XG_Daten", ""), u.ReadString("signer", "XG_Mailadresse", "")})
    End Sub

    ' No port: "Signieren" asks whether to close anyway (No runs the step again, Yes closes). A
    ' send error shows its message and "Sende-Fehler", then the same question; No sends again. A
    ' non-numeric port gives its message in both steps; "Abschließen" then keeps the window.
    <Fact>
    Public Sub CloseQuestionsAndPortErrors()
        Dim f = Open(IniText(""))
        Boxes(Ui.Answer(Sub() Tool(f, "btnSave").PerformClick(), Ui.Press(DialogResult.No), Ui.Press(DialogResult.Yes)), Question, Question)
        Assert.True(f.IsDisposed)

        Dim closed As New TcpListener(IPAddress.Loopback, 0)
        closed.Start()
        Dim port = CType(closed.LocalEndpoint, IPEndPoint).Port
        closed.Stop()
        f = Open(IniText(port.ToString))
        Dim ok = Ui.Press(DialogResult.OK)
        Boxes(Ui.Answer(Sub() Tool(f, "btnSave").PerformClick(), ok, ok, Ui.Press(DialogResult.No), ok, ok, Ui.Press(DialogResult.Yes)),
              "UDF-Fehler: ", "Alles erledigt: Sende-Fehler", Question, "UDF-Fehler: ", "Alles erledigt: Sende-Fehler", Question)
        Assert.True(f.IsDisposed)

        f = Open(IniText("x1"))
        Boxes(Ui.Answer(Sub() Tool(f, "btnStamp").PerformClick(), Ui.Press(DialogResult.Yes), Ui.Press(DialogResult.OK)), Vorab, "Alles erledigt: Konnte Port x1")
        Assert.True(f.Visible)
        Boxes(Ui.Answer(Sub() Tool(f, "btnSave").PerformClick(), ok, Ui.Press(DialogResult.No), ok, Ui.Press(DialogResult.Yes)),
              "Alles erledigt: Konnte Port x1", Question, "Alles erledigt: Konnte Port x1", Question)
        Assert.True(f.IsDisposed)
    End Sub

    ' The signer: the page's "Angemeldet als <Name> Abmelden" gives the name (the INI's is
    ' SignTimestampField's).
    <Fact>
    Public Sub SignerFromPage()
        Dim signers As New List(Of String)
        Dim f = Open(IniText("1"))
        Ui.Find(Of Label)(f, "user").Text = "Angemeldet als Erika Beispiel Abmelden"
        Ui.Answer(Sub() ClickField(f, Function() signers.Count = 1), SignForm(signers, False))
        f.Close()
        Assert.Equal({"Erika Beispiel"}, signers)
    End Sub
End Class
