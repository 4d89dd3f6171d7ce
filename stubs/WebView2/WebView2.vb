' Stand-in for the WebView2 browser control (Microsoft.Web.WebView2), which needs Windows and the Edge
' WebView2 runtime. It loads a page over HTTP(S) and shows its address and text; there is no script engine.
' The one-line box at the bottom posts its text on Enter, as the page's chrome.webview.postMessage would.
Imports System.IO
Imports System.Net.Http
Imports System.Text.RegularExpressions

Namespace Global.Microsoft.Web.WebView2.WinForms
    Public Class WebView2
        Inherits Control

        Public Property CoreWebView2 As Core.CoreWebView2

        ''' <summary>
        ''' Ignores environment and creates CoreWebView2 before returning, while WebView2 itself
        ''' initializes it asynchronously.
        ''' </summary>
        Public Function EnsureCoreWebView2Async(environment As Core.CoreWebView2Environment) As Task
            CoreWebView2 = New Core.CoreWebView2(Me)
            Return Task.CompletedTask
        End Function
    End Class
End Namespace

Namespace Global.Microsoft.Web.WebView2.Core
    Public Class CoreWebView2Environment
        Public Shared Function CreateAsync(browserExecutableFolder As String, userDataFolder As String, options As Object) As Task(Of CoreWebView2Environment)
            Directory.CreateDirectory(userDataFolder)
            Return Task.FromResult(New CoreWebView2Environment())
        End Function
    End Class

    Public Class CoreWebView2Settings
        Public Property AreDefaultContextMenusEnabled As Boolean = True
        Public Property AreDevToolsEnabled As Boolean = True
        Public Property IsZoomControlEnabled As Boolean = True
        Public Property IsStatusBarEnabled As Boolean = True
    End Class

    Public Class CoreWebView2WebMessageReceivedEventArgs
        Inherits EventArgs

        Private ReadOnly message As String
        Public ReadOnly Property Source As String

        Friend Sub New(source As String, message As String)
            Me.Source = source
            Me.message = message
        End Sub

        Public Function TryGetWebMessageAsString() As String
            Return message
        End Function
    End Class

    Public Class CoreWebView2
        ' The form's header covers the top 40 px of the view
        Private ReadOnly address As New Label With {.Dock = DockStyle.Top, .Height = 60, .TextAlign = ContentAlignment.BottomLeft, .ForeColor = Color.Gray}
        Private ReadOnly page As New Label With {.Dock = DockStyle.Fill, .ForeColor = Color.White}
        Private ReadOnly box As New TextBox With {.Dock = DockStyle.Bottom}
        Private ReadOnly scripts As New List(Of String)
        Public ReadOnly Property Settings As New CoreWebView2Settings()
        Public Event WebMessageReceived As EventHandler(Of CoreWebView2WebMessageReceivedEventArgs)

        Friend Sub New(view As Control)
            view.Controls.AddRange({page, box, address})
            AddHandler box.KeyDown, Sub(s, e)
                                        If e.KeyCode = Keys.Enter Then RaiseEvent WebMessageReceived(Me, New CoreWebView2WebMessageReceivedEventArgs(address.Text, box.Text))
                                    End Sub
        End Sub

        Public Function AddScriptToExecuteOnDocumentCreatedAsync(javaScript As String) As Task(Of String)
            ' Scripts are only stored and never run, while WebView2 runs each one on every new
            ' document.
            scripts.Add(javaScript)
            Return Task.FromResult(scripts.Count.ToString())
        End Function

        Public Async Sub Navigate(uri As String)
            address.Text = uri
            page.Text = ""
            Dim text As String
            Try
                Using client As New HttpClient()
                    ' Shows the response with its tags stripped and no scripts run, where WebView2
                    ' renders the page.
                    text = Regex.Replace(Await client.GetStringAsync(uri), "<[^>]*>", "").Trim()
                End Using
            Catch ex As Exception
                text = ex.Message
            End Try
            If address.Text = uri Then page.Text = text
        End Sub
    End Class
End Namespace
