Imports RenvaNia

''' <summary>Jobs 4 and 5: the connect server and the reload of its server list.</summary>
Public Class ConnectServerTests

    Private Shared Function ServerIni(ByVal Port As Integer, ByVal ParamArray Servers As String()) As String
        Dim Text As String = "[SCFCS]" & vbCrLf & "SCFCSEnabled=1" & vbCrLf & "SCFCSPort=" & Port & vbCrLf & "SCFCSServerCount=" & Servers.Length & vbCrLf
        For i As Integer = 0 To Servers.Length - 1
            Dim Values As String() = Servers(i).Split(" "c)
            Text &= "[SCFServer " & (i + 1) & "]" & vbCrLf & "SCFCSGSIndex=" & Values(0) & vbCrLf & "SCFCSGSSubIndex=" & Values(1) & vbCrLf &
                "SCFCSGSIP=127.0.0.1" & vbCrLf & "SCFCSGSPort=" & Values(2) & vbCrLf & "SCFCSGSShow=" & Values(3) & vbCrLf
        Next
        Return Setup.WriteIni(Text)
    End Function

    <Fact>
    Public Sub HandsOutTheServerListAndAServersAddress()
        Dim Port As Integer = Setup.FreePort()
        ' Listed in index order whatever the section order; a hidden server is left out.
        ServerIni(Port, "1 2 55901 1", "0 5 55902 1", "0 6 55903 0")
        Module1.ShowLogs = 0
        Assert.True(ReadCSINIConfig())
        Dim Listener As New SocketThread
        Listener.PuertoDeEscucha = SCFCS_Module.ConexionCS.Port.ToString()
        Listener.EscucharCS()
        Using Client As New TcpClient("127.0.0.1", Port)
            Assert.Equal(New Byte() {&HC1, 4, 0, 1}, Setup.Receive(Client))
            Client.GetStream().Write(New Byte() {&HC1, 4, &HF4, 6}, 0, 4)
            Assert.Equal(New Byte() {&HC2, 0, 15, &HF4, 6, 0, 2, 5, 0, 0, &HCC, 22, 0, 0, &HCC}, Setup.Receive(Client))
            ' Server code 22 is index 1, sub-index 2.
            Client.GetStream().Write(New Byte() {&HC1, 6, &HF4, 3, 22, 0}, 0, 6)
            Dim Reply As Byte() = Setup.Receive(Client)
            Assert.Equal(New Byte() {&HC1, 22, &HF4, 3}, Reply.Take(4))
            Assert.Equal("127.0.0.1", Encoding.ASCII.GetString(Reply, 4, 16).TrimEnd(Chr(0)))
            Assert.Equal(55901, Reply(20) + Reply(21) * 256)
            ' A client that leaves ends its link.
            Dim Ended As New Threading.ManualResetEvent(False)
            AddHandler Listener.ConexionTerminada, Sub(Id) Ended.Set()
            Client.Close()
            Assert.True(Ended.WaitOne(5000))
        End Using
        ' Clients that connect at once each get the greeting on their own link.
        Dim Clients As List(Of TcpClient) = Enumerable.Range(0, 8).Select(Function(i) New TcpClient("127.0.0.1", Port)).ToList()
        For Each Other As TcpClient In Clients
            Assert.Equal(New Byte() {&HC1, 4, 0, 1}, Setup.Receive(Other))
        Next
        Setup.Release(Listener)
    End Sub

    <Fact>
    Public Sub ReloadRebuildsTheListFromTheIni()
        Dim Form As Form1 = RenvaNia.My.MyProject.Forms.Form1
        Dim Port As Integer = Setup.FreePort()
        ServerIni(Port, "0 1 55901 1")
        Assert.True(ReadCSINIConfig())
        Assert.Equal(11, SCFCS_Module.ConexionCS.SendServerInfo.Length)
        ServerIni(Port, "0 1 55901 1", "2 0 55902 1")
        Form.ReloadCSServersToolStripMenuItem.PerformClick()
        Assert.Equal(New Byte() {&HC2, 0, 15, &HF4, 6, 0, 2, 1, 0, 0, &HCC, 40, 0, 0, &HCC}, SCFCS_Module.ConexionCS.SendServerInfo)
        Assert.Contains("Reloaded Server List", Form.RecvText.Text)
        ' 63 visible servers make 259 bytes, which take both bytes of the length field.
        ServerIni(Port, Enumerable.Range(0, 63).Select(Function(i) (i \ 20) & " " & (i Mod 20) & " 55901 1").ToArray())
        Form.ReloadCSServersToolStripMenuItem.PerformClick()
        Assert.Equal(New Byte() {&HC2, 1, 3, &HF4, 6, 0, 63}, SCFCS_Module.ConexionCS.SendServerInfo.Take(7))
    End Sub

End Class
