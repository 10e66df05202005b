Imports System.Windows.Forms
Imports RenvaNia

''' <summary>The log box is saved to Log/RenvaNia d-m-yyyy.log beside the program.</summary>
Public Class LogTests

    Private Shared Function LogFile() As String
        Return IO.Path.Combine(Application.StartupPath, "Log", "RenvaNia " & Now.Day & "-" & Now.Month & "-" & Now.Year & ".log")
    End Function

    <Fact>
    Public Sub SaveLogsAppendsTheBoxToTheDaysFile()
        Dim Form As Form1 = RenvaNia.My.MyProject.Forms.Form1
        Module1.Conexion.SaveLogs = True
        Dim Mark As String = Guid.NewGuid().ToString()
        Form.RecvText.Text = "first " & Mark & vbLf & "last " & Mark
        SaveLogs()
        Assert.Contains("first " & Mark & Environment.NewLine & "last " & Mark, IO.File.ReadAllText(LogFile()))
    End Sub

    <Fact>
    Public Sub PastHundredLinesTheBoxIsSavedAndCleared()
        Dim Form As Form1 = RenvaNia.My.MyProject.Forms.Form1
        Module1.Conexion.SaveLogs = True
        Dim Mark As String = Guid.NewGuid().ToString()
        Form.RecvText.Text = ""
        For i As Integer = 1 To 101
            Form.RecvText.Text &= Mark & " line " & i & vbCrLf
        Next
        Assert.Equal(102, Form.RecvText.Lines.Length)
        Form.RecvText.Text &= Mark & " line 102" & vbCrLf
        Assert.Contains("100 Log lines, cleaning logs...", Form.RecvText.Text)
        Assert.DoesNotContain(Mark, Form.RecvText.Text)
        Assert.Contains(Mark & " line 102", IO.File.ReadAllText(LogFile()))
    End Sub

End Class
