''' <summary>
''' Runs a copied XLaunch.exe under mono in a fresh temp directory with Updates and Temp folders,
''' then checks which XPanel.exe ends up in place, what is left in Temp and Updates, and what the
''' XPanel stub logged. Launch waits for the launcher to exit and sends Return to any XLaunch window
''' meanwhile, reporting whether one ever appeared. Log then polls for the stub's log. Each test
''' arranges files, calls Launch, then checks.
''' </summary>
Public Class LaunchTests
    ''' <summary>
    ''' Four directory levels up from the test binaries is the repository root.
    ''' </summary>
    Private Shared ReadOnly Root As String = AppContext.BaseDirectory & "../../../../"
    Private Shared ReadOnly Stub As String = Root & "stubs/XPanel/bin/Debug/net48/XPanel.exe"
    Private ReadOnly Dir As String = Directory.CreateTempSubdirectory().FullName

    Sub New()
        File.Copy(Root & "src/bin/Debug/net48/XLaunch.exe", Dir & "/XLaunch.exe")
        Directory.CreateDirectory(Dir & "/Updates")
        Directory.CreateDirectory(Dir & "/Temp")
    End Sub

    Private Function Launch() As Boolean
        Dim info As New ProcessStartInfo("mono", "XLaunch.exe") With {.WorkingDirectory = Dir}
        info.Environment("MONO_IOMAP") = "all"
        Dim launcher = Process.Start(info)
        ' 60 waits of 500 ms allow about 30 seconds.
        For i = 1 To 60
            ' The result is True only if some press found an XLaunch window, such as a message
            ' box.
            If launcher.WaitForExit(500) Then Return Launch
            Using press = Process.Start("xdotool", "search --name XLaunch key --window %@ Return")
                press.WaitForExit()
                ' xdotool exits with 0 only when a window matched.
                Launch = Launch Or press.ExitCode = 0
            End Using
        Next
        launcher.Kill()
        Throw New TimeoutException("XLaunch did not end")
    End Function

    Private Function Log() As String
        For i = 1 To 50
            ' Waits for non-empty text, since the file may exist before the stub writes it.
            If File.Exists(Dir & "/XPanel.log") AndAlso File.ReadAllText(Dir & "/XPanel.log") <> "" Then Return File.ReadAllText(Dir & "/XPanel.log")
            Threading.Thread.Sleep(200)
        Next
        Return ""
    End Function

    <Fact>
    Sub UpdateSwapsInTheNewXPanelAndKeepsTheOldInTemp()
        File.WriteAllText(Dir & "/XPanel.exe", "old")
        File.WriteAllText(Dir & "/Temp/XPanel.exe", "older")
        File.Copy(Stub, Dir & "/Updates/XPanel.exe")
        File.WriteAllText(Dir & "/Updates/notes.txt", "stays")
        Assert.False(Launch())
        ' "older" is overwritten by the displaced "old".
        Assert.Equal("old", File.ReadAllText(Dir & "/Temp/XPanel.exe"))
        Assert.Equal(File.ReadAllBytes(Stub), File.ReadAllBytes(Dir & "/XPanel.exe"))
        Assert.Equal({Dir & "/Updates/notes.txt"}, Directory.GetFiles(Dir & "/Updates"))
        Assert.Contains("XPanel started", Log())
    End Sub

    <Fact>
    Sub WithNoUpdateThePresentXPanelStarts()
        File.Copy(Stub, Dir & "/XPanel.exe")
        Assert.False(Launch())
        Assert.Empty(Directory.GetFiles(Dir & "/Temp"))
        ' The line ends in LF, and Dir shows that XPanel started in the launcher's working
        ' directory.
        Assert.Equal("XPanel started in " & Dir & vbLf, Log())
    End Sub

    <Fact>
    Sub ErrorsShowInAMessageBox()
        File.Copy(Stub, Dir & "/XPanel.exe")
        ' A missing Updates folder must show a box yet still start XPanel.
        Directory.Delete(Dir & "/Updates")
        Assert.True(Launch())
        Assert.Contains("XPanel started", Log())

        Directory.CreateDirectory(Dir & "/Updates")
        File.Delete(Dir & "/XPanel.exe")
        Assert.True(Launch())
    End Sub
End Class
