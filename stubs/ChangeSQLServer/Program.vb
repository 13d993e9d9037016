' Stand-in for ChangeSQLServer.exe, the migration tool that the kicker starts: it only says that it
' was started, and as which path.
Module Program
    Sub Main()
        Console.WriteLine("ChangeSQLServer.exe stand-in started as " & Environment.GetCommandLineArgs()(0))
    End Sub
End Module
