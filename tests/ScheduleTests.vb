''' <summary>Jobs 10 and 11: follow-up schedules and step mail after a sent listing mail.</summary>
Public Class ScheduleTests
    Private Sub LayRules()
        Lay()
        Ini("nameB_SysMail.ini", SysMail("ScheduleRule=1"))
        Exec("DELETE FROM 選択送信リスト WHERE 顧客番号 <> 2")
        Exec("INSERT INTO ルールマスタ VALUES
                (1, '毎週', 0, '1111111', 0, '最終帯送信日', 'SELECT * FROM 顧客マスタ WHERE 顧客番号 > 0', '09:00', 1, '週'),
                (2, '毎月', 1, '', ?, '最終帯送信日', 'SELECT * FROM 顧客マスタ WHERE 顧客番号 > 0', '10:00', 1, '月'),
                (3, 'フォロー', 2, '', 0, '最終帯送信日 ==> 3 日後', 'SELECT * FROM 顧客マスタ WHERE 顧客番号 > 0', '11:00', 2, 'お電話'),
                (4, '他の項目', 2, '', 0, '登録日 ==> 1 日後', 'SELECT * FROM 顧客マスタ WHERE 顧客番号 > 0', '', 2, '')", Values:={Now.Day})
    End Sub

    <Fact>
    Public Sub ScheduleRulesOfEachTypeMakeRows()
        LayRules()
        Assert.True(Send())

        Dim Today As String = Format(Now, "yyyy/MM/dd")
        Dim Schedule As DataTable = Rows("SELECT * FROM スケジュールマスタ WHERE 顧客番号 = 2 ORDER BY スケジュールNo")
        ' The weekly rows include today and stay within the month. The string range works because
        ' the dates are zero-padded, even for months shorter than 31 days.
        Assert.Contains(Schedule.Select("ルールNo = 1"), Function(Row) Row("予定日").ToString() = Today)
        Assert.All(Schedule.Select("ルールNo = 1"), Sub(Row) Assert.InRange(Row("予定日").ToString(), Today, Format(Now, "yyyy/MM/31")))
        Assert.Equal(Today, Assert.Single(Schedule.Select("ルールNo = 2"))("予定日"))
        Dim Follow As DataRow = Assert.Single(Schedule.Select("ルールNo = 3"))
        ' The follow-up lands 3 days after 最終帯送信日, which this send sets to today. The memo gains
        ' (自動帯送信), and the row records the listing that was sent.
        Assert.Equal(Format(Now.AddDays(3), "yyyy/MM/dd"), Follow("予定日"))
        Assert.Equal("お電話(自動帯送信)", Follow("メモ"))
        Assert.Equal("101", Follow("送信物件番号"))
        ' The rule keyed on 登録日 is expected to make no row.
        Assert.Empty(Schedule.Select("ルールNo = 4"))
        Assert.Empty(Rows("SELECT * FROM スケジュールマスタ WHERE 顧客番号 <> 2").Rows)
    End Sub

    <Fact>
    Public Sub StepMailListsTheCustomerAndItsSteps()
        LayRules()
        ' Scenario 10 is tied to rule 3, the follow-up rule, and has three steps.
        Exec("INSERT INTO ルールシナリオ VALUES (3, 10, 0);
              INSERT INTO シナリオマスタ VALUES (10, '春の案内', 1, 0, 0, 0);
              INSERT INTO ステップマスタ VALUES (10, 1, 0, 0, 9, 0), (10, 2, 1, 1, 9, 0), (10, 3, 5, 0, 9, 1)")
        Assert.True(Send())

        ' Step mail starts on the follow-up date, today + 3.
        Dim Start As Date = Now.Date.AddDays(3)
        Dim Customer As DataRow = Rows("SELECT * FROM 配信顧客リスト").Rows(0)
        Assert.Equal(2, Customer("顧客番号"))
        Assert.Equal(Format(Start, "yyyy/MM/dd"), Customer("開始日時"))
        Dim Steps As DataTable = Rows("SELECT * FROM 配信予定リスト ORDER BY シリアルNo")
        ' Only two of the three steps are scheduled, both at 09:00 and 7 days apart, matching the
        ' 計 2回 in the memo.
        Assert.Equal({Format(Start, "yyyy/MM/dd 09:00:00"), Format(Start.AddDays(7), "yyyy/MM/dd 09:00:00")},
                     Steps.Rows.Cast(Of DataRow).Select(Function(Row) Row("送信日時").ToString()))
        Assert.Equal("お電話(自動帯送信)" & vbCrLf & "ステップメール「春の案内」の配信を開始（計 2回 " & Format(Start, "yyyy/MM/dd") & "～" & Format(Start.AddDays(7), "yyyy/MM/dd") & "）" & vbCrLf,
                     Rows("SELECT メモ FROM スケジュールマスタ WHERE ルールNo = 3").Rows(0)(0))
    End Sub
End Class
