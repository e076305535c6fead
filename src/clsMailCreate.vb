' Sends a batch of property-information mails to the customers in cSendData.DtCust and reports the
' outcome. StartProc runs inside a BackgroundWorker and takes each customer row in turn. For each
' row it checks the PC and mobile address columns, then calls CreateMailSend once for the banner
' category and once for the partial-extraction categories, as the configuration allows. It tallies
' each ErrLevel result into counters, and failures go into an in-memory table. After the loop it
' writes the totals and the per-customer failure lists to several log files and, optionally, to
' the database. Callers must set cSendData, cIniString and cLog before calling StartProc, which
' uses them without checking for Nothing.
Imports System.EventArgs
Imports System

Imports Dart.PowerTCP.SecureMail

Partial Public Class clsMailCreate
    Implements System.IDisposable

#Region "変数宣言"
    ''' <summary>
    ''' Template source. StartProc itself never reads it; it is kept here for the mail-building
    ''' members of this partial class.
    ''' </summary>
    Public Property cHinagata As clsHinagata
    ''' <summary>
    ''' Configuration read by StartProc. Config.SendCategory0 through SendCategory4 choose which
    ''' CreateMailSend calls are made, Config.Logging turns the database summary on, and UniqueName
    ''' identifies that summary.
    ''' </summary>
    Public Property cIniString As clsIniString
    ''' <summary>
    ''' Supplies DtCust, the customer table StartProc walks. Its row count is the progress total and
    ''' the headline count in every summary.
    ''' </summary>
    Public Property cSendData As clsSendData
    ''' <summary>
    ''' Execution log. StartProc writes cancellation notices, the one-line count summary and
    ''' exception messages here, including from its Catch block, so it must be set even for a run
    ''' that fails.
    ''' </summary>
    Public Property cLog As clsLog      '実行ログ

    ''' <summary>
    ''' Per-customer operation log. StartProc replaces it with a new SendResult.txt logger at the
    ''' start of each run and writes a header line and the address checks for every row.
    ''' </summary>
    Private ResultWrite As clsLog   '操作ログ　結果

    ' 固定文字置換用
    Private oFixedKey As clsFixedKey = Nothing

    ''' <summary>
    ''' Public constant exposed to other code. StartProc does not read it.
    ''' </summary>
    Public Const Edition_Symbol As String = "B"

    ' Define Event Type

    Public Event ProgressZero As ProgressZeroEventHandler
    ''' <summary>
    ''' Raised once per customer row, with the fixed first argument 0, the total row count and the
    ''' number of rows finished so far. RaiseEvent runs handlers synchronously on the thread
    ''' executing StartProc, so UI handlers must marshal if that is the worker thread.
    ''' </summary>
    Public Event ProgressChange As ProgressChangeEventHandler
    ''' <summary>
    ''' Raised with the customer name just before any mail is attempted for that customer. It is not
    ''' raised for customers with no usable address.
    ''' </summary>
    Public Event CustSendChange As CustSendChangeEventHandler


    ''' <summary>
    ''' Not read or written by StartProc.
    ''' </summary>
    Private SendWait As Boolean
    Private SendResult As Boolean

#End Region

#Region "定数宣言"
    ''' <summary>
    ''' Each FIXED_KEY constant is a distinct literal token of the form "[[ %name% ]]", and
    ''' StartProc uses none of them. Changing a value changes the exact text that has to appear in a
    ''' template to match it.
    ''' </summary>
    Private Const FIXED_KEY_TITLE As String = "[[ %物件情報タイトル% ]]"
    Private Const FIXED_KEY_REQEST As String = "[[ %希望条件% ]]"
    Private Const FIXED_KEY_PARTS As String = "[[ %物件情報% ]]"

    ''' <summary>
    ''' Color tokens come in pairs for the property block and the request block: header background,
    ''' body background, header font and body font.
    ''' </summary>
    Private Const FIXED_KEY_PARTS_HEADBACK_COLOR As String = "[[ %物件情報ヘッダ背景色% ]]"
    Private Const FIXED_KEY_PARTS_BACK_COLOR As String = "[[ %物件情報背景色% ]]"
    Private Const FIXED_KEY_REQ_HEADBACK_COLOR As String = "[[ %希望条件ヘッダ背景色% ]]"
    Private Const FIXED_KEY_REQ_BACK_COLOR As String = "[[ %希望条件背景色% ]]"
    Private Const FIXED_KEY_PARTS_HEADFONT_COLOR As String = "[[ %物件情報ヘッダ文字色% ]]"
    Private Const FIXED_KEY_PARTS_FONT_COLOR As String = "[[ %物件情報文字色% ]]"
    Private Const FIXED_KEY_REQ_HEADFONT_COLOR As String = "[[ %希望条件ヘッダ文字色% ]]"
    Private Const FIXED_KEY_REQ_FONT_COLOR As String = "[[ %希望条件文字色% ]]"

    Private Const FIXED_KEY_MAIL As String = "[[ %自メールアドレス% ]]"
    Private Const FIXED_KEY_BUKKENNO As String = "[[ %物件番号チェック% ]]"
    Private Const FIXED_KEY_SEND As String = "[[ %送信ボタン% ]]"
    Private Const FIXED_KEY_SEND_FORM As String = "[[ %送信フォーム% ]]"

    Private Const FIXED_KEY_ENSEN_HEADER As String = "[[ %沿線名ヘッダ% ]]"
    Private Const FIXED_KEY_EKI_HEADER As String = "[[ %駅名ヘッダ% ]]"
    Private Const FIXED_KEY_NUM_HEADER As String = "[[ %物件番号ヘッダ% ]]"
    Private Const FIXED_KEY_NEAR_HEADER As String = "[[ %最寄施設ヘッダ% ]]"

    Private Const FIXED_KEY_SYOUSAI_HEADER As String = "[[ %詳細リンクヘッダ% ]]"
    Private Const FIXED_KEY_SYOUSAI_LINK As String = "[[ %詳細リンク% ]]"
    Private Const FIXED_KEY_DYN_HEADER As String = "[[ %動的リンクヘッダ% ]]"
    Private Const FIXED_KEY_DYN_LINK As String = "[[ %動的リンク% ]]"

    Private Const FIXED_KEY_SMF_HEADER As String = "[[ %スマートフォンリンクヘッダ% ]]"
    Private Const FIXED_KEY_SMF_LINK As String = "[[ %スマートフォンリンク% ]]"

    Private Const FIXED_KEY_ADDRESS As String = "[[ %住所1+2% ]]"
    Private Const FIXED_KEY_NEARFACILIITIES As String = "[[ %最寄施設% ]]"
    Private Const FIXED_KEY_LAYOUT As String = "[[ %間取内容% ]]"
    Private Const FIXED_KEY_BEFOREPRICE As String = "[[ %変更前価格% ]]"
    Private Const FIXED_KEY_PERIOD As String = "[[ %借地期間% ]]"
    Private Const FIXED_KEY_TIMELIMIT As String = "[[ %借地期限% ]]"
    Private Const FIXED_KEY_ROAD1 As String = "[[ %接道1% ]]"
    Private Const FIXED_KEY_ROAD2 As String = "[[ %接道2% ]]"
    Private Const FIXED_KEY_ROAD3 As String = "[[ %接道3% ]]"
    Private Const FIXED_KEY_ROAD4 As String = "[[ %接道4% ]]"
    Private Const FIXED_KEY_DELIVERY As String = "[[ %引渡時期年月% ]]"

    ' 希望条件
    Private Const FIXED_KEY_REQ_TYPE As String = "[[ %希望種別% ]]"
    ''' <summary>
    ''' Request-condition tokens, one per requested item such as price, area, route, station and
    ''' school district, all using the same bracket-percent form.
    ''' </summary>
    Private Const FIXED_KEY_REQ_ITEM As String = "[[ %希望種目% ]]"
    Private Const FIXED_KEY_REQ_PRISE As String = "[[ %希望価格% ]]"
    Private Const FIXED_KEY_REQ_LANDAREA As String = "[[ %希望土地面積% ]]"
    Private Const FIXED_KEY_REQ_BUILDAREA As String = "[[ %希望建物面積% ]]"
    Private Const FIXED_KEY_REQ_RAILWAY As String = "[[ %希望沿線名% ]]"
    Private Const FIXED_KEY_REQ_STATION As String = "[[ %希望駅名% ]]"
    Private Const FIXED_KEY_REQ_BUS As String = "[[ %希望バス% ]]"
    Private Const FIXED_KEY_REQ_WALK As String = "[[ %希望徒歩% ]]"
    Private Const FIXED_KEY_REQ_DISTANCE As String = "[[ %希望距離% ]]"
    Private Const FIXED_KEY_REQ_ADDRESS As String = "[[ %希望住所% ]]"
    Private Const FIXED_KEY_REQ_YEARSOFOLD As String = "[[ %希望築年月% ]]"
    Private Const FIXED_KEY_REQ_MADORI As String = "[[ %希望間取% ]]"
    Private Const FIXED_KEY_REQ_SYOUGAKU As String = "[[ %希望小学校区% ]]"
    Private Const FIXED_KEY_REQ_CHUUGAKU As String = "[[ %希望中学校区% ]]"

