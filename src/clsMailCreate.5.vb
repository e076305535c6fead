' Fills the placeholder keys of a mail template with data from one property record in B_物件. It
' first scans the class field m_MatchKey for cost and road keys, and for each kind it finds it
' adds a LEFT JOIN on the matching Q_諸費用n or Q_接道n query along with that query's columns. It then
' reads the record through clsDB on a single connection. A second pass over m_MatchKey builds the
' text for each key from the first row, from cIniString settings and from helpers of the class,
' and replaces the key in a working copy of the template. Keys without a case of their own are
' reduced to a column name and formatted by column-specific rules or by data type, and the
' connection and table are released in Finally on every exit.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Partial Public Class clsMailCreate
    Implements IDisposable
    ''' <summary>
    ''' 物件フィールドの抽出
    ''' </summary>
    ''' <param name="strText">キー文字列</param>
    ''' <param name="BukkenNo">物件Ｎｏ</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetBukkenFieldData(ByVal strText As String, _
                                        ByVal BukkenNo As String, _
                                        ByVal Index As Long, _
                                        ByVal MailCategory As Integer, _
                                        ByVal SendType As Integer, _
                                        ByVal MailType As Integer) As String
        ' errFlg marks a key that reached the generic Case Else branch, so its replacement waits
        ' on a check that the stripped name is a real column of the result.
        Dim errFlg As Boolean
        ' Holds the column name derived from a generic key, for example "[[ %価格% ]]" becomes "価格"
        ' once brackets, percent signs and spaces are removed.
        Dim retValue As String = ""
        Dim strDetail As String
        Dim cn As OleDbConnection = Nothing
        Dim ds As System.Data.DataTable = Nothing '物件マスタ用
        Dim dsSub As System.Data.DataTable = Nothing '２テーブル目用
        ' Collects one "(" for each join after the first, written in front of B_物件 so the joins
        ' nest correctly.
        Dim strField As String
        ' Working copy of the template; every key in m_MatchKey is replaced in it in turn, and it
        ' becomes the return value.
        Dim strMatchKey As String
        ' Extra select columns from the joined queries, appended after "B_物件.*"; each entry starts
        ' with a comma.
        Dim strfield2 As String
        ' Accumulates the LEFT JOIN clauses; when it stays empty, the plain single-table query is
        ' used instead.
        Dim StrTable As String

        ' With no property number there is nothing to look up, so the template comes back
        ' unchanged and no database work is done.
        If BukkenNo = "" Then
            GetBukkenFieldData = strText
            Exit Function
        End If

        strMatchKey = strText

        strField = ""
        StrTable = ""
        strfield2 = ""


        ' Each of the eight loops below adds at most one join, because Exit For stops at the first
        ' matching key, so a key that appears twice in m_MatchKey still joins its query only once.
        Dim i As Integer
        '************************************************************
        '諸費用くっつけ SQL作成
        '************************************************************
        For i = 0 To UBound(m_MatchKey)
            If m_MatchKey(i) = "[[ %諸費用名1% ]]" Or m_MatchKey(i) = "[[ %諸費用額1% ]]" Then
                strfield2 = ",Q_諸費用1.諸費用名1,Q_諸費用1.諸費用額1"
                StrTable = "LEFT JOIN Q_諸費用1 ON B_物件.物件番号 = Q_諸費用1.諸費用物件番号1 "
                Exit For
            End If
        Next
        ' For a join that follows an earlier one, a "(" goes into strField and a ") " closes the
        ' previous join. With cost 1 and cost 2 both used, the table part reads "(B_物件 LEFT JOIN
        ' Q_諸費用1 ... ) LEFT JOIN Q_諸費用2 ...".
        For i = 0 To UBound(m_MatchKey)
            If m_MatchKey(i) = "[[ %諸費用名2% ]]" Or m_MatchKey(i) = "[[ %諸費用額2% ]]" Then
                ' Cost 2 is the earliest join that can follow another, so strField is assigned
                ' here rather than appended.
                If StrTable <> "" Then
                    strField = "("
                    StrTable = StrTable & ") "
                End If
                strfield2 = strfield2 & ",Q_諸費用2.諸費用名2,Q_諸費用2.諸費用額2 "
                StrTable = StrTable & "LEFT JOIN Q_諸費用2 ON B_物件.物件番号 = Q_諸費用2.諸費用物件番号2 "
                Exit For
            End If
        Next
        ' Same pattern for cost 3; with three joins the table part starts with "((B_物件", and each
        ' earlier join is closed by its own ")".
        For i = 0 To UBound(m_MatchKey)
            If m_MatchKey(i) = "[[ %諸費用名3% ]]" Or m_MatchKey(i) = "[[ %諸費用額3% ]]" Then
                If StrTable <> "" Then
                    strField = strField & "("
                    StrTable = StrTable & ") "
                End If
                strfield2 = strfield2 & ",Q_諸費用3.諸費用名3,Q_諸費用3.諸費用額3"
                StrTable = StrTable & "LEFT JOIN Q_諸費用3 ON B_物件.物件番号 = Q_諸費用3.諸費用物件番号3 "
                Exit For
            End If
        Next
        ' Same pattern for cost 4, which adds the fourth possible cost join.
        For i = 0 To UBound(m_MatchKey)
            If m_MatchKey(i) = "[[ %諸費用名4% ]]" Or m_MatchKey(i) = "[[ %諸費用額4% ]]" Then
                If StrTable <> "" Then
                    strField = strField & "("
                    StrTable = StrTable & ") "
                End If
                strfield2 = strfield2 & ",Q_諸費用4.諸費用名4,Q_諸費用4.諸費用額4"
                StrTable = StrTable & "LEFT JOIN Q_諸費用4 ON B_物件.物件番号 = Q_諸費用4.諸費用物件番号4 "
                Exit For
            End If
        Next

        ' Road keys join Q_接道n. The five columns selected here are the ones the later GetRoad call
        ' reads from the same row, so the key that triggers this join is also the key that needs
        ' it.
        For i = 0 To UBound(m_MatchKey)
            If m_MatchKey(i) = FIXED_KEY_ROAD1 Then
                If StrTable <> "" Then
                    strField = strField & "("
                    StrTable = StrTable & ") "
                End If
                strfield2 = strfield2 & ",Q_接道1.接道種別1,Q_接道1.位置指定1,Q_接道1.接道方向1,Q_接道1.幅員1,Q_接道1.接面1"
                StrTable = StrTable & "LEFT JOIN Q_接道1 ON B_物件.物件番号 = Q_接道1.接道物件番号1 "
                Exit For
            End If
        Next
        ' Same nesting rule for road 2; road joins continue the same parenthesis count as the cost
        ' joins before them.
        For i = 0 To UBound(m_MatchKey)
            If m_MatchKey(i) = FIXED_KEY_ROAD2 Then
                If StrTable <> "" Then
                    strField = strField & "("
                    StrTable = StrTable & ") "
                End If
                strfield2 = strfield2 & ",Q_接道2.接道種別2,Q_接道2.位置指定2,Q_接道2.接道方向2,Q_接道2.幅員2,Q_接道2.接面2"
                StrTable = StrTable & "LEFT JOIN Q_接道2 ON B_物件.物件番号 = Q_接道2.接道物件番号2 "
                Exit For
            End If
        Next
        ' Same nesting rule for road 3.
        For i = 0 To UBound(m_MatchKey)
            If m_MatchKey(i) = FIXED_KEY_ROAD3 Then
                If StrTable <> "" Then
                    strField = strField & "("
                    StrTable = StrTable & ") "
                End If
                strfield2 = strfield2 & ",Q_接道3.接道種別3,Q_接道3.位置指定3,Q_接道3.接道方向3,Q_接道3.幅員3,Q_接道3.接面3"
                StrTable = StrTable & "LEFT JOIN Q_接道3 ON B_物件.物件番号 = Q_接道3.接道物件番号3 "
                Exit For
            End If
        Next
        ' Same nesting rule for road 4, the last join that can be added.
        For i = 0 To UBound(m_MatchKey)
            If m_MatchKey(i) = FIXED_KEY_ROAD4 Then
                If StrTable <> "" Then
                    strField = strField & "("
                    StrTable = StrTable & ") "
                End If
                strfield2 = strfield2 & ",Q_接道4.接道種別4,Q_接道4.位置指定4,Q_接道4.接道方向4,Q_接道4.幅員4,Q_接道4.接面4"
                StrTable = StrTable & "LEFT JOIN Q_接道4 ON B_物件.物件番号 = Q_接道4.接道物件番号4 "
                Exit For
            End If
        Next

        ' The lookup has its own Try: a failure is logged and leaves ds as Nothing, so the next
        ' block returns the template unchanged instead of raising an error.
        Try
            'DBオープン
            cn = clsDB.OpenDB(False)
            If StrTable <> "" Then
                ' CLng turns the property number into a bare number for the WHERE clause; a
                ' non-numeric BukkenNo throws here, is caught below, and leads to the unchanged
                ' template.
                ds = clsDB.GetData(cn, "B_物件.*" & strfield2, strField & "B_物件", StrTable & "WHERE B_物件.物件番号=" & CLng(BukkenNo).ToString)
            Else
                ' Without joins, the table name and WHERE clause go to GetData as a single
                ' argument.
                ds = clsDB.GetData(cn, "B_物件 WHERE 物件番号=" & CLng(BukkenNo).ToString)
            End If
        Catch ex As Exception
            cLog.WriteLog("【GetBukkenFieldData】" & ex.Message.ToString)
            ' Clears the connection and table after a failed read so the second block sees ds as
            ' Nothing.
            If Not cn Is Nothing Then clsDB.CloseDB(cn)
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try

        Try
            '抽出した物件レコードが無いときはそのまま返す
            If ds Is Nothing OrElse ds.Rows.Count <= 0 Then
                GetBukkenFieldData = strText
                GoTo ExitFunc
            End If

            ' Only the first row of the result is read for every key.
            With ds.Rows(0)

                'キー文字列の検索
                For i = 0 To UBound(m_MatchKey)
                    ' Both values are reset for each key, so a key whose conditions fail is
                    ' replaced with an empty string instead of the previous key's text.
                    strDetail = ""
                    errFlg = False

                    ' Named keys are matched by value in order; anything else goes to Case Else
                    ' and is treated as a column name.
                    Select Case m_MatchKey(i)
                        Case FIXED_KEY_SYOUSAI_LINK
                            ' Customer mail receives a bare URL; other mail types receive an HTML
                            ' table cell.
                            If MailType = MAIL_SEND_CUSTOMER Then
                                ' Detail links appear only for the normal mail and the 商談中 and
                                ' 価格変更 notices, and only for listings published to the home
                                ' page. Option 2 also needs ATTESTMODE_DENNAI; options 0 and 1
                                ' always pass.
                                If (((MailCategory = 0) Or (MailCategory = SENDMAIL_CATEGORY.CATEGORY_SYOUDAN) Or (MailCategory = SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU)) And CBool(.Item("HP公開"))) Then
                                    If (CInt(.Item("公開オプション")) = 2 And cIniString.Config.AttestMode = ATTESTMODE_DENNAI) _
                                        Or CInt(.Item("公開オプション")) <= 1 Then
                                        Dim strSyouSaiFolder As String
                                        ''詳細ページファイル名
                                        strSyouSaiFolder = DetailPageFolder(CLng(.Item("物件番号")))
                                        ' Publication option 1 points under mail/, option 2 under
                                        ' kaiin/, and option 0 under the plain syousai/ path. PC
                                        ' pages end in "dat.html".
                                        Select Case SendType
                                            Case SEND_PC
                                                If CInt(.Item("公開オプション")) = 1 Then
                                                    strDetail = cIniString.Config.Syousai & "mail/syousai/" & strSyouSaiFolder & "/" & .Item("物件番号").ToString & "dat.html"
                                                ElseIf CInt(.Item("公開オプション")) = 2 Then
                                                    strDetail = cIniString.Config.Syousai & "kaiin/syousai/" & strSyouSaiFolder & "/" & .Item("物件番号").ToString & "dat.html"
                                                Else
                                                    strDetail = cIniString.Config.Syousai & "syousai/" & strSyouSaiFolder & "/" & .Item("物件番号").ToString & "dat.html"
                                                End If

                                            Case SEND_MOBILE
                                                ' Mobile links need the cellular setting on. An
                                                ' option 2 listing also needs PhDescriptionPageMake
                                                ' equal to DELETE_ARG; otherwise strDetail stays
                                                ' empty and the key disappears.
                                                If cIniString.Config.Cellular = MAIL_USE _
                                                    And ((Not CInt(.Item("公開オプション")) = 2) _
                                                    Or (CInt(.Item("公開オプション")) = 2 And cIniString.Config.PhDescriptionPageMake = DELETE_ARG)) Then
                                                    If CInt(.Item("公開オプション")) = 1 Then
                                                        ' Mobile pages use the i/ subfolder and end in
                                                        ' ".html" without "dat".
                                                        strDetail = cIniString.Config.Syousai & "mail/i/syousai/" & strSyouSaiFolder & "/" & .Item("物件番号").ToString & ".html"
                                                    ElseIf CInt(.Item("公開オプション")) = 2 Then
                                                        strDetail = cIniString.Config.Syousai & "kaiin/i/syousai/" & strSyouSaiFolder & "/" & .Item("物件番号").ToString & ".html"
                                                    Else
                                                        strDetail = cIniString.Config.Syousai & "i/syousai/" & strSyouSaiFolder & "/" & .Item("物件番号").ToString & ".html"
                                                    End If
                                                End If

                                        End Select
                                    End If
                                End If
                            Else
                                ' Same category, HP公開 and option tests as the customer branch, but
                                ' here the result is always a table cell.
                                If (((MailCategory = 0) Or (MailCategory = SENDMAIL_CATEGORY.CATEGORY_SYOUDAN) Or (MailCategory = SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU)) And CBool(.Item("HP公開"))) Then
                                    If (CInt(.Item("公開オプション")) = 2 And cIniString.Config.AttestMode = ATTESTMODE_DENNAI) _
                                        Or CInt(.Item("公開オプション")) <= 1 Then
                                        Dim strSyouSaiFolder As String
                                        ''詳細ページファイル名
                                        strSyouSaiFolder = DetailPageFolder(CLng(.Item("物件番号")))
                                        If CInt(.Item("公開オプション")) = 1 Then
                                            strDetail = "<TD align=""middle""><FONT size=""2""><A href=" & cIniString.Config.Syousai & "mail/syousai/" & strSyouSaiFolder & "/" & .Item("物件番号").ToString & "dat.html target=""_blank"">詳細</A></FONT></TD>"
                                        ElseIf CInt(.Item("公開オプション")) = 2 Then
                                            strDetail = "<TD align=""middle""><FONT size=""2""><A href=" & cIniString.Config.Syousai & "kaiin/syousai/" & strSyouSaiFolder & "/" & .Item("物件番号").ToString & "dat.html target=""_blank"">詳細</A></FONT></TD>"
                                        Else
                                            strDetail = "<TD align=""middle""><FONT size=""2""><A href=" & cIniString.Config.Syousai & "syousai/" & strSyouSaiFolder & "/" & .Item("物件番号").ToString & "dat.html target=""_blank"">詳細</A></FONT></TD>"
                                        End If
                                    Else
                                        ' A blank cell holding a full-width space is written when
                                        ' the link is not allowed, so each row still gets this
                                        ' cell.
                                        strDetail = "<TD align=""middle"">　</TD>"
                                    End If
                                Else
                                    strDetail = "<TD align=""middle"">　</TD>"
                                End If
                            End If

                        Case FIXED_KEY_SYOUSAI_HEADER
                            ' The header text appears only when the detail link itself would
                            ' appear for customer mail, so the label and its link come and go
                            ' together.
                            If (((MailCategory = 0) Or (MailCategory = SENDMAIL_CATEGORY.CATEGORY_SYOUDAN) Or (MailCategory = SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU)) And CBool(.Item("HP公開"))) Then
                                If (CInt(.Item("公開オプション")) = 2 And cIniString.Config.AttestMode = ATTESTMODE_DENNAI) _
                                 Or CInt(.Item("公開オプション")) <= 1 Then
                                    If MailType = MAIL_SEND_CUSTOMER Then
                                        'メール設定が携帯ありの場合
                                        If ((SendType = SEND_MOBILE) And (cIniString.Config.Cellular = MAIL_USE)) _
                                            And ((Not CInt(.Item("公開オプション")) = 2) _
                                                Or ((CInt(.Item("公開オプション")) = 2) And (cIniString.Config.PhDescriptionPageMake = DELETE_ARG))) _
                                            Or (SendType = SEND_PC) Then
                                            strDetail = "詳細 : "
                                        End If
                                    End If
                                End If
                            End If

                        Case FIXED_KEY_DYN_LINK
                            ' Unlike the detail link, this link allows option 0 always and option
                            ' 2 only when Dyn.AccountShow is set; option 1 never gets a link.
                            If MailType = MAIL_SEND_CUSTOMER Then

                                If (((MailCategory = 0) Or (MailCategory = SENDMAIL_CATEGORY.CATEGORY_SYOUDAN) Or (MailCategory = SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU)) And CBool(.Item("HP公開"))) Then
                                    If (CInt(.Item("公開オプション")) = 2 And cIniString.Dyn.AccountShow) _
                                        Or CInt(.Item("公開オプション")) = 0 Then
                                        Select Case SendType
                                            Case SEND_PC
                                                ' The URL is the configured PC_Detail prefix
                                                ' followed by the property number, for example a
                                                ' prefix ending in "id=" plus 123 gives "...id=123".
                                                strDetail = cIniString.Dyn.PC_Detail & CLng(.Item("物件番号"))
                                            ' Mobile customer mail gets no link here, so strDetail
                                            ' stays empty.
                                            Case SEND_MOBILE
                                        End Select
                                    End If
                                End If
                            Else
                                If (((MailCategory = 0) Or (MailCategory = SENDMAIL_CATEGORY.CATEGORY_SYOUDAN) Or (MailCategory = SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU)) And CBool(.Item("HP公開"))) Then
                                    If (CInt(.Item("公開オプション")) = 2 And cIniString.Dyn.AccountShow) _
                                        Or CInt(.Item("公開オプション")) = 0 Then
                                        ' The href is quoted here, while the href in the detail
                                        ' link cells above is not.
                                        strDetail = "<TD align=""middle""><FONT size=""2""><A href=""" & cIniString.Dyn.PC_Detail & .Item("物件番号").ToString & """ target=""_blank"">詳細</A></FONT></TD>"
                                    Else
                                        ' Blank cell for a row whose listing cannot be linked.
                                        strDetail = "<TD align=""middle"">　</TD>"
                                    End If
                                Else
                                    strDetail = "<TD align=""middle"">　</TD>"
                                End If
                            End If

                        Case FIXED_KEY_DYN_HEADER
                            ' The label appears under the same conditions as the link it
                            ' introduces, and only in customer mail.
                            If (((MailCategory = 0) Or (MailCategory = SENDMAIL_CATEGORY.CATEGORY_SYOUDAN) Or (MailCategory = SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU)) And CBool(.Item("HP公開"))) Then
                                If (CInt(.Item("公開オプション")) = 2 And cIniString.Dyn.AccountShow) Or CInt(.Item("公開オプション")) = 0 Then
                                    If MailType = MAIL_SEND_CUSTOMER Then
                                        strDetail = "詳細 : "
                                    End If
                                End If
                            End If
                            '2015/01/02 add-st
                        Case FIXED_KEY_SMF_LINK
                            ' Same publication rules as the link above, but using the SMF_Detail
                            ' prefix and with no PC or mobile split.
                            If MailType = MAIL_SEND_CUSTOMER Then
                                If (((MailCategory = 0) Or (MailCategory = SENDMAIL_CATEGORY.CATEGORY_SYOUDAN) Or (MailCategory = SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU)) And CBool(.Item("HP公開"))) Then
                                    If (CInt(.Item("公開オプション")) = 2 And cIniString.Dyn.AccountShow) Or CInt(.Item("公開オプション")) = 0 Then
                                        strDetail = cIniString.Dyn.SMF_Detail & CLng(.Item("物件番号"))
                                    End If
                                End If
                            Else
                                If (((MailCategory = 0) Or (MailCategory = SENDMAIL_CATEGORY.CATEGORY_SYOUDAN) Or (MailCategory = SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU)) And CBool(.Item("HP公開"))) Then
                                    If (CInt(.Item("公開オプション")) = 2 And cIniString.Dyn.AccountShow) _
                                        Or CInt(.Item("公開オプション")) = 0 Then
                                        ' Table-cell form of the SMF link for mail other than
                                        ' customer mail.
                                        strDetail = "<TD align=""middle""><FONT size=""2""><A href=""" & cIniString.Dyn.SMF_Detail & .Item("物件番号").ToString & """ target=""_blank"">詳細</A></FONT></TD>"
                                    Else
                                        strDetail = "<TD align=""middle"">　</TD>"
                                    End If
                                Else
                                    strDetail = "<TD align=""middle"">　</TD>"
                                End If
                            End If

                        Case FIXED_KEY_SMF_HEADER
                            ' The label appears only in customer mail, and only when the SMF link
                            ' would appear.
                            If (((MailCategory = 0) Or (MailCategory = SENDMAIL_CATEGORY.CATEGORY_SYOUDAN) Or (MailCategory = SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU)) And CBool(.Item("HP公開"))) Then
                                If (CInt(.Item("公開オプション")) = 2 And cIniString.Dyn.AccountShow) Or CInt(.Item("公開オプション")) = 0 Then
                                    If MailType = MAIL_SEND_CUSTOMER Then
                                        strDetail = "スマートフォン : "
                                    End If
                                End If
                            End If
                            '2015/01/02 add-en


                        Case FIXED_KEY_BUKKENNO
                            '物件Ｎｏ  処理は最後にまとめて行う

                            '2015/08/06 add-st
                        Case FIXED_KEY_ENSEN_HEADER
                            'メール設定画面の沿線名制御
                            strDetail = cIniString.Config.TrainNm
                        ' The station header is taken directly from configuration, with no check
                        ' on the property.
                        Case FIXED_KEY_EKI_HEADER
                            'メール設定画面の駅名制御
                            strDetail = cIniString.Config.StationNm
                        ' The header follows the same BCodeMode switch that chooses between number
                        ' and code in the generic 物件番号 case.
                        Case FIXED_KEY_NUM_HEADER
                            'メール設定画面の番号コード制御
                            strDetail = IIf(cIniString.Config.BCodeMode = BukkenNoDisp, "物件番号", "物件コード").ToString
                        Case FIXED_KEY_NEAR_HEADER
                            'メール設定画面のバス停種別制御
                            If MailType = MAIL_SEND_STATION Then
                                ' Only station mail fills this key; in other mail types it is
                                ' replaced with an empty string.
                                strDetail = IIf(Not .Item("バス停種別").ToString = "", .Item("バス停種別").ToString, "最寄").ToString
                            End If
                        Case FIXED_KEY_NEARFACILIITIES
                            'メール設定画面の種別制御
                            Dim blsNear_NullCheck As Boolean = (Not .Item("バス停名").ToString = "") And (Not .Item("バス停手段").ToString = "") And (Not Val(.Item("バス停時間").ToString) = -1)
                            ' For example, stop 中央, means 徒歩, time 5 and distance 300 give
                            ' "中央より徒歩5分 300m"; a distance of 0 drops the distance part.
                            strDetail = IIf(blsNear_NullCheck, .Item("バス停名").ToString & "より" & .Item("バス停手段").ToString & Val(.Item("バス停時間").ToString) & "分" & IIf(Val(.Item("最寄施設距離").ToString) <> 0, " " & Val(.Item("最寄施設距離").ToString) & "m", "").ToString, "---").ToString
                            '2015/08/06 add-en
                        Case FIXED_KEY_ADDRESS
                            'メール設定画面の所在地制御
                            ''物件が市郡区以降の住所も入力されている場合
                            strDetail = IIf(Not .Item("住所1").ToString & .Item("住所2").ToString = "", .Item("住所1").ToString & .Item("住所2").ToString, "---").ToString

                        Case FIXED_KEY_BEFOREPRICE
                            'メール設定画面で前回価格制御
                            strDetail = GetbeforeKakaku(cn, .Item("物件番号").ToString)

                        Case FIXED_KEY_PERIOD
                            'メール設定画面 借地期間制御
                            strDetail = IIf(Not Val(.Item("借地期間年")) = 0 And Not Val(.Item("借地期間月")) = 0, .Item("借地期間年").ToString & "年" & .Item("借地期間月").ToString & "ヶ月", "---").ToString

                        ' The same rule applies as for the period: a zero year or a zero month
                        ' gives "---".
                        Case FIXED_KEY_TIMELIMIT
                            'メール設定画面  借地期限制御
                            strDetail = IIf(Not Val(.Item("借地期限年")) = 0 And Not Val(.Item("借地期限月")) = 0, .Item("借地期限年").ToString & "年" & .Item("借地期限月").ToString & "月", "---").ToString

                        Case FIXED_KEY_LAYOUT
                            'メール設定画面  間取り制御
                            strDetail = IIf(Not CInt(.Item("部屋数")) = 0 And Not .Item("間取").ToString = "", .Item("部屋数").ToString & .Item("間取").ToString, "---").ToString
                            '2016/06/14 空白対処
                            If Not strDetail = "---" And Not (String.IsNullOrEmpty(.Item("間取予備").ToString)) Then
                                ' The spare layout is appended only to a real value, so 3LDK with
                                ' 間取予備 "S" becomes "3LDK＋S".
                                strDetail = strDetail & "＋" & .Item("間取予備").ToString
                            End If


                        Case FIXED_KEY_ROAD1
                            '物件Ｎｏ１ で 改行に対応する
                            strDetail = GetRoad(ds, 1)
                        Case FIXED_KEY_ROAD2
                            '物件Ｎｏ２ で 改行に対応する
                            strDetail = GetRoad(ds, 2)
                        Case FIXED_KEY_ROAD3
                            '物件Ｎｏ３ で 改行に対応する
                            strDetail = GetRoad(ds, 3)
                        Case FIXED_KEY_ROAD4
                            '物件Ｎｏ４ で 改行に対応する
                            strDetail = GetRoad(ds, 4)
                            '引渡時期　と　引渡年月に対応するため
                        Case FIXED_KEY_DELIVERY
                            'メール設定画面の引渡年月処理
                            '2016/04/04 引渡年月nullチェック
                            If (Not .Item("引渡時期").ToString = "") And (Not .Item("引渡年月").ToString = "") Then
                                ' Characters 1 to 4 of the trimmed value become the year and
                                ' characters 6 to 7 the month. The last two characters go to
                                ' DaysGetSeason, and the text is preceded by 引渡時期.
                                strDetail = .Item("引渡時期").ToString & " " & Left(Trim(.Item("引渡年月").ToString), 4) & "年" & Mid(Trim(.Item("引渡年月").ToString), 6, 2) & "月" & DaysGetSeason(Right(Trim(.Item("引渡年月").ToString), 2))
                            Else
                                ' Either part missing gives "---", not a partial date.
                                strDetail = "---"
                            End If
                        Case FIXED_KEY_PARTS_FONT_COLOR
                            ''クリエーター側で任意のタグを置いておく必要がある
                            '下段のテーブルですべての行に対して トラ設定する。
                            If MailType = MAIL_SEND_STATION Then

                                ' Even Index values take the even-line colour and odd values the
                                ' odd-line colour, so 0 and 2 share one colour and 1 and 3 the
                                ' other.
                                If (Index Mod 2 = 0) Then
                                    strDetail = "#" & cIniString.Config.EkiEvenLineFont
                                Else
                                    strDetail = "#" & cIniString.Config.EkiOddLineFont
                                End If
                            End If


                        ' Background colour follows the same even and odd rule as the font colour,
                        ' and applies only to station mail.
                        Case FIXED_KEY_PARTS_BACK_COLOR
                            ''クリエーター側で任意のタグを置いておく必要がある
                            If MailType = MAIL_SEND_STATION Then

                                If (Index Mod 2 = 0) Then
                                    strDetail = "#" & cIniString.Config.EkiEvenLine
                                Else
                                    strDetail = "#" & cIniString.Config.EkiOddLine
                                End If
                            End If


                        Case FIXED_KEY_MAIL
                            ' The sender address comes from configuration, not from the property.
                            strDetail = cIniString.Config.Email

                        Case "[[ %Number% ]]"
                            ' Unlike the generic 物件番号 case, this key adds no "B" and type-symbol
                            ' prefix before GetBukkenNoAdd.
                            strDetail = CStr(.Item("物件番号"))
                            strDetail = oFixedKey.GetBukkenNoAdd(strDetail)
                            '2013/02/15 add-st
                        Case "[[ %Code% ]]"
                            strDetail = CStr(.Item("物件コード"))
                            '2013/02/15 add-en
                            'PH面積追加 2015/02/04 追加 Start
                        Case "[[ %土地面積(坪)% ]]"
                            ' One square metre is 0.3025 tsubo, so 100 becomes 30.25 before
                            ' VBVarOmit is applied with 2; a value of 0 shows "---".
                            strDetail = IIf(Not Val(.Item("土地面積").ToString) = 0, VBVarOmit(Val(.Item("土地面積").ToString) * 0.3025F, 2) & "坪", "---").ToString
                        Case "[[ %建物面積(坪)% ]]"
                            strDetail = IIf(Not Val(.Item("建物面積").ToString) = 0, VBVarOmit(Val(.Item("建物面積").ToString) * 0.3025F, 2) & "坪", "---").ToString
                        Case "[[ %私道面積(坪)% ]]"
                            ' Private road area treats -1, not 0, as missing, so a stored 0 shows
                            ' as "0坪".
                            strDetail = IIf(Not Val(.Item("私道面積").ToString) = -1, VBVarOmit(Val(.Item("私道面積").ToString) * 0.3025F, 2) & "坪", "---").ToString
                        Case "[[ %バルコニ面積(坪)% ]]"
                            ' Balcony area in tsubo also uses -1 as missing, unlike the 0 rule the
                            ' square-metre case applies to the same column.
                            strDetail = IIf(Not Val(.Item("バルコニ面積").ToString) = -1, VBVarOmit(Val(.Item("バルコニ面積").ToString) * 0.3025F, 2) & "坪", "---").ToString
                            '2017/03/16 Add-st
                        Case "[[ %階／階建% ]]"
                            ' Val then CInt turns empty values into 0 before the floor text is
                            ' built.
                            strDetail = GetKaiString(CInt(Val(.Item("種別").ToString)), CInt(Val(.Item("地上階").ToString)), _
                            CInt(Val(.Item("地下階").ToString)), CInt(Val(.Item("階建").ToString)))
                            ' An empty floor text from GetKaiString is shown as "---".
                            strDetail = IIf(strDetail = "", "---", strDetail).ToString
                            '2017/03/16 Add-en
                            '築年数 2017/05/01 Add-st
                        Case "[[ %築年数% ]]"
                            ' Requires both a stored value and a non-empty ConvChikunen result;
                            ' that result is also the shown text.
                            strDetail = IIf((Not .Item("西暦築年月").ToString & "" = "") And (Not oFixedKey.ConvChikunen(.Item("西暦築年月").ToString, "", "") = ""), oFixedKey.ConvChikunen(.Item("西暦築年月").ToString, "", ""), "---").ToString
                        Case "[[ %和暦築年月(築年数)% ]]"
                            ' The Japanese-era text is converted first; the age in brackets is
                            ' added only when the Western date column also has a value.
                            strDetail = TikuDateKanjiConv(.Item("和暦築年月").ToString & "").ToString
                            strDetail = IIf(strDetail <> "", strDetail, "---").ToString
                            strDetail = IIf(Not strDetail = "---" And Not .Item("西暦築年月").ToString & "" = "", strDetail & oFixedKey.ConvChikunen(.Item("西暦築年月").ToString, " ( ", " )"), strDetail).ToString
                        Case "[[ %西暦築年月(築年数)% ]]"
                            strDetail = .Item("西暦築年月").ToString & ""
                            If strDetail <> "" Then
                                ' A seven-character value ending in "00" has no month, so only the
                                ' year is shown, followed by the age when ConvChikunen returns
                                ' one.
                                If Len(strDetail) = 7 AndAlso Right(strDetail, 2) = "00" Then
                                    strDetail = Left(strDetail, 4) & "年"
                                    If Not oFixedKey.ConvChikunen(.Item("西暦築年月").ToString, " ( ", " )") = "" Then
                                        strDetail = strDetail & oFixedKey.ConvChikunen(.Item("西暦築年月").ToString, " ( ", " )")
                                    End If
                                ElseIf Len(strDetail) = 7 AndAlso IsDate(.Item("西暦築年月").ToString) Then
                                    ' Any other seven-character value that parses as a date is
                                    ' shown as year and month, with the age appended when
                                    ' available.
                                    strDetail = Format(CDate(.Item("西暦築年月").ToString), "yyyy年MM月")
                                    strDetail = IIf(Not oFixedKey.ConvChikunen(.Item("西暦築年月").ToString, " ( ", " )") = "", strDetail & oFixedKey.ConvChikunen(.Item("西暦築年月").ToString, " ( ", " )"), strDetail).ToString
                                Else
                                    ' Values of another length, or ones that do not parse, show
                                    ' "---".
                                    strDetail = "---"
                                End If
                            Else
                                ' An empty Western date falls back to TikuDateKanjiConv of that
                                ' same empty text.
                                strDetail = TikuDateKanjiConv(.Item("西暦築年月").ToString & "")
                                If strDetail = "" Then strDetail = "---"
                            End If

                        Case Else
                            ' Generic keys are replaced only if the name turns out to be a column,
                            ' as checked after the Select.
                            errFlg = True
                            retValue = Replace(m_MatchKey(i), "[", "")
                            retValue = Replace(retValue, "]", "")
                            ' Trim removes the spaces left around the name once the brackets and
                            ' percent signs are gone.
                            retValue = Trim(Replace(retValue, "%", ""))

                            Select Case retValue
                                Case "種別"
                                    ' For the five listed type codes the name comes from B_種別マスタ
                                    ' over the same connection; if that lookup finds no row,
                                    ' strDetail stays empty.
                                    Select Case CInt(.Item(retValue))
                                        Case S_MANSYON, _
                                             S_KODATE, _
                                             S_TOCHI, _
                                             S_ZENBU, _
                                             S_ICHIBU

                                            ' The type code is written into the WHERE clause as
                                            ' text, taken straight from the row.
                                            dsSub = clsDB.GetData(cn, "B_種別マスタ WHERE 種別番号=" & .Item(retValue).ToString)

                                            If Not dsSub Is Nothing Then
                                                If dsSub.Rows.Count > 0 Then
                                                    strDetail = dsSub.Rows(0).Item("種別").ToString
                                                End If
                                            End If

                                            dsSub.Dispose()
                                            dsSub = Nothing
                                        ' Any other type code shows "---" without a lookup.
                                        Case Else
                                            strDetail = "---"
                                    End Select
                                Case "物件分類"
                                    ' The status codes 0 to 3 map to fixed words; any other code
                                    ' shows "---".
                                    Select Case CInt(.Item(retValue))
                                        Case 0
                                            strDetail = "通常"
                                        Case 1
                                            strDetail = "商談中"
                                        Case 2
                                            strDetail = "成約"
                                        Case 3
                                            strDetail = "売止め"
                                        Case Else
                                            strDetail = "---"
                                    End Select
                                Case "郵便番号"
                                    strDetail = IIf(Not .Item(retValue).ToString = "", .Item(retValue).ToString, "---").ToString
                                Case "手数料"
                                    ' Shown if either the fee or its unit has a value, for example
                                    ' 3 and "%" give "3%".
                                    strDetail = IIf(Not .Item(retValue).ToString = "" Or Not .Item(retValue & "単位").ToString = "", .Item(retValue).ToString & .Item(retValue & "単位").ToString, "---").ToString


                                Case "価格", "坪単価", "年間収入"
                                    ' A value of 0 means no price here; other values gain "万円".
                                    strDetail = IIf(Not CDbl(.Item(retValue)) = 0, .Item(retValue).ToString & "万円", "---").ToString
                                Case "管理費"
                                    strDetail = IIf(Not CDbl(.Item(retValue)) = 0, .Item(retValue).ToString & "円", "---").ToString
                                Case "修繕積立費", "借地料", "駐車場月額"
                                    ' These monthly costs use -1 as missing, so 0 is shown as
                                    ' "0円".
                                    strDetail = IIf(Not CDbl(.Item(retValue)) = -1, .Item(retValue).ToString & "円", "---").ToString
                                Case "諸費用額1", "諸費用額2", "諸費用額3", "諸費用額4"
                                    ' Empty or negative amounts show "---". The columns exist
                                    ' because the same key triggered the Q_諸費用 join earlier.
                                    If Not .Item(retValue).ToString = "" And Val(.Item(retValue).ToString) > -1 Then
                                        strDetail = .Item(retValue).ToString & "円"
                                    Else
                                        strDetail = "---"
                                    End If
                                Case "土地面積", "建物面積", "バルコニ面積"
                                    ' Square-metre areas here treat 0 as missing, except private
                                    ' road area below, which uses -1.
                                    strDetail = IIf(Not CDbl(.Item(retValue)) = 0, .Item(retValue).ToString & "平米", "---").ToString
                                Case "私道面積"
                                    strDetail = IIf(Not CDbl(.Item(retValue)) = -1, .Item(retValue).ToString & "平米", "---").ToString
                                Case "建ぺい率1", "容積率1", "建ぺい率2", "容積率2", "利回り"
                                    '2013/04/15 add-st
                                    strDetail = IIf(Not CDbl(.Item(retValue)) = 0, .Item(retValue).ToString & "％", "---").ToString
                                    '2013/04/15 add-en

                                Case "物件番号", "物件コード"
                                    ' In number mode the text is "B", then the type symbol, then
                                    ' the number, passed through GetBukkenNoAdd; otherwise the
                                    ' stored code is used as it is.
                                    If cIniString.Config.BCodeMode = BukkenNoDisp Then
                                        strDetail = "B" & oFixedKey.SyubetuSymbolGet(CInt(.Item("種別").ToString)) & .Item("物件番号").ToString
                                        strDetail = oFixedKey.GetBukkenNoAdd(strDetail)
                                    Else
                                        strDetail = .Item("物件コード").ToString
                                    End If
                                Case "公開オプション"
                                    ' Publication options 0 to 3 map to fixed labels; any other
                                    ' value shows "---".
                                    Select Case CInt(.Item(retValue))
                                        Case 0
                                            strDetail = "一般公開"
                                        Case 1
                                            strDetail = "メール公開"
                                        Case 2
                                            strDetail = "会員公開"
                                        Case 3
                                            strDetail = "ラフ公開"
                                        Case Else
                                            strDetail = "---"
                                    End Select


                                Case "徒歩", "車", "バス", "徒歩2", "車2", "バス2", "徒歩3", "車3", "バス3"
                                    ' Travel times use -1 as missing, and other values gain "分".
                                    strDetail = IIf(Not Val(.Item(retValue)) = -1, .Item(retValue).ToString & "分", "---").ToString
                                    '地番
                                Case "地番"
                                    ' True and false become 有り and 無し.
                                    strDetail = IIf(CBool(.Item(retValue)), "有り", "無し").ToString
                                    '広告可　へんかん
                                Case "広告可"
                                    strDetail = IIf(CBool(.Item(retValue)), "広告可", "広告不可").ToString
                                Case "HP公開"
                                    strDetail = IIf(CBool(.Item(retValue)), "公開", "非公開").ToString

                                Case "地上階", "地下階"
                                    ' Floor counts treat 0 as missing.
                                    strDetail = IIf(Not Val(.Item(retValue)) = 0, .Item(retValue).ToString & "階", "---").ToString
                                Case "和暦築年月"
                                    strDetail = TikuDateKanjiConv(.Item(retValue).ToString)
                                Case "西暦築年月"
                                    strDetail = .Item(retValue).ToString
                                    ' A parsable date is shown as year and month; anything else
                                    ' goes to TikuDateKanjiConv.
                                    If strDetail <> "" AndAlso IsDate(.Item(retValue).ToString) Then
                                        strDetail = Format(CDate(.Item(retValue).ToString), "yyyy年MM月")
                                    Else
                                        strDetail = TikuDateKanjiConv(.Item(retValue).ToString)
                                    End If
                                Case "引渡年月"
                                    If Not .Item(retValue).ToString = "" Then
                                        ' Uses the same character positions as the delivery key,
                                        ' but without the 引渡時期 prefix.
                                        strDetail = Left(Trim(.Item(retValue).ToString), 4) & "年" & Mid(Trim(.Item(retValue).ToString), 6, 2) & "月" & DaysGetSeason(Right(Trim(.Item(retValue).ToString), 2))
                                    Else
                                        strDetail = "---"
                                    End If
                                Case "評価点"
                                    ' Val turns an empty score into "0".
                                    strDetail = Val(.Item(retValue).ToString).ToString
                                Case "小学校区"
                                    If Not .Item(retValue).ToString = "" Then
                                        ' The school name gains the distance in metres when the
                                        ' distance is non-zero.
                                        strDetail = .Item(retValue).ToString & IIf(Not Val(.Item("小学校距離").ToString) = 0, " " & Val(.Item("小学校距離").ToString) & "m", "").ToString
                                    Else
                                        strDetail = "---"
                                    End If

                                Case "中学校区"
                                    If Not .Item(retValue).ToString = "" Then
                                        strDetail = .Item(retValue).ToString & IIf(Not Val(.Item("中学校距離").ToString) = 0, " " & Val(.Item("中学校距離").ToString) & "m", "").ToString
                                    Else
                                        strDetail = "---"
                                    End If

                                Case "小学校距離", "中学校距離", "最寄施設距離"
                                    ' Distances treat 0 as missing, and other values gain "m".
                                    If Val(.Item(retValue).ToString) <> 0 Then
                                        strDetail = .Item(retValue).ToString & "m"
                                    Else
                                        strDetail = "---"
                                    End If

                                Case "確認予定日"
                                    If .Item(retValue).ToString <> "" Then
                                        ' Any non-empty value is passed to CDate directly.
                                        strDetail = Format(CDate(.Item(retValue).ToString), "yyyy/MM/dd")
                                    Else
                                        strDetail = "---"
                                    End If
                                Case "確認日", "登録日"
                                    ' This case checks IsDate first, so a value that does not
                                    ' parse shows "---".
                                    If IsDate(.Item(retValue).ToString & "") Then
                                        strDetail = Format(CDate(.Item(retValue).ToString), "yyyy/MM/dd")
                                    Else
                                        strDetail = "---"
                                    End If
                                Case "Webコメント", "携帯Webコメント"
                                    'メール設定画面のご案内文と同じくタグ削除
                                    If .Item(retValue).ToString <> "" Then
                                        ' The lazy pattern removes each tag on its own, so
                                        ' "<b>広い</b>" becomes "広い".
                                        strDetail = Regex.Replace(.Item(retValue).ToString, "\<.+?\>", "")
                                    Else
                                        strDetail = "---"
                                    End If

                                ' The listed columns, and keys with no column, produce no text. "間取?"
                                ' matches 間取 followed by exactly one character. Every column not
                                ' listed is formatted by its data type.
                                Case Else
                                    '登録によるアドレス帳データベースの整合対処
                                    If retValue Like "写真*" Or retValue Like "接道種別*" Or retValue Like "位置指定*" Or retValue Like "接道方向*" _
                                        Or retValue Like "幅員*" Or retValue Like "接面*" Or retValue Like "接道方向*" Or retValue Like "幅員*" _
                                        Or retValue Like "接面*" Or retValue Like "物件情報更新" Or retValue Like "沿線番号*" Or retValue Like "沿線表示番号*" _
                                        Or retValue Like "駅番号*" Or retValue Like "駅表示番号*" Or retValue Like "レインズ番号" Or retValue Like "メモ" _
                                        Or retValue Like "手数料単位" Or retValue Like "動画" Or retValue Like "間取?" Or retValue Like "特色コード" _
                                        Or retValue Like "特選コード" Or retValue Like "画像コード" Or retValue Like "元付業者No" Or retValue Like "客付業者No" _
                                        Or retValue Like "間取番号" Or retValue Like "借地期限年" Or retValue Like "借地期限月" Or retValue Like "借地期間年" _
                                        Or retValue Like "借地期間月" Or Not ds.Columns.Contains(retValue) Then
                                        '変換対象外の項目
                                    ElseIf ds.Columns(retValue).DataType Is System.Type.GetType("System.Int16") _
                                        Or ds.Columns(retValue).DataType Is System.Type.GetType("System.Int32") _
                                        Or ds.Columns(retValue).DataType Is System.Type.GetType("System.Int64") _
                                        Or ds.Columns(retValue).DataType Is System.Type.GetType("System.Single") Then


                                        Select Case retValue
                                            ' These counts treat 0 as missing; the other integer
                                            ' columns below use -1.
                                            Case "部屋数", "階建", "棟総戸数"
                                                strDetail = IIf(Not CInt(.Item(retValue)) = 0, .Item(retValue).ToString, "---").ToString

                                            Case Else
                                                strDetail = IIf(Not CInt(.Item(retValue)) = -1, .Item(retValue).ToString, "---").ToString
                                        End Select
                                    ElseIf ds.Columns(retValue).DataType Is System.Type.GetType("System.Double") Then

                                        ' Double columns use -1 as missing.
                                        strDetail = IIf(Not CDbl(.Item(retValue)) = -1, .Item(retValue).ToString, "---").ToString
                                    ElseIf ds.Columns(retValue).DataType Is System.Type.GetType("System.String") Then

                                        ' Text columns show "---" only when empty.
                                        strDetail = IIf(Not .Item(retValue).ToString = "", .Item(retValue).ToString, "---").ToString
                                    ElseIf ds.Columns(retValue).DataType Is System.Type.GetType("System.Boolean") Then

                                        ' A true value prints its own text, while false shows
                                        ' "---".
                                        strDetail = IIf(CBool(.Item(retValue)), .Item(retValue).ToString, "---").ToString
                                    Else
                                        ' Any other type, for example a date column, is shown as
                                        ' its text or as "---" when empty.
                                        strDetail = IIf(Not .Item(retValue).ToString = "", .Item(retValue).ToString, "---").ToString
                                    End If
                            End Select
                    End Select

                    ' A generic key is replaced only when its name matches a column. Otherwise it
                    ' stays in the template as it was, even when strDetail was set.
                    If errFlg = True Then
                        Dim y As Integer

                        'キー文字列と項目名が一致するか比較していく。
                        For y = 0 To ds.Columns.Count - 1
                            If ds.Columns(y).ColumnName = retValue Then
                                ' Replace swaps every occurrence of the key at once, so a key used
                                ' twice in the template is filled in both places.
                                strMatchKey = Replace(strMatchKey, m_MatchKey(i), strDetail)
                                Exit For
                            End If
                        Next y
                    Else
                        ' Named keys are always replaced, including with an empty string when
                        ' their conditions were not met.
                        strMatchKey = Replace(strMatchKey, m_MatchKey(i), strDetail)
                    End If
                Next i

            End With

            ' The filled template passes through RePlaceDaedFixedKey before it is returned.
            strMatchKey = RePlaceDaedFixedKey(strMatchKey)

            GetBukkenFieldData = strMatchKey

        Catch ex As Exception
            cLog.WriteLog("【GetBukkenFieldData】" & ex.Message.ToString)
            ' After logging, the error is raised again to the caller; Finally still releases the
            ' connection and the table.
            Throw
        Finally
            ' Runs on the normal path, on the early GoTo and on a rethrown error, so the
            ' connection opened for this call is closed before leaving.
            If Not cn Is Nothing Then clsDB.CloseDB(cn)
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try

' Target of the early exit taken when no row is found, reached only after Finally has run.
ExitFunc:
    End Function
End Class
