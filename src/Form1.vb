Imports System.IO
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Drawing.Drawing2D
Imports System.Net.Http
Imports Newtonsoft.Json.Linq

''' <summary>
''' The form builds its whole interface in code at load time rather than through the designer, then
''' hosts a single web page and talks to it through web messages.
''' </summary>
Public Class Form1
    ' Our win32 constants
    ' These constants are used to handle the dragging of the window without a titlebar
    Const WM_NCLBUTTONDOWN As Integer = &HA1
    ''' <summary>
    ''' Sent together, these two values make Windows treat a mouse press as a press on a caption
    ''' bar, so the system runs its normal move loop for the borderless form.
    ''' </summary>
    Const HTCAPTION As Integer = 2

    ' App Version
    Const APP_VERSION As String = "1.0.1"

    ' Our win32 functions
    ' These handle dragging the window without a titlebar
    Declare Function ReleaseCapture Lib "user32.dll" Alias "ReleaseCapture" () As Boolean
    ''' <summary>
    ''' Only the window handle and the hit-test code in wParam matter for dragging; lParam is always
    ''' passed as 0.
    ''' </summary>
    Declare Function SendMessage Lib "user32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    ''' <summary>
    ''' These controls are created in Form1_Load and stay Nothing until it has run.
    ''' </summary>
    Private webView As WebView2
    Private headerPanel As Panel
    Private logoLabel As Label
    Private titleLabel As Label
    Private closeButton As Button
    Private minimizeButton As Button
    
    ''' <summary>
    ''' Shared by the header panel, both labels and the page's "drag" message. ReleaseCapture first
    ''' drops the mouse capture the clicked control took on the press, which lets the caption
    ''' message start a move; only the left button drags.
    ''' </summary>
    Private Sub Header_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            ReleaseCapture()
            SendMessage(Handle, WM_NCLBUTTONDOWN, HTCAPTION, 0)
        End If
    End Sub
    
    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Application.Exit ends the whole message loop, not just this form.
        Application.Exit()
    End Sub
    
    Private Sub MinimizeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        WindowState = FormWindowState.Minimized
    End Sub

    ''' <summary>
    ''' Setup order matters: the window stays invisible while the chrome and the WebView2 are built
    ''' and configured, and is revealed only after navigation starts; the version check runs last.
    ''' </summary>
    Private Async Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Hide form during setup to prevent flash
        Me.Opacity = 0

        FormBorderStyle = FormBorderStyle.None
        ' The corner arcs below read Width and Height, so the size must be set before the region
        ' is built.
        Size = New Size(320, 350)
        StartPosition = FormStartPosition.CenterScreen
        BackColor = ColorTranslator.FromHtml("#111111")
        Padding = New Padding(0)

        ' Rounded corners for the window
        Dim windowPath As New GraphicsPath()
        ' Each arc is a quarter circle in a 20x20 box (radius 10). At width 320 and height 350 the
        ' right boxes start at x=300 and the bottom ones at y=330, and CloseAllFigures joins the
        ' arcs with straight edges.
        windowPath.AddArc(0, 0, 20, 20, 180, 90)
        windowPath.AddArc(Width - 20, 0, 20, 20, 270, 90)
        windowPath.AddArc(Width - 20, Height - 20, 20, 20, 0, 90)
        windowPath.AddArc(0, Height - 20, 20, 20, 90, 90)
        windowPath.CloseAllFigures()
        ' The region clips both painting and mouse hit testing, so the corners are cut out of the
        ' window itself.
        Region = New Region(windowPath)
        windowPath.Dispose()

        ' Panel to hold the WebView2
        Dim webViewHost As New Panel()
        webViewHost.Dock = DockStyle.Fill
        webViewHost.BackColor = ColorTranslator.FromHtml("#111111")
        Controls.Add(webViewHost)

        Dim headerFont As String = "Poppins"
        Dim logoText As String = "🍡"
        Dim titleText As String = "portal.example"
        Dim closeText As String = "✕"
        Dim minimizeText As String = "—"

        headerPanel = New Panel()
        headerPanel.Dock = DockStyle.Top
        headerPanel.Height = 40
        headerPanel.BackColor = ColorTranslator.FromHtml("#1E1E1E")
        webViewHost.Controls.Add(headerPanel)
        ' Mouse events over a child label go to the label, not the panel, so both labels get the
        ' same handler; the buttons do not, so their clicks still work.
        AddHandler headerPanel.MouseDown, AddressOf Header_MouseDown

        logoLabel = New Label()
        logoLabel.Text = logoText
        logoLabel.Font = New Font("Segoe UI Emoji", 8, FontStyle.Regular)
        logoLabel.ForeColor = ColorTranslator.FromHtml("#F8BEE7")
        ' Fixed pixel layout: the 16px logo spans x=8 to 24, and the title starts at x=28, four
        ' pixels to its right.
        logoLabel.Location = New Point(8, 13)
        logoLabel.Size = New Size(16, 16)
        logoLabel.Cursor = Cursors.Default
        logoLabel.BackColor = Color.Transparent
        headerPanel.Controls.Add(logoLabel)
        AddHandler logoLabel.MouseDown, AddressOf Header_MouseDown

        titleLabel = New Label()
        titleLabel.Text = titleText
        titleLabel.Font = New Font(headerFont, 8.5, FontStyle.Regular)
        titleLabel.ForeColor = ColorTranslator.FromHtml("#FEFEFE")
        titleLabel.Location = New Point(28, 12)
        titleLabel.Size = New Size(180, 20)
        titleLabel.Cursor = Cursors.Default
        titleLabel.BackColor = Color.Transparent
        headerPanel.Controls.Add(titleLabel)
        AddHandler titleLabel.MouseDown, AddressOf Header_MouseDown

        ' Close button
        closeButton = New Button()
        closeButton.Text = closeText
        closeButton.Font = New Font("Segoe UI", 8.5, FontStyle.Regular)
        closeButton.ForeColor = ColorTranslator.FromHtml("#808080")
        closeButton.BackColor = Color.Transparent
        closeButton.FlatStyle = FlatStyle.Flat
        closeButton.FlatAppearance.BorderSize = 0
        ' The transparent hover and press colors stop the flat button from flashing a background;
        ' hover feedback comes only from the ForeColor handlers below.
        closeButton.FlatAppearance.MouseOverBackColor = Color.Transparent
        closeButton.FlatAppearance.MouseDownBackColor = Color.Transparent
        closeButton.Size = New Size(28, 28)
        ' At width 320 the close button spans x=286 to 314, and the minimize button at Width-64
        ' spans 256 to 284, leaving a 2px gap.
        closeButton.Location = New Point(Width - 34, 6)
        closeButton.Cursor = Cursors.Hand
        ' With TabStop off, neither button takes keyboard focus when the form opens.
        closeButton.TabStop = False
        headerPanel.Controls.Add(closeButton)
        AddHandler closeButton.Click, AddressOf CloseButton_Click

        ' Hover effects
        AddHandler closeButton.MouseEnter, Sub(s, ev) closeButton.ForeColor = Color.White
        ' Leaving restores the same grey the button started with.
        AddHandler closeButton.MouseLeave, Sub(s, ev) closeButton.ForeColor = ColorTranslator.FromHtml("#808080")

        ' Minimize button
        minimizeButton = New Button()
        minimizeButton.Text = minimizeText
        minimizeButton.Font = New Font("Segoe UI", 8.5, FontStyle.Regular)
        minimizeButton.ForeColor = ColorTranslator.FromHtml("#808080")
        minimizeButton.BackColor = Color.Transparent
        minimizeButton.FlatStyle = FlatStyle.Flat
        minimizeButton.FlatAppearance.BorderSize = 0
        minimizeButton.FlatAppearance.MouseOverBackColor = Color.Transparent
        minimizeButton.FlatAppearance.MouseDownBackColor = Color.Transparent
        minimizeButton.Size = New Size(28, 28)
        minimizeButton.Location = New Point(Width - 64, 6)
        minimizeButton.Cursor = Cursors.Hand
        minimizeButton.TabStop = False
        headerPanel.Controls.Add(minimizeButton)
        AddHandler minimizeButton.Click, AddressOf MinimizeButton_Click

        ' Hover effects
        AddHandler minimizeButton.MouseEnter, Sub(s, ev) minimizeButton.ForeColor = Color.White
        AddHandler minimizeButton.MouseLeave, Sub(s, ev) minimizeButton.ForeColor = ColorTranslator.FromHtml("#808080")

        ' Add webview
        webView = New WebView2()
        webView.Dock = DockStyle.Fill
        webViewHost.Controls.Add(webView)

        ' Initialize the webview
        Dim userDataFolder = Path.Combine(Path.GetTempPath(), "Marshmallow_WebView2")
        ' Passing Nothing for the browser folder selects the installed WebView2 runtime.
        ' CoreWebView2 is Nothing until EnsureCoreWebView2Async completes, and every line below
        ' depends on it.
        Dim env = Await CoreWebView2Environment.CreateAsync(Nothing, userDataFolder, Nothing)
        Await webView.EnsureCoreWebView2Async(env)

        ' Disable all inspection/devtools options
        webView.CoreWebView2.Settings.AreDefaultContextMenusEnabled = False
        webView.CoreWebView2.Settings.AreDevToolsEnabled = False
        webView.CoreWebView2.Settings.IsZoomControlEnabled = False
        webView.CoreWebView2.Settings.IsStatusBarEnabled = False

        ' Setup messages
        AddHandler webView.CoreWebView2.WebMessageReceived, AddressOf WebView_MessageReceived

        ' Block keyboard shortcuts for dev consoles
        Await webView.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync("
            document.addEventListener('keydown', function(e) {
                if (e.key === 'F3' || e.key === 'F4' || e.key === 'F5' || e.key === 'F7' || e.key === 'F12') {
                    e.preventDefault();
                    return false;
                }
                if (e.ctrlKey && (e.key === 'f' || e.key === 'p' || e.key === 's' || e.key === 'u')) {
                    e.preventDefault();
                    return false;
                }
            }, true);
            document.addEventListener('contextmenu', function(e) {
                e.preventDefault();
                return false;
            }, true);
        ")

        ' Navigate to the login page
        webView.CoreWebView2.Navigate("https://portal.example/client/index.php")

        ' Wait a moment for page to load before showing
        Await Task.Delay(500)
        ' The 500 ms wait is a fixed delay, not tied to a navigation event, so the form can appear
        ' before the page has finished loading.
        Me.Opacity = 1

        ' A version mismatch navigates away from the login page about 1.5 seconds after the form
        ' appears.
        Await CheckVersionAndRedirect()
    End Sub

    ' Handle messages from the webview
    Private Async Sub WebView_MessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Try
            Dim json As JObject = JObject.Parse(e.TryGetWebMessageAsString())
            Dim action As String = json("action").ToString()

            If action = "drag" Then
                ReleaseCapture()
                SendMessage(Handle, WM_NCLBUTTONDOWN, HTCAPTION, 0)
            ElseIf action = "openBrowser" Then
                Dim url As String = json("url").ToString()
                Dim target As Uri = Nothing
                ' Only absolute http or https URLs are handed to the shell, which opens them in
                ' the default browser; anything else is dropped.
                If Uri.TryCreate(url, UriKind.Absolute, target) AndAlso (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps) Then
                    Process.Start(New ProcessStartInfo With {
                        .FileName = url,
                        .UseShellExecute = True
                    })
                End If
            ElseIf action = "downloadUpdate" Then
                ' Only "downloadUpdate" is checked against the sender's origin; the other two
                ' actions are accepted from any page.
                If IsServiceOrigin(e.Source) Then
                    Await DownloadAndInstallUpdate()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ' Whether a message came from a page of the service itself
    Private Shared Function IsServiceOrigin(source As String) As Boolean
        Dim sourceUri As Uri = Nothing
        Return Uri.TryCreate(source, UriKind.Absolute, sourceUri) AndAlso
            Uri.Compare(sourceUri, New Uri("https://portal.example/"), UriComponents.SchemeAndServer, UriFormat.Unescaped, StringComparison.OrdinalIgnoreCase) = 0
    End Function

    ' Check version and redirect if needed
    Private Async Function CheckVersionAndRedirect() As Task
        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(5)
                ' The 5-second timeout, network errors and non-success HTTP statuses all raise
                ' exceptions, which the Catch turns into staying on the current page.
                Dim latestVersion As String = Await client.GetStringAsync("https://portal.example/client/version.txt")

                If latestVersion.Trim() <> APP_VERSION Then
                    ' Version is different, redirect to update page
                    Await Task.Delay(1500)
                    webView.CoreWebView2.Navigate("https://portal.example/client/update/index.php")
                End If
            End Using
        Catch ex As Exception
            ' If version check fails, just continue with current page
        End Try
    End Function

    ' Download and install update
    Private Async Function DownloadAndInstallUpdate() As Task
        ' The update is applied by a batch script that runs after this process has exited. The
        ' script waits 2 seconds so the executable is no longer locked, unpacks the zip over the
        ' app folder, deletes the zip, relaunches the app and then deletes itself.
        Try
            Dim tempZipPath As String = Path.Combine(Path.GetTempPath(), "marshmallow_update.zip")
            Dim appDirectory As String = Application.StartupPath
            Dim exePath As String = Application.ExecutablePath

            ' Download the update
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromMinutes(5)
                ' The whole archive is held in memory before being written to the temp file.
                Dim fileBytes As Byte() = Await client.GetByteArrayAsync("https://portal.example/update.zip")
                File.WriteAllBytes(tempZipPath, fileBytes)
            End Using

            ' Create batch script for update
            Dim batchScript As String = Path.Combine(Path.GetTempPath(), "update_marshmallow.bat")
            ' Single quotes are doubled for PowerShell single-quoted strings, so C:\O'Brien
            ' becomes 'C:\O''Brien'. In the start command, the empty "" is the window title,
            ' because start reads the first quoted argument as a title.
            Dim batchContent As String = $"@echo off
timeout /t 2 /nobreak > nul
echo Updating portal.example...
powershell -Command ""Expand-Archive -Path '{tempZipPath.Replace("'", "''")}' -DestinationPath '{appDirectory.Replace("'", "''")}' -Force""
del ""{tempZipPath}""
start """" ""{exePath}""
del ""{batchScript}""
"

            File.WriteAllText(batchScript, batchContent)

            ' Execute the batch script and close the app
            Process.Start(New ProcessStartInfo With {
                .FileName = batchScript,
                .CreateNoWindow = True,
                .UseShellExecute = False,
                .WindowStyle = ProcessWindowStyle.Hidden
            })

            ' The exit must come after the script starts, and the script's delay covers the time
            ' the process takes to close.
            Application.Exit()
        Catch ex As Exception
            ' On any failure the app stays open on the current page.
            MessageBox.Show($"Failed to download update: {ex.Message}", "Update Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function
End Class
