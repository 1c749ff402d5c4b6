' A form that turns the document in a ControlTextView into a signed PDF and sends it, together
' with INI metadata and the document XML, to a host over TCP. The text view reports each captured
' signature through a callback, which queues it in lstDataStamp. When the user sends, every queued
' entry becomes a hidden stamp annotation. The PDF is then digitally signed with the PFX
' certificate and AES-256 protected. Send packs the INI text, the PDF and the XML into one
' encrypted zip and writes it to the socket. A second region unpacks the document's
' WordprocessingML package so that an embedded image can be redrawn and put back in place.
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Security.Cryptography
Imports System.Net.Sockets
Imports System.Net
Imports Gnostice
Imports Gnostice.PDFOne
Imports System.Security.Cryptography.X509Certificates
Imports Ionic.Zip
Imports Ionic


Namespace SignatureServer
Public Class FormDocument
    ''' <summary>
    ''' One captured signature: the XML string passed in by the text view and a private copy of its
    ''' image. AddSignature creates the entries, and ButtonSendMessage turns each one into a hidden
    ''' stamp annotation.
    ''' </summary>
    Structure SignatureData
        Dim dataXML As String
        Dim imageSignature As Image
    End Structure

    ''' <summary>
    ''' Created in the constructor and used by every handler below, both as the source of the
    ''' document and as the source of the form texts.
    ''' </summary>
    Public controlTextView As ControlTextView
    ''' <summary>
    ''' This string and the resource file name are joined and the result is assigned as INI text, in
    ''' both ButtonSendMessage and btnEnd_Click. It must be set before either handler runs.
    ''' </summary>
    Public infoData As String
    ''' <summary>
    ''' The list only grows. Each pass of the send loop builds a fresh PDF and stamps every entry in
    ''' it again, in the order the entries were added.
    ''' </summary>
    Dim lstDataStamp As New List(Of SignatureData)
    ''' <summary>
    ''' Full path of the PFX file in the executable's folder. The certificate load and the
    ''' PDFSignature constructor both read it.
    ''' </summary>
    Dim path_pfx As String

    ''' <summary>
    ''' Both values are overwritten from the INI text on every send or end. If either one is an
    ''' empty string, the network send is skipped.
    ''' </summary>
    Public MessageHost As String = ""
    Public MessagePort As String = ""

    Public Sub New()
        InitializeComponent()

        ' CONTROL initialisieren
        controlTextView = New ControlTextView
        ' Docking to Fill makes the view take up the whole panel, so it resizes together with the
        ' form.
        controlTextView.Parent = Panel1
        controlTextView.Dock = DockStyle.Fill
        ' Every signature the view reports from now on is queued by AddSignature. Signatures made
        ' before this line are never seen.
        controlTextView.OnSignature = New ControlTextView.DelegateOnSignature(AddressOf AddSignature)

        ' Pfad PFX-Zertifikat festlegen
        path_pfx = PathHelper.AddTrailingSeparator(Path.GetDirectoryName(Application.ExecutablePath)) + My.Resources.Resource.zertifikat_pfx
    End Sub

    ''' <summary>
    ''' Unterschrift CONTROL hinzufügen
    ''' </summary>
    ''' <param name="dataXML"></param>
    ''' <param name="signatureImage"></param>
    Private Sub AddSignature(ByVal dataXML As String, ByVal signatureImage As Image)
        Dim data As New SignatureData
        data.dataXML = dataXML
        ' The image is cloned so that the stored entry does not depend on the caller's image,
        ' which may be disposed or changed after the callback returns.
        data.imageSignature = CType(signatureImage.Clone, Image)

        ' Entries are kept in call order, and that order becomes the order of the annotations in
        ' the PDF.
        lstDataStamp.Add(data)
    End Sub

    ''' <summary>
    ''' Datei signieren
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ButtonSendMessage(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Stays False while a retry is still possible. It becomes True only after a successful
        ' send, or after the user declines to try again.
        Dim error_cancel As Boolean = False

        ' Each pass rebuilds the XML, the INI data and the PDF from the view's current state. For
        ' example, a failed send followed by "Yes" at the prompt runs the whole pipeline again.
        Do Until error_cancel
            Dim iniName As String = ""
            Dim iniOut = New Ini.IniFile

            With controlTextView
                ' Runs before the XML snapshot is taken, so the saved XML shows the fields after
                ' they are cleared.
                .ClearFormTextApplicationFields()
            End With

            Dim xmlStream As New MemoryStream
            controlTextView.xmlDocument.Save(xmlStream)

            xmlStream.Position = 0
            ' ToArray copies the whole buffer whatever the position is, so xmlData stays valid
            ' after the stream is disposed.
            Dim xmlData As Byte() = xmlStream.ToArray
            xmlStream.Dispose()

            Dim strData As String = Me.infoData + My.Resources.Resource.resource_file
            Dim iniDaten As New Ini.IniFile
            ' iniDaten is only read from. Everything that is sent goes into iniOut.
            iniDaten.Text = strData

            ' iniOut starts empty and takes in iniDaten's content. The writes below then add
            ' derived keys on top of it.
            iniOut.Append(iniDaten, False)

            ' The page count is copied over as an integer. It defaults to 0 when the key is
            ' missing.
            iniOut.WriteInteger(My.Resources.Resource.general_section,
                             My.Resources.Resource.general_page_count,
                             iniDaten.ReadInteger(My.Resources.Resource.general_section,
                                                  My.Resources.Resource.general_page_count,
                                                  0))
            ' type_and_op takes the contract value, name1 takes address1, and the description
            ' caption takes the wb_iban value. Any missing source key gives an empty string.
            iniOut.WriteString(My.Resources.Resource.general_section,
                            My.Resources.Resource.general_type_and_op,
                            iniDaten.ReadString(My.Resources.Resource.general_section,
                                                My.Resources.Resource.general_contract,
                                                ""))
            iniOut.WriteString(My.Resources.Resource.general_section,
                            My.Resources.Resource.general_name1,
                            iniDaten.ReadString(My.Resources.Resource.general_section,
                                                My.Resources.Resource.general_address1,
                                                ""))
            iniOut.WriteString(My.Resources.Resource.general_section,
                            My.Resources.Resource.general_wb_description_caption,
                            iniDaten.ReadString(My.Resources.Resource.general_section,
                                                My.Resources.Resource.general_wb_iban,
                                                ""))
            ' Sets the JSON-signature flag to True. btnEnd_Click does not write this flag.
            iniOut.WriteBool(My.Resources.Resource.general_key_signature_format,
                          My.Resources.Resource.general_signature_json,
                          True)
            ' Records the local machine name as the sender.
            iniOut.WriteString(My.Resources.Resource.computer_section,
                            My.Resources.Resource.mail_from,
                            SystemInformation.ComputerName)
            iniName = My.Resources.Resource.general_json_prefix +
                    iniDaten.ReadString(My.Resources.Resource.general_section,
                                        My.Resources.Resource.general_contract,
                                        "") +
                My.Resources.Resource.general_json_bet +
                    iniDaten.ReadString(My.Resources.Resource.general_section,
                                        My.Resources.Resource.general_address1,
                                        "") +
                My.Resources.Resource.general_json_ver +
                    iniDaten.ReadString(My.Resources.Resource.general_section,
                                        My.Resources.Resource.general_wb_iban,
                                        "") +
                My.Resources.Resource.general_json_pageCount +
                    iniDaten.ReadInteger(My.Resources.Resource.general_section,
                                         My.Resources.Resource.general_page_count, 0).ToString +
                My.Resources.Resource.general_json_sufix

            ' Passed to Send as its third parameter. Send converts that value to an integer send
            ' timeout, so a non-numeric value throws there and Send reports failure.
            Dim MessageReceiver As String = iniDaten.ReadString(My.Resources.Resource.mail_section,
                                                                My.Resources.Resource.mail_reciever,
                                                                "")
            ' Defaults to True when the key is absent, so sending uses IPv6 unless the INI says
            ' otherwise.
            Dim MessageUseIPv6 As Boolean = iniDaten.ReadBool(My.Resources.Resource.mail_section,
                                                              My.Resources.Resource.mail_IPv6,
                                                              True)

            MessageHost = iniDaten.ReadString(My.Resources.Resource.mail_section,
                                              My.Resources.Resource.mail_host,
                                              "")
            ' Trim makes a host made only of whitespace count as missing, which selects the global
            ' host from the appconfig section.
            If MessageHost.Trim = "" Then
                MessageHost = iniDaten.ReadString(
                    My.Resources.Resource.appconfig_section,
                    My.Resources.Resource.globalhost,
                    "")
            End If
            ' The port is read only from the appconfig section, as text. It is parsed just before
            ' sending.
            MessagePort = iniDaten.ReadString(
                    My.Resources.Resource.appconfig_section,
                    My.Resources.Resource.globalport,
                    "")

            ' Used only to build the PDF title below.
            Dim clientName As String =
                    iniDaten.ReadString(My.Resources.Resource.client_section,
                                        My.Resources.Resource.globalsubject,
                                        "")

            Dim DocBin() As Byte = Nothing

            ' DocBin is filled ByRef. Kiosk mode builds the PDF through BuildDocument, and
            ' otherwise the text control saves itself straight to PDF.
            If controlTextView.kioskMode = True Then
                controlTextView.BuildDocument(DocBin, TXTextControl.BinaryStreamType.AdobePDF)
            Else
                controlTextView.textControl1.Save(DocBin, TXTextControl.BinaryStreamType.AdobePDF)
            End If

            Dim pdfDocument As New Gnostice.PDFOne.PDFDocument
            ' The PDF bytes are loaded so that metadata, annotations, a signature and security can
            ' be added before it is saved again.
            pdfDocument.Load(DocBin)

            Dim pdfInfo As PDFDocInfo = pdfDocument.DocInfo
            ' The title is the resource prefix followed directly by clientName, with no separator
            ' between them.
            pdfInfo.Title = My.Resources.Resource.nameSignProtocoll + clientName

            pdfInfo.Author = My.Resources.Resource.system_info_sender
            pdfInfo.Subject = My.Resources.Resource.signature_subject
            pdfInfo.Creator = My.Resources.Resource.system_info_sender

            'Sign XML document
            Dim cert As New X509Certificate2(Me.path_pfx, AppConstants.CertificatePassword, X509KeyStorageFlags.DefaultKeySet)

            ' With no queued signatures the loop does nothing, and the PDF is still signed and
            ' sent.
            For i As Integer = 0 To lstDataStamp.Count - 1

                ' An exception for any single entry stops the whole handler. The PDF is closed,
                ' the retry loop is left through Return and the form stays open.
                Try
                    Dim csp As RSACryptoServiceProvider = CType(cert.PublicKey.Key, RSACryptoServiceProvider)

                    ' The annotation carries the string returned by XmlSigner.Hash for the entry's
                    ' XML and the signature key, not the raw XML.
                    Dim SignXML As String = XmlSigner.Hash(lstDataStamp(i).dataXML, AppConstants.SignatureKey)

                    Dim PDFAnnotStamp = New PDFStampAnnot
                    PDFAnnotStamp.Visible = False
                    ' The Hidden flag keeps the annotation from being shown or printed, and NoView
                    ' keeps it off the screen. The content travels inside the file without
                    ' changing the visible pages.
                    PDFAnnotStamp.Flag = PDFAnnotFlags.Hidden Or PDFAnnotFlags.NoView

                    PDFAnnotStamp.Content = SignXML

                    ' All stamps are added before the digital signature is created below.
                    pdfDocument.AddAnnot(PDFAnnotStamp)
                Catch ex As Exception
                    MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    pdfDocument.Close()
                    pdfDocument.Dispose()
                    Return
                End Try

            Next

            Dim signature As PDFSignature
            Try
                ' The signature is built from the same PFX file and password as the certificate
                ' above, with the reason, location and legend texts taken from resources.
                signature = New PDFSignature(path_pfx, AppConstants.CertificatePassword, My.Resources.Resource.reason_for_signing, My.Resources.Resource.location_of_signing, My.Resources.Resource.legend_of_signing, 1)
                pdfDocument.AddSignature(signature)
            Catch ex As Exception
                ' Same cleanup as the stamp loop. Return leaves the retry loop without asking the
                ' user.
                MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                pdfDocument.Close()
                pdfDocument.Dispose()
                Return
            End Try

            pdfDocument.Security.Enabled = True
            ' AES-256 encryption. The user permissions allow only copying content and printing.
            pdfDocument.Security.Level = PDFEncryptionLevel.Aes256V5
            pdfDocument.Security.UserPermissions = PDFUserPermissions.CopyContent Or PDFUserPermissions.PrintDocument
            pdfDocument.OpenAfterCreate = False

            Dim PDFBinary As Byte() = Nothing
            ' Saved ByRef into a new byte array. PDFBinary stays usable after the document is
            ' closed and disposed.
            pdfDocument.Save(PDFBinary)
            pdfDocument.Close()
            pdfDocument.Dispose()

            ' The one counter is shared by both loops, so keys run "0", "1", "2" and so on without
            ' clashing. Two checkboxes and one anamnesis text give the keys "0", "1" and "2".
            Dim anzCheckboxen As Integer = 0

            For Each checkboxName As String In controlTextView.GetCheckboxText()
                Dim textCheck As String = Me.controlTextView.GetBemerkungText(checkboxName).Trim
                ' A checkbox with the remark "Penicillin" and the name "Allergie" becomes
                ' "Allergie: Penicillin". A blank remark leaves just the name.
                If textCheck <> "" Then
                    textCheck = checkboxName + ": " + textCheck
                Else
                    textCheck = checkboxName
                End If

                ' Each character is narrowed to one byte of code page 1252 (Latin-1 with the euro
                ' sign and typographic quotes). "Ja" gives bytes 4A 61 and is stored as "SmE=". A
                ' character the code page lacks becomes "?".
                Dim ChArray() As Char = textCheck.ToCharArray
                ' One byte per character, because code page 1252 is a single-byte encoding. Empty
                ' text gives a zero-length array.
                Dim binArray(ChArray.Length - 1) As Byte

                For f As Integer = 0 To ChArray.Length - 1
                    binArray(f) = Encoding.GetEncoding(1252).GetBytes(ChArray, f, 1)(0)
                Next

                ' Each text is stored Base64-encoded in the text-box section, under the counter as
                ' its key.
                iniOut.WriteString(My.Resources.Resource.section_text_box, anzCheckboxen.ToString, Convert.ToBase64String(binArray))
                anzCheckboxen += 1
            Next

            ' Anamnesis texts get the same byte-wise encoding and go into the same section. They
            ' have no prefix, and their keys follow on after the checkboxes.
            For Each dataText As String In controlTextView.GetAnamneseText()
                Dim ChArray() As Char = dataText.ToCharArray
                Dim binArray(ChArray.Length - 1) As Byte
                For f As Integer = 0 To ChArray.Length - 1
                    binArray(f) = Encoding.GetEncoding(1252).GetBytes(ChArray, f, 1)(0)
                Next
                iniOut.WriteString(My.Resources.Resource.section_text_box, anzCheckboxen.ToString, Convert.ToBase64String(binArray))
                anzCheckboxen += 1
            Next

            ' When the host or the port is blank, no send is tried and no error is shown. The flow
            ' goes straight to the retry prompt.
            If (MessageHost <> "" AndAlso MessagePort <> "") Then

                Dim port As Integer = 0
                ' A port that does not parse as an integer is reported together with its raw text,
                ' and the retry prompt follows.
                If (Integer.TryParse(MessagePort, port)) Then

                    ' Send shows its own error message on failure, so that case shows two dialogs:
                    ' Send's and the one below.
                    If (Send(MessageHost, port, MessageReceiver, MessageUseIPv6, iniOut.Text, PDFBinary, xmlData)) Then
                        MessageBox.Show(
                            My.Resources.Resource.message_success,
                            My.Resources.Resource.caption_operation_success,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)

                        ' Ends the loop. The form closes and is disposed right after the success
                        ' message.
                        error_cancel = True

                        Me.Close()
                        MyBase.Dispose()
                    Else
                        error_cancel = False
                        MessageBox.Show(
                            My.Resources.Resource.message_send_error,
                            My.Resources.Resource.caption_operation_success,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
                    End If
                Else
                    error_cancel = False
                    MessageBox.Show(My.Resources.Resource.message_can_not_port +
                        MessagePort,
                        My.Resources.Resource.caption_operation_success,
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error)
                End If
            End If


            If error_cancel = False Then

                ' "Yes" starts another full pass of the loop. "No" closes and disposes the form
                ' without sending.
                Dim dr = MessageBox.Show(
                        My.Resources.Resource.message_again_save,
                        My.Resources.Resource.caption_data_save,
                        MessageBoxButtons.YesNo,
                        MessageBoxIcon.Question)

                If dr = DialogResult.No Then
                    error_cancel = True

                    Me.Close()
                    MyBase.Dispose()
                End If

            End If
        Loop

    End Sub

    ''' <summary>
    ''' This handler is wired to the "Ende" button. It sends only the INI data, marked as not
    ''' sent, with no PDF and no XML.
    ''' </summary>
    Private Sub btnEnd_Click(sender As Object, e As EventArgs)
        ' Answering "No" leaves the form open and sends nothing.
        Dim confirm As DialogResult = MessageBox.Show(My.Resources.Resource.message_again_cancel_process,
                                                      My.Resources.Resource.caption_data_save,
                                                      MessageBoxButtons.YesNo,
                                                      MessageBoxIcon.Question)
        If confirm = DialogResult.No Then
            Return
        End If

        ' Built the same way as in ButtonSendMessage, and likewise assigned as INI text.
        Dim inipath As String = infoData +
            My.Resources.Resource.resource_file
        Dim iniDaten As New Ini.IniFile
        iniDaten.Text = inipath
        Dim input As New Ini.IniFile
        input.Append(iniDaten, False)

        ' Writes the same derived keys as the send path, plus the client subject in the subject
        ' section. It does not write the JSON-format flag.
        input.WriteInteger(
            My.Resources.Resource.general_section,
            My.Resources.Resource.general_page_count,
            iniDaten.ReadInteger(My.Resources.Resource.general_section,
                                 My.Resources.Resource.general_page_count,
                                 0))
        input.WriteString(My.Resources.Resource.general_section,
                          My.Resources.Resource.general_type_and_op,
                          iniDaten.ReadString(My.Resources.Resource.general_section,
                                              My.Resources.Resource.general_contract,
                                              ""))
        input.WriteString(My.Resources.Resource.general_section,
                          My.Resources.Resource.general_name1,
                          iniDaten.ReadString(My.Resources.Resource.general_section,
                                              My.Resources.Resource.general_address1,
                                              ""))
        input.WriteString(My.Resources.Resource.general_section,
                          My.Resources.Resource.general_wb_description_caption,
                          iniDaten.ReadString(My.Resources.Resource.general_section,
                                              My.Resources.Resource.general_wb_iban,
                                              ""))
        input.WriteString(My.Resources.Resource.computer_section,
                          My.Resources.Resource.mail_from,
                          SystemInformation.ComputerName)
        input.WriteString(My.Resources.Resource.subject_section,
                          My.Resources.Resource.general_type_and_op,
                          iniDaten.ReadString(My.Resources.Resource.client_section,
                                              My.Resources.Resource.globalsubject,
                                              ""))
        ' Unlike the send path, this writes the mail_sended flag under the signature-format key.
        input.WriteBool(My.Resources.Resource.general_key_signature_format,
                        My.Resources.Resource.mail_sended,
                        False)

        ' Host and port are resolved the same way as in ButtonSendMessage, with the global host
        ' used when the mail host is blank.
        MessageHost = iniDaten.ReadString(My.Resources.Resource.mail_section,
                                          My.Resources.Resource.mail_host,
                                          "")

        If MessageHost.Trim = "" Then
            MessageHost = iniDaten.ReadString(My.Resources.Resource.appconfig_section,
                                              My.Resources.Resource.globalhost,
                                              "")
        End If

        MessagePort = iniDaten.ReadString(My.Resources.Resource.appconfig_section,
                                          My.Resources.Resource.globalport,
                                          "")

        Dim UseIPv6 As Boolean = iniDaten.ReadBool(My.Resources.Resource.mail_section,
                                                   My.Resources.Resource.mail_IPv6,
                                                   True)
        Dim MessageReceiver As String = iniDaten.ReadString(My.Resources.Resource.mail_section,
                                                            My.Resources.Resource.mail_reciever,
                                                            "")

        ' With a blank host or port nothing is sent, but the form still closes at the end.
        If MessageHost <> "" AndAlso MessagePort <> "" Then

            Dim port As Integer = 0
            If (Integer.TryParse(MessagePort, port)) Then
                ' Send's result is ignored, so the form closes whether or not sending worked. Send
                ' shows its own message if it fails.
                Send(MessageHost, port, MessageReceiver, UseIPv6, input.Text, Nothing, Nothing)
            Else
                MessageBox.Show(My.Resources.Resource.message_can_not_port +
                                MessagePort,
                                My.Resources.Resource.caption_operation_success,
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
                ' Only an unparseable port keeps the form open.
                Return
            End If
        End If

        Me.Close()
    End Sub

    ''' <summary>
    ''' Sends one password-protected (AES-256) Deflate archive to Host:Port and returns True as soon
    ''' as the bytes are written. No reply is read. While it runs, a FormSendMessage window is shown.
    ''' </summary>
    Public Shared Function Send(
                                 ByVal Host As String,
                                 ByVal Port As Integer,
                                 ByVal strTimeout As String,
                                 ByVal UseIPv6 As Boolean,
                                 ByVal DataInfo As String,
                                 ByVal PDFBinary As Byte(),
                                 ByVal XmlDoc As Byte()) As Boolean
        ' The status window is shown and painted at once through Update, because the DNS, connect
        ' and write calls below block the UI thread until they finish.
        Dim frm As New FormSendMessage

        frm.Show()
        frm.Update()

        Dim client As TcpClient = Nothing
        ' The socket's address family is fixed here. It must match the family of the address
        ' chosen from DNS below.
        If UseIPv6 Then
            client = New System.Net.Sockets.TcpClient(
                        System.Net.Sockets.AddressFamily.InterNetworkV6)
        Else
            client = New System.Net.Sockets.TcpClient(
                            System.Net.Sockets.AddressFamily.InterNetwork)
        End If

        Try
            ' The text is converted to a timeout in milliseconds. A conversion failure lands in
            ' the Catch and makes the function return False.
            client.SendTimeout = System.Convert.ToInt32(strTimeout)

            Dim hostEntry As IPHostEntry = Dns.GetHostEntry(Host)

            Dim adrList As New List(Of IPAddress)

            ' Takes only the first address of the requested family. If DNS returns none, Connect
            ' gets an empty array and throws, which ends in the Catch.
            For Each a In hostEntry.AddressList
                If UseIPv6 AndAlso
                    a.AddressFamily = AddressFamily.InterNetworkV6 Then
                    adrList.Add(a)
                    Exit For
                End If
                If Not UseIPv6 AndAlso
                    a.AddressFamily = AddressFamily.InterNetwork Then
                    adrList.Add(a)
                    Exit For
                End If
            Next

            client.Connect(adrList.ToArray(), Port)
            ' Set after connecting. It affects only the writes that follow.
            client.SendBufferSize = 2048

            Dim stream As NetworkStream = client.GetStream

            Dim enc As New UTF8Encoding
            Dim output As Byte() = enc.GetBytes(DataInfo)
            Dim outzero As Byte() = New Byte() {0}
            ' The INI text is sent as UTF-8 followed by one zero byte. For example, "A" becomes
            ' the bytes 41 00.
            output = FormDocument.Combine(output, outzero)

            Dim zip As New ZipFile
            zip.CompressionLevel = Zlib.CompressionLevel.BestCompression
            ' Deflate, as DotNetZip cannot read back BZip2 entries encrypted with AES.
            zip.CompressionMethod =
                CompressionMethod.Deflate

            ' The archive password comes from resources. Each entry is encrypted with WinZip
            ' AES-256.
            zip.Password = My.Resources.Resource.pw_zip
            zip.Encryption = EncryptionAlgorithm.WinZipAes256

            zip.AddEntry(My.Resources.Resource.dataInfo_txt, output)
            ' PDF and XML are optional. btnEnd_Click passes Nothing for both, so its archive holds
            ' only the info entry.
            If PDFBinary IsNot Nothing Then
                zip.AddEntry(My.Resources.Resource.pdfdocument_pdf, PDFBinary)
            End If

            If XmlDoc IsNot Nothing Then
                zip.AddEntry(My.Resources.Resource.document_xml, XmlDoc)
            End If

            Dim s As New MemoryStream
            ' The whole archive is built in memory first, so it can then be written to the socket
            ' in a single Write call.
            zip.Save(s)

            zip.Dispose()

            s.Position = 0

            stream.Write(s.ToArray, 0, CInt(s.Length))

            stream.Close()
            stream.Dispose()

            frm.Close()
            frm.Dispose()

            ' True means only that the bytes were written. No reply from the receiver is awaited.
            Return True

        Catch ex As Exception
            ' Any failure, whether in conversion, DNS, connect, zip or write, closes the status
            ' window, shows the message and returns False.
            frm.Close()
            frm.Dispose()

            MessageBox.Show(ex.Message, My.Resources.Resource.caption_send_error, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns a new array with first followed by second. For example, {1, 2} and {0} give {1, 2,
    ''' 0}. Both arguments must be non-null.
    ''' </summary>
    Public Shared Function Combine(ByVal first As Byte(), ByVal second As Byte()) As Byte()
        Dim ret As Byte() = New Byte(first.Length + second.Length - 1) {}
        Buffer.BlockCopy(first, 0, ret, 0, first.Length)
        Buffer.BlockCopy(second, 0, ret, first.Length, second.Length)
        Return ret
    End Function

    Private Sub btnDrawing_Click(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' This handler is wired to the "Konfig" button.
    ''' </summary>
    Private Sub btnKonfiguration_Click(sender As Object, e As EventArgs)
        ' The Konfig button only hands off to PathHelper. The form's state is not touched.
        PathHelper.ConfigSignatureWorkflow()
    End Sub

#Region "Edit ANNOTATION"

    ''' <summary>
    ''' Extracts every entry into memory, keyed by its FileName. Dictionary.Add throws if two
    ''' entries have the same name.
    ''' </summary>
    Public Shared Function Decompress(ByVal targFileStream As Stream) As Dictionary(Of String, Byte())
        Dim listFile As New Dictionary(Of String, Byte())
        Using zip = ZipFile.Read(targFileStream)

            For Each file As ZipEntry In zip
                Dim stringStream As New MemoryStream
                file.Extract(stringStream)
                listFile.Add(file.FileName, stringStream.ToArray)
                stringStream.Dispose()
            Next

        End Using
        Return listFile
    End Function

    ''' <summary>
    ''' Searches depth-first in pre-order and returns the first match. Element names are compared
    ''' case-insensitively, attribute values exactly. A null start node gives Nothing.
    ''' </summary>
    Private Function GetXMLNodeByAttributeValue(node As XmlNode, name As String, attributeName As String, attributeValue As String) As XmlNode
        If node IsNot Nothing AndAlso node.ChildNodes IsNot Nothing Then

            If String.Compare(node.Name, name, True) = 0 AndAlso node.Attributes(attributeName) IsNot Nothing AndAlso node.Attributes(attributeName).Value = attributeValue Then
                Return node
            End If

            For Each child As XmlNode In node.ChildNodes

                Dim FoundNode As XmlNode = GetXMLNodeByAttributeValue(child, name, attributeName, attributeValue)
                If FoundNode IsNot Nothing Then
                    Return FoundNode
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same search as above, but only checks that the attribute exists, whatever its value.
    ''' </summary>
    Private Function GetXMLNodeWithAttribute(node As XmlNode, name As String, attributeName As String) As XmlNode
        If node IsNot Nothing AndAlso node.ChildNodes IsNot Nothing Then

            If String.Compare(node.Name, name, True) = 0 AndAlso node.Attributes(attributeName) IsNot Nothing Then
                Return node
            End If

            For Each child As XmlNode In node.ChildNodes

                Dim FoundNode As XmlNode = GetXMLNodeWithAttribute(child, name, attributeName)
                If FoundNode IsNot Nothing Then
                    Return FoundNode
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Walks up parent by parent until the document node, putting each name in front. For example,
    ''' w:drawing under w:body under w:document gives "/w:document/w:body/w:drawing". No positional
    ''' indexes are added, so the path can match several nodes.
    ''' </summary>
    Private Function GetXpath(node As XmlNode) As String
        Dim tempPointer As String = node.Name
        Dim myParent As XmlNode

        While (True)
            myParent = node.ParentNode
            If (Not myParent.NodeType = XmlNodeType.Document) Then
                node = myParent
            Else
                Exit While
            End If
            tempPointer = myParent.Name + "/" + tempPointer
        End While

        tempPointer = "/" + tempPointer

        Return tempPointer
    End Function

    ''' <summary>
    ''' Package parts are read as UTF-8 before they are parsed with LoadXml.
    ''' </summary>
    Private Function GetTextFromByte(Daten As Byte()) As String
        Dim encoding As New UTF8Encoding
        Return encoding.GetString(Daten)
    End Function

    ''' <summary>
    ''' Lets the user redraw the first image found in the text control. The image bytes are fetched
    ''' from the saved WordprocessingML package and then swapped for the drawn result at the same
    ''' place.
    ''' </summary>
    Private Sub EditControlSig(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim tXControl = controlTextView.textControl1

        For Each img As TXTextControl.Image In tXControl.Images

            If img IsNot Nothing Then
                'rename all images to blank
                For Each imgFrame As TXTextControl.Image In tXControl.Images
                    ' Clearing every name first means the name set next is unique, so GetItem
                    ' returns exactly this image.
                    imgFrame.Name = ""
                Next

                'rename selectedImage
                img.Name = "selectedImage"
                Dim imageName As String = img.Name
                tXControl.Update()

                Dim image As TXTextControl.Image = tXControl.Images.GetItem(imageName)
                If image IsNot Nothing Then
                    ' Location and scaling are stored before the image is removed, because the
                    ' replacement is added with these same values.
                    Dim imgPos As Point = tXControl.Images.GetItem(imageName).Location
                    Dim insertionMode As TXTextControl.ImageInsertionMode = TXTextControl.ImageInsertionMode.AbsoluteKeepRatio
                    Dim pos = tXControl.Images.GetItem(imageName).TextPosition
                    Dim lScal = tXControl.Images.GetItem(imageName).HorizontalScaling
                    Dim vScal = tXControl.Images.GetItem(imageName).VerticalScaling

                    Dim _settings As New TXTextControl.SaveSettings
                    _settings.ImageExportFilterIndex = 3
                    _settings.DocumentAccessPermissions = TXTextControl.DocumentAccessPermissions.AllowExtractContents Or TXTextControl.DocumentAccessPermissions.AllowLowLevelPrinting
                    _settings.ImageSaveMode = TXTextControl.ImageSaveMode.SaveAsData

                    Dim bytesDoc As Byte()
                    ' WordprocessingML is a zip package, so Decompress can split it into its XML
                    ' and media parts.
                    tXControl.Save(bytesDoc, TXTextControl.BinaryStreamType.WordprocessingML)

                    Dim ls As Dictionary(Of String, Byte()) = FormDocument.Decompress(New MemoryStream(bytesDoc))

                    Dim doc = New System.Xml.XmlDocument() With {.PreserveWhitespace = True}
                    doc.LoadXml(Me.GetTextFromByte(ls("word/document.xml")))
                    ' Finds the w:drawing element whose drawingIDChars attribute holds the name
                    ' given above. That ties the XML to the selected image.
                    Dim node As XmlNode = Me.GetXMLNodeByAttributeValue(doc.DocumentElement, "w:drawing", "drawingIDChars", imageName)
                    Dim dn As String = Me.GetXpath(node)

                    ' Searches from the drawing's parent for the a:blip element. Its r:embed value
                    ' is a relationship id, not a file name.
                    Dim nodeTag As XmlNode = Me.GetXMLNodeWithAttribute(node.ParentNode, "a:blip", "r:embed")
                    Dim imgRessource As String = nodeTag.Attributes("r:embed").Value

                    Dim docRessource = New System.Xml.XmlDocument() With {.PreserveWhitespace = True}
                    docRessource.LoadXml(Me.GetTextFromByte(ls("word/_rels/document.xml.rels")))

                    ' The relationships part maps that id to a Target path inside the package.
                    Dim nodeRes As XmlNode = Me.GetXMLNodeByAttributeValue(docRessource.DocumentElement, "Relationship", "Id", imgRessource)
                    Dim Target As String = nodeRes.Attributes("Target").Value

                    ' The package key is "word" plus Target, so the lookup expects a target with
                    ' a leading slash. "/media/image1.png" becomes "word/media/image1.png".
                    Dim ImageStream As New MemoryStream(ls("word" + Target))

                    ImageStream.Position = 0

                    Dim streamImg = New Bitmap(ImageStream)
                    ' A copy, as GDI+ needs the stream for the whole life of a bitmap read from it.
                    Dim realImg = New Bitmap(streamImg)
                    streamImg.Dispose()
                    ImageStream.Dispose()

                    Dim FormImage =
                        New FormDrawing With {
                            .BackgroundImage = realImg
                        }

                    ' OK replaces the original with the drawn image at the stored position and
                    ' scaling. Cancel leaves the document as it was.
                    If FormImage.ShowDialog = Windows.Forms.DialogResult.OK Then
                        realImg = FormImage.GetCompleteImage
                        tXControl.Images.Remove(image)
                        tXControl.Update()

                        Dim newImage = New TXTextControl.Image(realImg) With {
                            .SaveMode = TXTextControl.ImageSaveMode.SaveAsData,
                            .HorizontalScaling = lScal,
                            .VerticalScaling = vScal
                        }
                        tXControl.Images.Add(newImage, imgPos, insertionMode)
                        realImg.Dispose()
                        tXControl.Update()
                    End If
                    ' In both outcomes this disposes the copy that was loaded from the package.
                    ' When OK was chosen, realImg already held the drawn image, which was disposed
                    ' after insertion.
                    FormImage.BackgroundImage.Dispose()
                    FormImage.Dispose()
                End If

                ' Only the first image is handled, even when the control holds several.
                Exit For
            End If
        Next

        tXControl.Refresh()
    End Sub

#End Region

    Public Property EnableDrawing As Boolean
        Get
            ' The property reads and writes the drawing button's visibility directly and keeps no
            ' separate field.
            Return btnDrawing.Visible
        End Get
        Set(value As Boolean)
            btnDrawing.Visible = value
        End Set
    End Property

End Class


End Namespace
