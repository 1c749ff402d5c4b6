' Stand-in for the browser control's core (namespace Microsoft.Web.WebView2.Core): plain classes
' with the members FormDocumentPDF calls, not the real product. Events come later on the UI
' thread through the control; the viewer page itself is played by WinForms.WebView2.
Imports System.Threading.Tasks

Namespace Microsoft.Web.WebView2.Core

    Public Class CoreWebView2Environment
        Public Shared Function CreateAsync(browserExecutableFolder As String, userDataFolder As String) As Task(Of CoreWebView2Environment)
            ' Both folders are ignored and the task is already complete. WebView2's CreateAsync
            ' sets up the user data folder and fails when no WebView2 Runtime is found.
            Return Task.FromResult(New CoreWebView2Environment)
        End Function
    End Class

    Public Class CoreWebView2CreationProperties
    End Class

    Public Class CoreWebView2
        Private ReadOnly view As WinForms.WebView2
        Friend Sub New(view As WinForms.WebView2)
            Me.view = view
        End Sub

        Public ReadOnly Property Settings As New CoreWebView2Settings
        Public ReadOnly Property Profile As New CoreWebView2Profile
        Public ReadOnly Property IsDefaultDownloadDialogOpen As Boolean
        Public Event IsDefaultDownloadDialogOpenChanged As EventHandler(Of Object)
        Public Event ScriptDialogOpening As EventHandler(Of CoreWebView2ScriptDialogOpeningEventArgs)
        Public Event NavigationCompleted As EventHandler(Of CoreWebView2NavigationCompletedEventArgs)

        ''' <summary>The scripts kept for every new document (sign.js); the page plays them.</summary>
        Friend ReadOnly Scripts As New List(Of String)
        Friend ReadOnly Filters As New List(Of String)
        Friend Source As String = ""

        Public Function AddScriptToExecuteOnDocumentCreatedAsync(javaScript As String) As Task(Of String)
            Scripts.Add(javaScript)
            Return Task.FromResult(Scripts.Count.ToString)
        End Function

        Public Sub AddWebResourceRequestedFilter(uri As String, resourceContext As CoreWebView2WebResourceContext)
            Filters.Add(uri)
        End Sub

        Public Sub OpenDevToolsWindow()
        End Sub

        Public Sub CloseDefaultDownloadDialog()
        End Sub

        Public Sub Navigate(uri As String)
            Source = uri
            ' Only the address is recorded and NavigationCompleted is raised later. Nothing is
            ' loaded and no other navigation event comes, unlike WebView2.
            view.Later(Sub() RaiseEvent NavigationCompleted(Me, New CoreWebView2NavigationCompletedEventArgs))
        End Sub

        Public Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            Return view.ExecuteScriptAsync(javaScript)
        End Function
    End Class

    Public Class CoreWebView2Profile
        Public Function ClearBrowsingDataAsync() As Task
            ' Completes at once and clears nothing, whereas WebView2 clears the profile's browsing
            ' data.
            Return Task.FromResult(True)
        End Function
    End Class

    Public Class CoreWebView2Settings
        Public Property HiddenPdfToolbarItems As CoreWebView2PdfToolbarItems
        Public Property AreDefaultContextMenusEnabled As Boolean = True
        Public Property AreDefaultScriptDialogsEnabled As Boolean = True
        Public Property IsWebMessageEnabled As Boolean = True
        Public Property IsStatusBarEnabled As Boolean = True
        Public Property AreHostObjectsAllowed As Boolean = True
        Public Property IsZoomControlEnabled As Boolean = True
        Public Property IsBuiltInErrorPageEnabled As Boolean = True
        Public Property AreDevToolsEnabled As Boolean = True
        Public Property IsScriptEnabled As Boolean = True
        Public Property AreBrowserAcceleratorKeysEnabled As Boolean = True
    End Class

    <Flags>
    Public Enum CoreWebView2PdfToolbarItems
        None = 0
        Save = 1
        Print = 2
        SaveAs = 4
        ZoomIn = 8
        ZoomOut = 16
        Rotate = 32
        FitPage = 64
        PageLayout = 128
        Bookmarks = 256
        PageSelector = 512
        Search = 1024
        FullScreen = 2048
        MoreSettings = 4096
    End Enum

    Public Enum CoreWebView2WebResourceContext
        All
    End Enum

    Public Class CoreWebView2InitializationCompletedEventArgs
        Inherits EventArgs
        Public Property InitializationException As Exception
    End Class

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs
    End Class

    Public Class CoreWebView2WebMessageReceivedEventArgs
        Inherits EventArgs
        Public Property WebMessageAsJson As String
    End Class

    Public Class CoreWebView2ScriptDialogOpeningEventArgs
        Inherits EventArgs
        Public Property DefaultText As String
        Public Property Kind As String
        Public Property Message As String
        Public Property ResultText As String
        Public Property Uri As String
    End Class

End Namespace
