Imports SignatureServer

' The program's own pieces as its jobs reach them: the text dialogs' on-screen keyboard named in
' SignatureServer.ini and the Ende button's settings file.
Public Class OwnTests

    ' Under the test runner Application.ExecutablePath is the runner's exe.
    Private Shared ReadOnly Ini As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "SignatureServer.ini")

    ''' <summary>A keyboard program that notes its process id in log, then waits.</summary>
    Private Shared Function Keyboard(log As String) As String
        Dim script = Path.Combine(Path.GetTempPath(), "kbd_" & Guid.NewGuid().ToString("N") & ".sh")
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo $$ >> '" & log & "'" & vbLf & "exec sleep 60" & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
        Return script
    End Function

    Private Shared Function Started(log As String, count As Integer) As Integer()
        Dim until = Date.Now.AddSeconds(10)
        While Date.Now < until AndAlso (Not File.Exists(log) OrElse File.ReadAllLines(log).Length < count)
            Threading.Thread.Sleep(50)
        End While
        Threading.Thread.Sleep(300)
        Return If(File.Exists(log), File.ReadAllLines(log).Select(Function(l) CInt(l)).ToArray(), {})
    End Function

    ''' <summary>Running and not a zombie.</summary>
    Private Shared Function Alive(pid As Integer) As Boolean
        Dim stat = "/proc/" & pid & "/stat"
        Threading.Thread.Sleep(300)
        Return File.Exists(stat) AndAlso Not File.ReadAllText(stat).Contains(") Z ")
    End Function

    <Fact>
    Public Sub TextDialog_StartsKeyboardFromSettings_PictureButtonRestartsIt_CloseEndsIt()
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
                          ' Opening started one; the picture button leaves the running one alone.
                          Dim picture = Ui.Find(Of Button)(f, ResourceStrings.LookupString(22696))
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
    Public Sub TextDialog_GoesOnWithoutKeyboard_WhenItCannotStart()
        ' No Keyboard key: osk.exe, absent here.
        File.WriteAllText(Ini, "[Settings]" & vbCrLf)
        Try
            Dim result As DialogResult
            Dim captions = Ui.Answer(Sub()
                                         Using dialog As New FormEingabe
                                             result = dialog.ShowDialog()
                                         End Using
                                     End Sub,
                                     Sub(f)
                                         Ui.Find(Of Button)(f, ResourceStrings.LookupString(22696)).PerformClick()
                                         Ui.Press(DialogResult.OK)(f)
                                     End Sub)
            Assert.Equal(DialogResult.OK, result)
            Assert.Single(captions)
        Finally
            File.Delete(Ini)
        End Try
    End Sub

    <Fact>
    Public Sub Ende_OpensSettingsFile_MessageWhenNoEditorTakesIt()
        File.WriteAllText(Ini, "[Settings]" & vbCrLf)
        Try
            Using form As New FormDocument
                Dim bar = Ui.All(form).OfType(Of ToolStrip).First()
                ' Mono 6.8 hands no document to an editor, so here the message box names the file.
                Dim captions = Ui.Answer(Sub() bar.Items("btnEnd").PerformClick(), Ui.Press(DialogResult.OK))
                Assert.Single(captions)
                Assert.StartsWith("Fehler: ", captions(0))
                Assert.EndsWith(vbCrLf & Ini, captions(0))
            End Using
        Finally
            File.Delete(Ini)
        End Try
    End Sub
End Class
