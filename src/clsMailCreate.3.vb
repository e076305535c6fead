' Builds and sends one customer's property-listing mail. GetSendData picks a row cap for PC or
' mobile mail and builds an ORDER BY clause, then GetEstateOfCust loads the property rows.
' ReadTemplate fills a text or HTML template by replacing keywords. MailSend assembles recipients
' and a single-part or multipart message, sets SMTP authentication and starts an asynchronous
' send. It then polls the SendWait flag, which only EndSend clears, and reads SendResult
' afterwards. On success it stores an .eml file named by a GUID, and SaveMailData inserts a
' mail-folder row that uses the same GUID.
Imports System.IO
Imports System.Threading
Imports System.Text.RegularExpressions

Imports Dart.PowerTCP.SecureMail

Partial Public Class clsMailCreate
    Implements System.IDisposable

#Region " 共有変数定義 "

    ''' <summary>
    ''' Raised from Progress with a first argument of 0 and the send's length and position converted
    ''' to Integer, once per SMTP progress callback.
    ''' </summary>
    Public Event OneMailProgressChange As OneMailProgressChangeEventHandler
    ''' <summary>
    ''' Raised in MailSend just before the send starts, so listeners can reset their display before
    ''' any progress events arrive.
    ''' </summary>
    Public Event OneMailProgressZero As OneMailProgressZeroEventHandler
#End Region

#Region " 定数定義 "
    ''キーワードタイトル変換
    ''キーワード希望メッセージ変換
    ''キーワード物件情報変換
    ''キーワードメール変換
    ''キーワード送信ボタン変換
    ''キーワード送信フォーム変換
    ''キーワード変換
#End Region

#Region " 送信データ取得処理 "
    ''' <summary>
    '''     送信する物件情報データセット取得
    ''' </summary>
    ''' <param name="CustRow">   顧客データ行 </param>
    ''' <param name="SendType">  メール/PHメール区分 </param>
    ''' <param name="MailCategory"> メール種別(0:お気に入りメール/1:おすすめメール/2:新着メール) </param>
    ''' <returns> 送信する物件情報データセット </returns>
    Private Function GetSendData(ByVal CustRow As DataRow, ByVal SendType As Integer, ByVal MailCategory As Integer) As DataTable

        ' Declared outside the Try so the Catch can dispose a table it already holds before
        ' rethrowing.
        Dim DtEstate As DataTable = Nothing
        Dim wMaxCount As Integer
        Dim wSortOrder As String = ""
        Dim strOrder As String = ""

        Try

            ''選択指示メール送信機能改造
            Select Case SendType
                ' PC mail is capped at MailCount rows; any other SendType value uses MailCountPh.
                Case SENDMAIL_TYPE.TYPE_PC
                    wMaxCount = cIniString.Config.MailCount
                Case Else
                    wMaxCount = cIniString.Config.MailCountPh
            End Select

            ''一般ソート
            If cIniString.Config.SortItem.Trim <> "" Then
                ' SortItem is a comma-separated list of B_物件 columns, and the one SortMode is
                ' appended to each. For example, "価格, 面積" with SortMode "DESC" gives "B_物件.価格
                ' DESC, B_物件.面積 DESC".
                Dim sName() As String = Split(cIniString.Config.SortItem, ",")
                For Each wSortOrder In sName
                    If strOrder <> "" Then
                        strOrder = strOrder & ", "
                    End If
                    strOrder = strOrder & "B_物件." & wSortOrder.ToString.Trim & " " & cIniString.Config.SortMode
                Next

                ' Rows are grouped by 希望番号 first, and 物件番号 DESC is added last as the final
                ' tie-breaker after the configured columns.
                If strOrder <> "" Then
                    strOrder = " ORDER BY 選択送信リスト.希望番号 ASC, " & strOrder & ", B_物件.物件番号 DESC"
                End If
            Else
                ' With no sort items configured, rows are ordered by 希望番号 and then by newest
                ' property number first.
                strOrder = " ORDER BY 選択送信リスト.希望番号 ASC, B_物件.物件番号 DESC"
            End If

            ''物件情報取得
            DtEstate = GetEstateOfCust(CustRow, wMaxCount, MailCategory, strOrder)

            ' The table is not disposed on success, so it stays usable by the caller.
            Return DtEstate


        Catch ex As Exception
            ' The error is logged and then rethrown unchanged, so callers still see the failure;
            ' the table is disposed only on this path.
            cLog.WriteLog("【GetSendData】" & ex.Message.ToString)
            If DtEstate IsNot Nothing Then
                DtEstate.Dispose()
                DtEstate = Nothing
            End If
            Throw
        Finally
        End Try

    End Function

    ''' <summary>
    '''     顧客が該当する物件情報データ取得
    ''' </summary>
    ''' <param name="CustRow">   顧客データ行 </param>
    ''' <returns> 該当する物件情報データ</returns>
    Private Function GetEstateOfCust(ByVal CustRow As DataRow, ByVal MaxCount As Integer, ByVal MailCategory As Integer, ByVal SortOrder As String) As DataTable

        Dim cn As System.Data.OleDb.OleDbConnection = Nothing
        Dim DtEstate As DataTable = Nothing

        Try
            ' A connection is opened for each call and closed in the Finally even when the query
            ' throws. The returned DataTable is disconnected data, so it stays readable after the
            ' close.
            cn = clsDB.OpenDB(False)
            ' 顧客番号 goes through CInt, so a null or non-numeric value throws here and is logged
            ' below. RequestMax is passed along with the MaxCount cap chosen by GetSendData.
            DtEstate = cSendData.GetEstateFromCust(cn, CInt(CustRow.Item("顧客番号")), cIniString.Config.RequestMax, _
                                                        MailCategory, MaxCount, SortOrder)
            Return DtEstate

        Catch ex As Exception
            cLog.WriteLog("【GetEstateOfCust】" & ex.Message.ToString)
            Throw
        Finally
            If cn IsNot Nothing Then clsDB.CloseDB(cn)
        End Try

    End Function

