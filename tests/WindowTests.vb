Imports System.Reflection
Imports System.Windows.Forms
Imports RenvaNia

''' <summary>Jobs 1, 2 (status bar) and 7: the main window.</summary>
Public Class WindowTests

    <Fact>
    Public Sub StartEndsAtTheLicenceCheckOnThisMachine()
        Dim Info As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RenvaNia.exe") & """")
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Using Program As Process = Process.Start(Info)
            Dim Output As String = Program.StandardOutput.ReadToEnd()
            Assert.True(Program.WaitForExit(60000))
            Assert.Contains("ShutDown called", Output)
        End Using
    End Sub

    <Fact>
    Public Sub StatusBarFollowsLinksAndCloses()
        ' What the listener hands to the window (UpdateTextMethod) for each link and close.
        Dim Form As Form1 = RenvaNia.My.MyProject.Forms.Form1
        Module1.GSConnectedNumber = 0
        Form.UpdateTextMethod("55814", "gs", New String() {"SCFLINK", "--SCFRELINK"})
        Assert.Equal("ACTIVE MODE", Form.StatusBar.Text)
        Assert.Equal("2", Form.ConnectedNumber.Text)
        Assert.Contains("[GameServer:55814] {gs} Connection Linked", Form.RecvText.Text)
        Form.UpdateTextMethod("55814", "gs", New String() {"SCFCLOSED"})
        Assert.Equal("ACTIVE MODE", Form.StatusBar.Text)
        ' The counter never goes below zero.
        Form.UpdateTextMethod("55814", "gs", New String() {"SCFCLOSED", "SCFCLOSED"})
        Assert.Equal("STANDBY MODE", Form.StatusBar.Text)
        Assert.Equal("0", Form.ConnectedNumber.Text)
        ' Entries shorter than the names are logged or skipped, and the rest of the batch still runs.
        Form.UpdateTextMethod("55814", "gs", New String() {"", "-", "--", "abc", "ABCDEFGH", "SCFLINK"})
        Assert.Contains("{gs} ABCDEFGH", Form.RecvText.Text)
        Assert.Equal("ACTIVE MODE", Form.StatusBar.Text)
    End Sub

    <Fact>
    Public Sub MinimizeGoesToTheTrayAndTheIconRestores()
        ' Xvfb has no window manager that minimizes a Mono window, so the test sets the state and
        ' runs the handlers that the Resize event and the tray icon's click run.
        Dim Form As New Form1
        Dim Handlers As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Form.WindowState = FormWindowState.Minimized
        GetType(Form1).GetMethod("Form1_Resize", Handlers).Invoke(Form, New Object() {Form, EventArgs.Empty})
        Assert.False(Form.Visible)
        Assert.True(Form.NotifyIcon1.Visible)
        ' Showing the form raises Load, which runs Start, whose licence check ends the program
        ' here: the test begins behind it.
        GetType(Form).GetEvent("Load").RemoveEventHandler(Form, [Delegate].CreateDelegate(GetType(EventHandler), Form, "Form1_Load"))
        GetType(Form1).GetMethod("NotifyIcon1_MouseClick", Handlers).
            Invoke(Form, New Object() {Form.NotifyIcon1, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)})
        Assert.Equal(FormWindowState.Normal, Form.WindowState)
        Assert.False(Form.NotifyIcon1.Visible)
        Form.Hide()
    End Sub

End Class
