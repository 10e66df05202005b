''' <summary>
''' Loads connect-server settings from an INI file and prebuilds a byte buffer that lists the
''' visible game servers. ReadCSINIConfig reads the enable flag and listen port, and calls
''' ReadCSINIServerInfo only when the flag is set. ReadCSINIServerInfo fills the shared Servers grid
''' and the ConexionCS fields, then writes SendServerInfo from them. Each step is echoed to
''' Form1.RecvText.
''' </summary>
Module SCFCS_Module

    ''' <summary>
    ''' Grid of server slots, first index 0 to 20, second index 0 to 19; empty slots stay Nothing.
    ''' </summary>
    Public Servers(20, 19) As ServerInfo
    Public ConexionCS As CSConnection
    Class ServerInfo
        Public IpAddress As String
        Public Port As Integer
        Public Show As Boolean
        Public Sub New(ByVal i As String, ByVal p As Integer, ByVal s As Boolean)
            IpAddress = i
            Port = p
            Show = s
        End Sub
    End Class
    Structure CSConnection
        Public Enabled As Boolean
        Public ServerCount As Integer
        Public Priority As Integer
        Public ServerVisibleCount As Integer
        Public Port As Integer
        ''' <summary>
        ''' Seven header bytes followed by four bytes per visible server.
        ''' </summary>
        Public SendServerInfo As Byte()
    End Structure

    Public Function ReadCSINIConfig() As Boolean
        ' Val returns 0 for non-numeric text, so a malformed flag leaves the server disabled.
        ConexionCS.Enabled = Val(ReadIni("SCFCS", "SCFCSEnabled", "0", Path)) <> 0
        Form1.RecvText.Text &= TimeString() & "[SCFCS] ConnectServer Enabled: " & ConexionCS.Enabled & vbNewLine
        If ConexionCS.Enabled Then
            ConexionCS.Port = Val(ReadIni("SCFCS", "SCFCSPort", "44405", Path))
            Form1.RecvText.Text &= TimeString() & "[SCFCS] TCP Listen Port: " & ConexionCS.Port & vbNewLine
            ReadCSINIServerInfo()
        End If
        Form1.RecvText.Text &= TimeString() & "INI Load Complete" & vbNewLine
        Return ConexionCS.Enabled
    End Function

    Sub ReadCSINIServerInfo()
        Dim GSIndex As Integer
        Dim GSSubIndex As Integer
        Dim GSIpAddress As String
        Dim GSPort As Integer
        Dim GsShow As Boolean
        Dim i As Integer
        Dim Length As Integer
        Dim Offset As Integer
        Dim j As Integer
        Dim k As Integer
        ' Re-creating the grid clears any servers from an earlier load, so a reload starts from
        ' empty slots.
        ReDim Servers(20, 19)
        ConexionCS.ServerVisibleCount = 0
        ConexionCS.ServerCount = Val(ReadIni("SCFCS", "SCFCSServerCount", "0", Path))
        ConexionCS.Priority = Val(ReadIni("SCFCS", "SCFCSPriority", "2", Path))
        ' Priority is clamped to the range 0 to 4; for example, a configured 7 becomes 4.
        If ConexionCS.Priority > 4 Then
            ConexionCS.Priority = 4
        ElseIf ConexionCS.Priority < 0 Then
            ConexionCS.Priority = 0
        End If
        Form1.RecvText.Text &= TimeString() & "[SCFCS] Server Count: " & ConexionCS.ServerCount & vbNewLine
        ' A count of zero or less skips the loop, so the buffer holds only the 7-byte header.
        For i = 1 To ConexionCS.ServerCount
            GSIndex = Val(ReadIni("SCFServer " & i, "SCFCSGSIndex", "0", Path))
            GSSubIndex = Val(ReadIni("SCFServer " & i, "SCFCSGSSubIndex", "0", Path))
            GSIpAddress = ReadIni("SCFServer " & i, "SCFCSGSIP", "127.0.0.1", Path)
            ' A missing port reads as Val("") = 0.
            GSPort = Val(ReadIni("SCFServer " & i, "SCFCSGSPort", "", Path))
            GsShow = Val(ReadIni("SCFServer " & i, "SCFCSGSShow", "1", Path)) <> 0
            ' When two sections share an index pair, the later one replaces the earlier and the
            ' earlier one's visible count is removed first. This keeps ServerVisibleCount equal to
            ' the number of shown slots. Indices outside the grid throw IndexOutOfRangeException.
            If Not Servers(GSIndex, GSSubIndex) Is Nothing AndAlso Servers(GSIndex, GSSubIndex).Show Then ConexionCS.ServerVisibleCount -= 1
            If GsShow Then ConexionCS.ServerVisibleCount += 1
            Servers(GSIndex, GSSubIndex) = New ServerInfo(GSIpAddress, GSPort, GsShow)
            Form1.RecvText.Text &= TimeString() & "[SCFCS] Server " & GSIndex & ":" & GSSubIndex & " " & GSIpAddress & ":" & GSPort & " Show: " & GsShow & vbNewLine
        Next
        ' For example, 3 visible servers give 7 + 12 = 19 bytes.
        Length = 7 + 4 * ConexionCS.ServerVisibleCount
        Offset = 0
        ReDim ConexionCS.SendServerInfo(Length - 1)
        ' The total length and the visible count each go into two bytes of the header, high byte first.
        Buffer.BlockCopy(New Byte() {&HC2, Length >> 8, Length And &HFF, &HF4, 6, ConexionCS.ServerVisibleCount >> 8, ConexionCS.ServerVisibleCount And &HFF}, 0, ConexionCS.SendServerInfo, 0, 7)
        Offset = 7
        ' Scanning j, then k, writes entries in ascending order of code.
        For j = 0 To 20
            For k = 0 To 19
                If Not Servers(j, k) Is Nothing Then
                    If Servers(j, k).Show Then
                        ' The code is j*20+k, written low byte first, unlike the header; for
                        ' example, j=2, k=5 gives 45, written as bytes 45, 0.
                        ConexionCS.SendServerInfo(Offset) = CByte((j * &H14 + k) And &HFF)
                        Offset += 1
                        ConexionCS.SendServerInfo(Offset) = CByte((j * &H14 + k) >> 8)
                        Offset += 1
                        ConexionCS.SendServerInfo(Offset) = 0
                        Offset += 1
                        ConexionCS.SendServerInfo(Offset) = &HCC
                        Offset += 1
                    End If
                End If
            Next k
        Next j
    End Sub

End Module
