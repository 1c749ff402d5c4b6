Imports System.IO

Namespace SignatureServer
''' <summary>
''' Start: SignatureServer.exe &lt;info.ini&gt; &lt;document&gt; [fields.xml]
''' </summary>
Friend Module Program
    Sub Main(ByVal args As String())
        If args.Length < 2 Then
            Console.WriteLine("Aufruf: SignatureServer.exe <info.ini> <Dokument> [Felder.xml]")
            Return
        End If
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Dim info As String = File.ReadAllText(args(0))
        If args(1).EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then
            Application.Run(New FormDocumentPDF With {.infoData = info, .documentData = File.ReadAllBytes(args(1))})
            Return
        End If

        Dim form As New FormDocument With {.infoData = info}
        form.controlTextView.infoData = info
        form.controlTextView.Document_LoadFromFile(Path.GetFullPath(args(1)))
        If args.Length > 2 Then form.controlTextView.xmlDocument.Load(args(2))
        form.controlTextView.CheckForKiosk()
        Dim settings As New Ini.IniFile
        Dim settingsFile As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "SignatureServer.ini")
        If File.Exists(settingsFile) Then settings.LoadFromFile(settingsFile)
        form.EnableDrawing = settings.ReadBool("Settings", "EnableDrawing", False)
        Application.Run(form)
    End Sub
End Module
End Namespace
