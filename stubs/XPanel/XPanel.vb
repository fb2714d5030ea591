' Stand-in for XPanel.exe, the program XLaunch updates and starts: it logs that it started, and where.
Module XPanel
    Sub Main()
        IO.File.AppendAllText("XPanel.log", "XPanel started in " & Environment.CurrentDirectory & Environment.NewLine)
    End Sub
End Module
