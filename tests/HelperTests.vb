' Tests of the helpers other parts call: one test per job, then
' its rules and error paths. Message boxes are answered through Ui.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Ionic.Zip
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509
Imports SignatureServer

Public Class HelperTests

    ''' <summary>
    ''' Writes the content to a fresh file from Path.GetTempFileName and returns its path; the
    ''' caller deletes it.
    ''' </summary>
    Private Shared Function TempFile(content As String) As String
        Dim f = Path.GetTempFileName()
        File.WriteAllText(f, content)
        Return f
    End Function

    ''' <summary>
    ''' Joins the lines with Environment.NewLine and ends the last one too, so a trailing "" yields
    ''' the blank line the INI text puts after each section: Lines("[A]", "x=1", "") gives "[A]",
    ''' "x=1", then an empty line.
    ''' </summary>
    Private Shared Function Lines(ParamArray l As String()) As String
        Return String.Join(Environment.NewLine, l) & Environment.NewLine
    End Function

    <Fact>
    Public Sub IniFile_FileAndText_RoundTrip()
        ' Only vbLf line ends, an entry before any header, padded key and value, a line without
        ' "=", an empty key and a second header differing only in case, all in one file.
        Dim f = TempFile("oben=1" & vbLf & "[Main]" & vbLf & "  Key = a=b  " & vbLf & "ohne Gleich" & vbLf & "=leer" & vbLf & "[MAIN]" & vbLf & "key = c")
        Dim ini As New Ini.IniFile(f)
        ' entries before the first header go to section "", "[MAIN]" and "key " find the first ones
        Dim expected = Lines("[]", "oben=1", "", "[Main]", "Key = c", "")
        Assert.Equal(expected, ini.Text)
        ' Section and key lookups ignore case but keep spaces: "KEY " matches the stored "Key ",
        ' and the value keeps the space after "=", giving " c".
        Assert.Equal(" c", ini.ReadString("main", "KEY ", "x"))
        Dim saved = Path.GetTempFileName()
        ' SaveToFile returns True on success; reloading the saved file must give the same
        ' normalized text.
        Assert.True(ini.SaveToFile(saved))
        Assert.Equal(expected, New Ini.IniFile(saved).Text)
        Dim copy As New Ini.IniFile()
        ' Setting Text parses the same way as loading a file.
        copy.Text = ini.Text
        Assert.Equal(expected, copy.Text)
        File.Delete(f) : File.Delete(saved)
    End Sub

    <Fact>
    Public Sub IniFile_ReadAndWriteRules()
        Dim ini As New Ini.IniFile()
        ' "groß" holds a number beyond Int32, and "wort" holds a word rather than a number.
        ini.Text = "[A]" & vbLf & "n=42" & vbLf & "groß=3000000000" & vbLf & "wort=true" & vbLf & "zwei=2"
        Assert.Equal("vorgabe", ini.ReadString("A", "fehlt", "vorgabe"))
        Assert.Equal("vorgabe", ini.ReadString("B", "n", "vorgabe"))
        ' The out-of-range integer falls back to the default 7, like a missing section does.
        Assert.Equal({42, 7, 7}, {ini.ReadInteger("a", "N", 7), ini.ReadInteger("A", "groß", 7), ini.ReadInteger("B", "n", 7)})
        ' "2" reads as True, while the word "true" is not parsed: each call returns its own
        ' default.
        Assert.Equal({True, True, False}, {ini.ReadBool("A", "zwei", False), ini.ReadBool("A", "wort", True), ini.ReadBool("A", "wort", False)})
        ' WriteBool stores "1" and WriteInteger writes into the existing "B" despite the lowercase
        ' name; the second WriteString keeps the first key's spelling "S" and replaces its value
        ' with "y".
        ini.WriteBool("B", "b", True)
        ini.WriteInteger("b", "i", -5)
        ini.WriteString("B", "S", "x")
        ini.WriteString("B", "s", "y")
        Dim l As New List(Of String) From {"alt"}
        ' ReadSections clears the list first, so the "alt" item is gone.
        ini.ReadSections(l)
        Assert.Equal({"A", "B"}, l)
        Assert.True(ini.ReadKeys("b", l))
        Assert.Equal({"b", "i", "S"}, l)
        Assert.True(ini.ReadValues("B", l))
        Assert.Equal({"1", "-5", "y"}, l)
        ' For a missing section ReadKeys returns False and still empties the list.
        Assert.False(ini.ReadKeys("C", l))
        Assert.Empty(l)
    End Sub

    <Fact>
    Public Sub IniFile_SectionsKeysAppendAndErrors()
        Dim ini As New Ini.IniFile()
        ini.Text = "[A]" & vbLf & "x=1" & vbLf & "[B]" & vbLf & "k=v"
        Assert.True(ini.KeyExists("b", "K"))
        ' RemoveKey returns True only while the key exists; the second call finds nothing.
        Assert.True(ini.RemoveKey("B", "k"))
        Assert.False(ini.KeyExists("B", "k"))
        Assert.False(ini.RemoveKey("B", "k"))
        Assert.True(ini.SectionExists("b"))
        Assert.True(ini.EraseSection("b"))
        Assert.False(ini.EraseSection("B"))
        Assert.Equal({"A"}, ini.GetSections())
        ' without Overwrite only missing keys come in; a section without keys is not added
        ini.Append("[a]" & vbLf & "X=2" & vbLf & "y=2" & vbLf & "[Leer]", False)
        Assert.Equal(Lines("[A]", "x=1", "y=2", ""), ini.Text)
        ' With Overwrite the existing "x" takes the appended value.
        ini.Append("[A]" & vbLf & "x=3", True)
        Assert.Equal("3", ini.ReadString("A", "x", ""))
        ' a missing file leaves the content; a write error shows its message and gives False
        Assert.False(ini.LoadFromFile(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())))
        Dim ok = True
        ' The target folder does not exist, so saving shows one message box and returns False.
        Dim shown = Ui.Answer(Sub() ok = ini.SaveToFile(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "x.ini")), Ui.Press(DialogResult.OK))
        Assert.False(ok)
        Assert.Single(shown)
        ' The failed save leaves the loaded sections in place; only Clear empties them.
        Assert.True(ini.SectionExists("A"))
        ini.Clear()
        Assert.Empty(ini.GetSections())
    End Sub

    <Fact>
    Public Sub DMLogging_AppendsBothEntryKinds()
        Dim f = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".log")
        Dim log As New GlobalPath.DMLogging(f)
        log.Log("Druck", "Seite 1", "OK")
        log.Log("Zeile1" & Environment.NewLine & "Zeile2")
        Dim l = File.ReadAllLines(f)
        ' Five lines per three-part entry (timestamp, category, message, result, separator) plus
        ' five for the one-part entry, whose two message lines follow an unchecked line after its
        ' timestamp.
        Assert.Equal(10, l.Length)
        ' The timestamp uses day.month.year and milliseconds.
        Assert.Matches("^Datum und Zeit: \d\d\.\d\d\.\d{4} \d\d:\d\d:\d\d\.\d{3}$", l(0))
        Assert.Equal({"Kategorie: Druck", "Message: Seite 1", "Ergebnis: OK", New String("-"c, 55)}, l.Skip(1).Take(4))
        Assert.StartsWith("Datum und Zeit: ", l(5))
        Assert.Equal({"Zeile1", "Zeile2", New String("-"c, 55)}, l.Skip(7))
        File.Delete(f)
    End Sub

    <Fact>
    Public Sub DMLogging_WritesOnlyWhenEnabledAndNamed_ShowsWriteError()
        Dim f = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".log")
        ' Setting only FileName on the parameterless instance writes nothing.
        Dim off As New GlobalPath.DMLogging() With {.FileName = f}
        off.Log("x")
        ' The False argument turns logging off even with a valid name.
        Call New GlobalPath.DMLogging(f, False).Log("a", "b", "c")
        Dim blank As New GlobalPath.DMLogging("  ")
        blank.Log("x")
        blank.Log("a", "b", "c")
        Assert.False(File.Exists(f))
        ' The folder part of this path does not exist, so each Log call fails and shows its own
        ' message box.
        Dim bad As New GlobalPath.DMLogging(Path.Combine(f, "sub.log"))
        Dim shown = Ui.Answer(Sub()
                                  bad.Log("x")
                                  bad.Log("a", "b", "c")
                              End Sub, Ui.Press(DialogResult.OK), Ui.Press(DialogResult.OK))
        Assert.Equal(2, shown.Count)
        ' Each message is "Fehler in Log-Routine: " followed by the exception's message.
        Assert.All(shown, Sub(m) Assert.StartsWith("Fehler in Log-Routine: Could not find a part of the path", m))
    End Sub

    <Fact>
    Public Sub TempDirectory_CreatesNumberedFoldersAndDeletesThem()
        Dim t As New TempDirectory()
        Dim a = t.CreateTempDirectory()
        Dim b = t.CreateTempDirectory()
        ' Folders are named Signature plus a number directly under the temp path and end with "/".
        Dim pattern = "^" & Regex.Escape(PathHelper.AddTrailingSeparator(Path.GetTempPath())) & "Signature(\d+)/$"
        Dim na = CInt(Regex.Match(a, pattern).Groups(1).Value)
        ' Each call takes a higher number than the one before.
        Assert.True(CInt(Regex.Match(b, pattern).Groups(1).Value) > na)
        Assert.Equal(b, t.GetCreatedPath())
        Assert.True(Directory.Exists(a) AndAlso Directory.Exists(b))
        ' A file inside the folder does not stop the deletion below.
        File.WriteAllText(b & "inhalt.txt", "x")
        t.DeleteTempDirectories()
        Assert.False(Directory.Exists(a) OrElse Directory.Exists(b))
        ' A second delete with nothing left must not throw.
        t.DeleteTempDirectories()
    End Sub

    <Fact>
    Public Sub PathHelper_SeparatorSizeAndParent()
        ' The input is trimmed, the separator added matches the one the path already uses, and a
        ' blank input gives "".
        Assert.Equal({"/tmp/", "/tmp/", "C:\Temp\", "C:\Temp\", ""},
                     {PathHelper.AddTrailingSeparator(" /tmp "), PathHelper.AddTrailingSeparator("/tmp/"), PathHelper.AddTrailingSeparator("C:\Temp"), PathHelper.AddTrailingSeparator("C:\Temp\"), PathHelper.AddTrailingSeparator("  ")})
        Dim f = TempFile(New String("x"c, 1536))
        Dim culture = Thread.CurrentThread.CurrentCulture
        Try
            ' Invariant culture fixes the decimal point, so 1536 bytes / 1024 shows as "1.5 KB";
            ' the Finally block restores the thread's culture for other tests.
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
            Assert.Equal("1.5 KB", PathHelper.FormatFileSize(f))
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' A missing file reports "0 Byte" instead of throwing.
        Assert.Equal("0 Byte", PathHelper.FormatFileSize(f & ".fehlt"))
        File.Delete(f)
        ' A trailing separator is dropped before taking the parent, so "C:\A\B\" gives "C:\A\",
        ' and "Name\" with no parent gives "Name".
        Assert.Equal({"C:\A\", "C:\A\", "Name", ""},
                     {PathHelper.GetParentDirectory("C:\A\B\"), PathHelper.GetParentDirectory("C:\A\datei.txt"), PathHelper.GetParentDirectory("Name\"), PathHelper.GetParentDirectory("")})
    End Sub

    <Fact>
    Public Sub GraphicsHelper_TwipsMarkerPointAndResources()
        Dim tx As New TXTextControl.TextControl()
        Dim g = tx.CreateGraphics()
        ' 1440 twips make one inch, so the result equals the DPI; 720 twips give half of it, to
        ' three decimals.
        Assert.Equal(g.DpiX, GraphicsHelper.TwipsToPixelsX(tx, 1440), 3)
        Assert.Equal(g.DpiY / 2, GraphicsHelper.TwipsToPixelsY(tx, 720), 3)
        Dim f = TempFile("<DPROC><Feld/></DPROC>")
        Assert.True(GraphicsHelper.FileStartsWithMarker(f))
        ' The marker must be at the very first byte; a leading space fails.
        File.WriteAllText(f, " <DPROC>")
        Assert.False(GraphicsHelper.FileStartsWithMarker(f))
        File.Delete(f)
        ' tolerance 2 with the bounds included; isselected swaps x and y
        Assert.Equal({True, False, True},
                     {GraphicsHelper.IsPointNear(10, 5, 12, 3, False), GraphicsHelper.IsPointNear(10, 5, 13, 5, False), GraphicsHelper.IsPointNear(5, 10, 10, 5, True)})
        Dim logo = GraphicsHelper.LoadResourceBitmap("Logo")
        ' The resource bitmap comes back as 32-bit ARGB whatever the stored format.
        Assert.Equal(Imaging.PixelFormat.Format32bppArgb, logo.PixelFormat)
        Assert.True(logo.Width > 0 AndAlso logo.Height > 0)
        Dim bytes = GraphicsHelper.ReadResourceBytes("Signature.Resources.Images.Logo.png")
        ' Bytes 1 to 3 of every PNG file spell "PNG", which shows the raw resource bytes came
        ' back.
        Assert.Equal(Encoding.ASCII.GetBytes("PNG"), bytes.Skip(1).Take(3))
        Assert.Contains("PNG", GraphicsHelper.ReadResourceText("Signature.Resources.Images.Logo.png"))
        ' Bytes is preset so the Null check proves the failing call overwrote it.
        bytes = {1}
        Dim shown = Ui.Answer(Sub() bytes = GraphicsHelper.ReadResourceBytes("Fehlt.png"), Ui.Press(DialogResult.OK))
        Assert.Null(bytes)
        ' The message starts with the Error key text and ": ".
        Assert.StartsWith(LocalizationStringKey.Error & ": ", shown.Single())
        ' a bitmap without a resource: the same message, then Nothing
        shown = Ui.Answer(Sub() logo = GraphicsHelper.LoadResourceBitmap("Fehlt"), Ui.Press(DialogResult.OK))
        Assert.Null(logo)
        Assert.StartsWith(LocalizationStringKey.Error & ": ", shown.Single())
    End Sub

    <Fact>
    Public Sub FontInstaller_InstalledFontsArialFallbackAndMissingInstaller()
        Dim fi As New FontInstaller()
        ' The lowercase name still finds the installed family.
        Assert.True(fi.IsFontInstalled("dejavu sans"))
        Assert.False(fi.IsFontInstalled("OMS404"))
        ' neither OMS404 nor BCever is installed here
        Dim info = fi.GetFontInfo()
        Assert.Equal({"", "Arial.ttf", "Arial.ttf", "120"}, {info.FamilyName, info.SourceFile, info.Label, info.Dpi.ToString()})
        Dim ok = True
        ' The installer program is missing, so a message box names its path and the call returns
        ' False.
        Dim shown = Ui.Answer(Sub() ok = fi.EnsureFontInstalled(), Ui.Press(DialogResult.OK))
        Assert.False(ok)
        Assert.EndsWith("fonts\CharackInstall.exe' не найден, проверьте условия лицензирования и продублируйте установку", shown.Single())
    End Sub

    <Fact>
    Public Sub CertificateGenerator_SelfSignedAndSignedPfx()
        Dim gen As New CertificateGenerator()
        ' Opening with the wrong password throws IOException, which the first assert relies on.
        Dim open = Function(pfx As Byte(), password As String) New Org.BouncyCastle.Pkcs.Pkcs12Store(New MemoryStream(pfx), password.ToCharArray())
        ' Each PFX must hold exactly one key entry.
        Dim keyAlias = Function(s As Org.BouncyCastle.Pkcs.Pkcs12Store) s.Aliases.Cast(Of String).Single(Function(a) s.IsKeyEntry(a))
        Dim selfSigned = gen.CreateSelfSignedPfx("kennwort")
        Assert.Throws(Of IOException)(Function() open(selfSigned, "falsch"))
        Dim store = open(selfSigned, "kennwort")
        Dim cert = store.GetCertificate(keyAlias(store)).Certificate
        Assert.Equal({"CN=The Bishop of Much Marcle", "CN=The Bishop of Much Marcle"}, {cert.SubjectDN.ToString(), cert.IssuerDN.ToString()})
        Assert.True(store.GetKey(keyAlias(store)).Key.IsPrivate)
        cert.Verify(cert.GetPublicKey())
        ' a CA certificate and key made with the self-signed job's steps, issued by another name:
        ' the new certificate's issuer is the CA's subject
        Dim keys As New RsaKeyPairGenerator()
        ' A 2048-bit RSA key pair for the test CA.
        keys.Init(New KeyGenerationParameters(New SecureRandom(), 2048))
        Dim ca = keys.GenerateKeyPair()
        Dim caGen As New X509V1CertificateGenerator()
        caGen.SetSerialNumber(BigInteger.One)
        caGen.SetIssuerDN(New X509Name("CN=Test-Root"))
        caGen.SetSubjectDN(New X509Name("CN=Test-CA"))
        caGen.SetNotBefore(DateTime.Today)
        caGen.SetNotAfter(DateTime.Today.AddYears(2))
        caGen.SetPublicKey(ca.Public)
        caGen.SetSignatureAlgorithm("SHA256WithRSA")
        ' CreateSignedPfx takes the CA certificate, the CA private key and the PFX password.
        store = open(gen.CreateSignedPfx(caGen.Generate(ca.Private), ca.Private, "geheim"), "geheim")
        cert = store.GetCertificate(keyAlias(store)).Certificate
        Assert.Equal({"CN=SignatureServer", "CN=Test-CA"}, {cert.SubjectDN.ToString(), cert.IssuerDN.ToString()})
        Assert.True(store.GetKey(keyAlias(store)).Key.IsPrivate)
        ' Verifying with the CA's public key shows the CA's private key signed the new
        ' certificate.
        cert.Verify(ca.Public)
    End Sub

    <Fact>
    Public Sub DocumentHelpers_CombineDecompressStreamAndOpacity()
        ' Combine puts the second array after the first: "A=1" is 65, 61, 49, then 0.
        Assert.Equal({65, 61, 49, 0}, FormDocument.Combine(Encoding.UTF8.GetBytes("A=1"), {0}).Select(Function(b) CInt(b)))
        Assert.Equal(New Byte() {1, 2, 3}, FormDocumentPDF.Combine({1, 2}, {3}))
        Assert.Throws(Of NullReferenceException)(Function() FormDocumentPDF.Combine(Nothing, {3}))
        Dim zip As New MemoryStream()
        Using z As New ZipFile()
            z.AddEntry("word/document.xml", Encoding.UTF8.GetBytes("<w:document/>"))
            z.AddEntry("word/media/image1.png", New Byte() {1, 2, 3})
            z.Save(zip)
        End Using
        zip.Position = 0
        Dim parts = FormDocument.Decompress(zip)
        ' Entries come back keyed by archive path, in archive order, with unchanged bytes.
        Assert.Equal({"word/document.xml", "word/media/image1.png"}, parts.Keys)
        Assert.Equal("<w:document/>", Encoding.UTF8.GetString(parts("word/document.xml")))
        Assert.Equal(New Byte() {1, 2, 3}, parts("word/media/image1.png"))
        Dim s = FormDocumentPDF.CreateStream("Grüße=1")
        ' The stream reads back with StreamReader's default decoding, umlauts and ß included.
        Assert.Equal("Grüße=1", New StreamReader(s).ReadToEnd())
        Dim src As New Bitmap(2, 2)
        src.SetPixel(1, 1, Color.FromArgb(200, 10, 20, 30))
        Using w As New FormDocumentPDF()
            Dim half = CType(w.SetImageOpacity(src, 0.5F), Bitmap)
            ' Opacity 0.5 scales alpha 200 to about 100; the range allows for rounding.
            Assert.InRange(half.GetPixel(1, 1).A, 99, 101)
            ' An untouched pixel of a new Bitmap has alpha 0 and stays 0.
            Assert.Equal(0, half.GetPixel(0, 0).A)
            Dim none As Image = half
            ' A Nothing image shows one message box and returns Nothing.
            Dim shown = Ui.Answer(Sub() none = w.SetImageOpacity(Nothing, 0.5F), Ui.Press(DialogResult.OK))
            Assert.Null(none)
            Assert.Single(shown)
        End Using
    End Sub

End Class
