Imports RenvaNia

''' <summary>The game-server listener answers the ";"-separated requests of a game server.</summary>
Public Class GameServerTests
    Implements IDisposable

    Private ReadOnly Listener As New SocketThread
    Private ReadOnly Client As TcpClient

    Public Sub New()
        Setup.UseDatabase()
        Module1.ShowLogs = 0
        Listener.PuertoDeEscucha = Setup.FreePort().ToString()
        Listener.Escuchardb()
        Client = New TcpClient("127.0.0.1", CInt(Listener.PuertoDeEscucha))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Setup.Release(Listener)
        Client.Close()
    End Sub

    <Fact>
    Public Sub LinkIsAnsweredWithTheLicenceState()
        ' An idle link outlasts the runtime's pauses (each GC interrupts the waiting thread).
        For i As Integer = 1 To 5
            GC.Collect()
            Threading.Thread.Sleep(50)
        Next
        ' This machine's MAC is not in the table, so Active() is False.
        Assert.Equal("GS Return!", Setup.Ask(Client, "SCFLINK"))
        Assert.Equal("GS Return!", Setup.Ask(Client, "--SCFRELINK"))
        ' A sentence shorter than a name, and the empty one after a trailing ";", get no answer.
        Assert.Equal("GS Return!", Setup.Ask(Client, "SCF;SCFLINK;"))
    End Sub

    <Fact>
    Public Sub ABusyPortStartsNoListener()
        Dim Busy As New TcpListener(IPAddress.Any, 0)
        Busy.Start()
        Dim Other As New SocketThread
        Other.PuertoDeEscucha = CType(Busy.LocalEndpoint, IPEndPoint).Port.ToString()
        Other.Escuchardb()
        ' The port is taken, so no accept thread starts (it would take each failed accept for a client).
        Assert.Null(GetType(SocketThread).GetField("tcpThd", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Other))
        Busy.Stop()
    End Sub

    <Fact>
    Public Sub SelectsAreAnsweredFromTheDatabase()
        UpdateSQL("INSERT INTO Character (AccountID, Name, DALBERENMasterLevel, DALBERENMasterPoints, SCFPCPoints, DALBERENMarried, DALBERENMarryHusbandWife) VALUES ('hero01', 'Hero', 150, 12, 30, 1, 'Heroine')")
        UpdateSQL("INSERT INTO MEMB_INFO (memb___id, DALBERENIsVip, DALBERENVipMoney, DALBERENVipDays) VALUES ('hero01', 1, 500, 30)")
        ' 60 bytes: 0A, AB, then 58 times 01. Only the first 55 are sent, two hex digits each.
        UpdateSQL("UPDATE Character SET DALBERENMasterSkills = 0x0AAB" & String.Concat(Enumerable.Repeat("01", 58)) & " WHERE Name = 'Hero'")

        Assert.Equal("SetMaster Hero 150 12" & vbNullChar, Setup.Ask(Client, "SELECT SCFMasterLevel.DALBERENMasterLevel, SCFMasterLevel.DALBERENMasterPoints, SCFMasterLevel.Name FROM Character SCFMasterLevel WHERE Name = 'Hero'"))
        Assert.Equal("SetMasterSkills 150 0AAB" & String.Concat(Enumerable.Repeat("01", 53)) & vbNullChar, Setup.Ask(Client, "SELECT SCFMasterSkills.DALBERENMasterSkills, SCFMasterSkills.DALBERENMasterLevel FROM Character SCFMasterSkills WHERE Name = 'Hero'"))
        Assert.Equal("SetPCPoints Hero 30" & vbNullChar, Setup.Ask(Client, "SELECT SCFPCPoints, Name FROM Character WHERE Name = 'Hero'"))
        Assert.Equal("SetMarry Hero 1 Heroine" & vbNullChar, Setup.Ask(Client, "SELECT SCFMarried.DALBERENMarried, SCFMarried.DALBERENMarryHusbandWife, SCFMarried.Name FROM Character SCFMarried WHERE Name = 'Hero'"))
        Assert.Equal("SetAccountExData hero01 1 500 30" & vbNullChar, Setup.Ask(Client, "SELECT SCFIsVip.DALBERENIsVip, SCFIsVip.DALBERENVipMoney, SCFIsVip.DALBERENVipDays, SCFIsVip.memb___id FROM MEMB_INFO SCFIsVip WHERE memb___id = 'hero01'"))
        Assert.Equal("SetPlayerExData Hero 30" & vbNullChar, Setup.Ask(Client, "SELECT Name, SCFPCPoints FROM Character WHERE Name = 'Hero'"))
    End Sub

    <Fact>
    Public Sub UpdateAndExecChangeTheDatabase()
        UpdateSQL("INSERT INTO Character (AccountID, Name) VALUES ('smith01', 'Smith')")
        Assert.Equal("SetPCPoints Smith 45" & vbNullChar, Setup.Ask(Client, "UPDATE Character SET SCFPCPoints = 40 WHERE Name = 'Smith';EXEC SCFAddPCPoints 'Smith', 5;SELECT SCFPCPoints, Name FROM Character WHERE Name = 'Smith'"))
    End Sub

    <Fact>
    Public Sub FailedSelectSendsNothing()
        UpdateSQL("INSERT INTO Character (AccountID, Name, SCFPCPoints) VALUES ('fail01', 'Failer', 7)")
        Assert.Equal("SetPCPoints Failer 7" & vbNullChar, Setup.Ask(Client, "SELECT SCFPCPoints, Name FROM NoSuchTable;SELECT SCFPCPoints, Name FROM Character WHERE Name = 'Failer'"))
    End Sub

    <Fact>
    Public Sub ReadersJoinOrKeepRowsAsTheyAreWritten()
        UpdateSQL("INSERT INTO Character (AccountID, Name, DALBERENMasterLevel, DALBERENMasterPoints, SCFPCPoints) VALUES ('multi', 'Ann', 1, 2, 3)")
        UpdateSQL("INSERT INTO Character (AccountID, Name, DALBERENMasterLevel, DALBERENMasterPoints, SCFPCPoints) VALUES ('multi', 'Bob', 4, 5, 6)")
        ' Get3Data appends every row with no separator; GetOneData keeps only the last row.
        Assert.Equal("Ann 1 2Bob 4 5" & vbNullChar, Get3Data("SELECT DALBERENMasterLevel, DALBERENMasterPoints, Name FROM Character WHERE AccountID = 'multi' ORDER BY Name"))
        Assert.Equal("Bob 6" & vbNullChar, GetOneData("SELECT SCFPCPoints, Name FROM Character WHERE AccountID = 'multi' ORDER BY Name"))
        Assert.Equal(vbNullChar, GetOneData("SELECT SCFPCPoints, Name FROM Character WHERE AccountID = 'nobody'"))
    End Sub

End Class
