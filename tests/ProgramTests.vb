''' <summary>Jobs 2, 16 and 17: the shared lock, the run log and GetActionInfo.</summary>
Public Class ProgramTests
    <Fact>
    Public Sub YoungLockRefusesTheStartAndStaysAsItWas()
        Lay()
        Dim Lock As String = Path.Combine(Folder, "Interlock")
        Dim RunLog As String = Path.Combine(Folder, "AutoSenderLog.txt")
        ' Both a lock stamped 30 seconds ago and an empty lock file must refuse the start.
        For Each Text As String In {Format(Now.AddSeconds(-30), "yyyy/MM/dd HH:mm:ss") & vbCrLf & "other", ""}
            File.WriteAllText(Lock, Text, SJIS)
            File.Delete(RunLog)
            Dim Before As Byte() = File.ReadAllBytes(Lock)
            ' This runs the built program under mono in the output folder, as a separate process.
            Using Program As Process = Process.Start(New ProcessStartInfo("mono", "AutoSender.exe x 0 name -n -n") With {.WorkingDirectory = Folder, .UseShellExecute = False})
                Dim Refused As Boolean = False
                ' The loop polls for up to 300 × 100 ms = 30 s. Only the first log line is
                ' checked, because clsLog puts the newest line first, as the next test shows.
                For i As Integer = 1 To 300
                    Threading.Thread.Sleep(100)
                    Refused = File.Exists(RunLog) AndAlso File.ReadAllText(RunLog, SJIS).Split({vbCrLf}, StringSplitOptions.None)(0).EndsWith("【ProcStart】排他ロック中")
                    If Refused Then Exit For
                Next
                ' The program is killed whether or not it refused, so a run that starts sending
                ' cannot outlive the test.
                Program.Kill()
                Assert.True(Refused)
            End Using
            ' The bytes must be identical: a refused start neither rewrites nor deletes another
            ' run's lock.
            Assert.Equal(Before, File.ReadAllBytes(Lock))
        Next
    End Sub

    <Fact>
    Public Sub RunLogKeepsTheNewestThousandLines()
        ' The file gets 1200 lines, "old 1" to "old 1200", plus a trailing CRLF.
        File.WriteAllText(Path.Combine(Folder, "TrimLog.txt"), String.Join(vbCrLf, Enumerable.Range(1, 1200).Select(Function(i) "old " & i)) & vbCrLf, SJIS)
        Using cLog As New clsLog("TrimLog.txt")
            cLog.WriteLog("new")
        End Using
        Dim Lines As String() = File.ReadAllText(Path.Combine(Folder, "TrimLog.txt"), SJIS).Split({vbCrLf}, StringSplitOptions.None)
        ' After one write, the new line comes first, then "old 1" to "old 999": 1 + 999 = 1000
        ' lines, with no empty line at the end.
        Assert.Equal(1000, Lines.Length)
        Assert.EndsWith(" new", Lines(0))
        Assert.Equal("old 999", Lines(999))

        ' A folder stands where the log file should be. The test passes as long as WriteLog and
        ' Dispose throw nothing.
        Directory.CreateDirectory(Path.Combine(Folder, "FolderLog.txt"))
        Using cLog As New clsLog("FolderLog.txt")
            cLog.WriteLog("new")
        End Using
    End Sub

    <Fact>
    Public Sub ActionInfoGivesColourOrName()
        Lay()
        Exec("INSERT INTO アクションマスタ VALUES (1, 255, '電話')")
        Dim cMailCreate As New clsMailCreate With {.cLog = New clsLog("AutoSenderLog.txt"), .cIniString = New clsIniString()}
        ' For a known action, the default call gives the colour number and True gives the name.
        ' Action 2 has no row, so it yields the fixed -2147483643 or an empty name.
        Assert.Equal("255", cMailCreate.GetActionInfo(1))
        Assert.Equal("電話", cMailCreate.GetActionInfo(1, True))
        Assert.Equal("-2147483643", cMailCreate.GetActionInfo(2))
        Assert.Equal("", cMailCreate.GetActionInfo(2, True))
    End Sub
End Class
