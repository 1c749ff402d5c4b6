Option Strict On

''' <summary>
''' The program's settings file (SignatureServer.ini beside the executable) and the on-screen
''' keyboard of the text dialogs.
''' </summary>
Friend Class PathHelper2

    Private Shared Function SettingsFile() As String
        Return System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Application.ExecutablePath), "SignatureServer.ini")
    End Function

    ''' <summary>
    ''' Opens the settings file in the system's editor; a failure is shown in a message box.
    ''' </summary>
    Public Shared Sub ConfigSignatureWorkflow()
        Try
            Process.Start(SettingsFile())
        Catch ex As Exception
            MessageBox.Show(ex.Message & vbCrLf & SettingsFile(), "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The on-screen keyboard of one dialog: sv() when it opens, sw() from its picture button,
    ''' sx() when it closes. The program is [Settings] Keyboard of the settings file, osk.exe when
    ''' the key is absent; when it cannot be started the dialog goes on without it.
    ''' </summary>
    Public Class FormState

        Private keyboard As Process = Nothing

        Public Sub sv()
            If keyboard IsNot Nothing AndAlso Not keyboard.HasExited Then Return
            Dim program As String = New Ini.IniFile(SettingsFile()).ReadString("Settings", "Keyboard", "osk.exe")
            Try
                keyboard = Process.Start(New ProcessStartInfo(program) With {.UseShellExecute = False})
            Catch
                keyboard = Nothing
            End Try
        End Sub

        Public Sub sw()
            sv()
        End Sub

        Public Sub sx()
            If keyboard IsNot Nothing AndAlso Not keyboard.HasExited Then keyboard.Kill()
            keyboard = Nothing
        End Sub

    End Class

End Class
