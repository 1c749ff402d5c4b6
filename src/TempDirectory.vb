' Creates numbered scratch folders under the system temp path and deletes all of them together
' later, at the latest when the object is finalized. TempPath holds the most recent folder, while
' TempDirectories records every folder created so it can be cleaned up.
Option Strict On

Imports System.IO

Friend Class TempDirectory

        Public TempPath As String

        Public TempDirectories As List(Of String) = New List(Of String)

        Protected Overrides Sub Finalize()
                ' A file still open in a folder makes Delete throw; on the finalizer thread that
                ' would end the process, so the folders are then left.
                Try
                        DeleteTempDirectories()
                Catch ex As IOException
                End Try
                MyBase.Finalize()
        End Sub

        Public Function CreateTempDirectory() As String

                Dim Path As String = PathHelper.AddTrailingSeparator(System.IO.Path.GetTempPath) & "Signature"

                Dim iDirPos As Integer = 0
                ' Counts up from 0 to the first unused name; e.g. if Signature0 and Signature1
                ' exist, the result is Signature2.
                While Directory.Exists(Path & iDirPos.ToString)
                        iDirPos += 1
                End While

                Directory.CreateDirectory(Path & iDirPos.ToString)
                TempPath = PathHelper.AddTrailingSeparator(Path & iDirPos.ToString)
                TempDirectories.Add(TempPath)

                Return TempPath

        End Function

        ''' <summary>
        ''' The list is never emptied, so repeated calls only skip folders that are already gone. An
        ''' IOException from one folder stops the loop and leaves the later folders in place.
        ''' </summary>
        Public Sub DeleteTempDirectories()

                Dim i As Integer = 0
                While i < TempDirectories.Count
                        If Directory.Exists(TempDirectories(i)) Then
                                Directory.Delete(TempDirectories(i), True)
                        End If
                        i += 1
                End While

        End Sub

        Public Function GetCreatedPath() As String
                Return TempPath
        End Function

End Class
