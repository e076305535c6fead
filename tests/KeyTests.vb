''' <summary>Jobs 8 and 9: fixed keys in subject and body, and the fields of each listing.</summary>
Public Class KeyTests
    ''' <summary>
    ''' The subject and body hold keys from 固定キーマスタ. Type 0 keys substitute the row count of their
    ''' SELECT: 戸建数 counts listings 101 and 103, so 2, and 土地数 counts 104, so 1. Type 1 evaluates
    ''' its sum, giving 2 + 10 = 12. Type 2 expands nested keys, but the self-referencing 自己 is left
    ''' in its raw form after one pass.
    ''' </summary>
    <Fact>
    Public Sub FixedKeysFillSubjectAndBody()
        Lay()
        ' TodayStyle=5 replaces the 2 that Lay writes, and the test expects the date in
        ' yyyy年MM月dd日 form for 本日.
        Ini("B_SysDat.ini", "[CustomFixedProperty]" & vbCrLf & "TodayStyle=5" & vbCrLf)
        Exec("UPDATE 雛形署名マスタ SET 件名 = '[[ %本日% ]] 新着[[ %新着全物件数% ]]件 全[[ %全物件数% ]]件', " &
             "本体 = '[[ %担当者% ]]/[[ %戸建数% ]]/[[ %合計% ]]/[[ %あいさつ% ]]/[[ %土地数% ]]/[[ %自己% ]]' WHERE 番号 = 1;
             UPDATE 顧客マスタ SET 担当者 = '田中';
             INSERT INTO 固定キーマスタ VALUES ('[[ %戸建数% ]]', 0, 'SELECT * FROM B_物件 WHERE 種別 = 0 ORDER BY 物件番号'),
               ('[[ %合計% ]]', 1, '[[ %戸建数% ]]　＋　10'), ('[[ %あいさつ% ]]', 2, '[[ %会社名% ]]から[[ %顧客名% ]]様へ'),
               ('[[ %土地数% ]]', 0, 'SELECT * FROM B_物件 WHERE 種別 = 2'), ('[[ %自己% ]]', 2, '自己[[ %自己% ]]')")
        ' Dates use yy/MM/dd, as Lay stores 登録日. Of the four listings (today, two days back, three
        ' days back and 2020), the subject expects only two to count as new.
        Exec("INSERT INTO B_物件 (物件番号, 物件分類, 種別, 登録日) VALUES (103, 0, 0, ?), (104, 0, 2, ?)", Values:={Format(Now.AddDays(-2), "yy/MM/dd"), Format(Now.AddDays(-3), "yy/MM/dd")})
        Assert.True(Send())

        Dim Mail = Assert.Single(Mails("hanako@example.jp"))
        Assert.Equal(Format(Now, "yyyy年MM月dd日") & " 新着2件 全4件", Mail.Subject)
        ' StartsWith is used because the signature follows. 担当者 comes from the UPDATE above, 会社名
        ' from B_SysCfg.ini and 顧客名 from customer 2.
        Assert.StartsWith("田中/2/12/山田不動産から鈴木花子様へ/1/自己[[ %自己% ]]", Mail.TextBody)
    End Sub

    <Fact>
    Public Sub ListingFieldsFollowTheirColumnRules()
        Lay()
        Ini("dyn_srv.ini", "[pc]" & vbCrLf & "detail=http://dyn.example.jp/pc?no=" & vbCrLf & "[smf]" & vbCrLf & "detail=http://dyn.example.jp/smf?no=" & vbCrLf & "[account]" & vbCrLf & "account=False" & vbCrLf)
        ' These rows feed the 接道 and 諸費用 fields of listing 101 only.
        Exec("INSERT INTO Q_諸費用1 VALUES (101, '登記費用', 300000); INSERT INTO Q_接道1 VALUES (101, '1', '', '南', 4, 8.5)")
        Dim PartsPh As String = Path.Combine(Folder, "B_Temp", "TempMail", "matching_parts_ph.txt")
        Dim Template As Byte() = File.ReadAllBytes(PartsPh)
        ' This appends a key that has no column to the shared mobile template. Finally restores
        ' the original bytes even when Send fails, since every later test reads the same file.
        File.AppendAllText(PartsPh, "[[ %列の無い項目% ]]", SJIS)
        Try
            Assert.True(Send())
        Finally
            File.WriteAllBytes(PartsPh, Template)
        End Try
        ' The appended key contains 項目, so its absence shows that the whole unknown key was
        ' dropped from the mobile mail.
        Assert.DoesNotContain("項目", Assert.Single(Mails("taro@mobile.example.jp")).TextBody)

        Dim Body As String = Assert.Single(Mails("taro@example.jp")).TextBody
        ' These are worked values. 100 平米 × 0.3025 = 30.25坪. Built 40 months back gives 築3年, and
        ' 314 months back gives 築26年. The 25th of 2027/03 gives 下旬. 土地面積 0 gives ---.
        For Each Expected As String In {"■Bk101　戸建　緑町の家", "　価格：3980万円", "　所在地：東京都緑町1-2-3",
                "　間取：3LDK　土地：100平米（30.25坪）", "　階：2階／2階建　築年：築3年　引渡：相談 2027年03月下旬",
                "　接道：南 4m(幅員) 1 8.5m(接面)　諸費用：登記費用 300000円", "　詳細 : http://hp.example.jp/syousai/0/101dat.html",
                "　詳細 : http://dyn.example.jp/pc?no=101", "　スマートフォン : http://dyn.example.jp/smf?no=101",
                "■Bm102　マンション　グリーンハイツ", "　間取：2LDK　土地：---（---）", "　階：5階／10階建　築年：築26年　引渡：---",
                "　詳細 : http://hp.example.jp/mail/syousai/0/102dat.html"}
            ' The vbLf on both sides forces each expected text to be a whole line of the body.
            Assert.Contains(vbLf & Expected & vbLf, Body)
        Next
        Assert.Single(Body.Split(vbLf(0)), Function(Line) Line.StartsWith("　詳細 : http://dyn"))

        Dim Html As String = Assert.Single(Mails("taro@example.jp")).HtmlBody
        Assert.Contains("charset=iso-2022-jp", Html)
        ' The HTML table row repeats the code, the 種別, the price, the joined address and the
        ' static detail link.
        Assert.Contains("<TR bgcolor=""#E6E6E6""><TD><FONT color=""#000000"">Bk101</FONT></TD><TD>戸建</TD><TD>3980万円</TD><TD>東京都緑町1-2-3</TD>" &
                        "<TD align=""middle""><FONT size=""2""><A href=http://hp.example.jp/syousai/0/101dat.html target=""_blank"">詳細</A></FONT></TD></TR>", Html)
    End Sub
End Class
