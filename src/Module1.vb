' Loads listener, database and logging settings from an INI file beside the executable, builds a
' SQL connection string, and offers helpers that run a query and flatten the result into
' space-separated text. Start is the entry point: it reads every value through ReadIni, which uses
' the managed GetPrivateProfileString built on ReadIniLines and FindIniKey, then sets the process
' priority and, when the installed flag is 0, adds columns through UpdateSQL and writes the flag
' back. Midway Start calls SetMacs and then IsOk, which ends the process unless Active finds the
' address from CheckMac in the Mac array. Conexion, ConnectionString and Path are module state
' that the query helpers read, so Start must run before any of them. Log text accumulates in
' Form1.RecvText, which SaveLogs copies into a file.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Addon

Module Module1

    ''' <summary>
    ''' Passing -1 for both min and max asks Windows to trim the working set of the process behind
    ''' procHandle; ClearMemory is the only caller shown.
    ''' </summary>
    Private Declare Auto Function SetProcessWorkingSetSize Lib "kernel32.dll" (ByVal procHandle As IntPtr, ByVal min As Int32,
                                             ByVal max As Int32) As Boolean

    ''' <summary>
    ''' Enabled, Port and Priority are sized in Start to two elements, index 0 for RenvaNia1 and 1
    ''' for ValviRo.
    ''' </summary>
    Public Structure Connection
        Dim DBMu As String      'Database MuOnline
        Dim DBMe As String
        Dim DBUser As String    'DB User
        Dim DBPass As String    'DB Pass
        Dim DBIP As String      'DB IP
        ''' <summary>
        ''' MakeConectionString picks the older builder only when this is exactly 2000; any other
        ''' value, including 0 from unparsable INI text, uses the 2005 builder.
        ''' </summary>
        Dim SQL As Int32        'SQL Version
        Dim Enabled() As Boolean
        Dim Port() As String
        Dim SaveLogs As Boolean
        ''' <summary>
        ''' Start clamps each entry to 0..4; the shown code applies only the separate global
        ''' priority to the process.
        ''' </summary>
        Dim Priority() As Integer
    End Structure

    'Conex
    Public Conexion As Connection
    ''' <summary>
    ''' Every query helper opens a new connection with this string, so it stays empty until Start
    ''' has called MakeConectionString.
    ''' </summary>
    Public ConnectionString As String   'String de conex

    ''' <summary>
    ''' Active compares the address returned by Checked.GetMac against every entry of Mac.
    ''' </summary>
    Dim Checked As New Addon.CheckMac
    ''' <summary>
    ''' IsOk calls Dll.ShutDown just before ending the process.
    ''' </summary>
    Dim Dll As New Sleeping

    Public GSConnectedNumber As Int32

    ''' <summary>
    ''' Reads Key from [Section] of the INI file into lpReturnedString, cut to nSize - 1
    ''' characters; a missing key or file gives lpDefault. Returns the number of characters copied.
    ''' </summary>
    Public Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByRef lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
        ' Starting from the default means a missing file (empty list) and a missing key both end
        ' up returning lpDefault.
        Dim Value As String = lpDefault
        Dim Lines As List(Of String) = ReadIniLines(lpFileName)
        ' The literal 0 is only a placeholder for the ByRef SectionEnd argument; reads ignore
        ' where the section ends.
        Dim Index As Int32 = FindIniKey(Lines, lpApplicationName, lpKeyName, 0)
        ' Only the first '=' splits key from value, so "Key = a=b" gives "a=b", and surrounding
        ' spaces are trimmed.
        If Index >= 0 Then Value = Lines(Index).Substring(Lines(Index).IndexOf("="c) + 1).Trim()
        ' With the 255 used by ReadIni, at most 254 characters come back, keeping the Win32 habit
        ' of reserving one slot for the terminator.
        If Value.Length > nSize - 1 Then Value = Value.Substring(0, nSize - 1)
        lpReturnedString = Value
        Return Value.Length
    End Function

    ''' <summary>
    ''' Sets Key in [Section] of the INI file, adding the key, the section or the file when missing.
    ''' Returns 1 when the file was written.
    ''' </summary>
    Public Function WritePrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Int32
        Dim Lines As List(Of String) = ReadIniLines(lpFileName)
        Dim SectionEnd As Int32
        ' One scan yields both the key's line and the insertion point used when the key is
        ' missing.
        Dim Index As Int32 = FindIniKey(Lines, lpApplicationName, lpKeyName, SectionEnd)
        If Index >= 0 Then
            ' The whole line is rebuilt, so the old spacing around '=' is not kept.
            Lines(Index) = lpKeyName & "=" & lpString
        ElseIf SectionEnd >= 0 Then
            ' Insertion goes right after the section's last key line, ahead of trailing blank
            ' lines; for "[SQL]", "Host=a", "" SectionEnd is 2, so the new key lands before the
            ' blank line.
            Lines.Insert(SectionEnd, lpKeyName & "=" & lpString)
        Else
            ' A missing section is appended at the end of the file together with its key.
            Lines.Add("[" & lpApplicationName & "]")
            Lines.Add(lpKeyName & "=" & lpString)
        End If
        ' The whole file is rewritten from the list, which also creates it when ReadIniLines found
        ' none.
        File.WriteAllLines(lpFileName, Lines)
        ' Write errors surface as exceptions rather than a 0 result.
        Return 1
    End Function

    Private Function ReadIniLines(ByVal FileName As String) As List(Of String)
        ' A missing file reads as empty, so lookups fall back to defaults and writes start a new
        ' file.
        If Not File.Exists(FileName) Then Return New List(Of String)
        Return New List(Of String)(File.ReadAllLines(FileName))
    End Function

    ''' <summary>
    ''' Returns the line index of Key in [Section], or -1. SectionEnd gets the index just past the
    ''' section's last key, or -1 when the section is missing. Names are matched without case.
    ''' </summary>
    Private Function FindIniKey(ByVal Lines As List(Of String), ByVal Section As String, ByVal Key As String, ByRef SectionEnd As Int32) As Int32
        Dim InSection As Boolean = False
        SectionEnd = -1
        For i As Int32 = 0 To Lines.Count - 1
            ' Trimming lets indented headers and keys match.
            Dim Line As String = Lines(i).Trim()
            If Line.StartsWith("[") AndAlso Line.EndsWith("]") Then
                ' Every header resets InSection, so the scan leaves the section at the next
                ' header; a section that appears twice is searched in both places.
                InSection = String.Equals(Line.Substring(1, Line.Length - 2).Trim(), Section, StringComparison.OrdinalIgnoreCase)
                ' SectionEnd begins just after the header so a key can be added to a section that
                ' has no keys yet.
                If InSection Then SectionEnd = i + 1
            ElseIf InSection AndAlso Line.Contains("=") Then
                SectionEnd = i + 1
                ' The first matching key wins; the name is the trimmed text before the first '='.
                If String.Equals(Line.Substring(0, Line.IndexOf("="c)).Trim(), Key, StringComparison.OrdinalIgnoreCase) Then Return i
            End If
        Next
        ' A missing key in an existing section still leaves SectionEnd set for
        ' WritePrivateProfileString.
        Return -1
    End Function

    ''' <summary>
    ''' Start reads every setting from this file and Install writes the installed flag back to it.
    ''' </summary>
    Public Path As String = Application.StartupPath & "\RenvaNia.ini"

    ''' <summary>
    ''' MakeConectionString uses this to build connection strings and UpdateSQL uses it to run
    ''' non-query commands.
    ''' </summary>
    Public ConnectDll As New ConectaMe.ConectaMe

    ''' <summary>
    ''' Start fills this from DALBERENShowLogs; no code in this module reads it afterwards.
    ''' </summary>
    Public ShowLogs As Int32

    Public Sub MakeConectionString()
        ' On any error ConnectionString keeps its previous value.
        On Error Resume Next
        If Conexion.SQL = 2000 Then
            ConnectionString = ConnectDll.ConnectStrSQL2000(Conexion.DBIP, Conexion.DBMu, Conexion.DBUser, Conexion.DBPass)
        Else
            ConnectionString = ConnectDll.ConnectStrSQL2005(Conexion.DBIP, Conexion.DBMu, Conexion.DBUser, Conexion.DBPass)
        End If

    End Sub

    Public Function UpdateSQL(ByVal Query As String) As Integer
        ' If the call throws, Resume Next falls through to End Function and the caller receives 0.
        On Error Resume Next
        Return ConnectDll.UpdateQuery(ConnectionString, 1, Query)
    End Function

    Public Function Get3Data(ByVal Query As String) As String
        ' Builder starts as Nothing, which VB string concatenation treats as empty.
        Dim Builder As String
        Dim NullChar As Char

        ' The Using block disposes the connection even when the Catch branch returns.
        Using serverConnection As New SqlClient.SqlConnection(ConnectionString)

            Try
                Dim selectCommand As New SqlClient.SqlCommand(Query, serverConnection)
                serverConnection.Open()
                Dim Reader As SqlClient.SqlDataReader
                Reader = selectCommand.ExecuteReader

                ' Rows are appended with no separator between them: rows (a,b,c) and (d,e,f) give
                ' "c a bf d e" followed by the NUL.
                While Reader.Read()
                    Builder += Reader(2).ToString
                    Builder += " " & Reader(0).ToString
                    Builder += " " & Reader(1).ToString
                End While

                Reader.Close()
                serverConnection.Close()
                ' NullChar is never set, so it holds the default Char, a NUL character. Every
                ' successful result ends with it, and with no rows the result is that character
                ' alone.
                Builder += NullChar
                Return Builder
            Catch e As Exception
                ' Errors go to the on-screen log and the caller gets the literal "Fail" instead of
                ' data.
                Form1.RecvText.Text &= TimeString() & "[RenvaNia] Error: " & e.Message & vbNewLine
                Return "Fail"
            End Try

        End Using

    End Function

    Public Function GetOneData(ByVal Query As String) As String
        Dim Builder As String
        Dim NullChar As Char

        Using serverConnection As New SqlClient.SqlConnection(ConnectionString)
            Try
                Dim selectCommand As New SqlClient.SqlCommand(Query, serverConnection)
                serverConnection.Open()
                Dim Reader As SqlClient.SqlDataReader
                Reader = selectCommand.ExecuteReader

                ' Builder is reassigned on every row, so only the last row survives: column 1, a
                ' space, then column 0.
                While Reader.Read()
                    Builder = Reader(1).ToString
                    Builder += " " & Reader(0).ToString
                End While

                Reader.Close()
                serverConnection.Close()
                Builder += NullChar
                Return Builder
            Catch e As Exception
                ' Same error path as Get3Data: the message is logged and "Fail" is returned.
                Form1.RecvText.Text &= TimeString() & "[RenvaNia] Error: " & e.Message & vbNewLine
                Return "Fail"
            End Try

        End Using

    End Function

    Public Function GetPlayerExtraData(ByVal Query As String) As String
        Dim Builder As String
        Dim NullChar As Char

        Using serverConnection As New SqlClient.SqlConnection(ConnectionString)
            Try
                Dim selectCommand As New SqlClient.SqlCommand(Query, serverConnection)
                serverConnection.Open()
                Dim Reader As SqlClient.SqlDataReader
                Reader = selectCommand.ExecuteReader

                ' Only the last row is kept, with columns 0 and 1 in their natural order.
                While Reader.Read()
                    Builder = Reader(0).ToString
                    Builder += " " & Reader(1).ToString
                End While

                Reader.Close()
                serverConnection.Close()
                Builder += NullChar
                Return Builder
            Catch e As Exception
                Form1.RecvText.Text &= TimeString() & "[RenvaNia] Error: " & e.Message & vbNewLine
                Return "Fail"
            End Try
        End Using
    End Function

    Public Function GetAccountExtraData(ByVal Query As String) As String
        Dim Builder As String
        Dim NullChar As Char

        Using serverConnection As New SqlClient.SqlConnection(ConnectionString)
            Try
                Dim selectCommand As New SqlClient.SqlCommand(Query, serverConnection)
                serverConnection.Open()
                Dim Reader As SqlClient.SqlDataReader
                Reader = selectCommand.ExecuteReader

                ' Only the last row is kept and column 3 comes first: values (a,b,c,d) give "d a b
                ' c".
                While Reader.Read()
                    Builder = Reader(3).ToString
                    Builder += " " & Reader(0).ToString
                    Builder += " " & Reader(1).ToString
                    Builder += " " & Reader(2).ToString
                End While

                Reader.Close()
                serverConnection.Close()
                Builder += NullChar
                Return Builder
            Catch e As Exception
                Form1.RecvText.Text &= TimeString() & "[RenvaNia] Error: " & e.Message & vbNewLine
                Return "Fail"
            End Try
        End Using
    End Function

    Public Function ByteArrayToString(ByVal byteArray As Byte()) As String
        ' Any error is skipped rather than thrown to GetMasterSkillTree.
        On Error Resume Next
        Dim data As String
        Dim cant As Integer = 0

        ' Exactly bytes 0 to 54 are converted, 55 bytes giving 110 hex characters; anything past
        ' index 54 is ignored.
        While cant <= 54
            ' Single-digit values are padded so each byte takes two characters: 10 gives "0A", 255
            ' gives "FF".
            If byteArray(cant).ToString("X").Length = 1 Then
                data += "0" & byteArray(cant).ToString("X")
            Else
                data += byteArray(cant).ToString("X")
            End If
            cant += 1
        End While

        Return data

    End Function

    Public Function GetMasterSkillTree(ByVal Query As String) As String
        Dim Builder As String
        Dim NullChar As Char

        Using serverConnection As New SqlClient.SqlConnection(ConnectionString)
            Try
                Dim selectCommand As New SqlClient.SqlCommand(Query, serverConnection)
                serverConnection.Open()
                Dim Reader As SqlClient.SqlDataReader
                Reader = selectCommand.ExecuteReader

                ' Only the last row is kept: column 1, a space, then the hex text of column 0.
                While Reader.Read()
                    Builder = Reader(1).ToString & " "
                    Dim binData As Byte()
                    ' Column 0 is read as SqlBinary; a NULL value fails the conversion to Byte()
                    ' and ends in the Catch branch.
                    Dim sqlBin As System.Data.SqlTypes.SqlBinary = Reader.GetSqlBinary(0)
                    binData = sqlBin
                    Builder += ByteArrayToString(binData)
                End While

                Reader.Close()
                serverConnection.Close()
                Builder += NullChar
                Return Builder
            Catch e As Exception
                Form1.RecvText.Text &= TimeString() & "[RenvaNia] Error: " & e.Message & vbNewLine
                Return "Fail"
            End Try

        End Using

    End Function

    Public Function ReadIni(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String, ByVal IniPath As String) As String
        ' Any error returns whatever Temps held at that point.
        On Error Resume Next
        ' The 255-space buffer only sets nSize, so values are cut to 254 characters.
        Dim Temps As String = Space(255)
        ' An empty default makes a missing key and an empty value look alike, and both then get
        ' DefaultValue.
        Dim NoDefault As String = ""
        Dim Copied As Int32

        Copied = GetPrivateProfileString(Section, Key, NoDefault, Temps, Len(Temps), IniPath)
        Temps = Temps.Substring(0, Copied)

        ' In VB, comparing a string to Nothing with = is true for an empty string, so
        ' "RenvaNia1Port=" with no value yields "55814".
        If Temps = Nothing Then
            Temps = DefaultValue
        End If

        Return Temps
    End Function

    Public Function MsgOk(ByVal Text As String, ByVal Title As String) As Boolean
        On Error Resume Next
        ' OK gives True and Cancel, including closing the box, gives False; any other result falls
        ' through to the default False.
        Dim result As MsgBoxResult = MsgBox(Text, MsgBoxStyle.OkCancel, Title)

        If result = MsgBoxResult.Ok Then
            Return True

        ElseIf result = MsgBoxResult.Cancel Then
            Return False
        End If

    End Function

    Public Function Start() As Boolean
        Try
            ' ReDim (1) gives two elements, index 0 for RenvaNia1 and 1 for ValviRo. This must
            ' come before any assignment to these arrays.
            ReDim Conexion.Enabled(1)
            ReDim Conexion.Port(1)
            ReDim Conexion.Priority(1)

            ' CBool accepts "1", "0", "True" and "False"; other non-numeric text throws, and the
            ' Catch makes Start return False.
            Conexion.Enabled(0) = CBool(ReadIni("RenvaNia1", "RenvaNia1Enabled", "1", Path))
            ' The second listener's keys are named RenvaNia2* but live in the ValviRo section.
            Conexion.Enabled(1) = CBool(ReadIni("ValviRo", "RenvaNia2Enabled", "0", Path))


            If Conexion.Enabled(0) = True Then
                ' Port is read only when the listener is enabled; otherwise it stays Nothing.
                Conexion.Port(0) = ReadIni("RenvaNia1", "RenvaNia1Port", "55814", Path)

                Conexion.Priority(0) = CInt(ReadIni("RenvaNia1", "RenvaNia1Priority", "2", Path))

                ' Clamped to 0..4: 7 becomes 4 and -1 becomes 0.
                If Conexion.Priority(0) > 4 Then
                    Conexion.Priority(0) = 4
                ElseIf Conexion.Priority(0) < 0 Then
                    Conexion.Priority(0) = 0
                End If

            End If

            If Conexion.Enabled(1) = True Then
                Conexion.Port(1) = ReadIni("ValviRo", "RenvaNia2Port", "55816", Path)

                Conexion.Priority(1) = CInt(ReadIni("ValviRo", "RenvaNia2Priority", "2", Path))

                If Conexion.Priority(1) > 4 Then
                    Conexion.Priority(1) = 4
                ElseIf Conexion.Priority(1) < 0 Then
                    Conexion.Priority(1) = 0
                End If

            End If

            ' Val reads the leading number, with non-numeric text giving 0, and any nonzero value
            ' becomes True.
            Conexion.SaveLogs = Val(ReadIni("Common", "DALBERENSaveLogs", "0", Path))
            Conexion.SQL = Val(ReadIni("SQL", "DALBERENVersion", "2005", Path)) 'Conexion.SQL Version
            ' SetMacs must fill Mac before IsOk runs Active, or every comparison fails.
            SetMacs()
            Conexion.DBIP = ReadIni("SQL", "DALBERENHost", "127.0.0.1", Path) 'Conexion.DB IP
            Conexion.DBUser = ReadIni("SQL", "DALBERENUser", "sa", Path) 'Conexion.DB User
            ' If the check fails the process ends here, before the password and database names are
            ' read.
            IsOk()
            Conexion.DBPass = ReadIni("SQL", "DALBERENPassword", "", Path) 'Conexion.DB Pass
            Conexion.DBMu = ReadIni("SQL", "DALBERENDataBase_MuOnline", "MuOnline", Path) 'Conexion.DB Name
            Conexion.DBMe = ReadIni("SQL", "DALBERENDataBase_MeMuOnline", "Me_MuOnline", Path)

            ' Must come after all SQL fields are read; building it earlier would miss the password
            ' and database name.
            MakeConectionString()

            Form1.RecvText.Text &= TimeString() & "Loading INI Configs..." & vbNewLine
            Form1.RecvText.Text &= TimeString() & "Save Logs: " & Conexion.SaveLogs & vbNewLine

            Form1.RecvText.Text &= TimeString() & "[RenvaNia] RenvaNia1 Enabled: " & Conexion.Enabled(0) & vbNewLine
            If Conexion.Enabled(0) = True Then

                Form1.RecvText.Text &= TimeString() & "[RenvaNia] RenvaNia1 TCP Listen Port: " & Conexion.Port(0) & vbNewLine
            End If

            Form1.RecvText.Text &= TimeString() & "[RenvaNia] ValviRo Enabled: " & Conexion.Enabled(1) & vbNewLine
            If Conexion.Enabled(1) = True Then


                Form1.RecvText.Text &= TimeString() & "[RenvaNia] ValviRo TCP Listen Port: " & Conexion.Port(1) & vbNewLine
            End If

            Form1.RecvText.Text &= TimeString() & "[RenvaNia] MSSQL Version: " & Conexion.SQL & vbNewLine
            Form1.RecvText.Text &= TimeString() & "[RenvaNia] MSSQL User: " & Conexion.DBUser & vbNewLine
            ' The password is masked in the on-screen log.
            Form1.RecvText.Text &= TimeString() & "[RenvaNia] MSSQL Password: " & "********" & vbNewLine

            Dim Installado As Int32 = 1
            Dim Priority As Integer

            ' The default "1" means a missing key never triggers Install; only an explicit 0 does.
            Installado = Val(ReadIni("Common", "DALBERENInstalled", "1", Path))

            ShowLogs = Val(ReadIni("Common", "DALBERENShowLogs", "0", Path))

            ' The global level allows 0..5, one more step than the per-listener priorities.
            Priority = Val(ReadIni("Common", "DALBERENGlobalPriority", "2", Path))
            If Priority > 5 Then
                Priority = 5
            ElseIf Priority < 0 Then
                Priority = 0
            End If

            Select Case Priority
                Case 0
                    ' Priority is an Integer, so it now holds the enum's numeric value, for
                    ' example 32 for Normal, which the next assignment converts back.
                    Priority = ProcessPriorityClass.Idle
                Case 1
                    Priority = ProcessPriorityClass.BelowNormal
                Case 2
                    Priority = ProcessPriorityClass.Normal
                Case 3
                    Priority = ProcessPriorityClass.AboveNormal
                Case 4
                    Priority = ProcessPriorityClass.High
                Case 5
                    Priority = ProcessPriorityClass.RealTime
                Case Else
                    Priority = ProcessPriorityClass.Normal
            End Select

            ' The process is set to the configured level.
            Process.GetCurrentProcess.PriorityClass = Priority

            ' Install runs UpdateSQL, so it depends on ConnectionString having been built above.
            If Installado = 0 Then
                Install()
            End If

            Return True
        Catch ex As Exception
            ' The full exception text, including the stack trace, goes to the log.
            Form1.RecvText.Text &= TimeString() & "[RenvaNia] Error: " & ex.ToString & vbNewLine
            Return False
        End Try

    End Function

    Private Sub Install()
        ' UpdateSQL results are never checked, so a failing ALTER, for example for a column that
        ' already exists, does not stop the rest.
        On Error Resume Next
        UpdateSQL("ALTER table Character add DALBERENMarried Int default(0) NOT NULL")

        UpdateSQL("ALTER table Character add DALBERENMarryHusbandWife varchar(10) NOT NULL default ''")

        UpdateSQL("ALTER table Character add DALBERENMasterLevel Int default(0) NOT NULL")

        UpdateSQL("ALTER table Character add DALBERENMasterPoints Int default(0) NOT NULL")

        UpdateSQL("ALTER table Character add DALBERENMasterSkills varbinary(800) default(0x000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000000)")

        UpdateSQL("ALTER table Character add SCFPCPoints Int default(0) NOT NULL")
        UpdateSQL("ALTER table MEMB_INFO add DALBERENIsVip SmallInt default(0) NOT NULL")
        UpdateSQL("ALTER table MEMB_INFO add DALBERENVipMoney Int default(0) NOT NULL")
        UpdateSQL("ALTER table MEMB_INFO add DALBERENVipDays Int default(0) NOT NULL")

        ' The flag is written as 1 whether or not the columns were added, so Install runs once per
        ' INI file.
        WritePrivateProfileString("Common", "DALBERENInstalled", "1", Path)
    End Sub

    Public Sub SaveLogs()
        On Error Resume Next
        If Conexion.SaveLogs = True Then
            ' Day, month and year have no zero padding, so single-digit days and months give
            ' one-digit fields.
            Dim fecha As String = DateTime.Now.Day.ToString & "-" & DateTime.Now.Month.ToString & "-" & DateTime.Now.Year.ToString
            Dim pathes As String = Application.StartupPath & "\Log\RenvaNia " & fecha & ".log"

            ' True opens the file in append mode, so repeated calls on the same day add to one
            ' file.
            Dim sw As New StreamWriter(pathes, True)

            'Pasamos todo el texto del TextBox
            For i = 0 To Form1.RecvText.Lines.Length - 2
                sw.WriteLine(Form1.RecvText.Lines(i))
            Next

            'Esta ultima parte ya no la separamos por lineas porque
            'queremos poder seguir escribiendo en esta lina
            sw.Write(Form1.RecvText.Lines(Form1.RecvText.Lines.Length - 1))
            sw.Close()

            ' After writing, only this process's working set is trimmed.
            ClearMemory(False)

        End If

    End Sub

    Public Function TimeString() As String
        On Error Resume Next
        ' TimeOfDay formats as hh:mm:ss with an optional fraction; the first 8 characters plus a
        ' space prefix each log line.
        Return Now.TimeOfDay.ToString.Substring(0, 8) & " "
    End Function

    Private Sub SetMacs()

        ' Fills indexes 0 to 122 of Mac with fixed hyphen-separated strings that Active matches by
        ' exact text.
        Mac(0) = "1C-00-47-5F-EB-C0"
        Mac(1) = "19-00-F9-15-E4-B9"
        Mac(2) = "1E-00-92-98-52-90"
        Mac(3) = "1C-00-33-2B-40-C0"
        Mac(4) = "19-00-3D-54-6C-D1"
        Mac(5) = "30-00-A3-17-50-18"
        Mac(6) = "04-00-66-86-77-AC"
        Mac(7) = "1E-00-42-24-75-4F"
        Mac(8) = "15-00-31-99-1E-17"
        Mac(9) = "1E-00-A0-0A-34-58"
        Mac(10) = "1D-00-48-8D-C8-60"
        Mac(11) = "18-00-FD-66-8B-8B"
        Mac(12) = "E0-00-59-6A-47-4D"
        Mac(13) = "07-00-33-56-65-E9"
        Mac(14) = "1E-00-B4-21-52-90"
        Mac(15) = "19-00-9F-56-C3-D1"
        Mac(16) = "15-00-37-4A-36-17"
        Mac(17) = "1E-00-D6-BE-01-C9"
        Mac(18) = "15-00-60-89-2E-17"
        Mac(19) = "50-00-AA-7F-EC-BF"
        Mac(20) = "1C-00-78-D6-6B-C0"
        Mac(21) = "1C-00-78-F3-6B-C0"
        Mac(22) = "30-00-9B-59-8B-48"
        Mac(23) = "1A-00-A8-5D-89-4D"
        Mac(24) = "19-00-84-49-79-D1"
        Mac(25) = "13-00-4F-65-CF-72"
        Mac(26) = "11-00-8D-55-C8-D8"
        Mac(27) = "30-00-98-39-E6-48"
        Mac(28) = "16-00-A7-62-98-44"
        Mac(29) = "30-00-62-B7-06-48"
        Mac(30) = "06-00-52-5B-1C-4F"
        Mac(31) = "30-00-5F-9E-5D-48"
        Mac(32) = "30-00-56-07-A0-48"
        Mac(33) = "30-00-90-5F-B6-48"
        Mac(34) = "30-00-92-91-88-48"
        Mac(35) = "1B-00-63-A7-FE-FC"
        Mac(36) = "1A-00-36-CF-A1-92"
        Mac(37) = "02-00-BF-D2-AE-44"
        Mac(38) = "19-00-A1-00-00-D1"
        Mac(39) = "1C-00-06-49-D1-C0"
        Mac(40) = "30-00-34-71-84-48"
        Mac(41) = "1A-00-48-E5-A2-4D"
        Mac(42) = "1A-00-5F-7D-0C-4D"
        Mac(43) = "1A-00-57-00-38-92"
        Mac(44) = "19-00-B4-E9-1B-D1"
        Mac(45) = "1D-00-2C-5E-24-60"
        Mac(46) = "1C-00-58-A8-DD-C0"
        Mac(47) = "30-00-D1-91-A1-48"
        Mac(48) = "13-00-6C-70-5C-8F"
        Mac(49) = "19-00-83-B3-C1-21"
        Mac(50) = "15-00-44-2C-29-17"
        Mac(51) = "FF-00-AD-CC-3F-B5"
        Mac(52) = "0E-00-0B-AA-89-8E"
        Mac(53) = "19-00-73-62-15-5B"
        Mac(54) = "1D-00-EB-AE-81-92"
        Mac(55) = "19-00-FA-6A-5B-B9"
        Mac(56) = "30-00-98-0F-9C-48"
        Mac(57) = "19-00-1F-BF-9D-7E"
        Mac(58) = "15-00-BE-F3-1A-58"
        Mac(59) = "1A-00-B1-A3-17-4B"
        Mac(60) = "1D-00-7F-6F-F1-7D"
        Mac(61) = "17-00-78-35-21-31"
        Mac(62) = "50-00-C0-6A-10-DA"
        Mac(63) = "1C-00-54-60-AA-C0"
        Mac(64) = "16-00-A4-89-B1-17"
        Mac(65) = "19-00-A0-1E-CA-DB"
        Mac(66) = "30-00-61-7F-69-48"
        Mac(67) = "30-00-33-0F-BE-48"
        Mac(68) = "A1-00-00-B5-6C-B0"
        Mac(69) = "1D-00-FB-60-61-09"
        Mac(70) = "15-00-61-01-0A-17"
        Mac(71) = "15-00-44-12-28-17"
        Mac(72) = "30-00-32-3B-2B-48"
        Mac(73) = "0C-00-7E-51-89-29"
        Mac(74) = "0C-00-E1-EB-3F-29"
        Mac(75) = "0C-00-16-F9-EC-29"
        Mac(76) = "1D-00-90-58-AA-7D"
        Mac(77) = "08-00-82-4F-FC-A1"
        Mac(78) = "0E-00-E4-A0-6E-2E"
        Mac(79) = "0E-00-E4-30-70-2E"
        Mac(80) = "0E-00-E4-8F-68-2E"
        Mac(81) = "18-00-EB-11-B9-F3"
        Mac(82) = "13-00-41-B5-19-20"
        Mac(83) = "13-00-65-98-4F-D4"
        Mac(84) = "30-00-5C-D5-EF-48"
        Mac(85) = "19-00-96-86-5F-21"
        Mac(86) = "0F-00-7E-83-84-EA"
        Mac(87) = "0D-00-2B-6C-29-61"
        Mac(88) = "30-00-88-FD-BC-48"
        Mac(89) = "15-00-37-83-5E-17"
        Mac(90) = "0E-00-07-61-C0-0C"
        Mac(91) = "0E-00-07-A5-D3-0C"
        Mac(92) = "50-00-BD-33-91-8D"
        Mac(93) = "30-00-93-89-D6-48"
        Mac(94) = "19-00-EA-E9-DE-B9"
        Mac(95) = "18-00-10-DC-85-F3"
        Mac(96) = "1A-00-E2-A9-67-92"
        Mac(97) = "11-00-C0-94-73-09"
        Mac(98) = "1D-00-FB-60-61-09"
        Mac(99) = "1B-00-E3-5C-72-FC"
        Mac(100) = "1D-00-99-48-0F-7D"
        Mac(101) = "30-00-C5-95-F6-48"
        Mac(102) = "30-00-C0-A5-80-48"
        Mac(103) = "0E-00-E4-9E-6E-2E"
        Mac(104) = "1B-00-E3-5C-72-FC"
        Mac(105) = "18-00-F9-51-BE-8B"
        Mac(106) = "1E-00-FE-36-1B-C9"
        Mac(107) = "0E-00-E4-9E-6E-2E"
        Mac(108) = "1E-00-A0-D8-33-58"
        Mac(109) = "19-00-75-C9-FD-66"
        Mac(110) = "1C-00-62-61-BA-C0"
        Mac(111) = "1D-00-9D-67-11-7D"
        Mac(112) = "18-00-F9-50-BE-8B"
        Mac(113) = "0C-00-E1-EB-3F-29"
        Mac(114) = "19-00-AA-ED-FA-D1"
        Mac(115) = "0E-00-E4-10-67-2E"
        Mac(116) = "04-00-02-BA-79-4B"
        Mac(117) = "19-00-FA-B1-53-B9"
        Mac(118) = "1B-00-9D-AF-F9-B9"
        Mac(119) = "21-00-0B-6E-5E-85"
        Mac(120) = "21-00-8E-68-0E-85"
        Mac(121) = "50-50-50-30-30-54"
        Mac(122) = "30-00-91-8F-71-48"

    End Sub

    ''' <summary>
    ''' Mac below is declared with upper bound CantMac, giving 124 slots, 0 to 123; SetMacs leaves
    ''' index 123 as Nothing.
    ''' </summary>
    Private CantMac As Int32 = 123
    Dim Mac(CantMac) As String

    Public Function Active() As Boolean
        On Error Resume Next
        Dim x As Int32 = 0

        ' The loop covers every index up to CantMac and calls GetMac anew for each comparison.
        While x <= CantMac
            ' The comparison is an exact string match, so case and separators must agree with what
            ' GetMac returns.
            If Mac(x) = Checked.GetMac() Then
                Return True
            End If
            x += 1
        End While

        Return False

    End Function

    Public Sub IsOk()
        On Error Resume Next
        If Not Active() Then
            ' End then terminates the process at once, skipping Finally blocks and form closing
            ' events.
            Dll.ShutDown()
            End
        End If
    End Sub

    Public Function ClearMemory(ByVal FreeAllProcess As Boolean) As Int32
        Try
            ' False trims only this process; True walks every process on the machine.
            If Not FreeAllProcess = True Then
                'clean mine process
                Dim CurrentProcess As Process = System.Diagnostics.Process.GetCurrentProcess()
                SetProcessWorkingSetSize(CurrentProcess.Handle, -1, -1)
            Else

                Dim PSS As Process() = Process.GetProcesses
                Dim Proc As Process

                'Lets clean the RAM for all process
                If PSS.Length > 0 Then
                    For Each Proc In PSS
                        ' Reading Handle throws for processes that cannot be opened; the Catch
                        ' then returns -1 and the remaining processes are skipped.
                        SetProcessWorkingSetSize(Proc.Handle, -1, -1)
                    Next
                End If
            End If
            ' 1 only means no exception occurred; the Boolean result of SetProcessWorkingSetSize
            ' is ignored.
            Return 1
        Catch ex As Exception
            Return -1
        End Try
    End Function

End Module
