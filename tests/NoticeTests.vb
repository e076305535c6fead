''' <summary>Job 7: the change notices of categories 1 to 4.</summary>
Public Class NoticeTests
    <Fact>
    Public Sub ChangeNoticesJoinCategoriesInTheirOrder()
        Lay()
        Ini("nameB_SysMail.ini", SysMail("SendCategory0=0", "SendCategory1=1", "SendCategory2=1", "SendCategory3=1", "SendCategory4=1"))
        Exec("INSERT INTO 選択送信リスト VALUES (2, 101, 1, 1), (2, 102, 1, 4);
              INSERT INTO 送信済みリスト (顧客番号, 物件番号, 価格変更送信回数, 価格変更Flg) VALUES (2, 101, 0, 0), (2, 102, 1, 1)")
        Assert.True(Send())

        Dim Mail = Assert.Single(Mails("hanako@example.jp"))
        Assert.Equal("物件情報変更のお知らせ", Mail.Subject)
        Dim Body As String = Mail.TextBody
        ' The 価格変更 block must come before 【成約】. The detail link sits only in the part before it.
        Dim Seiyaku As Integer = Body.IndexOf("【成約】")
        Assert.InRange(Body.IndexOf("【価格変更】"), 0, Seiyaku)
        Assert.Contains("詳細 : http://hp.example.jp/mail/syousai/0/102dat.html", Body.Substring(0, Seiyaku))
        Assert.Contains("緑町の家", Body.Substring(Seiyaku))
        Assert.DoesNotContain("詳細 :", Body.Substring(Seiyaku))
        Assert.Contains("【価格変更】", Mail.HtmlBody)
        Assert.Empty(Mails("taro@example.jp"))

        ' For listing 102, the count goes from 1 to 2 and its flag is cleared. Listing 101 is
        ' marked 成約済送信 and gets today's yy/MM/dd in 帯送信.
        Dim Sent As DataTable = Rows("SELECT * FROM 送信済みリスト WHERE 顧客番号 = 2 ORDER BY 物件番号")
        Assert.True(CBool(Sent.Rows(0)("成約済送信")))
        Assert.Equal(Format(Now, "yy/MM/dd"), Sent.Rows(0)("帯送信"))
        Assert.Equal(2, Sent.Rows(1)("価格変更送信回数"))
        Assert.False(CBool(Sent.Rows(1)("価格変更Flg")))
        Assert.Contains("物件情報変更送信(自動)", Rows("SELECT 接客履歴 FROM 顧客マスタ WHERE 顧客番号 = 2").Rows(0)(0).ToString())
        Assert.Contains("[変更送信成功(PC)　　：1]", Result("SendResultSimple.txt"))
        ' Customer 1 has no change rows, so it is listed under 【変更送信データ無】.
        Assert.Contains("【変更送信データ無】" & vbCrLf & "顧客番号[1]氏名[山田太郎]", Result("SendResultCust.txt"))
    End Sub
End Class
