' Registers a customer in a step-mail scenario and builds one scheduled send for each step of that
' scenario. It can also append a summary line to the customer's schedule memo. SaveCustomer
' inserts the 配信顧客リスト row and reads its new identity on the same connection. It passes that
' identity to SaveSchedule, which walks the scenario's ステップマスタ rows in step order and chains each
' send date from the one before through GetStepIntervalDate. SaveSchedule returns the step count
' and the first and last dates through ByRef parameters, and SaveCustomer hands them to
' UpdateCustScheduleMemo when dates were produced. Each SQL statement is built by replacing %name%
' placeholders in a template, with dates written in invariant culture inside # delimiters. Each
' database method logs an error and then rethrows it.
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports Dart.PowerTCP.SecureMail
Imports Dart.PowerTCP.Mail
Imports Dart.PowerTCP.Mime
Imports System.Text.RegularExpressions

Partial Public Class clsMailCreate
    Implements IDisposable

    Public Enum ErrLevel As Integer
        NoErr = 0
        DataErr = 1
        ServerErr = 2
        NoSend = 3
        PcOnly = 4
        PhOnly = 5
        ErrCellular = 6
    End Enum
    Private Enum SENDMAIL_TYPE
        TYPE_PC = 0
        TYPE_PH = 1
    End Enum
    Private Enum SENDMAIL_HTML
        TYPE_TEXT = 0
        TYPE_HTML = 1
    End Enum
    Private Enum SENDMAIL_CATEGORY
        CATEGORY_SEIYAKU = 1
        CATEGORY_SYOUDAN = 2
        CATEGORY_URIDOME = 3
        CATEGORY_KAKAKU_HENKOU = 4
    End Enum
    Private Const SEND_PC As Integer = 0
    Private Const SEND_MOBILE As Integer = 1
    Private Const MAIL_SEND_CUSTOMER As Integer = 0
    Private Const MAIL_SEND_STATION As Integer = 1
    Private Const BukkenNoDisp As Integer = 0
    Private Const MAIL_USE As Integer = 1
    Private Const ATTESTMODE_DENNAI As Integer = 1
    Private Const DELETE_ARG As Integer = 1
    ''' <summary>
    ''' KEY_INDEX_START is -1, so ENUM_KEY_TITLE gets 0. KEY_INDEX_MIDDLE (25) and KEY_INDEX_END
    ''' (41) sit between and after the two key groups, which places the first group at 0 to 24 and
    ''' the second at 26 to 40.
    ''' </summary>
    Private Enum FIXED_KEY_INDEX
        KEY_INDEX_START = -1

        ENUM_KEY_TITLE                  '配信タイトル
        ENUM_KEY_REQEST                 '要素見だし[顧客要望］
        ENUM_KEY_PARTS                  '要素見だし[部品名]
        ENUM_KEY_PARTS_HEADBACK_COLOR   '見出し背景色
        ENUM_KEY_PARTS_BACK_COLOR       '明細背景色
        ENUM_KEY_REQ_HEADBACK_COLOR     '見出し背景色（案件）
        ENUM_KEY_REQ_BACK_COLOR         '明細背景色（案件）
        ENUM_KEY_PARTS_HEADFONT_COLOR   '見出し文字色
        ENUM_KEY_PARTS_FONT_COLOR       '明細文字色
        ENUM_KEY_REQ_HEADFONT_COLOR     '見出し文字色（案件）
        ENUM_KEY_REQ_FONT_COLOR         '明細文字色（案件）
        ENUM_KEY_MAIL                   'メールアドレス
        ENUM_KEY_BUKKENNO               '物件番号
        ENUM_KEY_SEND                   '案内状
        ENUM_KEY_SEND_FORM              '案内状フォーム
        ENUM_KEY_ENSEN_HEADER           '沿線
        ENUM_KEY_EKI_HEADER             '駅
        ENUM_KEY_NUM_HEADER             '物件数
        ENUM_KEY_NEAR_HEADER            '最寄り駅
        ENUM_KEY_SYOUSAI_HEADER         '物件詳細
        ENUM_KEY_SYOUSAI_LINK           '物件詳細リンク
        ENUM_KEY_DYN_HEADER             '物件詳細(IMG-PC)
        ENUM_KEY_DYN_LINK               '物件詳細リンク(IMG-PC)
        ENUM_KEY_SMF_HEADER             'SMF見出し
        ENUM_KEY_SMF_LINK               'SMFリンク

        KEY_INDEX_MIDDLE

        ENUM_KEY_REQ_TYPE               '顧客要望種類
        ENUM_KEY_REQ_ITEM               '顧客要望項目
        ENUM_KEY_REQ_PRISE              '価格
        ENUM_KEY_REQ_LANDAREA           '土地面積
        ENUM_KEY_REQ_BUILDAREA          '建物面積    
        ENUM_KEY_REQ_RAILWAY            '沿線名
        ENUM_KEY_REQ_STATION            '駅名
        ENUM_KEY_REQ_BUS                'バス
        ENUM_KEY_REQ_WALK               '駅からの徒歩時間
        ENUM_KEY_REQ_DISTANCE           '自宅からの駅までの距離
        ENUM_KEY_REQ_ADDRESS            '物件住所
        ENUM_KEY_REQ_YEARSOFOLD         '築年数
        ENUM_KEY_REQ_MADORI             '間取り詳細
        ENUM_KEY_REQ_SYOUGAKU           '子供１（小学生）
        ENUM_KEY_REQ_CHUUGAKU           '子供２（中学生）

        KEY_INDEX_END
    End Enum
    Private Structure MATCH_KIBOUHTML_STRUCT
        Public lngSyubetu As Long
        Public strSyubetu As String
        Public strSyumoku As String
        Public strTrainName As String
        Public strStationName As String
        Public strKakaku As String
        Public strMadori As String
        Public strTochiMen As String
        Public strTateMen As String
        Public strBuild As String
        Public strBusChk As String
        Public strWalk As String
        Public strAddress As String
        Public strSyougaku As String
        Public strChuugaku As String
    End Structure
    '----------------------------------------------------------------------
    ' コールバック定義
    '----------------------------------------------------------------------
    Public Delegate Sub ProgressZeroEventHandler(ByVal CustCnt As Integer)
    Public Delegate Sub ProgressChangeEventHandler(ByVal min As Integer, ByVal max As Integer, ByVal value As Integer)
    Public Delegate Sub OneMailProgressZeroEventHandler()
    Public Delegate Sub OneMailProgressChangeEventHandler(ByVal min As Integer, ByVal max As Integer, ByVal value As Integer)
    Public Delegate Sub CustSendChangeEventHandler(ByVal CustName As String)

    ''' <summary>
    ''' 配信顧客リストへ追加する
    ''' </summary>
    Private Function SaveCustomer(ByVal Cn As System.Data.OleDb.OleDbConnection, ByVal ruleNo As Integer, ByVal customerNo As Integer, ByVal scheduleNo As Integer, ByVal scenarioId As Integer, ByVal scenarioflg As Boolean, ByVal scenarioName As String, ByVal startTrigger As Integer, ByVal scheduleDate As DateTime) As Boolean
        ' Either returns True or throws; no path returns False. The list row, its schedule rows
        ' and the memo update are separate statements on Cn, with no transaction in this method.
        cLog.WriteLog("【SaveCustomer】")
        Dim cmd As System.Data.OleDb.OleDbCommand = Nothing
        Dim cmdIdnt As System.Data.OleDb.OleDbCommand = Nothing
        Dim hid_customer_list As Integer = 0
        Dim dt As DataTable = Nothing
        Dim strSql As String = String.Empty
        Dim sDsptDayt As DateTime = Nothing
        Dim eDsptDayt As DateTime = Nothing
        Dim maxCnt As Integer
        Dim recExist As Boolean = False
        Dim firstDate As DateTime = Nothing
        Dim stepInterval As String = String.Empty


        Try
            ' With scenarioflg set, a startTrigger of 0 starts from the caller's scheduleDate and
            ' any other value starts from today. Without it, firstDate stays DateTime.MinValue and
            ' the start column is written as NULL.
            If scenarioflg Then
                If startTrigger = 0 Then
                    firstDate = scheduleDate
                Else
                    firstDate = System.DateTime.Today
                End If

                recExist = True
            End If
            '顧客情報を配信顧客リストへ登録
            cmd = Cn.CreateCommand
            cmd.CommandType = CommandType.Text
            ' Date placeholders sit inside # delimiters. A NULL substitution therefore replaces
            ' "#%開始日時%#" as a whole, so no delimiters are left around NULL.
            strSql = "INSERT INTO 配信顧客リスト (顧客番号,シナリオID,登録日時,開始日時,登録フラグ,ルールNo,配信フラグ,削除フラグ,メモ,分割番号,更新日時,更新者)" _
                    & " VALUES (%顧客番号%,%シナリオID%,#%登録日時%#,#%開始日時%#,%登録フラグ%,%ルールNo%,%配信フラグ%,%削除フラグ%,'%メモ%',%分割番号%,#%更新日時%#,'%更新者%')"
            strSql = Replace(strSql, "%顧客番号%", customerNo.ToString)
            strSql = Replace(strSql, "%シナリオID%", scenarioId.ToString)
            ' 登録日時 keeps only the day, while 更新日時 also carries the time of day.
            strSql = Replace(strSql, "%登録日時%", System.DateTime.Now.ToString("yyyy/MM/dd", System.Globalization.DateTimeFormatInfo.InvariantInfo))
            If recExist Then
                strSql = Replace(strSql, "%開始日時%", firstDate.ToString("yyyy/MM/dd", System.Globalization.DateTimeFormatInfo.InvariantInfo))
            Else
                strSql = Replace(strSql, "#%開始日時%#", "NULL")
            End If
            strSql = Replace(strSql, "%登録フラグ%", "1")
            strSql = Replace(strSql, "%ルールNo%", ruleNo.ToString)
            strSql = Replace(strSql, "%配信フラグ%", "1")
            strSql = Replace(strSql, "%削除フラグ%", "False")
            strSql = Replace(strSql, "%メモ%", String.Empty)
            ' The same 分割番号 value is written to the schedule rows in SaveSchedule, so both tables
            ' carry matching partition numbers.
            strSql = Replace(strSql, "%分割番号%", cIniString.SelectNum.ToString)
            strSql = Replace(strSql, "%更新日時%", System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo))
            ' Single quotes are doubled because the name lands inside a quoted SQL string literal.
            strSql = Replace(strSql, "%更新者%", Replace(Me.cIniString.UniqueName, "'", "''"))
            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()
            'IDの取得
            cmdIdnt = Cn.CreateCommand
            cmdIdnt.CommandType = CommandType.Text
            ' @@IDENTITY returns the last identity generated on this connection. It must therefore
            ' run on the same Cn directly after the insert, before any other insert can change it.
            cmdIdnt.CommandText = "SELECT @@IDENTITY"
            hid_customer_list = CInt(cmdIdnt.ExecuteScalar)
            'ステップメール配信予定登録
            Call SaveSchedule(Cn, scenarioId, hid_customer_list, firstDate, maxCnt, sDsptDayt, eDsptDayt)
            ' The summary is written only when a start date was set, which means only when
            ' scenarioflg is true, and a step was scheduled.
            If IsDate(firstDate) AndAlso firstDate > DateTime.MinValue AndAlso maxCnt > 0 Then
                UpdateCustScheduleMemo(Cn, ruleNo, customerNo, scheduleNo, scenarioName, maxCnt, sDsptDayt, eDsptDayt)
            End If
            SaveCustomer = True
        Catch ex As Exception
            cLog.WriteLog("【SaveCustomer】" & ex.Message.ToString)
            Throw ex
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            If Not cmdIdnt Is Nothing Then
                cmdIdnt.Dispose()
            End If
            If Not dt Is Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' ステップマスタの内容をもとに、メール配信予定表を作成する
    ''' </summary>
    Private Function SaveSchedule(ByVal Cn As System.Data.OleDb.OleDbConnection, ByVal scenarioId As Integer, ByVal custlistId As Integer, ByVal srcDate As DateTime, ByRef maxCnt As Integer, ByRef firstDate As DateTime, ByRef lastDate As DateTime) As Boolean
        ' Inserts one 配信予定リスト row per active step, numbered by serialNo from 1. It either returns
        ' True or throws.
        cLog.WriteLog("【SaveSchedule】")
        Dim cmd As System.Data.OleDb.OleDbCommand = Nothing
        Dim dt As DataTable = Nothing
        Dim strSql As String = String.Empty
        Dim serialNo As Integer = 1
        Dim hidSchedDate As DateTime = Nothing
        Dim stepNo As Integer = 0
        Dim stepDt As Integer = 0
        Dim stepUnit As Integer = 0
        Dim stepTime As Integer = 0
        Dim alertDate As Boolean = False

        Try
            alertDate = False
            ' alertDate is true only for a start date later than DateTime.MinValue. When it is
            ' false, every row gets a NULL send date and the ByRef outputs are left unchanged.
            If IsDate(srcDate) And srcDate > DateTime.MinValue Then
                alertDate = True
            End If
            serialNo = 1
            ' Ordering by ステップNo matters because each step's date is counted from the previous
            ' step's date, not from the start.
            strSql = "SELECT * FROM ステップマスタ WHERE 削除フラグ = False AND シナリオID=" & scenarioId.ToString & " ORDER BY ステップNo"
            dt = clsDB.GetDataFromSql(Cn, strSql)
            ' A scenario with no active steps inserts nothing and leaves the outputs unchanged,
            ' but still returns True.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                cmd = Cn.CreateCommand
                cmd.CommandType = CommandType.Text
                For Each row As DataRow In dt.Rows
                    stepNo = CInt(row("ステップNo"))
                    stepDt = CInt(row("間隔"))
                    stepUnit = CInt(row("間隔単位"))
                    stepTime = CInt(row("配信時間"))
                    ' Example from a start day D: a step with 間隔 3, 間隔単位 0 and 配信時間 9 is sent on
                    ' D+3 at 09:00. A next step with 1, 1 and 10 is sent seven days after that
                    ' day, at 10:00.
                    hidSchedDate = GetStepIntervalDate(srcDate, stepDt, stepUnit, stepTime)
                    '配信予定表に追加
                    strSql = "INSERT INTO 配信予定リスト (顧客リストID,シリアルNo,ステップNo,送信日時,送信済フラグ,分割番号,更新日時,更新者)" _
                            & " VALUES (%顧客リストID%,%シリアルNo%,%ステップNo%,#%送信日時%#,FALSE,%分割番号%,#%更新日時%#,'%更新者%')"
                    strSql = Replace(strSql, "%顧客リストID%", custlistId.ToString)
                    strSql = Replace(strSql, "%シリアルNo%", serialNo.ToString)
                    strSql = Replace(strSql, "%ステップNo%", stepNo.ToString)
                    If alertDate Then
                        strSql = Replace(strSql, "%送信日時%", hidSchedDate.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo))
                    Else
                        strSql = Replace(strSql, "#%送信日時%#", "NULL")
                    End If
                    strSql = Replace(strSql, "%分割番号%", cIniString.SelectNum.ToString)
                    strSql = Replace(strSql, "%更新日時%", System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo))
                    strSql = Replace(strSql, "%更新者%", Replace(Me.cIniString.UniqueName, "'", "''"))
                    cmd.CommandText = strSql
                    cmd.ExecuteNonQuery()
                    If alertDate Then
                        If serialNo = 1 Then
                            ' Only the first inserted row sets firstDate, while lastDate is
                            ' overwritten on every dated row.
                            firstDate = hidSchedDate
                        End If
                        lastDate = hidSchedDate
                        ' maxCnt is the number of rows inserted so far, whatever the ステップNo
                        ' values.
                        maxCnt = serialNo
                    End If
                    ' The next step counts from this step's date. GetStepIntervalDate drops the
                    ' time of day, so hours do not build up from step to step.
                    srcDate = hidSchedDate
                    serialNo += 1
                Next
            End If
            SaveSchedule = True
        Catch ex As Exception
            cLog.WriteLog("【SaveSchedule】" & ex.Message.ToString)
            Throw ex
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            If Not dt Is Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' ステップ間隔の日付を返す
    ''' </summary>
    Public Function GetStepIntervalDate(ByVal srcDate As DateTime, ByVal stepCnt As Integer, ByVal stepUnit As Integer, ByVal stepTime As Integer) As DateTime
        ' stepUnit chooses the DateAdd interval: 0 is days, 1 is weeks, 2 is months and 3 is
        ' years. Any other value leaves unit empty, which DateAdd rejects, so the call throws.
        Dim unit As String = String.Empty

        Select Case stepUnit
            Case 0  '0:day
                unit = "d"
            Case 1  '1:week
                unit = "ww"
            Case 2  '2:month
                unit = "m"
            Case 3  '3:year
                unit = "yyyy"
        End Select
        ' Formatting srcDate as a yyyy/MM/dd string cuts it to midnight. The interval is then
        ' added, and stepTime is added as hours from that midnight. Adding months to a late day of
        ' the month lands on the last day when the target month is shorter.
        Return DateAdd("h", stepTime, DateAdd(unit, stepCnt, Format(srcDate, "yyyy/MM/dd")))
    End Function
    ''' <summary>
    ''' スケジュールのメモに追記する
    ''' </summary>
    Public Function UpdateCustScheduleMemo(ByVal Cn As System.Data.OleDb.OleDbConnection, ByVal ruleNo As Integer, ByVal customerNo As Integer, ByVal scheduleNo As Integer, ByVal scenarioName As String, ByVal maxCnt As Integer, ByVal firstDate As DateTime, ByVal lastDate As DateTime) As Boolean
        ' Writes or refreshes one summary line in the memo of a customer's schedule row. It
        ' returns True even when no row matches.
        cLog.WriteLog("【UpdateCustScheduleMemo】")
        Dim sumLine As String = String.Empty
        Dim cmd As System.Data.OleDb.OleDbCommand = Nothing
        Dim dt As DataTable = Nothing
        Dim lnMemo As String
        Dim upMemo As String
        Dim strSql As String = String.Empty

        ' lnMemo is both the start of the new summary line and the text used to find an earlier
        ' summary for the same scenario.
        lnMemo = "ステップメール「" & scenarioName & "」の配信を開始"
        upMemo = String.Empty
        sumLine = String.Empty
        Try
            'メモに追記
            sumLine = lnMemo & "（計 " & maxCnt & "回 " & Format(firstDate, "yyyy/MM/dd") & "～" & Format(lastDate, "yyyy/MM/dd") & "）"
            ' %num% is replaced with cIniString.SelectNumString, which selects the スケジュールマスタ table
            ' variant by suffix. A positive scheduleNo picks that exact row. Otherwise the rows
            ' are sorted by descending スケジュールNo, so row 0 is the highest.
            strSql = "SELECT スケジュールNo,メモ FROM スケジュールマスタ%num% WHERE ルールNo=" & ruleNo & " AND 顧客番号=" & customerNo
            If scheduleNo > 0 Then
                strSql = strSql & " AND スケジュールNo=" & scheduleNo
            Else
                strSql = strSql & " ORDER BY スケジュールNo DESC"
            End If
            strSql = Replace(strSql, "%num%", cIniString.SelectNumString)
            dt = clsDB.GetDataFromSql(Cn, strSql)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' With scheduleNo 0, the highest スケジュールNo for this rule and customer becomes the
                ' row to update.
                If scheduleNo = 0 Then
                    scheduleNo = CInt(dt.Rows(0).Item("スケジュールNo"))
                End If
                upMemo = Trim(dt.Rows(0).Item("メモ").ToString)
                If Not upMemo = "" Then
                    ' The pattern matches an optional newline, the escaped prefix, the rest of
                    ' that line, and an optional newline. Because "." does not match \n, a CRLF
                    ' memo loses the \r along with its line. Every match is replaced, so a rerun
                    ' swaps the old summary for the new one instead of adding another line.
                    With New Regex("(\n?" & Regex.Escape(lnMemo) & ".*\n?)", RegexOptions.IgnoreCase)
                        If .IsMatch(upMemo) Then
                            upMemo = .Replace(upMemo, vbCrLf + sumLine + vbCrLf)
                        Else
                            ' When no earlier summary exists, the new line is appended after the
                            ' current memo text.
                            upMemo = upMemo + vbCrLf + sumLine + vbCrLf
                        End If
                    End With
                Else
                    ' An empty or blank memo becomes just the summary line followed by CRLF.
                    upMemo = sumLine + vbCrLf
                End If
                cmd = Cn.CreateCommand
                cmd.CommandType = CommandType.Text
                ' The memo is quote-doubled for the SQL literal. The same rule, customer and
                ' schedule numbers pin the update to the row that was read.
                strSql = "UPDATE スケジュールマスタ%num% SET メモ='" & Replace(upMemo, "'", "''") & "' WHERE ルールNo=" & ruleNo & " AND 顧客番号=" & customerNo & " AND スケジュールNo=" & scheduleNo
                strSql = Replace(strSql, "%num%", cIniString.SelectNumString)
                cmd.CommandText = strSql
                cmd.ExecuteNonQuery()
            End If
            Return True
        Catch ex As Exception
            cLog.WriteLog("【UpdateCustScheduleMemo】" & ex.Message.ToString)
            Throw ex
        Finally
            If Not cmd Is Nothing Then
                cmd.Dispose()
            End If
            If Not dt Is Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
        End Try
    End Function
#Region "IDisposable Support"

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' No resources are released here. The method only records that disposal happened, so
        ' repeated calls just set the flag again.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Dispose(True)
        ' Tells the runtime that no finalizer call is needed for this instance after an explicit
        ' Dispose.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
