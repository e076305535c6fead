' Turns a rule row into dated schedule entries for each customer that the rule's target query
' returns, and stores them in the schedule table. For rule kind 2 it also registers those
' customers into the scenarios linked to that rule. MakeCustSchedul opens one connection, computes
' dates per customer and calls SaveSchedul for each date. SaveSchedul inserts or updates the row
' and, for kind 2, calls SaveRuleStepmailRequest, CanSaveRuleStepmailData and SaveRuleStepmailData
' on that same connection. Table names carry the cIniString.SelectNumString suffix. UpCustHistory
' stands apart and opens its own connection.
Option Strict Off
Option Explicit On

Imports Microsoft.Win32
Imports System.Text.RegularExpressions

Partial Public Class clsMailCreate : Implements IDisposable

    ''' <summary>
    ''' 顧客スケジュール作成
    ''' </summary>
    Public Sub MakeCustSchedul(ByVal rsRule As DataRow, ByVal strMonth As String, Optional ByVal blnMode As Boolean = False, Optional ByVal strSelectCustNo As String = "", Optional ByVal strBukkenNo As String = "")
        'SQL変数
        Dim strSQL As String = ""       'SQL文
        ' Opened once below and shared by every SaveSchedul call and the step-mail functions; it
        ' is closed only in the Finally block, after all customers are done.
        Dim Cn As OleDb.OleDbConnection = Nothing                   'DBコネクション
        Dim dtCustData As DataTable = Nothing                       '取得データテーブル

        '文字列変数
        Dim strShedDay As String        '1日づつ加算する日付
        Dim strShedSet As String        '予定日セット
        Dim strBaseDay As String = ""   '固定項目の基準日
        Dim strFDate_Num As String      '固定項目名
        Dim strFCondition_Num As String '固定条件
        Dim strFixedDate As String      '固定項目設定値

        Dim intFDate_Num As Integer
        Dim intFixedDate As Integer     '固定項目変換後項目値

        Dim dateFCondition As DateInterval  '固定項目変換後単位

        Dim intRec As Integer           'レコードインデックス
        Dim intRC As Integer            '行インデックス
        Dim intCC As Integer            '列インデックス

        Dim blnRet As Boolean           '復帰値

        Dim strLastDay As String        '不足日加算日付
        ' Today is captured once so the delete and the range filter below use the same date.
        Dim strNowDate As DateTime = Now
        Dim strSchedulArray() As String

        strShedSet = ""
        strShedDay = ""
        strFixedDate = ""
        strFDate_Num = ""
        strFCondition_Num = ""
        strLastDay = ""

        Try
            If strSelectCustNo <> "" Then
                ' Parsing through Long and back means only plain integer text is appended to the
                ' SQL below; text such as "12a" throws here, before the connection opens, and the
                ' catch only logs it.
                strSelectCustNo = Long.Parse(strSelectCustNo, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
            End If

            Cn = clsDB.OpenDB(False)

            If rsRule Is Nothing = False Then
                ' Unless blnMode is True, this rule's schedules dated today or later that have no
                ' 対応日 are deleted first, optionally for one customer only, so a rerun rebuilds
                ' them; handled or past entries stay.
                If blnMode = False Then
                    '予定日以降のスケジュールを消去
                    blnRet = clsDB.UpdateData(Cn, "DELETE FROM スケジュールマスタ" & cIniString.SelectNumString & " WHERE ルールNo = " & rsRule("ルールNo").ToString & " AND 予定日 >= '" & Format(strNowDate, "yyyy/MM/dd") &
                                "' AND (対応日 = '' OR 対応日 is NULL)" &
                                IIf(strSelectCustNo = "", "", " AND 顧客番号=" & strSelectCustNo).ToString)
                End If

                ' An empty 対象SQL leaves nothing to do. The customer filter is joined with AND, so
                ' the stored SQL must already end in a WHERE condition.
                If rsRule("対象SQL").ToString <> "" Then
                    strSQL = rsRule("対象SQL").ToString & IIf(strSelectCustNo <> "", " AND 顧客番号=" & strSelectCustNo, "").ToString

                    ' Stored conditions use * as a wildcard next to quotes; for example LIKE
                    ' '*東京*' becomes LIKE '%東京%' before the query runs.
                    strSQL = strSQL.ToString.Replace("'*", "'%")
                    strSQL = strSQL.ToString.Replace("*'", "%'")
                    dtCustData = clsDB.GetDataFromSql(Cn, strSQL)

                    If dtCustData Is Nothing = False Then
                        If dtCustData.Rows.Count > 0 Then
                            ' Each returned row must carry a 顧客番号 column, which becomes the
                            ' customer key when saving.
                            For intRec = 0 To dtCustData.Rows.Count - 1

                                strShedSet = ""

                                ' strMonth is expected as "yyyy/MM": the first four characters
                                ' give the year and the last two the month, so "2024/02" gives
                                ' "29".
                                strLastDay = GetMonthMax(strMonth.Substring(0, 4), strMonth.Substring(strMonth.Length - 2)).ToString

                                Select Case CType(rsRule("種別"), Integer)
                                    Case 0  'Ｎ週目の指定曜日
                                        strShedDay = strMonth & "/" & "01"

                                        ' Kind 0 starts from the first Sunday of the month; the
                                        ' counter incremented in this loop is reset right after
                                        ' and plays no part.
                                        Do Until CDate(strShedDay).DayOfWeek = DayOfWeek.Sunday
                                            strShedDay = Format(DateAdd("D", 1, strShedDay), "yyyy/MM/dd")
                                            intRC = intRC + 1
                                        Loop

                                        ' intRC now walks the 7 characters of 指定曜日, index 0 being
                                        ' Sunday, while strShedDay advances one day per step, so
                                        ' strShedDay always falls on the weekday of the current
                                        ' flag. A 指定曜日 shorter than 7 characters makes Substring
                                        ' throw.
                                        intRC = 0

                                        Do
                                            If rsRule("指定曜日").ToString.Substring(intRC, 1) = "1" Then
                                                '日付調整
                                                If Val(strShedDay.Substring(strShedDay.Length - 2)) > 7 Then
                                                    strShedDay = Format(DateAdd("D", -7, strShedDay), "yyyy/MM/dd")
                                                End If

                                                ' Five weekly dates are produced. For "2024/03" with
                                                ' flags "0100000": the first Sunday is 03/03, Monday
                                                ' is 03/04, giving 03/04, 03/11, 03/18, 03/25 and
                                                ' 04/01.
                                                For intCC = 0 To 4
                                                    strFixedDate = Format(DateAdd("d", 7 * intCC, strShedDay), "yyyy/MM/dd")

                                                    '日付チェック
                                                    If Format(CDate(strFixedDate), "dd") <= strLastDay Then
                                                        ' Dates accumulate as a comma-separated list that is
                                                        ' split again after the Select.
                                                        strShedSet = IIf(strShedSet = "", "", strShedSet & ",").ToString & strFixedDate
                                                    End If
                                                Next

                                                strShedDay = Format(DateAdd("D", 1, strShedDay), "yyyy/MM/dd")
                                            Else
                                                strShedDay = Format(DateAdd("D", 1, strShedDay), "yyyy/MM/dd")
                                            End If

                                            intRC = intRC + 1

                                        Loop Until intRC > 6

                                    Case 1  '毎月の指定日

                                        ' Kind 1 gives one date, the 指定日 padded to two digits,
                                        ' e.g. 5 in "2024/03" gives "2024/03/05"; a 指定日 past the
                                        ' month end yields text such as "2024/04/31", which the
                                        ' range check below rejects.
                                        strShedSet = strMonth & "/" & Format(rsRule("指定日"), "00")

                                    Case 2  '固定項目

                                        ' 固定条件 is read as "<column> ==> <number> <unit>", e.g.
                                        ' "登録日 ==> 2 週間後". With a 登録日 of 2024/01/10 that gives
                                        ' 2024/01/24. Text without the separator gives no date.
                                        ' Text without a space before the unit makes Substring
                                        ' throw and ends the whole run.
                                        intFDate_Num = rsRule("固定条件").ToString.IndexOf(" ==> ")

                                        ' The separator has to exist and must not start the text;
                                        ' otherwise strShedSet stays empty for this customer.
                                        If 0 < intFDate_Num Then
                                            strFDate_Num = rsRule("固定条件").ToString.Substring(0, intFDate_Num)
                                            strFCondition_Num = rsRule("固定条件").ToString.Substring(intFDate_Num + 5)

                                            ' The left side must name one of these customer
                                            ' columns, and the 対象SQL query must return that
                                            ' column.
                                            Select Case strFDate_Num
                                                Case "登録日"
                                                    strBaseDay = dtCustData.Rows.Item(intRec).Item("登録日").ToString & ""

                                                Case "売約日"
                                                    strBaseDay = dtCustData.Rows.Item(intRec).Item("売約日").ToString & ""

                                                Case "成約日"
                                                    strBaseDay = dtCustData.Rows.Item(intRec).Item("成約日").ToString & ""

                                                Case "最終メール送信日"
                                                    strBaseDay = dtCustData.Rows.Item(intRec).Item("最終メール送信日").ToString & ""

                                                Case "最終帯送信日"
                                                    strBaseDay = dtCustData.Rows.Item(intRec).Item("最終帯送信日").ToString & ""

                                                Case "最終図面送信日"
                                                    strBaseDay = dtCustData.Rows.Item(intRec).Item("最終図面送信日").ToString & ""

                                                Case "最終原紙送信日"
                                                    strBaseDay = dtCustData.Rows.Item(intRec).Item("最終原紙送信日").ToString & ""

                                                Case "最終間取送信日"
                                                    strBaseDay = dtCustData.Rows.Item(intRec).Item("最終間取送信日").ToString & ""

                                                Case "最終写真送信日"
                                                    strBaseDay = dtCustData.Rows.Item(intRec).Item("最終写真送信日").ToString & ""

                                                Case "最終地図送信日"
                                                    strBaseDay = dtCustData.Rows.Item(intRec).Item("最終地図送信日").ToString & ""

                                                Case "最終FAX送信日"
                                                    strBaseDay = dtCustData.Rows.Item(intRec).Item("最終FAX送信日").ToString & ""

                                            End Select

                                            intFDate_Num = strFCondition_Num.IndexOf(" ")
                                            ' The count before the space goes through CInt, so it
                                            ' must be numeric text.
                                            intFixedDate = CInt(strFCondition_Num.Substring(0, intFDate_Num))

                                            ' Unit words map to DateAdd intervals; WeekOfYear adds
                                            ' whole weeks.
                                            Select Case strFCondition_Num.Substring(intFDate_Num + 1)
                                                Case "日後"
                                                    dateFCondition = DateInterval.Day

                                                Case "週間後"
                                                    dateFCondition = DateInterval.WeekOfYear

                                                Case "ヶ月後"
                                                    dateFCondition = DateInterval.Month

                                                Case "年後"
                                                    dateFCondition = DateInterval.Year
                                            End Select

                                            ' An empty base date gives an empty schedule date,
                                            ' which is still passed on because kind 2 skips the
                                            ' range check below.
                                            If strBaseDay <> "" Then
                                                strShedSet = Format(DateAdd(dateFCondition, intFixedDate, CDate(strBaseDay)), "yyyy/MM/dd")
                                            Else
                                                strShedSet = strBaseDay
                                            End If
                                        End If

                                End Select

                                ' Split on an empty list still yields one empty element.
                                strSchedulArray = Split(strShedSet, ",")

                                For intRC = 0 To UBound(strSchedulArray)
                                    ' Zero-padded "yyyy/MM/dd" text sorts in date order, so kinds
                                    ' 0 and 1 keep only dates from today through the last day of
                                    ' strMonth; run on 2024/03/10, 2024/03/04 is dropped. Kind 2
                                    ' dates are saved whatever their value.
                                    If (strSchedulArray(intRC) >= Format(strNowDate, "yyyy/MM/dd") And strSchedulArray(intRC) <= strMonth & "/" & strLastDay) Or CInt(rsRule("種別")) = 2 Then
                                        ' 顧客番号 is converted with CInt, so a value outside Integer
                                        ' range throws here and ends the whole run.
                                        SaveSchedul(rsRule, Cn, CInt(dtCustData.Rows.Item(intRec).Item("顧客番号")), strSchedulArray(intRC), strBukkenNo)
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any exception, including ones from parsing or Substring, stops processing of all
            ' remaining customers and is only logged; the caller gets no signal.
            cLog.WriteLog("【MakeCustSchedul】" & ex.Message.ToString)
        Finally
            If Not Cn Is Nothing Then
                clsDB.CloseDB(Cn)
            End If

            If Not dtCustData Is Nothing Then
                dtCustData.Dispose()
                dtCustData = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' その月の最終日を出す
    ''' </summary>
    Function GetMonthMax(strYear As String, strMonth As String) As Integer

        GetMonthMax = 0

        ' Month text must be two digits with a leading zero; "3" or any other unmatched text falls
        ' to Case Else and gives 30.
        Select Case strMonth
            Case "01", "03", "05", "07", "08", "10", "12"
                GetMonthMax = 31

            Case "04", "06", "09", "11"
                GetMonthMax = 30

            Case "02"
                ' Leap years are decided only by divisibility by 4, so "2024" gives 29 and "2023"
                ' gives 28.
                If (Val(strYear) Mod 4) = 0 Then
                    GetMonthMax = 29
                Else
                    GetMonthMax = 28
                End If

            Case Else
                GetMonthMax = 30

        End Select

    End Function

    ''' <summary>
    ''' スケジュールマスタ保存
    ''' </summary>
    ''' <param name="uRule">ルールデータロウ</param>
    ''' <param name="Cn">DBコネクション</param>
    ''' <param name="lngCustNo">顧客No</param>
    ''' <param name="strSchedul">作成するスケジュール</param>
    ''' <remarks></remarks>
    Private Sub SaveSchedul(ByVal uRule As DataRow, ByVal Cn As OleDb.OleDbConnection, ByVal lngCustNo As Integer, ByVal strSchedul As String, ByVal strBukkenNo As String)

        '戻り値
        Dim blnRet As Boolean

        'データテーブル
        Dim dtSchedule As DataTable = Nothing
        Dim dtScheduleMax As DataTable = Nothing

        'SQL文
        Dim strSQL As String
        Dim strSDel As String
        Dim intSchedulNum As Integer

        '日付
        Dim dtmScheduleDate As DateTime

        Try
            ' Kinds 0 and 1 identify an existing row by customer, rule and date, so each date is
            ' its own entry; kind 2 matches on customer and rule alone.
            If CType(uRule("種別"), Integer) = 0 Or CType(uRule("種別"), Integer) = 1 Then
                strSDel = " WHERE 顧客番号 = " & lngCustNo & " AND ルールNo = " & uRule("ルールNo").ToString &
                            " AND 予定日 = '" & Replace(strSchedul, "'", "''") & "'"

                ' Here strSQL holds only the table name and condition handed to clsDB.GetData, not
                ' a full statement.
                strSQL = "スケジュールマスタ" & cIniString.SelectNumString & strSDel
            Else
                strSDel = " WHERE 顧客番号 = " & lngCustNo & " AND ルールNo = " & uRule("ルールNo").ToString

                strSQL = "スケジュールマスタ" & cIniString.SelectNumString & strSDel
            End If

            dtSchedule = clsDB.GetData(Cn, strSQL)

            ' New schedule numbers continue from the customer's highest number across all rules,
            ' so 7 becomes 8; a customer with no rows returns no group and starts at 1.
            strSQL = "SELECT 顧客番号, max(スケジュールNo) as 新スケジュールNo FROM スケジュールマスタ" & cIniString.SelectNumString & " WHERE 顧客番号 = " & lngCustNo & " GROUP BY 顧客番号"

            dtScheduleMax = clsDB.GetDataFromSql(Cn, strSQL)

            If dtScheduleMax Is Nothing = False AndAlso dtScheduleMax.Rows.Count > 0 Then
                intSchedulNum = CInt(dtScheduleMax.Rows(0).Item("新スケジュールNo")) + 1
            Else
                intSchedulNum = 1
            End If

            ' A kind 0/1 match that already has an 対応日 is left alone. Any other kind 0/1 match is
            ' overwritten with the rule's current values, a fresh schedule number and an emptied
            ' 対応日. Kind 2 always adds a new row, and no match adds a new row.
            If Not dtSchedule Is Nothing AndAlso dtSchedule.Rows.Count > 0 Then
                If (CType(uRule("種別"), Integer) = 0 Or CType(uRule("種別"), Integer) = 1) And dtSchedule.Rows(0).Item("対応日").ToString <> "" Then
                Else
                    If CType(uRule("種別"), Integer) = 2 Then
                        'KEY：顧客番号、ルールNo、スケジュールNo、スケジュール名、予定日、対応日、指定時間、アクションNo、メモ、送信物件番号
                        strSQL = "INSERT INTO スケジュールマスタ" & cIniString.SelectNumString &
                        " (顧客番号, ルールNo, スケジュールNo, スケジュール名, 予定日, 対応日, 指定時間, アクションNo, メモ, 送信物件番号) VALUES (" &
                        lngCustNo & ", " & uRule("ルールNo").ToString & ", " & intSchedulNum & ", '" &
                        Replace(uRule("ルール名").ToString, "'", "''") & "', '" & Replace(strSchedul, "'", "''") & "', '', '" &
                        Replace(uRule("指定時間").ToString, "'", "''") & "', " & uRule("アクションNo").ToString & ", '" &
                        Replace(uRule("メモ").ToString, "'", "''") & "(自動帯送信)', '" & Replace(strBukkenNo, "'", "''") & "')"

                        blnRet = clsDB.UpdateData(Cn, strSQL)
                    Else
                        'KEY：顧客番号、ルールNo、スケジュールNo、スケジュール名、予定日、対応日、指定時間、アクションNo、メモ、送信物件番号
                        strSQL = "UPDATE スケジュールマスタ" & cIniString.SelectNumString & " SET 顧客番号 = " & lngCustNo & ", ルールNo = " &
                            uRule("ルールNo").ToString & ", スケジュールNo = " & intSchedulNum & ", スケジュール名 = '" & Replace(uRule("ルール名").ToString, "'", "''") &
                            "', 予定日 = '" & Replace(strSchedul, "'", "''") & "', 対応日 = '', 指定時間 = '" & Replace(uRule("指定時間").ToString, "'", "''") &
                            "', アクションNo = " & uRule("アクションNo").ToString &
                            ", メモ = '" & Replace(uRule("メモ").ToString, "'", "''") & "', 送信物件番号 = '" & Replace(strBukkenNo, "'", "''") & "'" &
                            strSDel

                        ' The update writes メモ without the "(自動帯送信)" suffix that both inserts
                        ' append, and it reuses strSDel, so it targets the same rows as the
                        ' lookup.
                        blnRet = clsDB.UpdateData(Cn, strSQL)
                    End If
                End If
            Else
                'KEY：顧客番号、ルールNo、スケジュールNo、スケジュール名、予定日、対応日、指定時間、アクションNo、メモ、送信物件番号
                strSQL = "INSERT INTO スケジュールマスタ" & cIniString.SelectNumString &
                " (顧客番号, ルールNo, スケジュールNo, スケジュール名, 予定日, 対応日, 指定時間, アクションNo, メモ, 送信物件番号) VALUES (" &
                lngCustNo & ", " & uRule("ルールNo").ToString & ", " & intSchedulNum & ", '" &
                Replace(uRule("ルール名").ToString, "'", "''") & "', '" & Replace(strSchedul, "'", "''") & "', '', '" &
                Replace(uRule("指定時間").ToString, "'", "''") & "', " & uRule("アクションNo").ToString & ", '" &
                Replace(uRule("メモ").ToString, "'", "''") & "(自動帯送信)', '" & Replace(strBukkenNo, "'", "''") & "')"

                blnRet = clsDB.UpdateData(Cn, strSQL)
            End If

            ' Only kind 2 registers step mails, and it does so after the row has been written.
            If CType(uRule("種別"), Integer) = 2 Then
                ' An empty or unparsable date leaves the default DateTime value (0001/01/01) to be
                ' passed on.
                dtmScheduleDate = New Date

                If IsDate(strSchedul) Then
                    dtmScheduleDate = CType(strSchedul, DateTime)
                End If

                ' The schedule number passed is the new one computed above; an exception rethrown
                ' from the step-mail chain lands in the catch below and is only logged.
                SaveRuleStepmailRequest(Cn, CInt(uRule("ルールNo")), lngCustNo, intSchedulNum, dtmScheduleDate)
            End If

        Catch ex As Exception
            cLog.WriteLog("【SaveSchedul】" & ex.Message.ToString)
        Finally
            If Not dtSchedule Is Nothing Then
                dtSchedule.Dispose()
                dtSchedule = Nothing
            End If

            If Not dtScheduleMax Is Nothing Then
                dtScheduleMax.Dispose()
                dtScheduleMax = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' New text goes in front of the existing 接客履歴 with a line break between, so the newest entry
    ''' comes first, and quotes are doubled for the SQL literal. Opens and closes its own connection
    ''' and returns the UpdateData result, or False after logging any exception.
    ''' </summary>
    Public Function UpCustHistory(ByVal CustRow As DataRow, ByVal strHistory As String) As Boolean

        'DBコネクション
        Dim Cn As OleDb.OleDbConnection = Nothing
        Dim blnUp As Boolean
        Dim strSQL As String

        Try
            Cn = clsDB.OpenDB(False)

            strSQL = "UPDATE 顧客マスタ" & cIniString.SelectNumString & " SET 接客履歴 = '" & Replace(strHistory & vbCrLf & CustRow("接客履歴").ToString, "'", "''") & "' WHERE 顧客番号 = " & CustRow("顧客番号").ToString

            blnUp = clsDB.UpdateData(Cn, strSQL)

            Return blnUp

        Catch ex As Exception
            cLog.WriteLog("【UpCustHistory】" & ex.Message.ToString)

            Return False
        Finally
            If Not Cn Is Nothing Then
                clsDB.CloseDB(Cn)
            End If
        End Try

    End Function

    ''' <summary>
    ''' For each scenario linked to the rule that is not deleted and belongs to the current 分割番号,
    ''' checks whether the customer may be registered and, if so, saves the registration on the
    ''' caller's connection. Returns True once all scenarios are processed; any exception is logged
    ''' and rethrown to the caller.
    ''' </summary>
    Public Function SaveRuleStepmailRequest(ByVal Cn As OleDb.OleDbConnection, ByVal ruleNo As Integer, ByVal customerNo As Integer, ByVal scheduleNo As Integer, ByVal scheduleDate As DateTime) As Boolean

        cLog.WriteLog( _
        "【SaveRuleStepmailRequest】" _
        )


        'データテーブル
        Dim dtScenarioDate As DataTable = Nothing
        Dim strSQL As String = String.Empty

        '戻り値
        Dim result As Boolean

        'データロウ
        Dim rowScenario As DataRow

        'カラム値
        Dim scenarioId As Integer = 0
        Dim scenarioName As String = String.Empty
        Dim scenarioflg As Boolean = False
        Dim duplicateflg As Boolean = False
        Dim startTrigger As Integer = 0

        Try
            ' The inner join drops rule links whose scenario has no master row. 開始時期 comes from
            ' the link table, while the scenario's own columns come from シナリオマスタ.
            strSQL = "SELECT ルールシナリオ.ルールNo,ルールシナリオ.開始時期,シナリオマスタ.* FROM ルールシナリオ INNER JOIN シナリオマスタ ON ルールシナリオ.シナリオID=シナリオマスタ.シナリオID WHERE シナリオマスタ.削除フラグ=False AND シナリオマスタ.分割番号=" & cIniString.SelectNum.ToString & " AND ルールシナリオ.ルールNo=" & ruleNo.ToString

            dtScenarioDate = clsDB.GetDataFromSql(Cn, strSQL)

            If Not dtScenarioDate Is Nothing Then
                For Each rowScenario In dtScenarioDate.Rows
                    scenarioId = CInt(rowScenario("シナリオID"))
                    duplicateflg = CType(rowScenario("重複登録"), Boolean)

                    ' A False result means the customer may be registered, despite what the name
                    ' suggests.
                    If CanSaveRuleStepmailData(Cn, customerNo, scenarioId, duplicateflg) = False Then
                        scenarioName = rowScenario("シナリオ名").ToString
                        scenarioflg = CType(rowScenario("配信フラグ"), Boolean)
                        startTrigger = CInt(rowScenario("開始時期"))

                        SaveRuleStepmailData(Cn, ruleNo, customerNo, scheduleNo, scenarioId, scenarioflg, scenarioName, startTrigger, scheduleDate)
                    End If
                Next
            End If

            result = True

        Catch ex As Exception
            cLog.WriteLog("【SaveRuleStepmailRequest】" & ex.Message.ToString)
            Throw ex    'スロー
        Finally
            If Not dtScenarioDate Is Nothing Then
                dtScenarioDate.Dispose()
                dtScenarioDate = Nothing
            End If
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns True when the customer already has an undeleted entry for this scenario in this
    ''' partition and must not be registered again; False lets registration go ahead. Only the first
    ''' matching row decides: a 配信フラグ other than 2 blocks, and 2 blocks only when 重複登録 is False.
    ''' Example: 配信フラグ 2 with 重複登録 True gives False, so a new registration is made; 配信フラグ 1 gives
    ''' True; no row gives False.
    ''' </summary>
    Private Function CanSaveRuleStepmailData(ByVal Cn As OleDb.OleDbConnection, ByVal customerNo As Integer, ByVal scenarioId As Integer, ByVal duplicateflg As Boolean) As Boolean

        cLog.WriteLog( _
        "【CanSaveRuleStepmailData】" _
        )


        '配信顧客リストテーブル
        Dim dtDeliveryCustomerList As DataTable = Nothing

        'SQL文
        Dim sql As String = String.Empty

        '戻り値
        Dim result As Boolean

        'レコードカウント
        Dim recordCount As Integer

        'カラム値
        Dim deliveryFlg As Integer

        ' Starts as False, so a missing table or no matching row lets the registration proceed.
        result = False

        Try
            sql = "SELECT 顧客リストID,シナリオID,登録日時,開始日時,登録フラグ,ルールNo,分割番号,配信フラグ,削除フラグ " & _
                  "FROM 配信顧客リスト " & _
                  "WHERE 削除フラグ=False AND 分割番号=" & cIniString.SelectNum.ToString & " AND シナリオID=" & scenarioId & " AND 顧客番号=" & customerNo.ToString

            dtDeliveryCustomerList = clsDB.GetDataFromSql(Cn, sql)

            If Not dtDeliveryCustomerList Is Nothing Then
                recordCount = dtDeliveryCustomerList.Rows.Count

                If recordCount > 0 Then
                    deliveryFlg = CInt(dtDeliveryCustomerList.Rows(0).Item("配信フラグ"))

                    If deliveryFlg = 2 Then
                        If duplicateflg = False Then
                            result = True
                        Else
                            'シナリオを配信する
                        End If
                    Else
                        result = True
                    End If
                End If
            End If

        Catch ex As Exception
            cLog.WriteLog("【CanSaveRuleStepmailData】" & ex.Message.ToString)
            Throw ex    'スロー
        Finally
            If Not dtDeliveryCustomerList Is Nothing Then
                dtDeliveryCustomerList.Dispose()
                dtDeliveryCustomerList = Nothing
            End If
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Passes every argument unchanged to SaveCustomer and returns its outcome as True or False;
    ''' exceptions are logged and rethrown.
    ''' </summary>
    Private Function SaveRuleStepmailData(ByVal Cn As OleDb.OleDbConnection, ByVal ruleNo As Integer, ByVal customerNo As Integer, ByVal scheduleNo As Integer, ByVal scenarioId As Integer, ByVal scenarioflg As Boolean, ByVal scenarioName As String, ByVal startTrigger As Integer, ByVal scheduleDate As DateTime) As Boolean

        cLog.WriteLog( _
        "【SaveRuleStepmailData】" _
        )


        Try
            If SaveCustomer(Cn, ruleNo, customerNo, scheduleNo, scenarioId, scenarioflg, scenarioName, startTrigger, scheduleDate) = False Then
                Return False
            End If

            Return True

        Catch ex As Exception
            cLog.WriteLog("【SaveRuleStepmailData】" & ex.Message.ToString)
            Throw ex    'スロー
        End Try

    End Function

End Class
