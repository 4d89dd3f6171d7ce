Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Marshmallow
Imports Microsoft.Web.WebView2.WinForms
Imports NUnit.Framework

' Form1 as the program starts it, under Xvfb, against the portal.example stand-in (stubs/portal/serve.sh)
<TestFixture, Apartment(ApartmentState.STA)>
Public Class Form1Tests
    ''' <summary>
    ''' Points four folders up from the test output folder, to the portal files that the tests read
    ''' and rewrite.
    ''' </summary>
    Private ReadOnly portal As String = Path.Combine(TestContext.CurrentContext.TestDirectory, "../../../../stubs/portal")
    Private form As Form1

    ' Shows a new Form1 and waits until its start has shown it
    Private Sub Start()
        form = New Form1()
        form.Show()
        ' Wait gives up silently after 10 seconds, so a start that never reaches full opacity
        ' shows up as failed assertions later.
        Wait(Function() form.Opacity = 1)
    End Sub

    <TearDown>
    Public Sub CloseForm()
        form.Dispose()
    End Sub

    ''' <summary>
    ''' Pumps the message loop on this STA thread, so timers, event handlers and awaited
    ''' continuations of the form run while the test waits. It returns when done is true or the
    ''' deadline passes, without failing, so Wait(Function() False, 2.5) is a 2.5-second pause.
    ''' </summary>
    Private Shared Sub Wait(done As Func(Of Boolean), Optional seconds As Double = 10)
        Dim deadline = Date.Now.AddSeconds(seconds)
        While Not done() AndAlso Date.Now < deadline
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

    Private ReadOnly Property Header As Control
        Get
            ' The form's first control holds the header at index 0 and the view at index 1.
            Return form.Controls(0).Controls(0)
        End Get
    End Property

    Private ReadOnly Property View As WebView2
        Get
            Return CType(form.Controls(0).Controls(1), WebView2)
        End Get
    End Property

    ' What the view shows: the address, the page's text and the message box
    Private ReadOnly Property Shown As String
        Get
            ' Reversing the child order puts the address label first, so StartsWith checks test
            ' the current address.
            Return String.Join(" ", View.Controls.Cast(Of Control).Reverse().Select(Function(c) c.Text))
        End Get
    End Property

    ' Posts a web message as a person does in the stand-in: text in its box, then Enter
    Private Sub Post(message As String)
        Dim box = View.Controls.OfType(Of TextBox).Single()
        box.Text = message
        ' OnKeyDown is protected, so reflection raises KeyDown with Enter as a key press would.
        ' The message event is raised inside this call, and DoEvents then handles what the form
        ' queued in response.
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(box, {New KeyEventArgs(Keys.Enter)})
        Application.DoEvents()
    End Sub

    <Test>
    Public Sub StartShowsTheSignInPageWithInspectionOff()
        Start()
        Dim settings = View.CoreWebView2.Settings
        ' The header's second child holds the host name.
        Assert.That(Header.Controls(1).Text, [Is].EqualTo("portal.example"))
        Assert.That(Shown, Does.StartWith("https://portal.example/client/index.php"))
        ' Passes only if all four settings are False.
        Assert.That({settings.AreDefaultContextMenusEnabled, settings.AreDevToolsEnabled, settings.IsZoomControlEnabled, settings.IsStatusBarEnabled}, Has.None.True)
    End Sub

    <Test>
    Public Sub MessagesWithNoKnownActionAreIgnored()
        Start()
        ' Covers text that is not JSON, JSON with no action, and an action the form does not know.
        ' Each must leave the form open at the sign-in address.
        For Each message In {"not json", "{""url"":""https://portal.example/""}", "{""action"":""nothing""}"}
            Post(message)
        Next
        Assert.That(form.Visible)
        Assert.That(Shown, Does.StartWith("https://portal.example/client/index.php"))
    End Sub

    <Test>
    Public Sub VersionCheckGoesToTheUpdatePageOnlyForAnotherVersion()
        Start()
        ' The pause gives the start time to finish; an unchanged address then shows no redirect
        ' for the matching version.
        Wait(Function() False, 2.5)
        Assert.That(Shown, Does.StartWith("https://portal.example/client/index.php"))
        form.Dispose()
        Dim versionFile = Path.Combine(portal, "client/version.txt")
        File.WriteAllText(versionFile, "2.0.0")
        Try
            Start()
            Wait(Function() Shown.StartsWith("https://portal.example/client/update/index.php"), 5)
        Finally
            ' Restoring in Finally puts the version back even when Start or Wait throws, so later
            ' tests see the matching version.
            File.WriteAllText(versionFile, "1.0.1")
        End Try
        Assert.That(Shown, Does.StartWith("https://portal.example/client/update/index.php"))
    End Sub

    <Test>
    Public Sub UpdateIsDownloadedForTheServiceOnly()
        Dim zip = Path.Combine(Path.GetTempPath(), "marshmallow_update.zip")
        Dim script = Path.Combine(Path.GetTempPath(), "update_marshmallow.bat")
        ' Deleting first means only files written during this test can pass the assertions below.
        File.Delete(zip)
        File.Delete(script)
        Start()
        Dim boxes As New List(Of String)
        ' The timer ticks during Wait's message pumping. It records the title of any other open
        ' form and closes it, so a dialog cannot stall the test.
        Using closer As New Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
            AddHandler closer.Tick, Sub()
                                        For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot form).ToList()
                                            boxes.Add(box.Text)
                                            box.Close()
                                        Next
                                    End Sub
            Post("{""action"":""downloadUpdate""}")
            Wait(Function() boxes.Any(), 30)
            ' Exactly one extra form, titled "Update Error", may appear.
            Assert.That(boxes, [Is].EqualTo({"Update Error"}))
            Assert.That(File.ReadAllBytes(zip), [Is].EqualTo(File.ReadAllBytes(Path.Combine(portal, "update.zip"))))
            ' The script must name the zip, the program folder and the executable.
            Assert.That(File.ReadAllText(script), Does.Contain(zip).And.Contain(Application.StartupPath).And.Contain(Application.ExecutablePath))

            File.Delete(zip)
            ' From another host, the same message must not download anything. The 3-second Wait
            ' serves only as a pause.
            View.CoreWebView2.Navigate("https://other.example/client/index.php")
            Post("{""action"":""downloadUpdate""}")
            Wait(Function() boxes.Count > 1, 3)
            Assert.That(File.Exists(zip), [Is].False)
        End Using
    End Sub

    <Test>
    Public Sub DraggingTheHeaderMovesTheWindow()
        Start()
        Dim before = form.Location
        Dim point = Header.Controls(1).PointToScreen(New Point(10, 5))
        ' xdotool drags by (40, 30) from a point 10 by 5 pixels inside the title label. The sleeps
        ' give the form time to handle each mouse event.
        Dim xdotool = Process.Start(New ProcessStartInfo("xdotool", $"mousemove {point.X} {point.Y} sleep 0.2 mousedown 1 sleep 0.3 mousemove {point.X + 40} {point.Y + 30} sleep 0.3 mouseup 1") With {.UseShellExecute = False})
        Wait(Function() xdotool.HasExited)
        Wait(Function() form.Location <> before, 2)
        ' The window must move by exactly the drag offset.
        Assert.That(form.Location, [Is].EqualTo(before + New Size(40, 30)))
    End Sub

    <Test>
    Public Sub CloseButtonEndsTheProgram()
        Start()
        ' PerformClick runs the click handler synchronously, so the form is already disposed on
        ' the next line.
        CType(Header.Controls(2), Button).PerformClick()
        Assert.That(form.IsDisposed)
    End Sub
End Class
