' Starts the real ConsoleApplication1.exe under mono in a folder of its own that holds the test's C:\blist.txt.
Public Class BackupTests
    Implements IDisposable

    Private Shared ReadOnly Exe As String = Path.Combine(AppContext.BaseDirectory, "ConsoleApplication1.exe")
    ''' <summary>
    ''' Each test instance gets a fresh temporary folder, which is used as the working directory and
    ''' holds the size list.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly output As New Text.StringBuilder
    Private program As Process

    Private Sub WriteList(ParamArray sizes As String())
        ' On Unix "C:\blist.txt" is not a rooted path, so the combined path is a file with that
        ' literal name inside the folder. Sizes are joined with CRLF, so a trailing line break
        ' appears only if the last entry is empty.
        File.WriteAllText(Path.Combine(folder, "C:\blist.txt"), String.Join(vbCrLf, sizes))
    End Sub

    Private Sub Start(fileName As String, ParamArray args As String())
        Dim info As New ProcessStartInfo(fileName, args) With {
            .WorkingDirectory = folder, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        info.Environment("LANG") = "C.UTF-8"
        info.Environment("TERM") = "xterm"
        program = Process.Start(info)
        ' The handler runs on another thread while the test reads the output, so both sides lock
        ' on the builder.
        AddHandler program.OutputDataReceived, Sub(sender, e)
                                                   SyncLock output
                                                       output.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        ' The handler is attached before reading starts, so every line reaches it.
        program.BeginOutputReadLine()
    End Sub

    Private Function Printed() As String
        SyncLock output
            Return output.ToString()
        End SyncLock
    End Function

    Private Sub WaitFor(text As String, count As Integer)
        Dim deadline = Date.Now.AddSeconds(30)
        ' Split yields one more piece than there are matches, so polling continues until the text
        ' has appeared count times or 30 seconds pass.
        While Printed().Split(text).Length <= count AndAlso Date.Now < deadline
            Threading.Thread.Sleep(50)
        End While
        ' Appearing more often than count also fails the test.
        Assert.Equal(count + 1, Printed().Split(text).Length)
    End Sub

    <Fact>
    Public Sub PlanPutsTheLargestFirstOntoTheFirstDiscWhereItFits()
        ' 800000 fits on no disc, and the empty last entry is a line break after the last size.
        WriteList("300000", "800000", "500000", "200000", "400000", "")
        Start("mono", Exe)
        program.StandardInput.Close()
        Assert.True(program.WaitForExit(30000))
        ' The parameterless wait also lets the redirected output finish arriving before it is
        ' checked.
        program.WaitForExit()
        ' The expected figures fit discs of 716800 kB: disc 1 holds 500000+200000 and disc 2 holds
        ' 400000+300000, leaving 16800 free on each, so 33600/1433600 = 2.34375%.
        Assert.StartsWith(String.Join(vbLf, "Anzhal der Dateien: 4", "Datenträger 1: 16800", "Anzahl an Datenträgern 2",
                                       "Datenmenge: 1400000kB", "Nichtgenutzer Speicherplatz: 33600kB (2.34375%)", "Dauer: "),
                          Printed())
    End Sub

    <Fact>
    Public Sub KeyRPlansAgainFromTheListOnDiskAndAnyOtherKeyEnds()
        WriteList("300000", "500000", "200000", "400000")
        ' script gives mono a pseudo-terminal and discards the typescript into /dev/null.
        Start("script", "-qec", $"mono '{Exe}'", "/dev/null")
        WaitFor("Dauer: ", 1)
        WriteList("400000", "400000")
        program.StandardInput.Write("r")
        program.StandardInput.Flush()
        WaitFor("Dauer: ", 2)
        program.StandardInput.Write("x")
        program.StandardInput.Flush()
        Assert.True(program.WaitForExit(30000))
        Assert.Contains("Anzhal der Dateien: 2", Printed())
        Assert.Contains("Datenträger 1: 316800", Printed())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Killing the whole tree also stops mono started under script.
        If Not program.HasExited Then program.Kill(True)
        Directory.Delete(folder, True)
    End Sub
End Class
