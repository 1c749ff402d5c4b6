' Hosts a WebView2 PDF viewer in a form, lets the user stamp handwritten signatures into timestamp
' fields of the loaded PDF, then seals the result and sends it over TCP. OpenViewer creates the
' browser and pumps messages until initialisation and the first navigation finish. OpenDocument
' then pushes the PDF into the page as base64, and the page answers with JSON web messages that
' OnWebMessageReceived turns into OpenSign and TimestampDocument calls. The field ms holds the
' current PDF bytes throughout, and saveReadiness, coreWebInitReadiness and navigationReadiness
' connect the event callbacks to Application.DoEvents wait loops. On closing, CloseDocumentStart
' takes ms through SaveDocument, adds the encrypted signature data and a digital signature with
' PDFOne, and hands the bytes to Send, which zips them behind an INI header.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Drawing.Imaging

Imports Ionic.Zip
Imports Newtonsoft.Json.Linq
Imports Gnostice.PDFOne

Namespace SignatureServer
''' <summary>
''' Keeps the viewer, the signing dialogs and the final upload on the UI thread, so every blocking
''' wait in this class pumps messages with Application.DoEvents instead of awaiting.
''' </summary>
Public Class FormDocumentPDF

    Structure NoticeBox
        Sub New(x As Integer, y As Integer)
            MessageBox.Show("fn")
        End Sub
    End Structure

    ''' <summary>
    ''' INI text for the signer; TimestampDocument parses it to get the fallback signer name.
    ''' </summary>
    Public infoData As String
    ''' <summary>
    ''' Path of the certificate file under KeyStore beside the executable, set in the constructor
    ''' and used both to load the X509 certificate and to build the PDFOne signature.
    ''' </summary>
    Private pfxFileName As String

    ''' <summary>
    ''' Created in the WebView2 initialisation handler once CoreWebView2 exists.
    ''' </summary>
    Private domManip As DomManipulationDotnetInterop
    ' Hands the message to that window's WndProc at once, as user32's SendMessage does.
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As UInteger, ByVal wParam As Integer,
                                        ByVal lParam As Integer) As Boolean
        Dim m = Message.Create(hWnd, CInt(msg), New IntPtr(wParam), New IntPtr(lParam))
        DirectCast(Control.FromHandle(hWnd), FormDocumentPDF).WndProc(m)
        Return m.Result <> IntPtr.Zero
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function PostMessage(ByVal hWnd As IntPtr, ByVal msg As UInteger, ByVal wParam As Integer,
                                        ByVal lParam As Integer) As Boolean

    End Function
    Const WM_RECALL_MESSAGE As UInteger = &H400

    ''' <summary>
    ''' 0x4C8 is WM_USER (0x400) plus 200, and WM_CLOSE_DOCUMENT is WM_USER plus 201, which keeps
    ''' both in the range Windows leaves to private window messages.
    ''' </summary>
    Const WM_CHECK_DATA As UInteger = &H4C8
    Const WM_CLOSE_DOCUMENT As UInteger = &H4C9


    ''' <summary>
    ''' All viewer assets (viewer.html, sign.js, loadDocument.js, DocumentInfos.js) are read from
    ''' the Web subfolder of this root, so the page and the injected scripts must be deployed there.
    ''' </summary>
    Public RootFolder As String = ""
    Public BrowserExecutableFolder As String = Nothing
    Public userDataFolder As String = ""
    Public FolderMapping As String = ""
    Public StartSite As String = ""
    Public NavigateStartSite As String = ""
    ''' <summary>
    ''' Current PDF bytes. OpenDocument fills it with the incoming document, OpenSignFromData and
    ''' TimestampDocument replace it with newer versions, and SaveDocument returns its contents.
    ''' </summary>
    Private ms As New IO.MemoryStream

    ''' <summary>
    ''' Filled from the INI data by the closing handlers just before Send, with the port kept as
    ''' text until Int32.TryParse checks it.
    ''' </summary>
    Public MessageHost As String = ""
    Public MessagePort As String = ""

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()


        RootFolder = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) +
                  "\Velnotor\FormFiller"
        BrowserExecutableFolder = Nothing
        userDataFolder = "%LOCALAPPDATA%\Velnotor\FormFiller"
        FolderMapping = RootFolder + "\Web"
        StartSite = RootFolder + "\web\viewer.html"
        NavigateStartSite = New System.Uri(RootFolder + "\web\viewer.html").AbsoluteUri


        pfxFileName = PathHelper.AddTrailingSeparator(System.IO.Path.GetDirectoryName(Application.ExecutablePath)) + "KeyStore\ValvaLor.pfx"
        ' Set in the process environment here, before OpenViewer creates the WebView2 environment,
        ' so the browser started later inherits it.
        Environment.SetEnvironmentVariable("WEBVIEW2_PDF_TOOLBAR_ITEMS", "Save,Print,SaveAs,ZoomIn,ZoomOut,Rotate,FitPage,PageLayout,Bookmarks,PageSelector,Search,FullScreen,MoreSettings")

    End Sub

    ''' <summary>
    ''' the incoming document
    ''' </summary>
    Public documentData As Byte() = Nothing
    ''' <summary>
    ''' One captured signature: the ink data as XML text, which CloseDocumentStart encrypts into a
    ''' hidden annotation, and a copy of the printed bitmap.
    ''' </summary>
    Public Structure SignatureData
        Public dataXML As String
        Public imageSignature As Image
    End Structure

    ''' <summary>
    ''' Grows by one entry per stamped field and is read only when the document is closed, so every
    ''' signature made in this session goes into the final PDF.
    ''' </summary>
    Private SignatureDatas As New List(Of SignatureData)

    ''' <summary>
    ''' Stores a clone of the image because TimestampDocument disposes the signing form right after
    ''' this call, and the stored copy has to outlive it.
    ''' </summary>
    Private Sub AppendSignature(dataXML As String, imageSignature As Image)
        Dim sg As New SignatureData With {.dataXML = dataXML, .imageSignature = imageSignature.Clone}
        SignatureDatas.Add(sg)

    End Sub


    ''' <summary>
    ''' Writes the text through a StreamWriter with its default UTF-8 encoding, flushes it, and
    ''' rewinds to 0 so a reader starts at the first byte; the writer is not disposed, which leaves
    ''' the returned stream open.
    ''' </summary>
    Shared Function CreateStream(ByVal s As String) As Stream
        Dim ms As New MemoryStream

        Dim sw As New StreamWriter(ms)
        sw.Write(s)
        sw.Flush()
        ms.Position = 0
        Return ms

    End Function

    ''' <summary>
    ''' Clears the profile's browsing data, which needs webView.CoreWebView2 to exist already.
    ''' </summary>
    Private Async Sub InitializeWebView()

        Await webView.CoreWebView2.Profile.ClearBrowsingDataAsync()

    End Sub


    ''' <summary>
    ''' True while a navigation is pending; OpenViewer sets it before Navigate and loops until
    ''' NavigationCompleted clears it.
    ''' </summary>
    Dim navigationReadiness As Boolean = True
    ''' <summary>
    ''' Set by the initialisation handler on success and on failure alike, so OpenViewer's wait loop
    ''' always ends once WebView2 reports back.
    ''' </summary>
    Dim coreWebInitReadiness As Boolean = False
    Private Sub WebViewCoreWebView2InitializationCompleted(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2InitializationCompletedEventArgs)


        ' On failure the outer message and, if present, the inner one are joined into one error
        ' box, and no scripts or settings are applied.
        If e.InitializationException IsNot Nothing Then
            Dim wholeMessage = e.InitializationException.Message


            If e.InitializationException.InnerException IsNot Nothing Then
                wholeMessage += vbNewLine + e.InitializationException.InnerException.Message
            End If

            MessageBox.Show(
                String.Format("Whoops! The application didn't initialize properly! {0}", wholeMessage),
                               "Initialize Error",
                               MessageBoxButtons.OK, MessageBoxIcon.Error)

        Else

            If webView IsNot Nothing AndAlso webView.CoreWebView2 IsNot Nothing Then
                ' sign.js is registered to run on every document the view creates, so the signing
                ' helper exists again after each reload through loadDocument.js.
                Dim signFunction = System.IO.File.ReadAllText(RootFolder + "\Web\sign.js")
                webView.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync(signFunction)
                webView.CoreWebView2.AddWebResourceRequestedFilter("file://*",
                                                              Microsoft.Web.WebView2.Core.CoreWebView2WebResourceContext.
                                                              All)
                Dim s As MemoryStream = New MemoryStream(File.ReadAllBytes(StartSite))

            End If

            ' Every listed toolbar item is hidden, so the user cannot save, print or navigate the
            ' PDF through the built-in viewer and the signed copy only leaves through
            ' CloseDocumentStart.
            webView.CoreWebView2.Settings.HiddenPdfToolbarItems =
                Microsoft.Web.WebView2.Core.CoreWebView2PdfToolbarItems.Save Or
                Microsoft.Web.WebView2.Core.CoreWebView2PdfToolbarItems.Print Or
                Microsoft.Web.WebView2.Core.CoreWebView2PdfToolbarItems.SaveAs Or
                Microsoft.Web.WebView2.Core.CoreWebView2PdfToolbarItems.ZoomIn Or
                Microsoft.Web.WebView2.Core.CoreWebView2PdfToolbarItems.ZoomOut Or
                Microsoft.Web.WebView2.Core.CoreWebView2PdfToolbarItems.Rotate Or
                Microsoft.Web.WebView2.Core.CoreWebView2PdfToolbarItems.FitPage Or
                Microsoft.Web.WebView2.Core.CoreWebView2PdfToolbarItems.PageLayout Or
                Microsoft.Web.WebView2.Core.CoreWebView2PdfToolbarItems.Bookmarks Or
                Microsoft.Web.WebView2.Core.CoreWebView2PdfToolbarItems.PageSelector Or
                Microsoft.Web.WebView2.Core.CoreWebView2PdfToolbarItems.Search Or
                Microsoft.Web.WebView2.Core.CoreWebView2PdfToolbarItems.FullScreen Or
                Microsoft.Web.WebView2.Core.CoreWebView2PdfToolbarItems.MoreSettings

            Dim bDebug As Boolean


            bDebug = False


            ' With bDebug False, context menus, script dialogs, dev tools, zoom and accelerator
            ' keys are all off, while scripts and web messages stay on because the page talks back
            ' through postMessage.
            webView.CoreWebView2.Settings.AreDefaultContextMenusEnabled = bDebug
            webView.CoreWebView2.Settings.AreDefaultScriptDialogsEnabled = bDebug
            webView.CoreWebView2.Settings.IsWebMessageEnabled = True
            webView.CoreWebView2.Settings.IsStatusBarEnabled = bDebug
            webView.CoreWebView2.Settings.AreDefaultContextMenusEnabled = bDebug
            webView.CoreWebView2.Settings.AreHostObjectsAllowed = bDebug
            webView.CoreWebView2.Settings.IsZoomControlEnabled = bDebug
            webView.CoreWebView2.Settings.IsBuiltInErrorPageEnabled = bDebug
            webView.CoreWebView2.Settings.AreDevToolsEnabled = bDebug
            webView.CoreWebView2.Settings.IsScriptEnabled = True
            webView.CoreWebView2.Settings.AreBrowserAcceleratorKeysEnabled = bDebug
            webView.CoreWebView2.Settings.IsStatusBarEnabled = bDebug

            If bDebug Then webView.CoreWebView2.OpenDevToolsWindow()

            AddHandler webView.CoreWebView2.IsDefaultDownloadDialogOpenChanged, AddressOf OpenDefaultDownloadDialog

            AddHandler webView.CoreWebView2.ScriptDialogOpening, AddressOf WebViewCoreWebView2ScriptDialogOpening

            domManip = New DomManipulationDotnetInterop()

        End If

        ' Reached after both branches, which is what releases the wait loop in OpenViewer.
        coreWebInitReadiness = True

    End Sub

    ''' <summary>
    ''' Closes the default download dialog whenever it opens; the event fires on closing too, and
    ''' that case returns early.
    ''' </summary>
    Private Sub OpenDefaultDownloadDialog(sender As Object, e As Object)

        Dim IsDefaultDownloadDialogOpen As Boolean = webView.CoreWebView2.IsDefaultDownloadDialogOpen

        If Not IsDefaultDownloadDialogOpen Then Return

        webView.CoreWebView2.CloseDefaultDownloadDialog()

    End Sub


    ''' <summary>
    ''' Shows the details of any alert, confirm or prompt the page raises in a message box.
    ''' </summary>
    Private Sub WebViewCoreWebView2ScriptDialogOpening(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2ScriptDialogOpeningEventArgs)
        Dim message As String = String.Format("Message: {0}, Type: {1}, Text: {2}, Response: {3}, URI: {4}", e.DefaultText, e.Kind.ToString(), e.Message, e.ResultText, e.Uri)
        MessageBox.Show(message)
    End Sub

    ''' <summary>
    ''' Ends the second wait loop in OpenViewer.
    ''' </summary>
    Private Sub WebViewCoreWebView2NavigationCompleted(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2NavigationCompletedEventArgs)

        navigationReadiness = False
    End Sub


    ''' <summary>
    ''' Returns only after the browser is ready and the start page has loaded; any exception,
    ''' including one from the blocking Result call, is shown and turns into False.
    ''' </summary>
    Public Function OpenViewer() As Boolean
        Dim receivedEnv As Microsoft.Web.WebView2.Core.CoreWebView2Environment = Nothing
        Try
            coreWebInitReadiness = False

            ' Result blocks the UI thread until the environment exists, using the given browser
            ' folder (Nothing selects the installed runtime) and the user data folder.
            receivedEnv = Microsoft.Web.WebView2.Core.CoreWebView2Environment.CreateAsync(BrowserExecutableFolder, userDataFolder).Result

            ' Not awaited; initialisation completes later through the message loop and raises
            ' CoreWebView2InitializationCompleted.
            webView.EnsureCoreWebView2Async(receivedEnv)

            AddHandler webView.CoreWebView2InitializationCompleted, AddressOf WebViewCoreWebView2InitializationCompleted

            ' Pumps messages until the initialisation handler runs; webView.CoreWebView2 is used
            ' just after, so this wait has to come first.
            While Not coreWebInitReadiness

                Application.DoEvents()

            End While
            AddHandler webView.CoreWebView2.NavigationCompleted, AddressOf WebViewCoreWebView2NavigationCompleted

            ' Reset before Navigate so the loop below waits for this navigation and not an earlier
            ' one.
            navigationReadiness = True
            webView.CoreWebView2.Navigate(NavigateStartSite)

            While navigationReadiness

                Application.DoEvents()

            End While

            Return True
        Catch ex As Exception

            Dim innerMessage = vbNewLine
            If ex.InnerException IsNot Nothing Then

                innerMessage += ex.InnerException.Message
            End If
            MessageBox.Show(ex.Message + innerMessage, "Initialize Error",
                      MessageBoxButtons.OK, MessageBoxIcon.Error)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Disposes the WebView2 control; any exception is shown and returned as False.
    ''' </summary>
    Public Function CloseViewer() As Boolean

        Try
            webView.Dispose()

            Return True
        Catch ex As Exception

            MessageBox.Show(ex.Message, "Initialize Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Starts signer.sign() in the page and pumps messages until the task has run to completion;
    ''' the script's result is not read.
    ''' </summary>
    Public Function CloseDocument() As Boolean

        Dim task As Task(Of String) = webView.ExecuteScriptAsync("signer.sign()")

        Do While task.Status <> TaskStatus.RanToCompletion
            Application.DoEvents()

        Loop
        Return True

    End Function
    ''' <summary>
    ''' Converts the bytes to base64 and substitutes the quoted string for the {Data} placeholder in
    ''' loadDocument.js, so the script receives a string literal.
    ''' </summary>
    Public Function OpenDocument(Data As Byte()) As Boolean
        Try
            Dim b64 = Convert.ToBase64String(Data)

            ' ms gets the unsigned bytes here, so SaveDocument returns the original document if
            ' nothing was stamped.
            ms = New IO.MemoryStream(Data)
            ms.Position = 0
            Dim sc As String = File.ReadAllText(RootFolder + "\Web\loadDocument.js")
            sc = sc.Replace("{Data}", """" & b64 & """")

            webView.ExecuteScriptAsync(sc)

            ' Both scripts are only started, not awaited, so OpenDocument returns True before the
            ' page has loaded the PDF.
            webView.ExecuteScriptAsync("signer.start()")

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Initialize Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' -1 means a signing round is pending, 1 that FireSignature handling succeeded, 0 that it
    ''' failed or repeated the previous message.
    ''' </summary>
    Dim saveReadiness As Integer = -1
    ''' <summary>
    ''' Decoded bytes of the page's Data field, set by OpenSignFromData and cleared by OpenSign.
    ''' </summary>
    Dim documentBaseInfo As Byte()

    ''' <summary>
    ''' Triggers the page's DocumentInfos script, waits until saveReadiness leaves -1, then returns
    ''' ms; it does not tell 1 from 0, so a failed round still returns whatever ms held.
    ''' </summary>
    Public Function SaveDocument(ByRef Data As Byte()) As Boolean
        Try
            ' WndProc runs OpenSign synchronously, and OpenSign sets saveReadiness to -1 before
            ' the loop below checks it.
            SendMessage(Me.Handle, WM_CHECK_DATA, 0, 0)

            ' Only the FireSignature branch of OnWebMessageReceived, or TimestampDocument meeting
            ' a repeated message, moves saveReadiness off -1, so this blocks until the page posts
            ' FireSignature.
            While saveReadiness = -1
                Application.DoEvents()

            End While
            Data = ms.ToArray

            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Initialize Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Handles WM_CHECK_DATA by running OpenSign, then passes every message, that one included, to
    ''' the base form.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If m.Msg = WM_CHECK_DATA Then
            signOpened = OpenSign()
        End If
        MyBase.WndProc(m)

    End Sub
    ''' <summary>
    ''' Parses each web message as JSON and branches on its type field; an unknown type is ignored
    ''' and a parse error is shown in a message box.
    ''' </summary>
    Private Async Sub OnWebMessageReceived(sender As Object, e As Microsoft.Web.WebView2.Core.CoreWebView2WebMessageReceivedEventArgs)

        ' Posting to the UI context runs the lambda after this handler has returned, so the
        ' message-pumping loops and modal dialogs started below do not run inside the WebView2
        ' callback.
        System.Threading.SynchronizationContext.Current.Post(New Threading.SendOrPostCallback(
        Sub(state)
            Try

                Dim jsonMessage As JObject = JObject.Parse(e.WebMessageAsJson)
                Dim mType = jsonMessage.Item("type").ToString

                Select Case mType
                    Case "FireSignature"

                        Try
                            ' Marks the round as pending before ms is replaced, so a SaveDocument
                            ' wait keeps blocking until this branch ends.
                            saveReadiness = -1
                            OpenSignFromData(jsonMessage)
                            ' After Add the count is at least 1, so TimestampDocument always runs;
                            ' it gets the first entry, which is a DocumentInfos message still held
                            ' from earlier, or else this FireSignature message.
                            SignatureObjects.Add(jsonMessage)

                            If SignatureObjects.Count > 0 Then
                                TimestampDocument(SignatureObjects(0))
                                SignatureObjects.Clear()
                            End If


                            ' Set only after TimestampDocument returns, by which time the dialogs
                            ' and the write into ms have finished; any exception lands in the
                            ' Catch and sets 0.
                            saveReadiness = 1
                        Catch ex As Exception
                            saveReadiness = 0

                        End Try

                    Case "DocumentInfos"
                        Dim fileName As String = jsonMessage.Item("FileName")
                        If fileName.Contains("file://") Then
                            SignatureObjects.Clear()

                            SignatureObjects.Add(jsonMessage)

                            ' SendMessage runs OpenSign through WndProc before it returns.
                            SendMessage(Me.Handle, WM_CHECK_DATA, 0, 0)
                        End If

                End Select

            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        End Sub), Nothing)


    End Sub



    ''' <summary>
    ''' Clears documentBaseInfo, marks a round as pending and runs DocumentInfos.js in the page,
    ''' pumping messages until the script task has run to completion.
    ''' </summary>
    Private Function OpenSign() As Boolean
        Dim documentInfos As String
        saveReadiness = -1
        documentBaseInfo = Nothing

        documentInfos = File.ReadAllText(RootFolder + "\Web\DocumentInfos.js")

        Dim task = webView.ExecuteScriptAsync(documentInfos)

        Do While task.Status <> TaskStatus.RanToCompletion
            Application.DoEvents()

        Loop
        Return True

    End Function
    ''' <summary>
    ''' Page messages waiting for TimestampDocument; cleared when a DocumentInfos message arrives
    ''' and after each FireSignature round.
    ''' </summary>
    Dim SignatureObjects As List(Of JObject) = New List(Of JObject)
    ''' <summary>
    ''' It runs to the end before returning, so ms is already replaced when TimestampDocument reads
    ''' it, and an error reaches the caller's Catch.
    ''' </summary>
    Private Sub OpenSignFromData(documentInfosJson As JObject)

        ' The page sends the current PDF as base64 in Data, and it replaces ms so the stamp goes
        ' onto the version the viewer shows.
        documentBaseInfo = System.Convert.FromBase64String(documentInfosJson.Item("Data").ToString)

        ms = New IO.MemoryStream(documentBaseInfo)
    End Sub

    ''' <summary>
    ''' Last message TimestampDocument fully processed; one that is Equal to it ends the call with
    ''' saveReadiness 0 and nothing is stamped again.
    ''' </summary>
    Dim oldJObject As New JObject
    ''' <summary>
    ''' The signing dialogs and the save into ms finish before the caller sets saveReadiness, and an
    ''' error reaches the caller's Catch, which sets it to 0.
    ''' </summary>
    Private Sub TimestampDocument(documentInfosJson As JObject)


        saveReadiness = -1
        ' A message Equal to the last processed one is not handled twice; it only reports 0.
        If (documentInfosJson.Equals(oldJObject)) Then
            saveReadiness = 0
            Return
        End If

        ' Only messages whose Rect text contains Timestamp continue; others return with
        ' saveReadiness -1 and oldJObject unchanged, and the caller then sets 1.
        If Not documentInfosJson.ContainsKey("Rect") OrElse Not CType(documentInfosJson.Item("Rect"), String).IndexOf("Timestamp") >= 0 Then Return


        Dim rectLeft = Convert.ToInt32(CType(documentInfosJson.Item("Rect_left"), String))
        Dim rectTop = Convert.ToInt32(CType(documentInfosJson.Item("Rect_top"), String))
        Dim Page = CType(documentInfosJson.Item("Page_id"), Integer)

        ' CropRect values are floored to whole units, so 100.7 becomes 100, before they are
        ' compared with the annotation rectangles.
        Dim dLeft = Convert.ToInt32(Math.Floor(CType(documentInfosJson.Item("CropRect").Item(0), Single)))
        Dim dTop = Convert.ToInt32(Math.Floor(CType(documentInfosJson.Item("CropRect").Item(1), Single)))
        Dim dRight = Convert.ToInt32(Math.Floor(CType(documentInfosJson.Item("CropRect").Item(2), Single)))
        Dim dBottom = Convert.ToInt32(Math.Floor(CType(documentInfosJson.Item("CropRect").Item(3), Single)))

        ' Opens the current ms in PdfSharp, and the loop looks for the first annotation on Page_id
        ' whose rectangle, widened by one unit each way, holds the crop rectangle.
        Dim pdfDoc = PdfSharp.Pdf.IO.PdfReader.Open(ms)
        For annotIndex = 0 To pdfDoc.Pages(Page).Annotations.Count - 1
            Dim annotated As PdfSharp.Pdf.PdfRectangle = pdfDoc.Pages(Page).Annotations(annotIndex).Rectangle
            ' With annotation X1 = 100.4 and X2 = 250.2 the bounds are Floor(99.4) = 99 and
            ' Floor(251.2) = 251, so crop left 100 and right 250 match; the Y bounds work the same
            ' way against Y1 and Y2.
            If dLeft < Math.Floor(annotated.X1 - 1) OrElse dRight > Math.Floor(annotated.X2 + 1) OrElse dTop < Math.Floor(annotated.Y1 - 1) OrElse dBottom > Math.Floor(annotated.Y2 + 1) Then
                Continue For
            End If


            Dim annot As PdfSharp.Pdf.Annotations.PdfAnnotation = pdfDoc.Pages(Page).Annotations(annotIndex)


            ' The signing form is placed at the left edge, its bottom on the bottom of the primary
            ' screen's working area.
            Dim signForm = New FormSign
            signForm.Top = Screen.PrimaryScreen.WorkingArea.Bottom - signForm.Height
            signForm.Left = 0


            signForm.Caption = "Signieren"
            signForm.SignedBy = "Gezeichnet durch"


            ' The signer's first and last name from infoData are the fallback when the page gives
            ' no signer.
            Dim iniFileinfos = New Ini.IniFile
            iniFileinfos.Text = infoData
            Dim XG_Vorname = iniFileinfos.ReadString("signer", "XG_Vorname", "")
            Dim XG_Nachname = iniFileinfos.ReadString("signer", "XG_Nachname", "")


            Dim signerName As String = ""

            Dim signerFromData As String = documentInfosJson.Item("SignerName")
            ' Takes the name between a leading "Angemeldet als " (15 characters) and " Abmelden";
            ' for "Angemeldet als ABC Abmelden", ix = 0 and lx = 18, so the length is 18 - 0 - 15
            ' = 3 and the name is "ABC".
            If signerFromData.IndexOf("Angemeldet als ") = 0 Then
                Dim ix = signerFromData.IndexOf("Angemeldet als ")
                Dim lx = signerFromData.IndexOf(" Abmelden")

                If ix > -1 AndAlso lx > -1 AndAlso lx > ix Then
                    Dim signerToSet = signerFromData.Substring(ix + "Angemeldet als ".Length, lx - ix - "Angemeldet als ".Length)
                    signerName = signerToSet
                    signerToSet = Nothing
                End If
            End If

            ' A name taken from the page wins; otherwise the INI names are joined with a space,
            ' which gives a single space when both are empty.
            If signerName <> "" Then
                signForm.inkSecureSignature1.Signer = signerName
            Else

                signForm.inkSecureSignature1.Signer = XG_Vorname + " " + XG_Nachname
            End If

            ' Modal, so this method waits here until the user has finished signing or closed the
            ' form.
            signForm.ShowDialog()

            ' No printed bitmap means no signature was made, and the loop moves on to the next
            ' annotation.
            If signForm.mPrintBitmap Is Nothing Then
                signForm.Dispose()
                Continue For
            End If


            Dim signatureBitmap = signForm.mPrintBitmap


            ' The signature is made transparent and encoded as PNG so it keeps its transparency
            ' when PdfSharp draws it over the page.
            Dim tbm = FormSign.MakeTransparent(signatureBitmap)

            Dim imageStream As New System.IO.MemoryStream
            tbm.Save(imageStream, System.Drawing.Imaging.ImageFormat.Png)
            imageStream.Position = 0
            ' XGraphics draws on top of the existing page content, and the saved state is restored
            ' after the image.
            Dim GFX = PdfSharp.Drawing.XGraphics.FromPdfPage(pdfDoc.Pages(Page))

            Dim gState = GFX.Save


            Dim importedimage = PdfSharp.Drawing.XImage.FromStream(imageStream)
            imageStream.Close()
            imageStream.Dispose()

            Dim rect = New PdfSharp.Drawing.XRect
            Dim factor As Double = 1

            ' Both branches scale the image to the annotation's width and keep its aspect ratio: a
            ' 300 by 100 point image in a 150 wide field gets factor 0.5 and is drawn 150 by 50.
            If importedimage.PointWidth <= annotated.Width Then
                factor = annotated.Width / importedimage.PointWidth

                ' XGraphics counts Y from the top of the page, while the PDF rectangle counts from
                ' the bottom, so the top edge is page height minus Y1 minus the field height, for
                ' example 842 - 100 - 40 = 702.
                rect = New PdfSharp.Drawing.XRect(annotated.X1, pdfDoc.Pages(Page).Height - annotated.Y1 - annotated.Height, importedimage.PointWidth * factor, importedimage.PointHeight * factor)
            ElseIf importedimage.PointWidth > annotated.Width Then
                factor = annotated.Width / importedimage.PointWidth
                rect = New PdfSharp.Drawing.XRect(annotated.X1, pdfDoc.Pages(Page).Height - annotated.Y1 - annotated.Height, importedimage.PointWidth * factor, importedimage.PointHeight * factor)

            End If
            ' Moves the image up by half its own height, so a 50 point high image starting at 702
            ' starts at 677.
            rect.Location = New PdfSharp.Drawing.XPoint(rect.Location.X, rect.Location.Y - rect.Height / 2)


            GFX.DrawImage(importedimage, rect)

            GFX.Restore(gState)
            GFX.Dispose()

            ' The ink XML and the bitmap are kept for the encrypted annotations that
            ' CloseDocumentStart adds.
            AppendSignature(signForm.inkSecureSignature1.Value.ToString, signForm.mPrintBitmap)


            ' Removes the field, so the saved PDF shows the stamp without the field over it.
            pdfDoc.Pages(Page).Annotations.Remove(annot)

            ' A new stream replaces ms after the field, and the viewer is reloaded with the
            ' stamped PDF. A click matches one field, so the loop ends after it.
            Me.ms = New MemoryStream
            pdfDoc.Save(Me.ms)
            ms.Position = 0
            Dim b64 = Convert.ToBase64String(ms.ToArray)

            Dim sc As String = System.IO.File.ReadAllText(RootFolder + "\Web\loadDocument.js")
            sc = sc.Replace("{Data}", """" & b64 & """")
            webView.CoreWebView2.ExecuteScriptAsync(sc)

            annot = Nothing
            signForm.Dispose()
            signForm = Nothing
            iniFileinfos = Nothing
            XG_Vorname = Nothing
            XG_Nachname = Nothing
            signerName = Nothing
            signerFromData = Nothing
            signatureBitmap = Nothing
            tbm = Nothing
            imageStream = Nothing
            GFX = Nothing
            gState = Nothing
            importedimage = Nothing
            rect = Nothing
            factor = Nothing
            b64 = Nothing
            sc = Nothing
            Exit For

        Next


        ' Recorded only when the method gets this far, so the early returns above leave the
        ' previous value.
        oldJObject = documentInfosJson


        pdfDoc = Nothing

    End Sub

    ''' <summary>
    ''' Result of the last OpenSign run through WndProc.
    ''' </summary>
    Private signOpened As Boolean

    ''' <summary>
    ''' Repeats save, seal and send until the upload succeeds or the user agrees to close without
    ''' it; the certificate or signature steps failing end the handler with a message and no upload.
    ''' </summary>
    Private Sub CloseDocumentStart(sender As Object, e As EventArgs)
        Dim documentClosed As Boolean = False

        While Not documentClosed

            Dim udf = New Ini.IniFile()
            Dim signData As Byte() = System.Text.Encoding.UTF8.GetBytes("")

            Dim iniFileinfos = New Ini.IniFile
            ' The header sent as UDF copies the signer fields from this INI data and adds
            ' IsExecuted True and the computer name.
            iniFileinfos.Text = infoData + "\udfcommands\udf.ini"

            udf.Append(iniFileinfos, False)

            udf.WriteInteger("signer", "XG_ID", iniFileinfos.ReadInteger("signer", "XG_ID", 0))
            udf.WriteString("signer", "XG_Vorname", iniFileinfos.ReadString("signer", "XG_Vorname", ""))
            udf.WriteString("signer", "XG_Nachname", iniFileinfos.ReadString("signer", "XG_Nachname", ""))
            udf.WriteString("signer", "XG_Mailadresse", iniFileinfos.ReadString("signer", "XG_Mailadresse", ""))
            udf.WriteBool("Signature", "IsExecuted", True)
            udf.WriteString("Computer", "Name", SystemInformation.ComputerName)


            Dim message As String = "Benutzer " + iniFileinfos.ReadString("signer", "XG_Vorname", "") +
                                    " " + iniFileinfos.ReadString("signer", "XG_Nachname", "") + " aus " +
                                    iniFileinfos.ReadString("signer", "XG_Mailadresse", "") +
                                    " hat das Dokument mit der ID " + iniFileinfos.ReadInteger("signer", "XG_ID", 0).ToString() + vbNewLine


            Dim folderconfig = iniFileinfos.ReadString("PrinterSender", "Folder", "")
            Dim useIPv6 = iniFileinfos.ReadBool("PrinterSender", "UseIPv6", True)

            ' An empty PrinterSender MessageHost falls back to the Connection WCF_SignService
            ' entry.
            MessageHost = iniFileinfos.ReadString("PrinterSender", "MessageHost", "")
            If MessageHost.Trim = "" Then
                MessageHost = iniFileinfos.ReadString("Connection", "WCF_SignService", "")
            End If
            MessagePort = iniFileinfos.ReadString("Connection", "WCF_Receiver1", "")
            Dim strTimeOut = iniFileinfos.ReadString("Connection", "WCF_Timeout", "")

            Dim pdfData As Byte() = Nothing


            ' SaveDocument blocks until the page has answered a signing round; a failure leaves
            ' pdfData Nothing.
            Try

                SaveDocument(pdfData)
            Catch ex As Exception
                MessageBox.Show(Me, "Dokument konnte nicht gespeichert werden." + ex.Message, "Ablage failed")
            End Try

            Dim pdfDoc = New PDFDocument("YOUR_PDFONE_LICENSE_KEY")


            pdfDoc.Load(pdfData)

            pdfDoc.DocInfo.Title = "Sign-App: " + strTimeOut
            pdfDoc.DocInfo.Author = "Zenmevio Signature-App"
            pdfDoc.DocInfo.Subject = "Durchgeführte Signaturen und Zeitstempel"
            pdfDoc.DocInfo.Creator = "Velnotor Signaturserver"

            ' The certificate is loaded from pfxFileName with the key set stored in AppConstants.
            Dim cert = New System.Security.Cryptography.X509Certificates.X509Certificate2(pfxFileName, AppConstants.CertificatePassword, System.Security.Cryptography.X509Certificates.X509KeyStorageFlags.DefaultKeySet)

            ' Each stored signature's XML is encrypted with XmlSigner and stored as the content of
            ' a hidden, non-viewable stamp annotation, one per signature made in the session.
            For i = 0 To SignatureDatas.Count - 1
                Try

                    Dim rsp = CType(cert.PublicKey.Key, System.Security.Cryptography.RSACryptoServiceProvider)

                    Dim aes = XmlSigner.Encrypt(SignatureDatas(i).dataXML, AppConstants.SignatureKey)

                    Dim ann = New PDFStampAnnot
                    ann.Visible = False
                    ann.Flag = PDFAnnotFlags.PDF_FLAG_HIDDEN Or PDFAnnotFlags.PDF_FLAG_NOVIEW
                    ann.Content = aes
                    pdfDoc.AddAnnot(ann)

                Catch ex As Exception
                    MessageBox.Show(ex.Message, Application.ProductName,
                        MessageBoxButtons.OK, MessageBoxIcon.Error)

                    ' Leaves the whole handler, so an encryption failure skips the upload and the
                    ' close prompt.
                    Return
                End Try

            Next

            Try
                ' The PDFOne signature is built from the same certificate file and password as the
                ' one loaded above.
                Dim newSig = New PDFSignature(pfxFileName, AppConstants.CertificatePassword, "Signatur", "Ich bin der Abfeuerer",
                                              "Berlin", 1)
                pdfDoc.AddSignature(newSig)

            Catch ex As Exception
                MessageBox.Show(ex.Message, Application.ProductName,
                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            ' Encrypts the output with 256-bit AES and grants only accessibility access and
            ' low-quality printing.
            pdfDoc.Security.Enabled = True
            pdfDoc.Security.Level = PDFEncryptionLevel.PDF_ENCRYPTION_LEVEL_256AES
            pdfDoc.Security.UserPermissions = PDFUserPermissions.PDF_USER_PERMISSIONS_ACCESSIBILTY Or PDFUserPermissions.PDF_USER_PERMISSIONS_PRINT_LOW_QUALITY
            pdfDoc.OpenAfterCreate = False

            Dim DocNewPDF As Byte() = Nothing
            pdfDoc.Save(DocNewPDF)

            pdfDoc.Close()
            pdfDoc.Dispose()

            ' With no host or port configured nothing is sent, documentClosed stays False, and the
            ' user is asked below.
            If MessageHost <> "" AndAlso MessagePort <> "" Then
                Dim intport As Integer = 0

                If Int32.TryParse(MessagePort, intport) Then

                    If FormDocumentPDF.Send(MessageHost, intport, folderconfig, useIPv6, udf.Text, DocNewPDF, signData) Then

                        MessageBox.Show("Alle Dokumente wurden hochgeladen und können abgerufen werden. Das Dokument wird geschlossen", "Alles erledigt", MessageBoxButtons.OK, MessageBoxIcon.Information)

                        documentClosed = True
                        Me.Close()
                        MyBase.Dispose()
                    Else
                        documentClosed = False
                        MessageBox.Show("Sende-Fehler", "Alles erledigt", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Else
                    documentClosed = False
                    MessageBox.Show("Konnte Port " + MessagePort, "Alles erledigt", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If


            ' Answering No repeats the loop, which saves, seals and tries the upload again from
            ' the start.
            If documentClosed = False Then
                Dim res2 = MessageBox.Show("Leider konnte die Verbindung zum Signserver nicht hergestellt werden. Möchten Sie dennoch das Dokument schließen? Allerdings können wir dann eine Kopie und die Signaturen nicht an Sie retournieren.", "Achtung, Dokument schließen", MessageBoxButtons.YesNo, MessageBoxIcon.Question)


                If res2 = Windows.Forms.DialogResult.Yes Then
                    documentClosed = True
                    Me.Close()
                    MyBase.Dispose()
                End If


            End If

        End While

    End Sub


    ''' <summary>
    ''' Sends only the header, marked IsExecuted False with the PrinterSender databuffer as
    ''' XG_Daten, after the user confirms closing without signing.
    ''' </summary>
    Private Sub CloseDocumentVorab(sender As Object, e As EventArgs)
        Dim closeResult = MessageBox.Show("Das Dokument wurde noch nicht übertragen. Möchten Sie das Dokument wirklich ohne Übertragung schließen? Dann wird das Dokument nicht isigniert und mit einem Zeitstempel versehen an den Server übertragen.", "Achtung, Dokument schließen", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If closeResult = Windows.Forms.DialogResult.No Then Return

        Dim iniFileinfos = New Ini.IniFile
        iniFileinfos.Text = infoData + "\udfcommands\udf.ini"

        Dim udf = New Ini.IniFile()

        udf.Append(iniFileinfos, False)

        udf.WriteInteger("signer", "XG_ID", iniFileinfos.ReadInteger("signer", "XG_ID", 0))
        udf.WriteString("signer", "XG_Vorname", iniFileinfos.ReadString("signer", "XG_Vorname", ""))
        udf.WriteString("signer", "XG_Nachname", iniFileinfos.ReadString("signer", "XG_Nachname", ""))
        udf.WriteString("signer", "XG_Mailadresse", iniFileinfos.ReadString("signer", "XG_Mailadresse", ""))
        udf.WriteString("Computer", "Name", SystemInformation.ComputerName)
        udf.WriteString("Signature", "XG_Daten", iniFileinfos.ReadString("PrinterSender", "databuffer", ""))
        udf.WriteBool("Signature", "IsExecuted", False)


        MessageHost = iniFileinfos.ReadString("PrinterSender", "MessageHost", "")
        If MessageHost.Trim = "" Then
            MessageHost = iniFileinfos.ReadString("Connection", "WCF_SignService", "")
        End If
        MessagePort = iniFileinfos.ReadString("Connection", "WCF_Receiver1", "")
        Dim useIPv6 = iniFileinfos.ReadBool("PrinterSender", "UseIPv6", True)
        Dim folderconfig = iniFileinfos.ReadString("PrinterSender", "Folder", "")

        If MessageHost <> "" AndAlso MessagePort <> "" Then
            Dim intport As Integer = 0

            If Int32.TryParse(MessagePort, intport) Then

                ' The Send result is ignored; only a port that is not a number stops the form from
                ' closing.
                FormDocumentPDF.Send(MessageHost, intport, folderconfig, useIPv6, udf.Text, Nothing, Nothing)

            Else

                MessageBox.Show("Konnte Port " + MessagePort, "Alles erledigt",
                             MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End If


        Me.Close()

    End Sub

    ''' <summary>
    ''' Concatenates two arrays into a new one; a 5-byte first and a 1-byte second give 6 bytes with
    ''' the second's byte at index 5.
    ''' </summary>
    Public Shared Function Combine(first As Byte(), second As Byte()) As Byte()
        Dim bytes As Byte() = New Byte(first.Length + second.Length - 1) {}
        Buffer.BlockCopy(first, 0, bytes, 0, first.Length)
        Buffer.BlockCopy(second, 0, bytes, first.Length, second.Length)
        Return bytes
    End Function

    ''' <summary>
    ''' Builds an AES-encrypted zip with a UDF entry and optional DOC and SIGN entries and writes it
    ''' to the host in one piece, showing a progress form meanwhile; any failure closes that form,
    ''' shows the error and returns False.
    ''' </summary>
    Public Shared Function Send(Host As String, Port As Integer, strTimeout As String, UseIPv6 As Boolean,
                                DataInfo As String,
                                PDFBinary As Byte(), XmlDoc As Byte()) As Boolean


        Dim frm As New FormSendMessage
        frm.Show()

        frm.Update()
        Dim client As System.Net.Sockets.TcpClient = Nothing

        ' The socket's address family must match the addresses DNS returns, or Connect fails for
        ' that list.
        If UseIPv6 Then
            client = New System.Net.Sockets.TcpClient(System.Net.Sockets.AddressFamily.InterNetworkV6)

        Else
            client = New System.Net.Sockets.TcpClient(System.Net.Sockets.AddressFamily.InterNetwork)

        End If

        Try
            ' The timeout text is read as milliseconds, and text that is not a number raises an
            ' error that the Catch turns into False.
            client.SendTimeout = Convert.ToInt32(strTimeout)
            Dim IPHostEntrys As IPHostEntry = System.Net.Dns.GetHostEntry(Host)

            client.Connect(IPHostEntrys.AddressList, Port)
            client.SendBufferSize = 2048


            Dim netStream As Net.Sockets.NetworkStream = client.GetStream()


            Dim utf8 As UTF8Encoding = New UTF8Encoding()
            Dim Bin = utf8.GetBytes(DataInfo)

            ' Appends one zero byte, so the UTF-8 header text ends with a terminator inside the
            ' UDF entry.
            Dim o As Byte() = New Byte(0) {}

            Bin = Combine(Bin, o)

            Dim PkgFile As New ZipFile
            PkgFile.CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression
            ' Deflate, as DotNetZip cannot read back BZip2 entries encrypted with AES.
            PkgFile.CompressionMethod = Ionic.Zip.CompressionMethod.Deflate
            PkgFile.Password = "YOUR_PACKAGE_PASSWORD"
            PkgFile.Encryption = Ionic.Zip.EncryptionAlgorithm.WinZipAes256

            PkgFile.AddEntry("UDF", Bin)
            If PDFBinary IsNot Nothing Then

                PkgFile.AddEntry("DOC", PDFBinary)
            End If
            If XmlDoc IsNot Nothing Then


                PkgFile.AddEntry("SIGN", XmlDoc)
            End If

            Dim ms As New IO.MemoryStream
            PkgFile.Save(ms)
            PkgFile.Dispose()
            ms.Position = 0
            ' The zip is written whole and the stream closed, with no reply read from the server.
            netStream.Write(ms.ToArray, 0, ms.Length)
            netStream.Close()
            netStream.Dispose()
            frm.Close()
            frm.Dispose()
            Return True
        Catch ex As Exception
            frm.Close()
            frm.Dispose()
            MessageBox.Show(ex.Message, "UDF-Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Load builds the browser, and since OpenViewer blocks until navigation finishes, the page is
    ''' loaded before Shown runs OpenDocument.
    ''' </summary>
    Private Sub FormDocumentPDF_Load(sender As Object, e As EventArgs)

        OpenViewer()

    End Sub

    ''' <summary>
    ''' Disposes the browser when the form closes.
    ''' </summary>
    Private Sub FormDocumentPDF_FormClosing(sender As Object, e As FormClosingEventArgs)

        CloseViewer()

    End Sub


    ''' <summary>
    ''' Sends documentData, set by the form's owner before showing it, into the viewer.
    ''' </summary>
    Private Sub FormDocumentPDF_Shown(sender As Object, e As EventArgs)

        OpenDocument(documentData)

    End Sub

    ''' <summary>
    ''' Matrix33 scales the alpha channel, so opacity 0.5 halves every pixel's alpha; any error is
    ''' shown and gives Nothing.
    ''' </summary>
    Public Function SetImageOpacity(ByVal image As Image, ByVal opacity As Single) As Image
        Try
            'create a Bitmap the size of the image provided  
            Dim bmp As New Bitmap(image.Width, image.Height)

            'create a graphics object from the image  
            Using gfx As Graphics = Graphics.FromImage(bmp)

                'create a color matrix object  
                Dim matrix As New ColorMatrix()

                'set the opacity  
                matrix.Matrix33 = opacity

                'create image attributes  
                Dim attributes As New ImageAttributes()

                'set the color(opacity) of the image  
                attributes.SetColorMatrix(matrix, ColorMatrixFlag.[Default], ColorAdjustType.Bitmap)

                'now draw the image  
                gfx.DrawImage(image, New Rectangle(0, 0, bmp.Width, bmp.Height), 0, 0, image.Width, image.Height,
                              GraphicsUnit.Pixel, attributes)
            End Using

            Return bmp
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Holds fixed default values that GetMessageInfo overrides only in Message.
    ''' </summary>
    Public Class MessageInfo
        Public Property Message As String = "Init"
        Public Property Type As String = "Hello"
        Public Property Number As Integer = 10
        Public Property IsActive As Boolean = True

    End Class

    ''' <summary>
    ''' GetMessageInfo returns a MessageInfo whose Message holds the call time and whose other
    ''' fields keep their defaults.
    ''' </summary>
    Public Class DomManipulationDotnetInterop
        Function GetMessageInfo() As MessageInfo
            Dim result As New MessageInfo With {
                .Message = $"Called at {DateTime.Now}."
            }

            Return result
        End Function


    End Class

    Public Structure JsonObject
        Dim Key As String
        Dim Value As String
    End Structure
End Class
End Namespace
