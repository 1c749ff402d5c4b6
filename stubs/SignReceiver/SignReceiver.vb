' Stand-in for the sign server the program sends its packages to: a console program that listens on
' this machine's loopback (IPv4 and IPv6), reads each connection until the sender closes it, saves the
' package and unpacks its entries with the package password. It answers nothing. Not the real server.
' Start: SignReceiver.exe <port> <output folder> <package password>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Ionic.Zip

Module SignReceiver

    Private outputFolder As String
    Private password As String
    Private count As Integer

    Sub Main(args As String())
        If args.Length < 3 Then
            Console.Error.WriteLine("Aufruf: SignReceiver.exe <Port> <Ausgabeordner> <Paketpasswort>")
            Environment.Exit(2)
        End If
        Dim port = Integer.Parse(args(0))
        outputFolder = Path.GetFullPath(args(1))
        password = args(2)
        Directory.CreateDirectory(outputFolder)
        For Each address In {IPAddress.Loopback, IPAddress.IPv6Loopback}
            Dim listener As New TcpListener(address, port)
            listener.Start()
            Dim t As New Thread(Sub() Accept(listener))
            t.Start()
            Console.WriteLine("Empfange auf " & listener.LocalEndpoint.ToString())
        Next
    End Sub

    Private Sub Accept(listener As TcpListener)
        Do
            Using client = listener.AcceptTcpClient(), data As New MemoryStream
                client.GetStream().CopyTo(data)
                Save(data.ToArray())
            End Using
        Loop
    End Sub

    Private Sub Save(package As Byte())
        Dim name = DateTime.Now.ToString("yyyyMMdd-HHmmss") & "-" & Interlocked.Increment(count)
        Dim file = Path.Combine(outputFolder, name & ".zip")
        System.IO.File.WriteAllBytes(file, package)
        Dim lines As New List(Of String) From {"Paket gespeichert: " & file & " (" & package.Length & " Bytes)"}
        Try
            Dim folder = Path.Combine(outputFolder, name)
            Using zip = ZipFile.Read(New MemoryStream(package))
                For Each entry In zip
                    entry.ExtractWithPassword(folder, ExtractExistingFileAction.OverwriteSilently, password)
                    lines.Add("  " & Path.Combine(folder, entry.FileName) & " (" & entry.UncompressedSize & " Bytes)")
                Next
            End Using
        Catch ex As Exception
            lines.Add("  Entpacken fehlgeschlagen: " & ex.Message)
        End Try
        SyncLock outputFolder
            lines.ForEach(AddressOf Console.WriteLine)
        End SyncLock
    End Sub

End Module
