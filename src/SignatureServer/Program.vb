Imports System.IO

Namespace SignatureServer
''' <summary>
''' Start: SignatureServer.exe &lt;info.ini&gt; &lt;document&gt; [fields.xml]; a document that is
''' not a PDF needs its fields XML. A file that cannot be read ends the start with one line.
''' </summary>
Friend Module Program
    Sub Main(ByVal args As String())
        ' A PDF needs only the INI and the document; any other document also needs the fields XML
        ' as a third argument. For example, "info.ini letter.docx" prints the usage line and ends,
        ' while a third argument after a PDF is ignored.
        Dim isPdf As Boolean = args.Length >= 2 AndAlso args(1).EndsWith(".pdf", StringComparison.OrdinalIgnoreCase)
        If args.Length < 2 OrElse (args.Length = 2 AndAlso Not isPdf) Then
            Console.WriteLine("Aufruf: SignatureServer.exe <info.ini> <Dokument> [Felder.xml]")
            Return
        End If
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Dim info As String = Nothing
        Dim data As Byte() = Nothing
        Try
            info = File.ReadAllText(args(0))
            If isPdf Then data = File.ReadAllBytes(args(1))
        Catch ex As Exception
            ' info is still Nothing only when reading the INI failed, so the message names the INI
            ' in that case and the document otherwise.
            Console.WriteLine("Datei nicht lesbar: " & If(info Is Nothing, args(0), args(1)) & " (" & ex.Message & ")")
            Return
        End Try
        ' The windows append lines to the INI text.
        If Not info.EndsWith(vbLf) Then info &= vbCrLf
        If isPdf Then
            Application.Run(New FormDocumentPDF With {.infoData = info, .documentData = data})
            Return
        End If

        Dim form As New FormDocument With {.infoData = info}
        form.controlTextView.infoData = info
        ' A text document is not read into memory here; the control loads it by its full path. If
        ' that fails, the form that was never shown is disposed before returning.
        If Not form.controlTextView.Document_LoadFromFile(Path.GetFullPath(args(1))) Then
            Console.WriteLine("Datei nicht lesbar: " & args(1))
            form.Dispose()
            Return
        End If
        ' The fields XML is loaded only for a document that is not a PDF, and only after the
        ' document itself has loaded.
        form.controlTextView.xmlDocument.Load(args(2))
        form.controlTextView.CheckForKiosk()
        Dim settings As New Ini.IniFile
        Dim settingsFile As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "SignatureServer.ini")
        ' Without SignatureServer.ini beside the executable, nothing is loaded into settings, so
        ' EnableDrawing is read from an empty settings object.
        If File.Exists(settingsFile) Then settings.LoadFromFile(settingsFile)
        form.EnableDrawing = settings.ReadBool("Settings", "EnableDrawing", False)
        Application.Run(form)
    End Sub
End Module
End Namespace
