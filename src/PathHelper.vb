' Provides string-based path helpers that do not touch the file system, except FormatFileSize,
' which reads a file's length.
Option Strict On

Partial Friend Class PathHelper

        ''' <summary>
        ''' The input is trimmed first, and an empty result stays empty. A leading / selects a
        ''' forward slash, otherwise a backslash is added. E.g. "/tmp" gives "/tmp/" and " C:\x "
        ''' gives "C:\x\".
        ''' </summary>
        Public Shared Function AddTrailingSeparator(newfilename As String) As String

                Dim filename As String = newfilename.Trim

                If filename.Length > 0 Then
                        If filename(0) = "/"c Then
                                If filename(filename.Length - 1) <> "/"c Then
                                        filename = filename & "/"
                                End If
                        Else
                                If filename(filename.Length - 1) <> "\"c Then
                                        filename = filename & "\"
                                End If
                        End If
                End If

                Return filename

        End Function

        ''' <summary>
        ''' Although named size, the argument is a file path, and a missing file counts as 0 bytes.
        ''' The value is divided by 1024 up to GB, so 1536 bytes gives "1.5 KB" with the current
        ''' culture's decimal separator.
        ''' </summary>
        Public Shared Function FormatFileSize(size As String) As String

                Dim sizes() As String = {"Byte", "KB", "MB", "GB"}
                Dim order As Integer = 0
                Dim filesize As Double = 0

                If IO.File.Exists(size) Then
                        Dim info As New System.IO.FileInfo(size)
                        filesize = info.Length
                End If

                Do While filesize >= 1024 AndAlso order + 1 < sizes.Length
                        order += 1
                        filesize /= 1024
                Loop

                Return String.Format("{0:0.##} {1}", filesize, sizes(order))

        End Function

        ''' <summary>
        ''' Drops one trailing backslash, then keeps everything up to and including the last
        ''' backslash. Both C:\a\b\ and C:\a\b give C:\a\, and a name without any backslash comes
        ''' back unchanged.
        ''' </summary>
        Public Shared Function GetParentDirectory(ByVal filename As String) As String

                If filename.Length > 0 Then

                        If filename(filename.Length - 1) = "\"c Then
                                filename = filename.Remove(filename.Length - 1, 1)
                        End If

                        For iSlashPos As Integer = (filename.Length - 1) To 0 Step -1
                                If filename(iSlashPos) = "\"c Then
                                        Return filename.Substring(0, iSlashPos + 1)
                                End If
                        Next

                End If

                Return filename

        End Function

End Class
