' Shared by the send and signing tests: the sign server on loopback, the package's UDF entry,
' a mouse stroke on a control, and the check of a sent, signed PDF.
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Ionic.Zip
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Friend Module SendHelpers
    ''' <summary>The sign server: takes one package on loopback and returns its entries by name, each one with content checked to be AES-256.</summary>
    Function Receive(ByRef port As Integer) As Tasks.Task(Of Dictionary(Of String, Byte()))
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        port = CType(l.LocalEndpoint, IPEndPoint).Port
        Return Tasks.Task.Run(Function()
                                  Dim entries As New Dictionary(Of String, Byte())
                                  Using c = l.AcceptTcpClient(), ms As New MemoryStream
                                      c.GetStream().CopyTo(ms)
                                      l.Stop()
                                      ms.Position = 0
                                      For Each e In ZipFile.Read(ms)
                                          If e.UncompressedSize > 0 Then Assert.Equal(EncryptionAlgorithm.WinZipAes256, e.Encryption)
                                          Dim o As New MemoryStream
                                          e.ExtractWithPassword(o, Global.My.Resources.Resource.pw_zip)
                                          entries(e.FileName) = o.ToArray()
                                      Next
                                  End Using
                                  Return entries
                              End Function)
    End Function

    Function Udf(entries As Dictionary(Of String, Byte())) As Ini.IniFile
        Dim text = Encoding.UTF8.GetString(entries("UDF"))
        Assert.EndsWith(vbNullChar, text)
        Return New Ini.IniFile With {.Text = text.TrimEnd(vbNullChar)}
    End Function

    ''' <summary>A mouse stroke on c, as the mouse gives it: pressed at the first point, moved through the others, let go at the last.</summary>
    Sub Stroke(c As Control, ParamArray pts As Point())
        Dim raise = Sub(name As String, p As Point) GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0)})
        raise("OnMouseDown", pts(0))
        For Each p In pts.Skip(1)
            raise("OnMouseMove", p)
        Next
        raise("OnMouseUp", pts.Last())
    End Sub

    ''' <summary>
    ''' The sent PDF: AES-256 with permissions p, a valid PKCS#7 signature (DER, 30 82 length) over
    ''' the byte ranges by pfx's certificate. Returns it read from a copy without the signature, as
    ''' PDFsharp would decrypt the signature's plain hex string too.
    ''' </summary>
    Function Signed(pdf As Byte(), p As String, pfx As String) As PdfDocument
        Dim raw = Encoding.GetEncoding(28591).GetString(pdf)
        Assert.Matches("/AESV3", raw)
        Assert.Matches("/P " & p & "\b", raw)
        Dim r = Regex.Match(raw, "/ByteRange\s*\[\s*(\d+) (\d+) (\d+) (\d+)")
        Dim n = Enumerable.Range(1, 4).Select(Function(i) CInt(r.Groups(i).Value)).ToArray()
        Dim pkcs7 = Enumerable.Range(0, (n(2) - n(1) - 2) \ 2).Select(Function(i) Convert.ToByte(raw.Substring(n(1) + 1 + i * 2, 2), 16)).ToArray()
        Dim cms As New Pkcs.SignedCms(New Pkcs.ContentInfo(pdf.Take(n(1)).Concat(pdf.Skip(n(2)).Take(n(3))).ToArray()), True)
        cms.Decode(pkcs7.Take(4 + pkcs7(2) * 256 + pkcs7(3)).ToArray())
        cms.CheckSignature(True)
        Assert.Equal(New X509Certificates.X509Certificate2(pfx, AppConstants.CertificatePassword).Thumbprint, cms.SignerInfos(0).Certificate.Thumbprint)
        Dim copy = pdf.ToArray()
        Encoding.ASCII.GetBytes("<>".PadRight(n(2) - n(1))).CopyTo(copy, n(1))
        Return PdfReader.Open(New MemoryStream(copy), PdfDocumentOpenMode.Import)
    End Function
End Module
