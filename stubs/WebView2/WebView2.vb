' Stand-in for the browser control (namespace Microsoft.Web.WebView2.WinForms): a plain WinForms
' control with the members FormDocumentPDF calls, not the real product. It also plays the viewer
' page that viewer.html and sign.js make in a real browser: it keeps the PDF handed over by
' signer.load (loadDocument.js), lists the PDF's signature fields as buttons and posts the page's
' web messages (JSON) later on the UI thread.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json.Linq
Imports PdfSharp.Pdf.IO

Namespace Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits Control
        Implements ISupportInitialize

        Public Property AllowExternalDrop As Boolean
        Public Property CreationProperties As CoreWebView2CreationProperties
        Public Property DefaultBackgroundColor As Color
        Public Property ZoomFactor As Double = 1
        Public ReadOnly Property CoreWebView2 As CoreWebView2

        Public Event CoreWebView2InitializationCompleted As EventHandler(Of CoreWebView2InitializationCompletedEventArgs)
        Public Event WebMessageReceived As EventHandler(Of CoreWebView2WebMessageReceivedEventArgs)

        ' The page: the logged-in line (#user, empty unless a portal fills it), the page count and
        ' one button per signature field.
        Private ReadOnly user As New Label With {.Name = "user", .Dock = DockStyle.Top}
        Private ReadOnly pages As New Label With {.Name = "pages", .Dock = DockStyle.Top}
        Private ReadOnly fields As New FlowLayoutPanel With {.Name = "fields", .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown}
        Private data As Byte()

        Public Sub New()
            Controls.AddRange({fields, pages, user})
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>Runs a later on the UI thread, as the browser's events come.</summary>
        Friend Sub Later(a As Action)
            If Not IsHandleCreated Then CreateHandle()
            BeginInvoke(a)
        End Sub

        Public Function EnsureCoreWebView2Async(environment As CoreWebView2Environment) As Task
            Later(Sub()
                      _CoreWebView2 = New CoreWebView2(Me)
                      RaiseEvent CoreWebView2InitializationCompleted(Me, New CoreWebView2InitializationCompletedEventArgs)
                  End Sub)
            Return Task.FromResult(True)
        End Function

        ''' <summary>
        ''' Runs the calls of sign.js's signer object that the script makes: load("Base64") shows
        ''' that PDF, documentInfos() posts FireSignature with the current PDF, sign() posts
        ''' DocumentInfos with the page's address; start() has nothing left to do.
        ''' </summary>
        Public Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            For Each m As Match In Regex.Matches(javaScript, "signer\.(\w+)\((?:""([^""]*)"")?\)")
                Select Case m.Groups(1).Value
                    Case "load" : ShowDocument(Convert.FromBase64String(m.Groups(2).Value))
                    Case "documentInfos" : Post(New JObject From {{"type", "FireSignature"}, {"Data", Convert.ToBase64String(data)}})
                    Case "sign" : Post(New JObject From {{"type", "DocumentInfos"}, {"FileName", CoreWebView2.Source}})
                End Select
            Next
            Return Task.FromResult("null")
        End Function

        Private Sub Post(message As JObject)
            Dim json = message.ToString(Newtonsoft.Json.Formatting.None)
            Later(Sub() RaiseEvent WebMessageReceived(Me, New CoreWebView2WebMessageReceivedEventArgs With {.WebMessageAsJson = json}))
        End Sub

        Private Sub ShowDocument(pdf As Byte())
            data = pdf
            fields.Controls.Clear()
            Dim doc = PdfReader.Open(New MemoryStream(pdf), PdfDocumentOpenMode.Import)
            pages.Text = doc.PageCount & " Seite(n), Unterschriftsfelder:"
            For p = 0 To doc.PageCount - 1
                Dim page = doc.Pages(p)
                For Each a As PdfSharp.Pdf.Annotations.PdfAnnotation In page.Annotations
                    ' A widget holds its field's /FT and /T itself or in its /Parent.
                    Dim parent = a.Elements.GetDictionary("/Parent")
                    Dim field = If(a.Elements.ContainsKey("/FT") OrElse parent Is Nothing, a, parent)
                    If field.Elements.GetName("/FT") <> "/Sig" Then Continue For
                    Dim name = field.Elements.GetString("/T")
                    Dim r = a.Rectangle
                    Dim message As New JObject From {
                        {"type", "FireSignature"}, {"Rect", name}, {"Rect_left", CInt(r.X1)},
                        {"Rect_top", CInt(page.Height.Point - r.Y2)}, {"Page_id", p},
                        {"CropRect", New JArray(r.X1, r.Y1, r.X2, r.Y2)}}
                    Dim b As New Button With {.Name = name, .Text = "Seite " & (p + 1) & ": " & name, .AutoSize = True,
                                              .Enabled = name.Contains("Timestamp")}
                    AddHandler b.Click, Sub()
                                            message("SignerName") = user.Text
                                            message("Data") = Convert.ToBase64String(data)
                                            Post(message)
                                        End Sub
                    fields.Controls.Add(b)
                Next
            Next
        End Sub

    End Class

End Namespace