#End Region

    '条件指定　最大数。物件種別ID定数
    Private Const S_KODATE As Long = 0      '戸建
    Private Const S_MANSYON As Long = 1     'マンション
    ''' <summary>
    ''' Property-type IDs run consecutively from 0 to 4.
    ''' </summary>
    Private Const S_TOCHI As Long = 2
    Private Const S_ZENBU As Long = 3
    Private Const S_ICHIBU As Long = 4

    ''' <summary>
    ''' Folder-name fragments, presumably for building paths, though StartProc does not use them.
    ''' </summary>
    Private Const PATH_MEMBERS As String = "kaiin"
    Private Const PATH_MAIL As String = "mail"
    Private Const SyouFilePath As String = "syousai"              '相対パスまでの場所
    Private Const PhHtmlFolder As String = "i"              '相対パスまでの場所

    ' 物件番号を特定のマッチキーに設定。"0":物件番号　"1":建物名・物件名
    Private m_MatchKey() As String

    Private Const FUJITUBO As Single = 0.3025

    Private disposedValue As Boolean

#Region "クラス処理"

    ''' <summary>
    ''' メールの作成～送信処理
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StartProc(ByVal sender As System.ComponentModel.BackgroundWorker, ByRef e As System.ComponentModel.DoWorkEventArgs) As Boolean

        ' Counts rows fully handled. A row cut short by cancellation is not counted, so the last
        ' ProgressChange value can be below the total.
        Dim ProgressCnt As Integer = 0

        ' Customers with no enabled PC or mobile address. Each one also adds a table row with type
        ' 0 and reason -1.
        Dim NoMailCnt As Integer = 0            'メールアドレスなし

        ' Counters ending in 1 belong to the banner send (category 0) and counters ending in 2 to
        ' the partial-extraction send (category 1). NoErr raises both the PC and the mobile
        ' success counter, while PcOnly and PhOnly raise only one.
        Dim SuccessPcCnt1 As Integer = 0        '物件情報帯送信成功（パソコン）Cnt
        Dim SuccessPhCnt1 As Integer = 0        '物件情報帯送信成功（携帯）Cnt
        Dim SuccessPcCnt2 As Integer = 0        '一部抽出送信成功（パソコン）Cnt
        Dim SuccessPhCnt2 As Integer = 0        '一部抽出送信成功（携帯）Cnt
        ' ErrCellular results are counted twice, once as a PC success and once here as a
        ' mobile-only failure.
        Dim CELMAdrOnlyErrCnt1 As Integer = 0   '携帯メールアドレスのみエラー（帯）
        Dim CELMAdrOnlyErrCnt2 As Integer = 0   '携帯メールアドレスのみエラー（一部）
        Dim ErrCnt1 As Integer = 0     '物件情報帯送信失敗Cnt
        Dim ErrCnt2 As Integer = 0     '一部抽出送信失敗Cnt
        Dim DataErrCnt1 As Integer = 0     'データ更新（帯）失敗Cnt
        Dim DataErrCnt2 As Integer = 0     'データ更新（１部）失敗Cnt
        Dim NoSendCnt1 As Integer = 0      '送信データ無し（帯）Cnt
        Dim NoSendCnt2 As Integer = 0      '送信データ無し（一部）Cnt

        ' Any exception, for example a non-numeric 顧客番号 in CInt or a flag value CBool cannot
        ' convert, jumps to the Catch below. The remaining customers are skipped and none of the
        ' summary files are written.
        Try
            '詳細表示に返す結果一覧
            ResultWrite = New clsLog("SendResult.txt", True)
            ' Holds only the rows that need listing afterwards. タイプ is 0 for no address, 1 for
            ' banner and 2 for partial. 理由 is -1 for no address, 1 for DataErr, 2 for ServerErr, 3
            ' for NoSend and 6 for ErrCellular. SendResultCust.txt is built by filtering on these
            ' codes.
            Dim ResultTb As New DataTable()
            ResultTb.Columns.Add("顧客番号", GetType(Integer))
            ResultTb.Columns.Add("氏名", GetType(String))
            ResultTb.Columns.Add("タイプ", GetType(Integer))
            ResultTb.Columns.Add("理由", GetType(Integer))

            ' Gives listeners the total before any work starts, so progress can be scaled against
            ' it.
            RaiseEvent ProgressZero(cSendData.DtCust.Rows.Count)

            For Each row As DataRow In cSendData.DtCust.Rows

                ' Checked at the top of every row. Setting e.Cancel and leaving the loop still
                ' lets the summaries below be written from the partial counts.
                If sender.CancellationPending Then
                    cLog.WriteLog("【StartProc】キャンセル要求")
                    ResultWrite.WriteResult("キャンセル要求がありました", True)
                    e.Cancel = True
                    Exit For
                End If

                ' Header line that separates each customer's entries in SendResult.txt.
                ResultWrite.WriteResult("顧客番号[" & row("顧客番号").ToString() & "] 氏名[" & row("氏名").ToString() & "]", True)

                ' VB's And binds tighter than Or, so each address counts only when its own send
                ' flag is set. For example, a blank Email with Email送信 True and a non-blank Email2
                ' with Email送信2 True still gives True. And and Or do not short-circuit, so every
                ' flag column is converted with CBool even when its address is blank.
                Dim IsAdrs1 As Boolean = False
                ' メールアドレス
                If row("Email").ToString().Trim() <> "" And CBool(row("Email送信")) _
                Or row("Email2").ToString().Trim() <> "" And CBool(row("Email送信2")) _
                Or row("Email3").ToString().Trim() <> "" And CBool(row("Email送信3")) Then
                    IsAdrs1 = True
                    ResultWrite.WriteResult("Emailアドレス有", True)
                Else
                    ResultWrite.WriteResult("Emailアドレス無", True)
                End If
                ' Same three-slot check as above, applied to the mobile address columns and their
                ' 携帯送信 flags.
                Dim IsAdrs2 As Boolean = False
                ' 携帯メールアドレス
                If row("携帯Email").ToString().Trim() <> "" And CBool(row("携帯送信")) _
                Or row("携帯Email2").ToString().Trim() <> "" And CBool(row("携帯送信2")) _
                Or row("携帯Email3").ToString().Trim() <> "" And CBool(row("携帯送信3")) Then
                    IsAdrs2 = True
                    ResultWrite.WriteResult("携帯アドレス有", True)
                Else
                    ResultWrite.WriteResult("携帯アドレス無", True)
                End If

                ' Both flags are passed to CreateMailSend, so a customer with only a mobile
                ' address still gets the sends.
                If IsAdrs1 Or IsAdrs2 Then
                    '対象者
                    RaiseEvent CustSendChange(row("氏名").ToString())

                    ' 物件情報帯
                    If cIniString.Config.SendCategory0 = 1 Then
                        ' The last argument 0 selects the banner send. It happens only when
                        ' SendCategory0 is 1; otherwise no banner counter changes for this
                        ' customer.
                        Dim Ret As ErrLevel = CreateMailSend(row, IsAdrs1, IsAdrs2, 0)
                        ' Example: ErrCellular here adds 1 to SuccessPcCnt1 and CELMAdrOnlyErrCnt1
                        ' and stores (number, name, 1, 6). That row later appears under
                        ' 【携帯のみ帯送信失敗】. PcOnly and PhOnly store no row.
                        Select Case Ret
                            Case clsMailCreate.ErrLevel.NoErr
                                SuccessPcCnt1 += 1
                                SuccessPhCnt1 += 1
                            Case clsMailCreate.ErrLevel.DataErr
                                DataErrCnt1 += 1
                                ResultTb.Rows.Add(CInt(row("顧客番号").ToString()), row("氏名").ToString(), 1, 1)
                            Case clsMailCreate.ErrLevel.ServerErr
                                ErrCnt1 += 1
                                ResultTb.Rows.Add(CInt(row("顧客番号").ToString()), row("氏名").ToString(), 1, 2)
                            Case clsMailCreate.ErrLevel.NoSend
                                NoSendCnt1 += 1
                                ResultTb.Rows.Add(CInt(row("顧客番号").ToString()), row("氏名").ToString(), 1, 3)
                            Case clsMailCreate.ErrLevel.PcOnly
                                SuccessPcCnt1 += 1
                            Case clsMailCreate.ErrLevel.PhOnly
                                SuccessPhCnt1 += 1
                            Case clsMailCreate.ErrLevel.ErrCellular
                                SuccessPcCnt1 += 1
                                CELMAdrOnlyErrCnt1 += 1
                                ResultTb.Rows.Add(CInt(row("顧客番号").ToString()), row("氏名").ToString(), 1, 6)
                        End Select
                    End If
                    ' Checked again between the two sends, so a cancel requested during the banner
                    ' send stops before the partial send. This row then gets no ProgressChange.
                    If sender.CancellationPending Then
                        cLog.WriteLog("【StartProc】キャンセル要求")
                        ResultWrite.WriteResult("キャンセル要求がありました", True)
                        e.Cancel = True
                        Exit For
                    End If

                    ' 一部抽出物件すべてを対象
                    If cIniString.Config.SendCategory1 = 1 Or cIniString.Config.SendCategory2 = 1 _
                    Or cIniString.Config.SendCategory3 = 1 Or cIniString.Config.SendCategory4 = 1 Then

                        Dim Ret As ErrLevel = CreateMailSend(row, IsAdrs1, IsAdrs2, 1)
                        ' Same mapping as the banner case, except the stored タイプ is 2, so these
                        ' rows land in the 変更 sections of SendResultCust.txt.
                        Select Case Ret
                            Case clsMailCreate.ErrLevel.NoErr
                                SuccessPcCnt2 += 1
                                SuccessPhCnt2 += 1
                            Case clsMailCreate.ErrLevel.DataErr
                                DataErrCnt2 += 1
                                ResultTb.Rows.Add(CInt(row("顧客番号").ToString()), row("氏名").ToString(), 2, 1)
                            Case clsMailCreate.ErrLevel.ServerErr
                                ErrCnt2 += 1
                                ResultTb.Rows.Add(CInt(row("顧客番号").ToString()), row("氏名").ToString(), 2, 2)
                            Case clsMailCreate.ErrLevel.NoSend
                                NoSendCnt2 += 1
                                ResultTb.Rows.Add(CInt(row("顧客番号").ToString()), row("氏名").ToString(), 2, 3)
                            Case clsMailCreate.ErrLevel.PcOnly
                                SuccessPcCnt2 += 1
                            Case clsMailCreate.ErrLevel.PhOnly
                                SuccessPhCnt2 += 1
                            Case clsMailCreate.ErrLevel.ErrCellular
                                SuccessPcCnt2 += 1
                                CELMAdrOnlyErrCnt2 += 1
                                ResultTb.Rows.Add(CInt(row("顧客番号").ToString()), row("氏名").ToString(), 2, 6)
                        End Select

                    End If
                Else
                    ' アドレス無し
                    NoMailCnt += 1
                    ' Logged with type 0 and reason -1. The reason -1 filter later lists these
                    ' rows regardless of type.
                    ResultTb.Rows.Add(CInt(row("顧客番号").ToString()), row("氏名").ToString(), 0, -1)
                End If

                ' Incremented for customers with and without addresses alike, so after a full run
                ' it equals DtCust.Rows.Count.
                ProgressCnt += 1
                RaiseEvent ProgressChange(0, cSendData.DtCust.Rows.Count, ProgressCnt)
            Next

            ' One-line summary of all fourteen figures in the execution log, written after a full
            ' run or a cancelled one.
            cLog.WriteLog("【StartProc】" & "[送信対象顧客数：" & cSendData.DtCust.Rows.Count() & "]" & _
                    "[アドレス無：" & NoMailCnt & "]" & _
                    "[帯送信成功(PC)：" & SuccessPcCnt1 & "]" & _
                    "[帯送信成功(携帯)：" & SuccessPhCnt1 & "]" & _
                    "[携帯のみ失敗：" & CELMAdrOnlyErrCnt1 & "]" & _
                    "[帯送信失敗：" & ErrCnt1 & "]" & _
                    "[帯送信データ無：" & NoSendCnt1 & "]" & _
                    "[帯データ更新エラー：" & DataErrCnt1 & "]" & _
                    "[変更送信成功(PC)：" & SuccessPcCnt2 & "]" & _
                    "[変更送信成功(携帯)：" & SuccessPhCnt2 & "]" & _
                    "[携帯のみ失敗：" & CELMAdrOnlyErrCnt2 & "]" & _
                    "[変更送信失敗：" & ErrCnt2 & "]" & _
                    "[変更送信データ無：" & NoSendCnt2 & "]" & _
                    "[変更データ更新エラー：" & DataErrCnt2 & "]")
            ' The same figures, one per line. Each label is padded with ChrW(&H3000), the Unicode
            ' ideographic space, in a count that varies with label length so the colons line up.
            ' The final label has no padding.
            Using cLogS As New clsLog("SendResultSimple.txt", True)
                cLogS.WriteResult("[送信対象顧客数" & ChrW(&H3000) & ChrW(&H3000) & ChrW(&H3000) & "：" & cSendData.DtCust.Rows.Count() & "]", False)
                cLogS.WriteResult("[アドレス無" & ChrW(&H3000) & ChrW(&H3000) & ChrW(&H3000) & ChrW(&H3000) & ChrW(&H3000) & "：" & NoMailCnt & "]", False)
                cLogS.WriteResult("[帯送信成功(PC)" & ChrW(&H3000) & ChrW(&H3000) & ChrW(&H3000) & "：" & SuccessPcCnt1 & "]", False)
                cLogS.WriteResult("[帯送信成功(携帯)" & ChrW(&H3000) & ChrW(&H3000) & "：" & SuccessPhCnt1 & "]", False)
                cLogS.WriteResult("[携帯のみ失敗" & ChrW(&H3000) & ChrW(&H3000) & ChrW(&H3000) & ChrW(&H3000) & "：" & CELMAdrOnlyErrCnt1 & "]", False)
                cLogS.WriteResult("[帯送信失敗" & ChrW(&H3000) & ChrW(&H3000) & ChrW(&H3000) & ChrW(&H3000) & ChrW(&H3000) & "：" & ErrCnt1 & "]", False)
                cLogS.WriteResult("[帯送信データ無" & ChrW(&H3000) & ChrW(&H3000) & ChrW(&H3000) & "：" & NoSendCnt1 & "]", False)
                cLogS.WriteResult("[帯データ更新エラー" & ChrW(&H3000) & "：" & DataErrCnt1 & "]", False)
                cLogS.WriteResult("[変更送信成功(PC)" & ChrW(&H3000) & ChrW(&H3000) & "：" & SuccessPcCnt2 & "]", False)
                cLogS.WriteResult("[変更送信成功(携帯)" & ChrW(&H3000) & "：" & SuccessPhCnt2 & "]", False)
                cLogS.WriteResult("[携帯のみ失敗" & ChrW(&H3000) & ChrW(&H3000) & ChrW(&H3000) & ChrW(&H3000) & "：" & CELMAdrOnlyErrCnt2 & "]", False)
                cLogS.WriteResult("[変更送信失敗" & ChrW(&H3000) & ChrW(&H3000) & ChrW(&H3000) & ChrW(&H3000) & "：" & ErrCnt2 & "]", False)
                cLogS.WriteResult("[変更送信データ無" & ChrW(&H3000) & ChrW(&H3000) & "：" & NoSendCnt2 & "]", False)
                cLogS.WriteResult("[変更データ更新エラー：" & DataErrCnt2 & "]", False)
            End Using

            ' Lists affected customers by section, in a fixed order: no address, then banner
            ' no-data, server failure, mobile-only failure and data-update failure, then the same
            ' four for the partial send. A section heading is written only when its filter matches
            ' at least one row.
            Using cLogS As New clsLog("SendResultCust.txt", True)
                Dim resRow As DataRow() = Nothing
                ' DataTable.Select returns an empty array, never Nothing, when nothing matches, so
                ' the Length checks are enough.
                resRow = ResultTb.Select("理由 = -1")
                If resRow.Length > 0 Then
                    cLogS.WriteResult("【メールアドレス無】", False)
                    Dim row As DataRow
                    For Each row In resRow
                        cLogS.WriteResult("顧客番号[" & row("顧客番号").ToString() & "]" & "氏名[" & row("氏名").ToString() & "]", False)
                    Next
                End If
                resRow = ResultTb.Select("理由 = 3 AND タイプ = 1")
                If resRow.Length > 0 Then
                    cLogS.WriteResult("【帯送信データ無】", False)
                    Dim row As DataRow
                    For Each row In resRow
                        cLogS.WriteResult("顧客番号[" & row("顧客番号").ToString() & "]" & "氏名[" & row("氏名").ToString() & "]", False)
                    Next
                End If
                resRow = ResultTb.Select("理由 = 2 AND タイプ = 1")
                If resRow.Length > 0 Then
                    cLogS.WriteResult("【帯送信失敗】", False)
                    Dim row As DataRow
                    For Each row In resRow
                        cLogS.WriteResult("顧客番号[" & row("顧客番号").ToString() & "]" & "氏名[" & row("氏名").ToString() & "]", False)
                    Next
                End If

                resRow = ResultTb.Select("理由 = 6 AND タイプ = 1")
                If resRow.Length > 0 Then
                    cLogS.WriteResult("【携帯のみ帯送信失敗】", False)
                    Dim row As DataRow
                    For Each row In resRow
                        cLogS.WriteResult("顧客番号[" & row("顧客番号").ToString() & "]" & "氏名[" & row("氏名").ToString() & "]", False)
                    Next
                End If

                resRow = ResultTb.Select("理由 = 1 AND タイプ = 1")
                If resRow.Length > 0 Then
                    cLogS.WriteResult("【帯送信後データ更新失敗】", False)
                    Dim row As DataRow
                    For Each row In resRow
                        cLogS.WriteResult("顧客番号[" & row("顧客番号").ToString() & "]" & "氏名[" & row("氏名").ToString() & "]", False)
                    Next
                End If
                resRow = ResultTb.Select("理由 = 3 AND タイプ = 2")
                If resRow.Length > 0 Then
                    cLogS.WriteResult("【変更送信データ無】", False)
                    Dim row As DataRow
                    For Each row In resRow
                        cLogS.WriteResult("顧客番号[" & row("顧客番号").ToString() & "]" & "氏名[" & row("氏名").ToString() & "]", False)
                    Next
                End If
                resRow = ResultTb.Select("理由 = 2 AND タイプ = 2")
                If resRow.Length > 0 Then
                    cLogS.WriteResult("【変更送信失敗】", False)
                    Dim row As DataRow
                    For Each row In resRow
                        cLogS.WriteResult("顧客番号[" & row("顧客番号").ToString() & "]" & "氏名[" & row("氏名").ToString() & "]", False)
                    Next
                End If

                resRow = ResultTb.Select("理由 = 6 AND タイプ = 2")
                If resRow.Length > 0 Then
                    cLogS.WriteResult("【携帯のみ変更送信失敗】", False)
                    Dim row As DataRow
                    For Each row In resRow
                        cLogS.WriteResult("顧客番号[" & row("顧客番号").ToString() & "]" & "氏名[" & row("氏名").ToString() & "]", False)
                    Next
                End If

                resRow = ResultTb.Select("理由 = 1 AND タイプ = 2")
                If resRow.Length > 0 Then
                    cLogS.WriteResult("【変更送信後データ更新失敗】", False)
                    Dim row As DataRow
                    For Each row In resRow
                        cLogS.WriteResult("顧客番号[" & row("顧客番号").ToString() & "]" & "氏名[" & row("氏名").ToString() & "]", False)
                    Next
                End If
            End Using

            ' The database summary is written only when Logging is 1 and contains just the four
            ' success counts, keyed by UniqueName.
            If cIniString.Config.Logging = 1 Then
                clsDB.LogWrite(cIniString.UniqueName, "[帯送信成功(PC)：" & SuccessPcCnt1 & "]" & _
                        "[帯送信成功(携帯)：" & SuccessPhCnt1 & "]" & _
                        "[変更送信成功(PC)：" & SuccessPcCnt2 & "]" & _
                        "[変更送信成功(携帯)：" & SuccessPhCnt2 & "]")
            End If

            ' Both conditions hold only when one of the cancellation checks above fired. It adds a
            ' closing note to SendResult.txt after the summaries are written.
            If sender.CancellationPending = True And e.Cancel = True Then
                ResultWrite.WriteResult("送信処理途中で終了しています", True)
            End If

            ' Returns True for cancelled runs as well. Callers tell completion from cancellation
            ' through e.Cancel and use False only to mean an exception.
            Return True
        Catch ex As Exception
            ' Only the exception message is kept. The in-progress counts and ResultTb are
            ' discarded without being written anywhere.
            cLog.WriteLog("【StartProc】" & ex.Message.ToString())
            Return False
        End Try

    End Function


#End Region


#Region "内部処理"

#End Region

End Class
