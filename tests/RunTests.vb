''' <summary>
''' Runs the xunit console runner in this process, then ends the process with the runner's
''' result: the program's listener threads never end by themselves (the program ends with End).
''' </summary>
Module RunTests
    Sub Main(ByVal Args As String())
        Environment.Exit(AppDomain.CurrentDomain.ExecuteAssembly("xunit.console.exe", Args))
    End Sub
End Module