#End Region

#Region " メール送信処理 "
    '******************************************************************************
    '非同期送信メソッド
    '引数：顧客、件名、テキストボディ、HTMLボディ、送信区分(0:PC/1:PH)
    '戻値：True  送信成功時
    '      False 送信失敗時
    '******************************************************************************
    Private Function MailSend(ByVal CustRow As DataRow, ByVal MailSubject As String, ByVal MailBody As String, ByVal HtmlBody As String, ByVal SendType As Integer) As Boolean

        ' Collects the enabled addresses joined by ";". It stays "" when no address qualifies.
        Dim wMailAddress As String = ""
        Dim wMailSendData As MessagePartStream = Nothing
        Dim wHtmlBody As MessagePartStream = Nothing
        Dim MsgStr As MessageStream = Nothing
        Dim MyGuid As Guid

        ' Logged and written to the result output before any address checks, so every attempt is
        ' recorded even if it fails later.
        cLog.WriteLog("【MailSend】[顧客番号：" & CustRow.Item("顧客番号").ToString & "][顧客名：" & CustRow.Item("氏名").ToString & "]送信開始")

        ResultWrite.WriteResult("送信開始", True)


        Select Case SendType
            ' Up to three PC addresses are merged. Each is used only when it is non-blank and its
            ' own flag column is True. For example, Email "a@x" with Email送信 False and Email2
            ' "b@y" with its flag True gives "b@y". Because And evaluates both sides, the flag is
            ' converted with CBool even when the address is blank.
            Case SENDMAIL_TYPE.TYPE_PC
                ''送信先設定
                If (CustRow.Item("Email").ToString.Trim <> "") And CBool(CustRow.Item("Email送信")) Then
                    wMailAddress = CustRow.Item("Email").ToString.Trim
                End If
                If (CustRow.Item("Email2").ToString.Trim <> "") And CBool(CustRow.Item("Email送信2")) Then
                    If wMailAddress = "" Then
                        wMailAddress = CustRow.Item("Email2").ToString.Trim
                    Else
                        wMailAddress = wMailAddress & ";" & CustRow.Item("Email2").ToString.Trim
                    End If
                End If
                If (CustRow.Item("Email3").ToString.Trim <> "") And CBool(CustRow.Item("Email送信3")) Then
                    If wMailAddress = "" Then
                        wMailAddress = CustRow.Item("Email3").ToString.Trim
                    Else
                        wMailAddress = wMailAddress & ";" & CustRow.Item("Email3").ToString.Trim
                    End If
                End If

            ' Any non-PC SendType reads the three mobile address columns with the same
            ' blank-and-flag rules.
            Case Else
                If (CustRow.Item("携帯Email").ToString.Trim <> "") And CBool(CustRow.Item("携帯送信")) Then
                    wMailAddress = CustRow.Item("携帯Email").ToString.Trim
                End If
                If (CustRow.Item("携帯Email2").ToString.Trim <> "") And CBool(CustRow.Item("携帯送信2")) Then
                    If wMailAddress = "" Then
                        wMailAddress = CustRow.Item("携帯Email2").ToString.Trim
                    Else
                        wMailAddress = wMailAddress & ";" & CustRow.Item("携帯Email2").ToString.Trim
                    End If
                End If
                If (CustRow.Item("携帯Email3").ToString.Trim <> "") And CBool(CustRow.Item("携帯送信3")) Then
                    If wMailAddress = "" Then
                        wMailAddress = CustRow.Item("携帯Email3").ToString.Trim
                    Else
                        wMailAddress = wMailAddress & ";" & CustRow.Item("携帯Email3").ToString.Trim
                    End If
                End If

        End Select

        ' One GUID names the stored .eml file and is also written as GOID by SaveMailData, which
        ' links the file to the database row.
        MyGuid = Guid.NewGuid()

        MsgStr = New MessageStream

        MsgStr.To.Clear()
        MsgStr.CC.Clear()
        MsgStr.Parts.Simple.Clear()
        MsgStr.Attachments.Clear()

        ' The sender address and display name come from the first row of DtAccount. This runs
        ' before the Try, so an empty account table throws without the MailSend log entry.
        MsgStr.From = New MailAddress(cSendData.DtAccount.Rows(0).Item("Email").ToString.Trim)
        MsgStr.From.Friendly = ReplacingProhibitionWord(cSendData.DtAccount.Rows(0).Item("名前").ToString.Trim)


        ' AddAddresses splits the ";"-joined list, so each address becomes a separate To entry.
        AddAddresses(MsgStr.To, wMailAddress)

        ' The configured BCC may also be a ";"-separated list and is added to every mail sent.
        If cIniString.Config.BccAddress.Trim <> "" Then
            AddAddresses(MsgStr.BCC, cIniString.Config.BccAddress.Trim)
        End If

        MsgStr.Subject = ReplacingProhibitionWord(MailSubject.Trim)

        ' When SendOpenConfirm is 1, a Disposition-Notification-To header asks the recipient's
        ' mail client to send a read receipt to the account address.
        If cIniString.Config.SendOpenConfirm = 1 Then
            MsgStr.Header.Add("Disposition-Notification-To: " & cSendData.DtAccount.Rows(0).Item("Email").ToString.Trim)
        End If

        MsgStr.Position = 0


        Try
            ' An empty HtmlBody sends plain text only. Otherwise a multipart/alternative message
            ' is built with the text part first and the HTML part second; under MIME, clients
            ' prefer the last alternative they can display.
            If HtmlBody = "" Then
                ' Text bodies are widened from half-width kana and then wrapped at AutoReturn
                ' characters. HTML bodies are widened but not wrapped.
                MsgStr.Text = LineChangeSplit(ReplacingProhibitionWord(MailBody.Trim))
            Else

                '******************************
                'テキスト・HTML両対応
                MsgStr.ContentType = "multipart/alternative"
                wMailSendData = New MessagePartStream
                ' Both parts declare iso-2022-jp with 7bit transfer encoding. ReadTemplate
                ' rewrites the HTML template's Shift_JIS declaration to match this.
                wMailSendData.Charset = "iso-2022-jp"
                wMailSendData.ContentEncoding = ContentEncoding.SevenBit
                wMailSendData.ContentType = "text/plain"

                wMailSendData.Text = LineChangeSplit(ReplacingProhibitionWord(MailBody.Trim))

                MsgStr.Parts.Simple.Add(wMailSendData)

                wHtmlBody = New MessagePartStream
                wHtmlBody.Charset = "iso-2022-jp"
                wHtmlBody.ContentEncoding = ContentEncoding.SevenBit
                wHtmlBody.ContentType = "text/html"

                wHtmlBody.Text = ReplacingProhibitionWord(HtmlBody.Trim)

                MsgStr.Parts.Simple.Add(wHtmlBody)
                '******************************

            End If

            ' Pauses SendTimeSpan seconds before every send, which spaces out consecutive mails.
            ' For example, 3 gives a 3000 ms pause.
            Thread.Sleep(cIniString.Config.SendTimeSpan * 1000)

            Dim MailAuth As Smtp = New Smtp
            With cSendData.DtAccount.Rows(0)
                MailAuth.Security = Dart.PowerTCP.SecureMail.Security.None
                MailAuth.Server = .Item("SMTP").ToString
                MailAuth.ServerPort = CInt(.Item("SMTPポート番号"))

                'SMTP認証送信（１：SMTP認証なし　２：SMTP認証（共通）　３：POPサーバー指定　４:SMTP認証（個別））
                Select Case CInt(.Item("SMTP認証"))
                    ' SMTP認証 value 3 logs in to the POP3 server and straight out again before
                    ' sending, and sets no SMTP credentials.
                    Case 3
                        Dim wPop As Pop = New Pop
                        Try
                            ''POPサーバログイン
                            wPop.Login(.Item("POP3").ToString, .Item("アカウント名").ToString, cIniString.PopPass)
                            ' Only the successful login matters here, so the session is closed at
                            ' once.
                            wPop.Logout()
                        Finally
                            ' The Pop object is disposed even when Login throws; the exception
                            ' still reaches the outer Catch.
                            If wPop IsNot Nothing Then
                                wPop.Dispose()
                            End If
                        End Try

                    Case Else
                        ' Value 0 sends without credentials. Value 2 uses SMTP認証アカウント with
                        ' SmtpPass. Any other nonzero value uses アカウント名 with PopPass.
                        If CInt(.Item("SMTP認証")) <> 0 Then
                            'ユーザー名とパスワードを指定します
                            MailAuth.Username = .Item(IIf(CInt(.Item("SMTP認証")) <> 2, "アカウント名", "SMTP認証アカウント").ToString).ToString
                            MailAuth.Password = (IIf(CInt(.Item("SMTP認証")) <> 2, cIniString.PopPass, cIniString.SmtpPass)).ToString
                        End If
                End Select

                ' タイムアウト is stored in seconds and converted to milliseconds. For example, 30
                ' becomes 30000.
                MailAuth.TimeOut = CInt(.Item("タイムアウト")) * 1000
            End With

            '  &&&&& 追加 2008/05/16 メール送信中にタイムアウトでぬける　 &&&&&
            AddHandler MailAuth.Progress, AddressOf Me.Progress
            ' EndSend is the only code that clears SendWait, so the wait loop below depends on
            ' this handler being attached.
            AddHandler MailAuth.EndSend, AddressOf Me.EndSend

            ' Listeners reset their progress display before the first Progress callback.
            RaiseEvent OneMailProgressZero()

            cLog.WriteLog("【MailSend】[送信実行]")

            ' Both flags are set before BeginSend so that a quick EndSend cannot be overwritten.
            ' SendResult starts True and only EndSend sets it to False.
            SendWait = True
            SendResult = True
            '送信開始
            MailAuth.BeginSend(MsgStr, MsgStr)

            ' The calling thread blocks here, checking every 100 ms. The loop has no exit of its
            ' own other than SendWait turning False.
            While SendWait
                Thread.Sleep(100)
            End While

            '送信フォルダにメールを保存する
            If SendResult Then
                ' Sent mail is kept in a folder under the startup path, chosen by SelectNumString;
                ' the folder is created on first use.
                If Not System.IO.Directory.Exists(Application.StartupPath & "\B_mail" & cIniString.SelectNumString & "\送信済フォルダ") Then
                    System.IO.Directory.CreateDirectory(Application.StartupPath & "\B_mail" & cIniString.SelectNumString & "\送信済フォルダ")
                End If

                ' The file name is the GUID in braces format plus ".eml". Store writes the whole
                ' message, headers and parts, into it.
                Dim msgFile As New FileStream(Application.StartupPath & "\B_mail" & cIniString.SelectNumString & "\送信済フォルダ\" & MyGuid.ToString("B") & ".eml", FileMode.Create)
                Try
                    MsgStr.Store(msgFile)
                Catch ex As Exception
                    cLog.WriteLog("【MailSend】" & ex.Message.ToString)
                    ' A failed save is rethrown into the outer Catch. MailSend then throws instead
                    ' of returning True, and no database row is written.
                    Throw
                Finally
                    If msgFile IsNot Nothing Then
                        msgFile.Close()
                        msgFile.Dispose()
                        msgFile = Nothing
                    End If
                End Try
            End If

            If MsgStr IsNot Nothing Then
                MsgStr.Close()
                MsgStr.Dispose()
                MsgStr = Nothing
            End If

            ' The handlers are detached before the client is closed and disposed, so this instance
            ' is no longer reached through it.
            If MailAuth IsNot Nothing Then
                ' &&&&& 追加 2008/05/16 メール送信中にタイムアウトでぬける　 &&&&&
                RemoveHandler MailAuth.Progress, AddressOf Me.Progress
                RemoveHandler MailAuth.EndSend, AddressOf Me.EndSend
                MailAuth.Close()
                MailAuth.Dispose()
                MailAuth = Nothing
            End If

            ResultWrite.WriteResult("送信終了", True)

            ' A mail-folder row is added only after a reported success and a stored file, so each
            ' row's GOID has a matching .eml on disk.
            If SendResult Then
                '送信成功メールをメールフォルダに保存
                SaveMailData(CustRow, MyGuid, MailSubject)
            End If

            ' Returns False when EndSend reported an exception. Setup failures throw instead of
            ' returning False.
            Return SendResult

        Catch ex As Exception
            cLog.WriteLog("【MailSend】" & ex.Message.ToString)
            ' Only the two body parts are released here before the exception is rethrown to the
            ' caller.
            If wMailSendData IsNot Nothing Then
                wMailSendData.Dispose()
                wMailSendData = Nothing
            End If
            If wHtmlBody IsNot Nothing Then
                wHtmlBody.Dispose()
                wHtmlBody = Nothing
            End If
            Throw
        Finally
        End Try

    End Function
#End Region

#Region " 非同期操作 "

    ' &&&&& 追加 2008/05/16 メール送信中にタイムアウトでぬける　 &&&&&
    Private Sub Progress(ByVal sender As Object, ByVal e As ProgressEventArgs)
        ' Exceptions from logging or from listeners are caught and only logged, so a failing
        ' handler does not reach the SMTP callback.
        Try
            cLog.WriteLog("【Progress】[送信中]")
            RaiseEvent OneMailProgressChange(0, CInt(e.Length), CInt(e.Position))
        Catch ex As Exception
            cLog.WriteLog("【Progress】" & ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Records any asynchronous error and sets SendResult to False only when an exception is
    ''' present. SendWait is cleared last, so MailSend reads the final SendResult once its loop
    ''' ends.
    ''' </summary>
    Private Sub EndSend(ByVal sender As Object, ByVal e As SmtpEventArgs)
        cLog.WriteLog("【EndSend】[送信後]")
        If e.Exception IsNot Nothing Then
            cLog.WriteLog("【EndSend】[非同期送信エラー]" & e.Exception.Message.ToString)

            ResultWrite.WriteResult("[非同期送信エラー]" & vbCrLf & e.Exception.Message.ToString, True)

            SendResult = False

        End If
        SendWait = False
    End Sub

    ''' <summary>
    ''' Hard-wraps each CRLF-separated line into chunks of AutoReturn characters, counted as UTF-16
    ''' characters. For example, AutoReturn 5 turns "abcdefghijkl" into "abcde", "fghij", "kl".
    ''' AutoReturn must be greater than zero, because at zero the inner loop never shortens the
    ''' line.
    ''' </summary>
    Private Function LineChangeSplit(ByVal MsgText As String) As String

        Dim MsgArry() As String = Nothing
        Dim MsgRtn As String = ""
        Dim MsgKeep As String = ""

        MsgArry = Split(MsgText, vbCrLf)
        For i As Integer = 0 To MsgArry.Length - 1
            ' The separator depends on MsgRtn being non-empty, not on the index, so leading empty
            ' lines are dropped. Callers trim the body first, so there are normally none.
            If MsgRtn <> "" Then MsgRtn &= vbCrLf
            If MsgArry(i).Length > cIniString.Config.AutoReturn Then
                MsgKeep = MsgArry(i)
                Do While MsgKeep.Length > cIniString.Config.AutoReturn
                    MsgRtn &= MsgKeep.Substring(0, cIniString.Config.AutoReturn) & vbCrLf
                    MsgKeep = MsgKeep.Substring(cIniString.Config.AutoReturn)
                Loop
                MsgRtn &= MsgKeep
            Else
                MsgRtn &= MsgArry(i)
            End If

        Next

        Return MsgRtn

    End Function

    ''' <summary>
    ''' Splits on ";" and trims each entry. Empty entries are not filtered, so a trailing ";" passes
    ''' an empty string to MailAddress.
    ''' </summary>
    Private Sub AddAddresses(ByVal MailAddresses As MailAddresses, ByVal AddressList As String)

        For Each address As String In AddressList.Split(New Char() {";"c})
            MailAddresses.Add(New MailAddress(address.Trim))
        Next address

    End Sub

    ''' <summary>
    ''' Joins 物件番号 from every row with commas; for example, rows 101 and 205 give "101,205". A null
    ''' or empty table gives "", and any exception is logged and also returns "".
    ''' </summary>
    Private Function GetSendBukkenNo(ByVal CustRow As DataRow, ByVal DtSend As DataTable) As String

        Dim wBukkennoAll As String = ""
        Dim i As Integer

        Try

            If DtSend IsNot Nothing AndAlso DtSend.Rows.Count > 0 Then
                For i = 0 To DtSend.Rows.Count - 1
                    If i = 0 Then
                        wBukkennoAll = DtSend.Rows(i).Item("物件番号").ToString
                    Else
                        wBukkennoAll = wBukkennoAll & "," & DtSend.Rows(i).Item("物件番号").ToString
                    End If
                Next
            End If

            Return wBukkennoAll

        Catch ex As Exception
            cLog.WriteLog("【GetSendBukkenNo】" & ex.Message.ToString)
            Return ""
        End Try

    End Function

    ''' <summary>
    '''     送信成功時、該当顧客にメールデータを追加する
    ''' </summary>
    ''' <param name="CustRow"> 該当する顧客行</param>
    ''' <param name="myGuid">送信したメールのID</param>
    ''' <param name="strSubject"> 件名 </param>
    Private Sub SaveMailData(ByVal CustRow As DataRow, ByVal myGuid As Guid, ByVal strSubject As String)

        ' Records a sent mail in the mail-folder table for this SelectNumString, using the same
        ' GUID as the stored .eml.
        Dim cn As System.Data.OleDb.OleDbConnection = Nothing
        Dim bolRegist As Boolean
        Dim strMailSQL As String = ""
        Dim dtToday As Date

        dtToday = Now

        Try
            ' Opened with True, unlike the read in GetEstateOfCust which passes False, and closed
            ' in the Finally either way.
            cn = clsDB.OpenDB(True)

            ' Single quotes in the subject, sender name and address are doubled to form SQL text
            ' literals, and a Nothing subject becomes "". Date and time go into two separate text
            ' columns in yyyy/MM/dd and HH:mm:ss form, and 保存フォルダ is fixed to the sent-mail
            ' folder.
            strMailSQL = "INSERT INTO メールフォルダ" & cIniString.SelectNumString & " (GOID, 顧客番号, フラグ, 重要度, 受信日, 受信時間, 件名, 差出人, アドレス, " & _
                            "添付ファイル数, 保存フォルダ, アカウントID, 担当ID, 分類, PIN) " & _
                            "VALUES ('" & myGuid.ToString("B") & "', " & _
                                    CustRow.Item("顧客番号").ToString & ", 3, 3, '" & _
                                    Format(dtToday, "yyyy/MM/dd") & "', '" & Format(dtToday, "HH:mm:ss") & "', '" & _
                                    If(strSubject, "").Replace("'", "''") & "', '" & _
                                    cSendData.DtAccount.Rows(0).Item("名前").ToString.Replace("'", "''") & "', '" & _
                                    cSendData.DtAccount.Rows(0).Item("Email").ToString.Replace("'", "''") & "', 0, " & _
                                   "'送信済フォルダ\', " & cSendData.DtAccount.Rows(0).Item("番号").ToString & ", 0, 1, False)"
            bolRegist = clsDB.UpdateData(cn, strMailSQL)

        Catch ex As Exception
            cLog.WriteLog("【SaveMailData】" & ex.Message.ToString)
            ' Rethrown into MailSend's Catch, so a database failure makes MailSend throw even
            ' though the mail was already sent and stored.
            Throw
        Finally
            If cn IsNot Nothing Then clsDB.CloseDB(cn)
        End Try

    End Sub

    ''半角片仮名を全角に変換する処理
    ''' <param name="word">半角カナを全角カナに変換する文字列</param>
    ''' <returns>string</returns>
    Private Function ReplacingProhibitionWord(ByRef word As String) As String
        'メールに乗らない文字の置換
        Return Regex.Replace(word, "[\uFF61-\uFF9F]+", AddressOf HarfKanaReplacer)
    End Function

    ''半角カナを全角カナに変換
    ''' <summary>半角カタカナを全角カタカナに変換する処理</summary>
    ''' <param name="m">変換対象となる文字</param>
    ''' <returns>半角カタカナを全角カタカナに変換した文字列を返す</returns>
    Private Function HarfKanaReplacer(ByVal m As Match) As String
        ' Each run matched in the range U+FF61–U+FF9F (half-width katakana and half-width
        ' punctuation) is widened with StrConv Wide; for example, "ｱｲｳ" becomes "アイウ".
        ' ReplacingProhibitionWord applies this to the subject, the sender name and the bodies.
        Return StrConv(m.ToString, VbStrConv.Wide)
    End Function

#End Region

#Region " 外部呼出関数 "
    ''' <summary>
    '''     送信用テンプレートサービス読込み
    ''' </summary>
    ''' <param name="CustRow"> [in]顧客レコード </param>
    ''' <param name="DtEstate"> [in]物件情報データ </param>
    ''' <param name="SendType">  メール/PHメール区分 </param>
    ''' <param name="MailType">  メール区分(0:ﾃｷｽﾄ形式  1:HTML形式 </param>
    ''' <param name="MailCategory"> メール種別(0:お気に入りメール/1:おすすめメール/2:新着メール) </param>
    ''' <returns>キーワード置換後のテンプレート本文</returns>
    Private Function ReadTemplate(ByVal CustRow As DataRow, ByVal DtEstate As DataTable, ByVal SendType As Integer, _
                                    ByVal MailType As Integer, ByVal MailCategory As Integer) As String

        ' The per-property section of the template. It is filled once for each row and
        ' concatenated into the parts keyword.
        Dim wTempParts As String                        'テンプレート中の物件エリア

        Dim wParam As String                            '変換抜文字列
        Dim wTempFix As String     'OneMailInfoから最後まで回すためのバッファ文字列(ReplaceSentenceを通るごとに置換されていく)
        Dim wMatchKey As String                         '一致確定キーワード
        Dim matchCount As Integer = 0      '一致キーワードのカウントをとっておく(Index保持)

        ' PC text uses Matching_c with the heading line removed. PC HTML uses Matching_c with its
        ' charset renamed and the heading phrase removed. All non-PC mail uses the mobile
        ' templates unchanged.
        If SendType = SENDMAIL_TYPE.TYPE_PC Then
            If MailType = SENDMAIL_HTML.TYPE_TEXT Then
                wTempFix = cHinagata.TextTemplates.Matching_c
                wTempFix = wTempFix.Replace(vbCrLf & FIXED_KEY_TITLE & "様向け　物件情報" & vbCrLf, "")

                wTempParts = cHinagata.TextTemplates.Matching_parts
                wParam = ""
            Else
                wTempFix = cHinagata.HtmlTemplates.Matching_c
                ' Keeps the HTML's declared charset consistent with the iso-2022-jp that MailSend
                ' sets on the HTML part.
                wTempFix = wTempFix.Replace("Shift_JIS", "iso-2022-jp")
                wTempFix = wTempFix.Replace(FIXED_KEY_TITLE & "様向け　物件情報", "")

                wTempParts = cHinagata.HtmlTemplates.Matching_parts
                wParam = ""
            End If
        Else
            wTempFix = cHinagata.TextTemplates.Matching_ph
            wTempParts = cHinagata.TextTemplates.Matching_parts_ph
            wParam = ""
        End If

        ' Runs once for each index from ENUM_KEY_TITLE to KEY_INDEX_MIDDLE. Select Case tests
        ' matchCount, which starts at 0, so the cases line up with the loop only if ENUM_KEY_TITLE
        ' is 0 and the enum values are consecutive.
        For intLoops As Integer = FIXED_KEY_INDEX.ENUM_KEY_TITLE To FIXED_KEY_INDEX.KEY_INDEX_MIDDLE 'キーワードの直定数に設定されている数

            wParam = ""          '変換抜文字列
            wMatchKey = ""       '一致確定キーワード

            ' Stops early when FixedKeyCheck finds no keywords; anything left over is removed by
            ' RePlaceDaedFixedKey.
            If FixedKeyCheck(wTempFix) = False Then    'entryが空っぽならEND
                Exit For
            End If

            ' A case that leaves wMatchKey empty, such as the detail headers in text mail, changes
            ' nothing in this pass, so its keyword stays in the text until the final cleanup.
            Select Case matchCount 'キーワードごとの処理(定数に対してプログラム自体を連動させる必要あり)
                Case FIXED_KEY_INDEX.ENUM_KEY_TITLE
                    wParam = CustRow.Item("氏名").ToString
                    wMatchKey = FIXED_KEY_TITLE
                Case FIXED_KEY_INDEX.ENUM_KEY_REQEST
                    wParam = ""
                    wMatchKey = FIXED_KEY_REQEST
                Case FIXED_KEY_INDEX.ENUM_KEY_PARTS
                    ' Fills the parts template for each property row with its 物件番号 and a 1-based
                    ' position, and appends the results. For example, three rows give three filled
                    ' sections in order. A Nothing DtEstate throws here.
                    For wCount As Integer = 0 To DtEstate.Rows.Count - 1
                        GetFixedKeyFromText(wTempParts)
                        wParam = wParam & GetBukkenFieldData(wTempParts, DtEstate.Rows(wCount).Item("物件番号").ToString, _
                                                             wCount + 1, MailCategory, SendType, MailType)
                    Next
                    wMatchKey = FIXED_KEY_PARTS
                Case FIXED_KEY_INDEX.ENUM_KEY_PARTS_HEADBACK_COLOR
                    ' Colours are set only for HTML. Text mail replaces the keyword with "", which
                    ' removes it.
                    If MailType = SENDMAIL_HTML.TYPE_HTML Then wParam = "#" & cIniString.Config.EkiTitle
                    wMatchKey = FIXED_KEY_PARTS_HEADBACK_COLOR
                Case FIXED_KEY_INDEX.ENUM_KEY_PARTS_HEADFONT_COLOR
                    If MailType = SENDMAIL_HTML.TYPE_HTML Then wParam = "#" & cIniString.Config.EkiTitleFont
                    wMatchKey = FIXED_KEY_PARTS_HEADFONT_COLOR
                Case FIXED_KEY_INDEX.ENUM_KEY_MAIL
                    wMatchKey = FIXED_KEY_MAIL
                    wParam = cIniString.Config.Email
                Case FIXED_KEY_INDEX.ENUM_KEY_SEND
                    wMatchKey = FIXED_KEY_SEND
                Case FIXED_KEY_INDEX.ENUM_KEY_SEND_FORM
                    wMatchKey = FIXED_KEY_SEND_FORM
                Case FIXED_KEY_INDEX.ENUM_KEY_ENSEN_HEADER
                    wMatchKey = FIXED_KEY_ENSEN_HEADER
                    wParam = cIniString.Config.TrainNm
                Case FIXED_KEY_INDEX.ENUM_KEY_EKI_HEADER
                    wMatchKey = FIXED_KEY_EKI_HEADER
                    wParam = cIniString.Config.StationNm
                Case FIXED_KEY_INDEX.ENUM_KEY_NUM_HEADER
                    wMatchKey = FIXED_KEY_NUM_HEADER
                    ' Shows the "物件番号" label when BCodeMode equals BukkenNoDisp, and "物件コード"
                    ' otherwise.
                    wParam = IIf(cIniString.Config.BCodeMode = BukkenNoDisp, "物件番号", "物件コード").ToString
                Case FIXED_KEY_INDEX.ENUM_KEY_SYOUSAI_HEADER
                    If MailType = SENDMAIL_HTML.TYPE_HTML Then
                        wMatchKey = FIXED_KEY_SYOUSAI_HEADER
                        ' HTML mail gets a table header cell coloured with EkiTitleFont; the
                        ' keyword is left as is in text mail.
                        wParam = "<TH align=" & """middle""" & "><FONT color=" & """#" & cIniString.Config.EkiTitleFont & """" & _
                                " size=" & """2""" & ">詳細</FONT></TH>"
                    End If
                Case FIXED_KEY_INDEX.ENUM_KEY_DYN_HEADER
                    If MailType = SENDMAIL_HTML.TYPE_HTML Then
                        wMatchKey = FIXED_KEY_DYN_HEADER
                        wParam = "<TH align=" & """middle""" & "><FONT color=" & """#" & cIniString.Config.EkiTitleFont & """" & _
                                " size=" & """2""" & ">詳細</FONT></TH>"
                    End If
                Case FIXED_KEY_INDEX.ENUM_KEY_SMF_HEADER
                    If MailType = SENDMAIL_HTML.TYPE_HTML Then
                        wMatchKey = FIXED_KEY_SMF_HEADER
                        wParam = "<TH align=" & """middle""" & "><FONT color=" & """#" & cIniString.Config.EkiTitleFont & """" & _
                                " size=" & """2""" & ">スマートフォン</FONT></TH>"
                    End If
            End Select
            '文字列置換
            wTempFix = Replace(wTempFix, wMatchKey, wParam)
            ' Keeps matchCount equal to the pass number so the next Select Case matches the next
            ' keyword index.
            matchCount = matchCount + 1 'カウントアップ(キーワードの数に一致させる必要あり)
        Next

        ' Removes any keywords that were not replaced, for example after an early exit or a case
        ' that set no key.
        wTempFix = RePlaceDaedFixedKey(wTempFix)

        Return wTempFix

    End Function

    ''' <summary>
    ''' When GetFixedKeyFromText returns True for buf, every string in m_MatchKey is deleted from
    ''' it. Otherwise buf is returned unchanged.
    ''' </summary>
    Private Function RePlaceDaedFixedKey(ByVal buf As String) As String

        Dim intNum As Integer

        If GetFixedKeyFromText(buf) Then
            'キーワードが残っていれば対象数分置換で廃除
            For intNum = 0 To UBound(m_MatchKey)
                buf = Replace(buf, m_MatchKey(intNum), "")
            Next
        End If

        Return buf

    End Function

#End Region

End Class
