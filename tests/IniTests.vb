Imports RenvaNia

''' <summary>Jobs 1 and 3: the settings Start reads from RenvaNia.ini, and Install.</summary>
Public Class IniTests

    <Fact>
    Public Sub ReadIniReturnsTheFilesValueOrTheDefault()
        Dim File As String = Setup.WriteIni("[RenvaNia1]" & vbCrLf & "RenvaNia1Port = 55900" & vbCrLf & "RenvaNia1Priority=" & vbCrLf & "[ValviRo]" & vbCrLf & "RenvaNia2Port=55816")
        Assert.Equal("55900", ReadIni("RenvaNia1", "RenvaNia1Port", "55814", File))
        ' A missing key, an empty value, a key of another section and a missing file give the default.
        Assert.Equal("2", ReadIni("RenvaNia1", "RenvaNia1Priority", "2", File))
        Assert.Equal("1", ReadIni("RenvaNia1", "RenvaNia1Enabled", "1", File))
        Assert.Equal("0", ReadIni("RenvaNia1", "RenvaNia2Port", "0", File))
        Assert.Equal("x", ReadIni("RenvaNia1", "RenvaNia1Port", "x", File & ".missing"))
    End Sub

    <Fact>
    Public Sub ReadIniCutsValuesTo254Characters()
        Dim File As String = Setup.WriteIni("[SQL]" & vbCrLf & "DALBERENPassword=" & New String("p"c, 300))
        Assert.Equal(New String("p"c, 254), ReadIni("SQL", "DALBERENPassword", "", File))
    End Sub

    <Fact>
    Public Sub WriteSetsOrAddsTheKeyAndTheSection()
        Dim File As String = Setup.WriteIni("[Common]" & vbCrLf & "DALBERENInstalled=0" & vbCrLf & "[SQL]" & vbCrLf & "DALBERENUser=sa")
        WritePrivateProfileString("Common", "DALBERENInstalled", "1", File)
        WritePrivateProfileString("Common", "DALBERENShowLogs", "1", File)
        WritePrivateProfileString("SCFCS", "SCFCSEnabled", "1", File)
        Assert.Equal("1", ReadIni("Common", "DALBERENInstalled", "0", File))
        Assert.Equal("1", ReadIni("Common", "DALBERENShowLogs", "0", File))
        Assert.Equal("1", ReadIni("SCFCS", "SCFCSEnabled", "0", File))
        Assert.Equal("sa", ReadIni("SQL", "DALBERENUser", "", File))
    End Sub

    <Fact>
    Public Sub InstallAddsTheColumnsAndMarksTheIni()
        Setup.UseDatabase()
        Dim File As String = Setup.WriteIni("[Common]" & vbCrLf & "DALBERENInstalled=0")
        ' Install has already run once on this database: its ALTERs fail and are skipped.
        Setup.Install()
        Assert.Equal("1", ReadIni("Common", "DALBERENInstalled", "0", File))
        UpdateSQL("INSERT INTO Character (AccountID, Name) VALUES ('new01', 'Newcomer')")
        UpdateSQL("INSERT INTO MEMB_INFO (memb___id) VALUES ('new01')")
        Assert.Equal("Newcomer 0 " & vbNullChar, Get3Data("SELECT DALBERENMarried, DALBERENMarryHusbandWife, Name FROM Character WHERE Name = 'Newcomer'"))
        Assert.Equal("Newcomer 0 0" & vbNullChar, Get3Data("SELECT DALBERENMasterLevel, DALBERENMasterPoints, Name FROM Character WHERE Name = 'Newcomer'"))
        Assert.Equal("0 " & New String("0"c, 110) & vbNullChar, GetMasterSkillTree("SELECT DALBERENMasterSkills, SCFPCPoints FROM Character WHERE Name = 'Newcomer'"))
        Assert.Equal("new01 0 0 0" & vbNullChar, GetAccountExtraData("SELECT DALBERENIsVip, DALBERENVipMoney, DALBERENVipDays, memb___id FROM MEMB_INFO WHERE memb___id = 'new01'"))
    End Sub

End Class
