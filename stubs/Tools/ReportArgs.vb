' Plain stand-in for two programs that the installer's custom action runs: cacls.exe (Windows'
' permission tool; nothing to grant here) and Menu\SetAddinMenu.exe (the add-in's menu tool). Each
' reports its arguments and ends with 0.
Module ReportArgs

    Function Main(ByVal Args() As String) As Integer
        Console.WriteLine(System.IO.Path.GetFileName(Environment.GetCommandLineArgs()(0)) & " " & String.Join(" ", Args))
        Return 0
    End Function

End Module
