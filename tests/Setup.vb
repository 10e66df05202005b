Imports System.Reflection
Imports System.Threading
Imports RenvaNia

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared set-up. The program's licence check ends it on this machine, so tests begin behind it:
''' they set the configuration (the INI file, Conexion) and call the program's members directly.
''' </summary>
Friend Module Setup

    Private DatabaseStarted As Boolean

    ''' <summary>Writes Text as a new INI file, points the program at it and returns its path.</summary>
    Function WriteIni(ByVal Text As String) As String
        Dim File As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RenvaNia-" & Guid.NewGuid().ToString("N") & ".ini")
        IO.File.WriteAllText(File, Text)
        Module1.Path = File
        Return File
    End Function

    Function FreePort() As Integer
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
        Return Port
    End Function

    ''' <summary>
    ''' Starts the SQL Server stand-in once, on a new database, connects the program to it as Start
    ''' does, and runs the program's Install so that its columns exist.
    ''' </summary>
    Sub UseDatabase()
        If Not DatabaseStarted Then
            Dim Port As Integer = FreePort()
            Dim File As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RenvaNia-" & Guid.NewGuid().ToString("N") & ".db")
            Dim Server As New Thread(Sub() SqlServer.Program.Main(New String() {Port.ToString(), File}))
            Server.IsBackground = True
            Server.Start()
            Dim Deadline As Date = Now.AddSeconds(20)
            Do
                Try
                    Using Probe As New TcpClient("127.0.0.1", Port)
                    End Using
                    Exit Do
                Catch ex As SocketException When Now < Deadline
                    Thread.Sleep(100)
                End Try
            Loop
            Module1.Conexion.DBIP = "127.0.0.1," & Port
            Module1.Conexion.DBMu = "MuOnline"
            Module1.Conexion.DBUser = "sa"
            Module1.Conexion.DBPass = "sa"
            Module1.Conexion.SQL = 2005
            Module1.MakeConectionString()
            WriteIni("[Common]" & vbCrLf & "DALBERENInstalled=0" & vbCrLf)
            Install()
            DatabaseStarted = True
        End If
    End Sub

    ''' <summary>Module1.Install, which Start runs after the licence check.</summary>
    Sub Install()
        GetType(Module1).GetMethod("Install", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Makes a SocketThread's accept and client threads background threads: they never end by
    ''' themselves (the program ends with End) and would keep the test run alive.
    ''' </summary>
    Sub Release(ByVal Listener As SocketThread)
        Dim Fields As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        CType(GetType(SocketThread).GetField("tcpThd", Fields).GetValue(Listener), Thread).IsBackground = True
        For Each Info As Object In CType(GetType(SocketThread).GetField("Clientes", Fields).GetValue(Listener), Hashtable).Values
            CType(Info.GetType().GetField("Thread").GetValue(Info), Thread).IsBackground = True
        Next
    End Sub

    ''' <summary>Waits up to five seconds for data, then returns all that came.</summary>
    Function Receive(ByVal Client As TcpClient) As Byte()
        Dim Deadline As Date = Now.AddSeconds(5)
        While Client.Available = 0 AndAlso Now < Deadline
            Thread.Sleep(20)
        End While
        Thread.Sleep(300)
        Dim Data(Client.Available - 1) As Byte
        If Data.Length > 0 Then Client.GetStream().Read(Data, 0, Data.Length)
        Return Data
    End Function

    Function Ask(ByVal Client As TcpClient, ByVal Text As String) As String
        Dim Data As Byte() = Encoding.UTF8.GetBytes(Text)
        Client.GetStream().Write(Data, 0, Data.Length)
        Return Encoding.UTF8.GetString(Receive(Client))
    End Function

End Module
