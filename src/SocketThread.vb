' Runs a TCP server that accepts clients on PuertoDeEscucha and gives each accepted socket its own
' reader thread, keyed in the shared Clientes table by its remote IPEndPoint. Escuchardb and
' EscucharCS differ only in the reader they attach. LeerSocketdb treats input as UTF-8 text,
' splits it on semicolons and hands the pieces to CreateSend, which answers or broadcasts.
' LeerSocketCS treats input as binary packets and sends back whatever CreateSendCS builds. Every
' change to Clientes is made under SyncLock Me, and each reader ends in CerrarThread.
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class SocketThread


    ''' <summary>
    ''' Per-client record; because it is a structure, every read from Clientes yields a copy, so a
    ''' changed copy has to be stored back into the table to be seen by other methods.
    ''' </summary>
    Private Structure InfoDeUnCliente
        Public Socket As Socket
        Public Thread As Thread
        Public UltimosDatosRecibidos As String
        Public AlreadyConnected As Boolean
    End Structure

    Private tcpLsn As TcpListener
    ''' <summary>
    ''' Maps IPEndPoint to InfoDeUnCliente; IPEndPoint compares by address and port, so a lookup
    ''' with an equal endpoint finds the entry.
    ''' </summary>
    Private Clientes As New Hashtable
    Private tcpThd As Thread
    ''' <summary>
    ''' Written by whichever accept loop ran last, so it holds only the most recently accepted
    ''' client.
    ''' </summary>
    Private IDClienteActual As IPEndPoint

    Private m_PuertoDeEscucha As String
    Public Property PuertoDeEscucha() As String
        Get
            Return m_PuertoDeEscucha
        End Get
        Set(ByVal Value As String)
            m_PuertoDeEscucha = Value
        End Set
    End Property

    Public Sub Escuchardb()
        On Error Resume Next
        ' A port string that CInt cannot convert leaves tcpLsn as Nothing, so Start fails as well
        ' and the check below returns without starting a thread.
        tcpLsn = New TcpListener(CInt(PuertoDeEscucha))
        tcpLsn.Start()
        If Err.Number <> 0 Then Exit Sub
        ' The accept loop runs on its own thread, so this method returns as soon as listening has
        ' begun.
        tcpThd = New Thread(AddressOf EsperarClientedb)
        tcpThd.Start()
    End Sub

    Public Sub EscucharCS()
        On Error Resume Next
        tcpLsn = New TcpListener(CInt(PuertoDeEscucha))
        tcpLsn.Start()
        If Err.Number <> 0 Then Exit Sub
        tcpThd = New Thread(AddressOf EsperarClienteCS)
        tcpThd.Start()
    End Sub

    Public Function ObtenerDatos(ByVal IDCliente As IPEndPoint) As String
        On Error Resume Next
        ' An unknown endpoint gives Nothing, which converts to an empty structure, so the result
        ' is Nothing rather than an error.
        Dim Info As InfoDeUnCliente = Clientes(IDCliente)
        Return Info.UltimosDatosRecibidos
    End Function

    Public Sub Cerrar(ByVal IDCliente As IPEndPoint)
        On Error Resume Next
        Dim Info As InfoDeUnCliente = Clientes(IDCliente)
        ' Closing the socket makes that client's reader loop end, and the reader then runs
        ' CerrarThread.
        Info.Socket.Close()
    End Sub

    Public Sub Cerrar()
        On Error Resume Next
        ' The same lock guards every Add, store-back and Remove on Clientes, so enumerating the
        ' values is not disturbed by those writers.
        SyncLock Me
            For Each Info As InfoDeUnCliente In Clientes.Values
                Cerrar(Info.Socket.RemoteEndPoint)
            Next
        End SyncLock
    End Sub

    Public Sub EnviarDatos(ByVal IDCliente As IPEndPoint, ByVal Datos As String)
        On Error Resume Next
        Dim Info As InfoDeUnCliente = Clientes(IDCliente)
        ' The text goes out as UTF-8 bytes with no terminator or length prefix.
        Info.Socket.Send(Encoding.UTF8.GetBytes(Datos))
    End Sub

    Public Sub EnviarDatos(ByVal Datos As String)
        On Error Resume Next
        SyncLock Me
            For Each Info As InfoDeUnCliente In Clientes.Values
                ' Broadcast: the same text goes to every client currently in the table.
                EnviarDatos(Info.Socket.RemoteEndPoint, Datos)
            Next
        End SyncLock
    End Sub

    Private Sub EsperarClientedb()
        On Error Resume Next
        ' One variable is reused for every accepted client; Clientes.Add stores a copy of it, so
        ' later iterations do not change stored entries.
        Dim InfoClienteConectado As InfoDeUnCliente
        Do
            InfoClienteConectado.Socket = tcpLsn.AcceptSocket

            ' Keep-alive lets the operating system detect dead peers on connections that would
            ' otherwise stay idle.
            InfoClienteConectado.Socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, 1)

            IDClienteActual = InfoClienteConectado.Socket.RemoteEndPoint
            InfoClienteConectado.Thread = New Thread(AddressOf LeerSocketdb)

            SyncLock Me
                ' Under On Error Resume Next, a failing Add on a duplicate endpoint is skipped,
                ' and the event and the reader thread still follow.
                Clientes.Add(IDClienteActual, InfoClienteConectado)
            End SyncLock

            RaiseEvent NuevaConexion(IDClienteActual)

            ' The endpoint is passed as the thread argument, and the reader uses it to find its
            ' entry in Clientes.
            InfoClienteConectado.Thread.Start(IDClienteActual)
        Loop
    End Sub
    Private Sub EsperarClienteCS()
        On Error Resume Next
        Dim InfoClienteConectado As InfoDeUnCliente
        Do
            InfoClienteConectado.Socket = tcpLsn.AcceptSocket

            InfoClienteConectado.Socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, 1)

            IDClienteActual = InfoClienteConectado.Socket.RemoteEndPoint
            InfoClienteConectado.Thread = New Thread(AddressOf LeerSocketCS)

            SyncLock Me
                Clientes.Add(IDClienteActual, InfoClienteConectado)
            End SyncLock

            RaiseEvent NuevaConexion(IDClienteActual)

            InfoClienteConectado.Thread.Start(IDClienteActual)
        Loop
    End Sub

    ''' <summary>
    ''' The new array has NewSize + 1 slots (0 To NewSize); for example, a 3-element original with
    ''' NewSize 3 becomes 4 slots, with the old values in 0 to 2.
    ''' </summary>
    Private Sub ResizeArray(ByRef original As String(), ByVal NewSize As Integer)
        Dim temp(0 To NewSize) As String
        Array.Copy(original, temp, original.Length)
        original = temp
    End Sub

    Private Sub CreateSend(ByVal IDReal As IPEndPoint, ByVal Str As String())
        On Error Resume Next
        Dim RV As Integer
        Dim strSize As Integer = Str.Length - 1
        Dim sentence As Integer
        RV = 0

        For sentence = 0 To strSize
            ' A leading "--" is removed before matching, so "--SCFLINK" is handled the same as
            ' "SCFLINK".
            If Left(Str(sentence), 2) = "--" Then
                Str(sentence) = Str(sentence).Substring(2)
            End If
            ' Empty pieces, such as the one after a trailing semicolon, are skipped and get no
            ' pause.
            If Str(sentence) <> "" AndAlso Str(sentence)(0) <> Nothing Then
                ' Prefixes are matched case-insensitively and only on their leading characters, so
                ' anything after the prefix is left to the called helper to read.
                If Left(Str(sentence), 7).ToUpper = "SCFLINK" Then
                    If Active() = True Then
                        ' SCFLINK and SCFRELINK get the same reply, chosen by Active(), and it
                        ' goes only to the sender.
                        EnviarDatos(IDReal, "GS Welcome!")
                    Else
                        EnviarDatos(IDReal, "GS Return!")
                    End If
                ElseIf Left(Str(sentence), 9).ToUpper = "SCFRELINK" Then
                    If Active() = True Then
                        EnviarDatos(IDReal, "GS Welcome!")
                    Else
                        EnviarDatos(IDReal, "GS Return!")
                    End If
                ElseIf Left(Str(sentence), 21).ToUpper = "SELECT SCFMASTERLEVEL" Then
                    Dim Data As String = Get3Data(Str(sentence))
                    If Not Data.ToUpper = "FAIL" Then
                        ' Query results go to every connected client through the broadcast
                        ' overload, not just to the sender; a "FAIL" result sends nothing.
                        EnviarDatos("SetMaster " & Data)
                    End If
                ElseIf Left(Str(sentence), 22).ToUpper = "SELECT SCFMASTERSKILLS" Then
                    Dim Data As String = GetMasterSkillTree(Str(sentence))
                    If Not Data.ToUpper = "FAIL" Then
                        EnviarDatos("SetMasterSkills " & Data)
                    End If
                ElseIf Left(Str(sentence), 6).ToUpper = "UPDATE" Then
                    RV = UpdateSQL(Str(sentence))
                    ' When UpdateSQL returns -1, the local array grows by one and the sentence is
                    ' copied into the new last slot.
                    If RV = -1 Then
                        strSize = strSize + 1
                        ResizeArray(Str, strSize)
                        Str(strSize) = Str(sentence)
                    End If
                ElseIf Left(Str(sentence), 4).ToUpper = "EXEC" Then
                    RV = UpdateSQL(Str(sentence))
                    If RV = -1 Then
                        strSize = strSize + 1
                        ResizeArray(Str, strSize)
                        Str(strSize) = Str(sentence)
                    End If
                ElseIf Left(Str(sentence), 18).ToUpper = "SELECT SCFPCPOINTS" Then
                    Dim Data As String = GetOneData(Str(sentence))
                    If Not Data.ToUpper = "FAIL" Then
                        EnviarDatos("SetPCPoints " & Data)
                    End If
                ElseIf Left(Str(sentence), 17).ToUpper = "SELECT SCFMARRIED" Then
                    Dim Data As String = Get3Data(Str(sentence))
                    If Not Data.ToUpper = "FAIL" Then
                        EnviarDatos("SetMarry " & Data)
                    End If
                ElseIf Left(Str(sentence), 15).ToUpper = "SELECT SCFISVIP" Then
                    Dim Data As String = GetAccountExtraData(Str(sentence))
                    If Not Data.ToUpper = "FAIL" Then
                        EnviarDatos("SetAccountExData " & Data)
                    End If
                ElseIf Left(Str(sentence), 11).ToUpper = "SELECT NAME" Then
                    Dim Data As String = GetPlayerExtraData(Str(sentence))
                    If Not Data.ToUpper = "FAIL" Then
                        EnviarDatos("SetPlayerExData " & Data)
                    End If
                End If
                ' Each non-empty sentence is followed by a 100 ms pause, so a message with n
                ' commands takes at least n tenths of a second.
                Thread.Sleep(100)
            End If
        Next
    End Sub

    Private Function CreateSendCS(ByVal IDReal As IPEndPoint, ByVal Protocol As Byte()) As Byte()
        On Error Resume Next
        ' Byte 0, byte 2 and byte 3 choose the reply; any other combination falls through, and the
        ' function returns Nothing.
        Select Case Protocol(0)
            Case &HC1
                Select Case Protocol(2)
                    Case &HF4
                        Select Case Protocol(3)
                            Case &H3 'Registro de conexión
                                ' The two bytes are read little-endian; for example, 0x2A 0x00
                                ' gives 42, so Server is 2 and DSFixed is 2, which index
                                ' SCFCS_Module.Servers.
                                Dim Port As Integer = (Protocol(4) + (Protocol(5) * 256))
                                Dim Server As Integer = Port \ 20
                                Dim DSFixed As Integer = Port Mod 20
                                ' A 22-byte reply whose byte 1 holds its own length; bytes 4 to 19
                                ' are a zero-filled field for the address text, and bytes 20 to 21
                                ' hold the port low byte first.
                                Dim Datos(21) As Byte
                                Datos(0) = &HC1
                                Datos(1) = 22
                                Datos(2) = &HF4
                                Datos(3) = &H3
                                Datos(4) = 0
                                Datos(5) = 0
                                Datos(6) = 0
                                Datos(7) = 0
                                Datos(8) = 0
                                Datos(9) = 0
                                Datos(10) = 0
                                Datos(11) = 0
                                Datos(12) = 0
                                Datos(13) = 0
                                Datos(14) = 0
                                Datos(15) = 0
                                Datos(16) = 0
                                Datos(17) = 0
                                Datos(18) = 0
                                Datos(19) = 0
                                Datos(20) = Convert.ToByte(SCFCS_Module.Servers(Server, DSFixed).Port And &HFF)
                                Datos(21) = Convert.ToByte(SCFCS_Module.Servers(Server, DSFixed).Port >> 8)
                                ' The address string's bytes are copied into the zeroed field from
                                ' offset 4, and any unused bytes stay zero.
                                System.Buffer.BlockCopy(Encoding.Default.GetBytes(SCFCS_Module.Servers(Server, DSFixed).IpAddress), 0, Datos, 4, SCFCS_Module.Servers(Server, DSFixed).IpAddress.Length)
                                TextBoxSend(PuertoDeEscucha, IDReal.ToString, "Server: " & Server & ":" & DSFixed & " Connection Request...")
                                Return Datos
                            Case &H6
                                TextBoxSend(PuertoDeEscucha, IDReal.ToString, "ServerList Request...")
                                Return SCFCS_Module.ConexionCS.SendServerInfo
                        End Select
                End Select
        End Select
    End Function

    Private Sub TextBoxSendLines(ByVal Port As String, ByVal From As String, ByVal Data As String())
        On Error Resume Next
        If ShowLogs Then
            Dim Form1 As Form1 = My.Application.OpenForms("Form1")
            ' Invoke runs the form's method on its UI thread and blocks this socket thread until
            ' that call returns.
            Form1.Invoke(New UpdateTextHandler(AddressOf Form1.UpdateTextMethod), New Object() {Port, From, Data})
        End If
    End Sub
    Private Sub TextBoxSend(ByVal Port As String, ByVal From As String, ByVal Data As String)
        If ShowLogs Then
            On Error Resume Next
            Dim Form1 As Form1 = My.Application.OpenForms("Form1")
            ' Same as TextBoxSendLines, but it sends one string through the CS handler.
            Form1.Invoke(New UpdateTextHandlerCS(AddressOf Form1.UpdateTextMethodCS), New Object() {Port, From, Data})
        End If
    End Sub

    ''' <summary>
    ''' NuevaConexion is raised before the client's reader starts, DatosRecibidos after data has
    ''' been handled, and ConexionTerminada just before CerrarThread.
    ''' </summary>
    Public Event NuevaConexion(ByVal IDTerminal As IPEndPoint)
    Public Event DatosRecibidos(ByVal IDTerminal As IPEndPoint)
    Public Event ConexionTerminada(ByVal IDTerminal As IPEndPoint)

    Private Sub LeerSocketCS(ByVal IDCliente As Object)
        Dim B() As Byte
        Dim DatosLeidos As Integer = 0

        Dim IDReal As IPEndPoint = IDCliente
        Dim Info As InfoDeUnCliente = Clientes(IDReal)

        Do While Info.Socket.Connected = True
            Try
                ' On the first pass, the server sends its 4-byte greeting before reading anything.
                If Info.AlreadyConnected = False Then

                    Dim CSFLink(3) As Byte
                    CSFLink(0) = &HC1
                    CSFLink(1) = &H4
                    CSFLink(2) = 0
                    CSFLink(3) = &H1
                    Info.Socket.Send(CSFLink)
                    Info.AlreadyConnected = True

                    TextBoxSend(PuertoDeEscucha, IDReal.ToString, "Connection Request...")
                    Dim TempForReceive As Byte() = Encoding.UTF8.GetBytes("")
                    Info.Socket.Receive(TempForReceive)
                End If
                ' The buffer is sized to the bytes waiting right now; with nothing waiting it is
                ' empty, and Receive returns 0.
                ReDim B(Info.Socket.Available - 1)
                DatosLeidos = Info.Socket.Receive(B, B.Length, SocketFlags.None)

                ' AlreadyConnected was set only on this thread's local copy, so storing Info back
                ' makes the flag visible in Clientes.
                If DatosLeidos > 0 AndAlso Info.AlreadyConnected = True Then
                    SyncLock Me
                        Clientes(IDReal) = Info
                    End SyncLock
                    Info.Socket.Send(CreateSendCS(IDReal, B))
                    RaiseEvent DatosRecibidos(IDReal)
                ElseIf Info.Socket.Poll(0, SelectMode.SelectRead) AndAlso Info.Socket.Available = 0 Then
                    RaiseEvent ConexionTerminada(IDReal)
                    Exit Do
                End If
            Catch ex As Exception
                If Info.Socket.Connected = False Then
                    RaiseEvent ConexionTerminada(IDReal)
                    Exit Do
                End If
            End Try
        Loop
        ' False skips the SCFCLOSED log line that the text reader writes.
        CerrarThread(IDReal, False) 'Remote sin Form
    End Sub

    ''' <summary>
    ''' Turns each UTF-8 byte into one Latin-1 character; for example, "é" (bytes C3 A9) becomes
    ''' "Ã©". toUnicodes performs the reverse mapping.
    ''' </summary>
    Function Unicodes(ByVal src As String) As String
        Dim latin1 As Encoding = Encoding.GetEncoding("iso8859-1")
        Dim utf8 As Encoding = Encoding.UTF8

        Dim utf8_bytes As Byte() = utf8.GetBytes(src)
        Return latin1.GetString(utf8_bytes)
    End Function
    Function toUnicodes(ByVal src As String) As String
        Dim latin1 As Encoding = Encoding.GetEncoding("iso8859-1")
        Dim utf8 As Encoding = Encoding.UTF8

        Dim utf8_bytes As Byte()
        utf8_bytes = latin1.GetBytes(src)
        Return utf8.GetString(utf8_bytes)
    End Function

    Private Sub LeerSocketdb(ByVal IDCliente As Object)

        Dim B() As Byte
        Dim DatosLeidos As Integer = 0

        Dim IDReal As IPEndPoint = IDCliente
        Dim Info As InfoDeUnCliente = Clientes(IDReal)

        Do While Info.Socket.Connected = True
            Try
                If Info.Socket.Available = 0 Then 'Hay que verificar la conexion

                    ' Waits for data or a close. A zero-length Receive returns at once under Mono
                    ' whenever the thread is interrupted (a GC), which read as a close.
                    Info.Socket.Poll(-1, SelectMode.SelectRead) 'Por si la conexion lleva imcompleta
                    If Info.Socket.Connected = False Then
                        RaiseEvent ConexionTerminada(IDReal)
                        Exit Do
                    End If
                End If

                ' After the poll, the buffer takes every byte available at that moment, so one
                ' read may hold several semicolon-separated commands or only part of one.
                ReDim B(Info.Socket.Available - 1)

                DatosLeidos = Info.Socket.Receive(B, B.Length, SocketFlags.None)
                If DatosLeidos > 0 Then
                    ' The decoded text is kept and stored back into Clientes so that ObtenerDatos
                    ' can return it.
                    Info.UltimosDatosRecibidos = Encoding.UTF8.GetString(B)
                    SyncLock Me
                        Clientes(IDReal) = Info
                    End SyncLock
                    TextBoxSendLines(PuertoDeEscucha, IDReal.ToString, Info.UltimosDatosRecibidos.Split(";"))
                    CreateSend(IDReal, Info.UltimosDatosRecibidos.Split(";"))
                    RaiseEvent DatosRecibidos(IDReal)
                Else
                    ' A read of zero bytes after the poll is treated as the peer closing.
                    RaiseEvent ConexionTerminada(IDReal)
                    Exit Do
                End If
            Catch ex As Exception
                If Info.Socket.Connected = False Then
                    RaiseEvent ConexionTerminada(IDReal)
                    Exit Do
                End If
            End Try
        Loop
        CerrarThread(IDReal, True) 'DB con Form
    End Sub

    Private Sub CerrarThread(ByVal IDCliente As IPEndPoint, ByVal ToTextBox As Boolean)
        ' Info.Thread is the reader thread that is running this call, so aborting it raises an
        ' exception inside the Try.
        Dim Info As InfoDeUnCliente = Clientes(IDCliente)

        Try
            If ToTextBox = True Then
                TextBoxSendLines(PuertoDeEscucha, IDCliente.ToString, New String() {"SCFCLOSED"})
            End If
            Info.Socket.Close()
            Info.Thread.Abort()
        Catch ex As Exception
            ' Removal from Clientes happens only in this Catch, which the abort of the current
            ' thread, or any earlier failure, leads to.
            SyncLock Me
                Clientes.Remove(IDCliente)
            End SyncLock
        End Try

    End Sub
End Class

''' <summary>
''' Matches Form1.UpdateTextMethod, which receives the split command list as an array.
''' </summary>
Friend Delegate Sub UpdateTextHandler(ByVal Port As String, ByVal From As String, ByVal Str As String())
''' <summary>
''' Matches Form1.UpdateTextMethodCS, which receives a single log string.
''' </summary>
Friend Delegate Sub UpdateTextHandlerCS(ByVal Port As String, ByVal From As String, ByVal Str As String)
