Option Strict On

''' <summary>
''' The program's settings file (SignatureServer.ini beside the executable) and the on-screen
''' keyboard of the text dialogs.
''' </summary>
Partial Friend Class PathHelper

    Private Shared Function SettingsFile() As String
        Return System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.ExecutablePath), "SignatureServer.ini")
    End Function

    ''' <summary>
    ''' Opens the settings file in the system's editor, on Unix through xdg-open (Mono's shell
    ''' execute does not hand a document to it); a failure is shown in a message box.
    ''' </summary>
    Public Shared Sub ConfigSignatureWorkflow()
        Try
            If Environment.OSVersion.Platform = PlatformID.Unix Then
                Process.Start(New ProcessStartInfo("xdg-open", """" & SettingsFile() & """") With {.UseShellExecute = False})
            Else
                Process.Start(SettingsFile())
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & vbCrLf & SettingsFile(), "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The on-screen keyboard of one dialog: ReadKeyboard() reads and keeps the program,
    ''' ShowKeyboard() starts it (reading it first where ReadKeyboard() was not called) unless the
    ''' one it started still runs, CloseKeyboard() ends that one. The program is [Settings] Keyboard
    ''' of the settings file, osk.exe when the key is absent or empty; when it cannot be started the
    ''' dialog goes on without it.
    ''' </summary>
    Public Class FormState

        Private keyboard As Process = Nothing
        Private program As String = Nothing

        Public Sub ReadKeyboard()
            program = New Ini.IniFile(SettingsFile()).ReadString("Settings", "Keyboard", "")
            If program = "" Then program = "osk.exe"
        End Sub

        Public Sub ShowKeyboard()
            If program Is Nothing Then ReadKeyboard()
            If keyboard IsNot Nothing AndAlso Not keyboard.HasExited Then Return
            Try
                keyboard = Process.Start(New ProcessStartInfo(program) With {.UseShellExecute = False})
            Catch
                keyboard = Nothing
            End Try
        End Sub

        Public Sub CloseKeyboard()
            If keyboard IsNot Nothing AndAlso Not keyboard.HasExited Then keyboard.Kill()
            keyboard = Nothing
        End Sub

    End Class

End Class
