Imports SignatureServer

' The program's own pieces as its jobs reach them: the text dialogs' on-screen keyboard named in
' SignatureServer.ini and the Konfig button's settings file.
Public Class OwnTests

    ' Under the test runner Application.ExecutablePath is the runner's exe.
    Friend Shared ReadOnly Ini As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "SignatureServer.ini")

    ''' <summary>An executable shell script at script that runs body.</summary>
    Private Shared Function Program(script As String, body As String) As String
        File.WriteAllText(script, "#!/bin/sh" & vbLf & body & vbLf)
        Process.Start("chmod", "+x '" & script & "'").WaitForExit()
        Return script
    End Function

    ''' <summary>A keyboard program (at script, else in the temp folder) that notes its process id in log, then waits.</summary>
    Friend Shared Function Keyboard(log As String, Optional script As String = Nothing) As String
        Return Program(If(script, Path.Combine(Path.GetTempPath(), "kbd_" & Guid.NewGuid().ToString("N") & ".sh")), "echo $$ >> '" & log & "'" & vbLf & "exec sleep 60")
    End Function

    ''' <summary>The lines in log once it has count of them (10 s at most).</summary>
    Private Shared Function Lines(log As String, count As Integer) As String()
        Dim until = Date.Now.AddSeconds(10)
        While Date.Now < until AndAlso (Not File.Exists(log) OrElse File.ReadAllLines(log).Length < count)
            Threading.Thread.Sleep(50)
        End While
        Threading.Thread.Sleep(300)
        Return If(File.Exists(log), File.ReadAllLines(log), {})
    End Function

    Private Shared Function Started(log As String, count As Integer) As Integer()
        Return Lines(log, count).Select(Function(l) CInt(l)).ToArray()
    End Function

    ''' <summary>A new empty folder put first on PATH; Finally sets PATH back to SystemPath and deletes it.</summary>
    Private Shared Function OnPath() As String
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "path_" & Guid.NewGuid().ToString("N"))).FullName
        Environment.SetEnvironmentVariable("PATH", dir & ":" & SystemPath)
        Return dir
    End Function

    Private Shared ReadOnly SystemPath As String = Environment.GetEnvironmentVariable("PATH")

    ''' <summary>Running and not a zombie.</summary>
    Private Shared Function Alive(pid As Integer) As Boolean
        Dim stat = "/proc/" & pid & "/stat"
        Threading.Thread.Sleep(300)
        Return File.Exists(stat) AndAlso Not File.ReadAllText(stat).Contains(") Z ")
    End Function

    <Fact>
    Public Sub TextDialog_PictureButtonStartsKeyboardFromSettings_AndRestartsIt_CloseEndsIt()
        Dim log = Path.GetTempFileName()
        File.Delete(log)
        Dim script = Keyboard(log)
        File.WriteAllText(Ini, "[Settings]" & vbCrLf & "Keyboard=" & script & vbCrLf)
        Dim pids As Integer() = Nothing
        Try
            Dim dialog As FormEingabe = Nothing
            Dim result As DialogResult
            Ui.Answer(Sub()
                          dialog = New FormEingabe With {.EingabeText = "Hallo"}
                          result = dialog.ShowDialog()
                      End Sub,
                      Sub(f)
                          ' Opening starts none; the picture button starts one, then leaves it alone.
                          Dim picture = Ui.Find(Of Button)(f, ResourceStrings.LookupString(22696))
                          Assert.Empty(Started(log, 0))
                          picture.PerformClick()
                          Assert.Single(Started(log, 1))
                          picture.PerformClick()
                          Dim first = Started(log, 2)
                          Assert.Single(first)
                          ' Once it is gone, the picture button starts it again.
                          Process.GetProcessById(first(0)).Kill()
                          Assert.False(Alive(first(0)))
                          picture.PerformClick()
                          pids = Started(log, 2)
                          Assert.True(Alive(pids(1)))
                          Ui.Press(DialogResult.OK)(f)
                      End Sub)
            Assert.Equal(DialogResult.OK, result)
            Assert.Equal("Hallo", dialog.EingabeText)
            Assert.Equal(2, pids.Length)
            Assert.False(Alive(pids(1)))
        Finally
            File.Delete(Ini)
            File.Delete(script)
            File.Delete(log)
        End Try
    End Sub

    <Fact>
    Public Sub TextDialog_EmptyKeyboardIsOskExe_GoesOnWithoutItUntilItStarts()
        ' An empty Keyboard value means osk.exe, looked up on PATH: absent at the first click, there at the second.
        File.WriteAllText(Ini, "[Settings]" & vbCrLf & "Keyboard=" & vbCrLf)
        Dim dir = OnPath()
        Try
            Dim result As DialogResult
            Dim pids As Integer() = Nothing
            Dim captions = Ui.Answer(Sub()
                                         Using dialog As New FormEingabe
                                             result = dialog.ShowDialog()
                                         End Using
                                     End Sub,
                                     Sub(f)
                                         Dim picture = Ui.Find(Of Button)(f, ResourceStrings.LookupString(22696))
                                         picture.PerformClick()
                                         Keyboard(Path.Combine(dir, "log"), Path.Combine(dir, "osk.exe"))
                                         picture.PerformClick()
                                         pids = Started(Path.Combine(dir, "log"), 1)
                                         Ui.Press(DialogResult.OK)(f)
                                     End Sub)
            Assert.Equal(DialogResult.OK, result)
            Assert.Single(captions)
            Assert.Single(pids)
        Finally
            Environment.SetEnvironmentVariable("PATH", SystemPath)
            File.Delete(Ini)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub Konfig_OpensSettingsFile_MessageWhenNoEditorTakesIt()
        File.WriteAllText(Ini, "[Settings]" & vbCrLf)
        Dim dir = OnPath()
        Try
            Using form As New FormDocument
                Dim konfig = Sub() Ui.All(form).OfType(Of ToolStrip).First().Items("btnKonfiguration").PerformClick()
                ' An xdg-open that notes its argument.
                Dim opener = Program(Path.Combine(dir, "xdg-open"), "echo ""$1"" >> '" & dir & "/log'")
                Assert.Empty(Ui.Answer(konfig))
                Assert.Equal({Ini}, Lines(Path.Combine(dir, "log"), 1))
                ' No xdg-open on PATH: the message box names the file.
                File.Delete(opener)
                Environment.SetEnvironmentVariable("PATH", dir)
                Dim captions = Ui.Answer(konfig, Ui.Press(DialogResult.OK))
                Assert.Single(captions)
                Assert.StartsWith("Fehler: ", captions(0))
                Assert.EndsWith(vbCrLf & Ini, captions(0))
            End Using
        Finally
            Environment.SetEnvironmentVariable("PATH", SystemPath)
            File.Delete(Ini)
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
