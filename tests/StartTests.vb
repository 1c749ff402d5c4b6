' The start (Program.Main) as the README calls it: the usage line, a file that cannot be read,
' and the info INI handed to the window.
Imports SignatureServer

Public Class StartTests
    Private Shared ReadOnly Example As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "example"))

    ''' <summary>Runs the start with args; closes the window it opens, giving its info text. Returns what it printed.</summary>
    Private Shared Function Start(ByRef info As String, ParamArray args As String()) As String
        Dim out As New StringWriter()
        Dim shown As String = Nothing
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each f In Application.OpenForms.OfType(Of FormDocument).ToList()
                                       shown = f.infoData
                                       f.Close()
                                   Next
                               End Sub
        Dim console = System.Console.Out
        System.Console.SetOut(out)
        timer.Start()
        Try
            Program.Main(args)
        Finally
            timer.Dispose()
            System.Console.SetOut(console)
        End Try
        info = shown
        Return out.ToString()
    End Function

    <Fact>
    Public Sub Start_OpensDocumentWithInfoEndingInLineBreak_EndsWithOneLineOtherwise()
        Dim ini = Path.GetTempFileName()
        ' The last line without a line break.
        File.WriteAllText(ini, "[Connection]" & vbLf & "WCF_Receiver1=47161")
        Dim doc = Path.Combine(Example, "document.tx"), xml = Path.Combine(Example, "fields.xml")
        Dim info As String = Nothing
        Try
            Assert.Equal("", Start(info, ini, doc, xml))
            Dim udf As New Ini.IniFile With {.Text = info & "\udfcommands\udf.ini"}
            Assert.Equal("47161", udf.ReadString("Connection", "WCF_Receiver1", ""))

            ' Without the fields XML only a PDF starts.
            Assert.StartsWith("Aufruf: ", Start(info, ini, doc))
            Assert.StartsWith("Datei nicht lesbar: " & doc & "x.pdf (", Start(info, ini, doc & "x.pdf"))
            Assert.StartsWith("Datei nicht lesbar: " & ini & "x (", Start(info, ini & "x", doc, xml))
            ' Document_LoadFromFile gives False.
            Assert.Equal("Datei nicht lesbar: " & doc & "x" & Environment.NewLine, Start(info, ini, doc & "x", xml))
            Assert.Null(info)
        Finally
            File.Delete(ini)
        End Try
    End Sub
End Class
