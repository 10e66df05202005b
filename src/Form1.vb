' Runs the main window of a monitor that starts up to three background listeners and logs what
' they report. On load, Start() decides whether the two listeners on Conexion ports 0 and 1 run,
' and ReadCSINIConfig() decides whether a third runs on ConexionCS.Port. Incoming text goes to
' UpdateTextMethod or UpdateTextMethodCS, which append to RecvText. Link and close messages also
' adjust the shared GSConnectedNumber counter through ChangeStatus. RecvText_TextChanged saves and
' clears the log once it grows past 100 lines.
Imports System.Threading


Public Class Form1

    ''' <summary>
    ''' Form-level references to the listener threads, so they can be reached after Form1_Load
    ''' returns.
    ''' </summary>
    Dim mThreadFic0 As System.Threading.Thread
    Dim mThreadFic1 As System.Threading.Thread
    Dim mThreadFicCS As System.Threading.Thread

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If MsgOk("Are you sure to Close?", My.Application.Info.Title) Then
            SaveLogs()
            ' Cancel is cleared first, then End stops the whole application at once, listener
            ' threads included; saying no keeps the form open.
            e.Cancel = False
            End
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim mThreadObjFic0 As SocketThread
        Dim mThreadObjFic1 As SocketThread
        Dim mThreadObjFicCS As SocketThread

        ' The counter starts at zero so ChangeStatus counts only links seen in this run.
        GSConnectedNumber = 0

        RecvText.Text += vbCrLf

        If Start() Then
            If Conexion.Enabled(0) Then
                mThreadObjFic0 = New SocketThread
                mThreadFic0 = New Thread(New ThreadStart(AddressOf mThreadObjFic0.Escuchardb))
                ' The port is set before Start, so the listener object already has it when its
                ' method begins on the new thread.
                mThreadObjFic0.PuertoDeEscucha = Conexion.Port(0)
                mThreadFic0.Priority = Conexion.Priority(0)
                mThreadFic0.Start()
            End If

            If Conexion.Enabled(1) Then
                mThreadObjFic1 = New SocketThread
                mThreadFic1 = New Thread(New ThreadStart(AddressOf mThreadObjFic1.Escuchardb))
                mThreadObjFic1.PuertoDeEscucha = Conexion.Port(1)
                mThreadFic1.Priority = Conexion.Priority(1)
                mThreadFic1.Start()
            End If
        End If

        ' The reload menu item stays disabled unless the connect-server config was read and its
        ' listener started.
        ReloadCSServersToolStripMenuItem.Enabled = False
        If ReadCSINIConfig() Then
            mThreadObjFicCS = New SocketThread
            mThreadFicCS = New Thread(New ThreadStart(AddressOf mThreadObjFicCS.EscucharCS))
            mThreadObjFicCS.PuertoDeEscucha = ConexionCS.Port
            mThreadFicCS.Start()
            ReloadCSServersToolStripMenuItem.Enabled = True
        End If

        ClearMemory(False)

    End Sub

    Public Delegate Sub SetTextCallback(ByVal [text] As String)

    Public Sub UpdateTextMethod(ByVal Port As String, ByVal From As String, ByVal Str() As String)
        Dim i As Integer

        For i = 0 To Str.Length - 1
            ' Strings.Left returns the whole string when it is shorter than the count, so short
            ' entries need no length check. Example: "--SCFLINK" becomes "SCFLINK" and is logged
            ' as a link.
            If Strings.Left(Str(i), 2) = "--" Then Str(i) = Str(i).Substring(2)
            ' Empty entries and entries whose first character is Chr(0) are skipped.
            If Not Str(i) = "" AndAlso Not Str(i)(0) = Nothing Then
                If Strings.Left(Str(i), 7) = "SCFLINK" Then
                    RecvText.Text += TimeString() + "[GameServer:" + Port + "] {" + From + "} Connection Linked"
                    RecvText.Text += vbCrLf
                    ' Both SCFLINK and SCFRELINK add one to the counter, and only SCFCLOSED
                    ' subtracts one.
                    ChangeStatus(True)
                ElseIf Strings.Left(Str(i), 9) = "SCFRELINK" Then
                    RecvText.Text += TimeString() + "[GameServer:" + Port + "] {" + From + "} Re-Connection Request"
                    RecvText.Text += vbCrLf
                    ChangeStatus(True)
                ElseIf Strings.Left(Str(i), 9) = "SCFCLOSED" Then
                    RecvText.Text += TimeString() + "[GameServer:" + Port + "] {" + From + "} Connection Closed"
                    RecvText.Text += vbCrLf
                    ChangeStatus(False)
                Else
                    RecvText.Text += TimeString() + "[GameServer:" + Port + "] {" + From + "} " + Str(i)
                    RecvText.Text += vbCrLf
                End If
            End If
        Next
    End Sub

    Public Sub UpdateTextMethodCS(ByVal Port As String, ByVal From As String, ByVal Str As String)
        ' In Visual Basic, comparing a string to Nothing is also true for "", so null and empty
        ' text are both ignored.
        If Not Str = Nothing Then
            RecvText.Text += TimeString() + "[ConnectServer:" + Port + "] {" + From + "} " + Str
            RecvText.Text += vbCrLf
        End If
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        If MsgOk("Are you sure to Close?", My.Application.Info.Title) Then
            SaveLogs()
            End
        End If
    End Sub

    Private Sub ChangeStatus(ByVal Active As Boolean)
        If Active Then
            GSConnectedNumber += 1
            StatusBar.BackColor = Color.LightGreen
            StatusBar.ForeColor = Color.White
            StatusBar.Text = "ACTIVE MODE"
        Else
            GSConnectedNumber -= 1
            ' The counter is clamped at zero, and the window only returns to standby once it
            ' reaches zero. Example: two links give 2, then one close gives 1, so the window stays
            ' ACTIVE.
            If GSConnectedNumber <= 0 Then
                GSConnectedNumber = 0
                StatusBar.BackColor = Color.Gray
                StatusBar.ForeColor = Color.Silver
                StatusBar.Text = "STANDBY MODE"
            End If
        End If
        ConnectedNumber.Text = GSConnectedNumber.ToString()
    End Sub

    Private Sub RecvText_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RecvText.TextChanged
        ' Moving the caret to the end keeps the newest line in view.
        RecvText.SelectionStart = RecvText.TextLength
        ' Example: 103 lines gives 101 > 100, which triggers a save and clear. Clear and the
        ' notice line raise this handler again, but with only a few lines, so it does not loop.
        If RecvText.Lines.Length - 2 > 100 Then
            SaveLogs()
            RecvText.Clear()
            RecvText.Text += TimeString() + "[RenvaNia] 100 Log lines, cleaning logs..." + vbCrLf
        End If
    End Sub

    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If Me.WindowState = FormWindowState.Minimized Then
            ' Once minimized, the form is reachable only through the tray icon, which
            ' NotifyIcon1_MouseClick uses to restore it.
            Me.Hide()
            NotifyIcon1.Visible = True
        End If
    End Sub

    Private Sub NotifyIcon1_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseClick
        Me.ShowInTaskbar = True
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Me.NotifyIcon1.Visible = False
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        Dim str As String = My.Application.Info.Title & vbCrLf & "Version " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & My.Application.Info.Version.Build & "." & My.Application.Info.Version.MajorRevision & My.Application.Info.Version.MinorRevision & vbCrLf & vbCrLf & My.Application.Info.Copyright & vbCrLf & vbCrLf & "by Sample Developer"
        MsgBox(str, MsgBoxStyle.OkOnly, "About")
    End Sub

    Private Sub ReloadCSServersToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReloadCSServersToolStripMenuItem.Click
        ' The server list is read again while the listener thread keeps running, and a line is
        ' logged to confirm it.
        ReadCSINIServerInfo()
        RecvText.Text += TimeString() + "[SCFCS] Reloaded Server List" + vbCrLf
    End Sub
End Class
