''' <summary>Jobs 6, 12, 13 and 14: StartProc's listing mail, result files, DB log and cancel.</summary>
Public Class SendTests
    <Fact>
    Public Sub ListingMailReachesEachCustomerAndIsRecorded()
        Lay()
        ' AutoReturn=30 replaces the default 75 in the [Property] section.
        Ini("nameB_SysMail.ini", SysMail().Replace("AutoReturn=75", "AutoReturn=30"))
        Assert.True(Send())

        Dim Pc = Assert.Single(Mails("taro@example.jp"))
        Assert.Equal("山田太郎様 新着物件のご案内", Pc.Subject)
        Assert.Equal("""山田不動産"" <info@example.jp>", Pc.From.ToString())
        ' The server records envelope recipients in X-RcptTo, so the BCC address shows there, not
        ' in the headers the program wrote.
        Assert.Contains("bcc@example.jp", Pc.Headers("X-RcptTo"))
        ' This header comes from SendOpenConfirm=1 in SysMail.
        Assert.Equal("info@example.jp", Pc.Headers("Disposition-Notification-To"))
        Assert.StartsWith("山田太郎様" & vbLf & "山田不動産です。" & vbLf & "【ご希望条件】", Pc.TextBody)
        ' With AutoReturn=30, the test expects a rule of 40 dashes split into lines of 30 and 10.
        Assert.Contains(vbLf & New String("-"c, 30) & vbLf & New String("-"c, 10) & vbLf, Pc.TextBody)
        ' Listing 102 must come before listing 101 in the body.
        Assert.True(Pc.TextBody.IndexOf("グリーンハイツ") < Pc.TextBody.IndexOf("緑町の家"))
        Assert.EndsWith("山田不動産 TEL 03-1111-2222", Pc.TextBody.TrimEnd())
        Assert.Contains("<TD>マンション</TD><TD>2500万円</TD>", Pc.HtmlBody)
        Dim Mobile = Assert.Single(Mails("taro@mobile.example.jp"))
        Assert.Equal("携帯 新着物件", Mobile.Subject)
        Assert.Contains("山田太郎様向け　物件情報", Mobile.TextBody)
        Assert.Null(Mobile.HtmlBody)
        Assert.Contains("緑町の家", Assert.Single(Mails("hanako@example.jp")).TextBody)
        ' Customer 3 has an empty Email and 携帯送信 0, so it gets no mail at all.
        Assert.Empty(Mails("jiro@mobile.example.jp"))

        ' The three rows are customer 1 with 101 and 102, and customer 2 with 101.
        Assert.Equal(3, Rows("SELECT * FROM 送信済みリスト").Rows.Count)
        Dim Taro As DataRow = Rows("SELECT * FROM 顧客マスタ WHERE 顧客番号 = 1").Rows(0)
        Assert.Equal(Format(Now, "yyyy/MM/dd"), Taro("最終帯送信日"))
        ' The new history line, with its yy/MM/dd HH:mm stamp, goes before the old history.
        Assert.Matches("^\d\d/\d\d/\d\d \d\d:\d\d 帯送信\(自動\)\r\n前の履歴$", Taro("接客履歴").ToString())
        Assert.Equal(3, Rows("SELECT * FROM メールフォルダ WHERE 保存フォルダ = '送信済フォルダ\'", True).Rows.Count)
        ' Three mails are stored: taro PC, taro mobile and hanako.
        Assert.Equal(3, Directory.GetFiles(Path.Combine(Folder, "B_mail", "送信済フォルダ"), "*.eml").Length)
    End Sub

    <Fact>
    Public Sub ResultFilesSortCustomersByOutcome()
        Lay()
        ' Both addresses are malformed. Taro's failing PC address is expected to stop the
        ' customer, so even his mobile mail is skipped. Hanako's bad mobile address leaves her PC
        ' mail sent.
        Exec("UPDATE 顧客マスタ SET Email = 'taro@@example' WHERE 顧客番号 = 1; UPDATE 顧客マスタ SET 携帯Email = 'hanako@@mobile', 携帯送信 = 1 WHERE 顧客番号 = 2")
        Assert.True(Send())

        Assert.Empty(Mails("taro@mobile.example.jp"))
        Assert.Single(Mails("hanako@example.jp"))
        Assert.Equal("顧客番号[3]氏名[佐藤次郎]", Section("【メールアドレス無】"))
        Assert.Equal("顧客番号[1]氏名[山田太郎]", Section("【帯送信失敗】"))
        Assert.Equal("顧客番号[2]氏名[鈴木花子]", Section("【携帯のみ帯送信失敗】"))
        Assert.Contains("[帯送信成功(PC)　　　：1]", Result("SendResultSimple.txt"))
        Assert.Contains("[携帯のみ失敗　　　　：1]", Result("SendResultSimple.txt"))
        Assert.Contains("[非同期送信エラー]", Result("SendResult.txt"))
    End Sub

    ''' <summary>
    ''' Section returns the line after a heading in SendResultCust.txt. A missing heading gives
    ''' IndexOf -1, and so the first line.
    ''' </summary>
    Private Function Section(ByVal Heading As String) As String
        Dim Lines As String() = Result("SendResultCust.txt").Split({vbCrLf}, StringSplitOptions.None)
        Return Lines(Array.IndexOf(Lines, Heading) + 1)
    End Function

    <Fact>
    Public Sub UnreachableServerOrRefusedLoginRecordsNothing()
        ' Port 1 has no listener. The second case asks for a login that the loopback server
        ' refuses. In either case every send fails.
        For Each Account As String In {"SMTPポート番号 = 1", "SMTP認証 = 2, SMTP認証アカウント = 'user'"}
            Lay()
            Exec("UPDATE メールアカウントマスタ SET " & Account, True)
            Assert.True(Send())

            ' No mail arrives, and neither 送信済みリスト nor メールフォルダ gets a row.
            Assert.Empty(Directory.GetFiles(Path.Combine(Maildir, "new")))
            Assert.Contains("【帯送信失敗】" & vbCrLf & "顧客番号[1]氏名[山田太郎]" & vbCrLf & "顧客番号[2]氏名[鈴木花子]", Result("SendResultCust.txt"))
            Assert.Empty(Rows("SELECT * FROM 送信済みリスト").Rows)
            Assert.Empty(Rows("SELECT * FROM メールフォルダ", True).Rows)
        Next
    End Sub

    <Fact>
    Public Sub CancelStopsAfterTheCurrentCustomer()
        Lay()
        ' Cancel requests cancellation on each progress report. The test expects only customer 1
        ' to be mailed, with the target count still 3.
        Assert.True(Send(Cancel:=True))

        Assert.Single(Mails("taro@example.jp"))
        Assert.Empty(Mails("hanako@example.jp"))
        Assert.Contains("キャンセル要求がありました", Result("SendResult.txt"))
        Assert.Contains("[送信対象顧客数　　　：3]", Result("SendResultSimple.txt"))
    End Sub

    <Fact>
    Public Sub DbLogRowIsWrittenOnlyIntoThisMonthsFile()
        Lay()
        Ini("B_SysDat.ini", "[System]" & vbCrLf & "Logging=1" & vbCrLf)
        Assert.True(Send())
        Dim LogFile As String = Path.Combine(Folder, "B_log", "B_2000-" & Format(Now, "yyyyMM") & ".log")
        Assert.False(File.Exists(LogFile))

        Lay()
        Ini("B_SysDat.ini", "[System]" & vbCrLf & "Logging=1" & vbCrLf)
        Directory.CreateDirectory(Path.Combine(Folder, "B_log"))
        ' This creates the file with the LogData schema, so the same Send now writes the closing
        ' row.
        Using cn As New SqliteConnection("Data Source=" & LogFile)
            cn.Open()
            Using cmd As New SqliteCommand(File.ReadAllText(Path.Combine(Folder, "schema", "LogData.sql")), cn)
                cmd.ExecuteNonQuery()
            End Using
            Assert.True(Send())
            Using cmd As New SqliteCommand("SELECT [User], Func02 FROM LogData WHERE Action = '自動送信終了'", cn)
                Using Reader = cmd.ExecuteReader()
                    Assert.True(Reader.Read())
                    Assert.Equal("name", Reader(0))
                    ' The counts are PC 2 (taro and hanako), mobile 1 (taro), and no change
                    ' notices.
                    Assert.Equal("[帯送信成功(PC)：2][帯送信成功(携帯)：1][変更送信成功(PC)：0][変更送信成功(携帯)：0]", Reader(1))
                End Using
            End Using
        End Using
    End Sub
End Class
