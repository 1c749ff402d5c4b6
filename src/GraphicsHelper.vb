' Provides drawing and resource helpers: twip-to-pixel conversion for a TX Text Control's screen,
' a file-marker check, a hit test with tolerance, and loading of resources embedded in the
' executing assembly. LoadResourceBitmap builds on ReadResourceBytes, which shows a message and
' returns Nothing on failure. ReadResourceText and FileStartsWithMarker instead let exceptions
' reach the caller.
Option Strict On

Imports System.Runtime.InteropServices.Marshal
Imports System.IO
Imports System.Reflection

Friend Module GraphicsHelper

    ''' <summary>
    ''' Converts twips to pixels with the control's horizontal DPI, at 1440 twips per inch; e.g.
    ''' 1440 twips at 96 DPI gives 96.0. The Y version uses the vertical DPI the same way.
    ''' </summary>
    Public Function TwipsToPixelsX(ByRef TX As TXTextControl.TextControl, point As Integer) As Single
        Using g As Graphics = TX.CreateGraphics()
            Return CSng(point * (1 / 1440) * g.DpiX)
        End Using
    End Function

    Public Function TwipsToPixelsY(ByRef TX As TXTextControl.TextControl, point As Integer) As Single
        Using g As Graphics = TX.CreateGraphics()
            Return CSng(point * (1 / 1440) * g.DpiY)
        End Using
    End Function

    ''' <summary>
    ''' Reads the whole file into memory. A missing or unreadable file throws to the caller.
    ''' </summary>
    Public Function FileStartsWithMarker(filename As String) As Boolean
        Dim XMLcontent As String = File.ReadAllText(filename)
        If XMLcontent.StartsWith("<DPROC>") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' True when the point lies within 2 units of loc on both axes, bounds included. When
    ''' isselected is True, x and y are swapped first. E.g. (10, 20) against (12, 18) is True, and
    ''' with isselected the point is tested as (20, 10).
    ''' </summary>
    Public Function IsPointNear(x As Integer, y As Integer, locX As Integer, locY As Integer, isselected As Boolean) As Boolean
        Dim selectTolerance As Integer = 2
        If isselected Then
            Dim swap As Integer = x
            x = y
            y = swap
        End If
        If x - selectTolerance <= locX AndAlso _
           x + selectTolerance >= locX AndAlso _
           y - selectTolerance <= locY AndAlso _
           Not y + selectTolerance < locY Then
            Return True
        End If
        Return False
    End Function

    Public Function LoadResourceBitmap(imagePath As String) As Bitmap
        Dim bytes As Byte() = ReadResourceBytes($"Signature.Resources.Images.{imagePath}.png")
        ' A missing resource has been shown by ReadResourceBytes; no bitmap then.
        If bytes Is Nothing Then Return Nothing
        ' The bitmap is copied into a new one so the MemoryStream can be closed, since a Bitmap
        ' read from a stream needs that stream for its whole lifetime.
        Dim bitmap As Bitmap
        Using stream As New MemoryStream(bytes)
            bitmap = New Bitmap(stream)
        End Using
        Dim ret As New Bitmap(bitmap.Width, bitmap.Height, Imaging.PixelFormat.Format32bppArgb) ' macht Hintergrund transparent, besonders wichtig, wenn bei Namensfeder Farbangabe von Pen/Brush verwendet wird
        Using graphics = Drawing.Graphics.FromImage(ret)
            graphics.DrawImage(bitmap, 0, 0)
        End Using
        bitmap.Dispose()
        Return ret
    End Function

    Public Function ReadResourceText(path As String) As String
        Dim m_Assembly As Assembly = Assembly.GetExecutingAssembly
        ' A missing resource gives Nothing from GetManifestResourceStream, and the StreamReader
        ' constructor then throws to the caller.
        Using sr As System.IO.StreamReader = New StreamReader(m_Assembly.GetManifestResourceStream(path))
            Return sr.ReadToEnd()
        End Using
    End Function

    Public Function ReadResourceBytes(path As String) As Byte()
        ' The resource is copied in 4096-byte chunks until Read returns 0.
        Dim buff As Byte() = New Byte(4095) {}
        Dim m_Assembly As Assembly = Assembly.GetExecutingAssembly
        Try
            Using ms As MemoryStream = New MemoryStream
                ' A missing resource makes the BinaryReader constructor throw on Nothing, and the
                ' Catch below turns that into a message and a Nothing result.
                Using br As BinaryReader = New BinaryReader(m_Assembly.GetManifestResourceStream(path))
                    While True
                        Dim read = br.Read(buff, 0, buff.Length)
                        If read <= 0 Then Exit While
                        ms.Write(buff, 0, read)
                    End While
                    Return ms.ToArray
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, LocalizationStringKey.Error, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try
    End Function

End Module
