' Builds and sends the mails for one customer row, in a PC variant and a mobile variant, then
' records what was sent. CreateMailSend chooses the content by MailCategoryParent. Category 0
' wraps one templated data block in the configured normal subject, body and signature. Category 1
' assembles up to four property-category sections into slot arrays ordered by configured
' positions. MailSend sends PC first, then mobile; one variant's data tables are then written
' back, and the customer, history and schedule are updated. The class-level oFixedKey exists only
' for the duration of one call, and the ErrLevel result reports which variants went out or what
' failed.
Partial Public Class clsMailCreate
    Implements IDisposable

    '定型句　変換クラス

    ''' <summary>
    ''' 送信メール内容作成
    ''' </summary>
    Private Function CreateMailSend(ByVal CustRow As DataRow, ByVal SendPc As Boolean, ByVal SendPh As Boolean, ByVal MailCategoryParent As Integer) As ErrLevel

        ' Dt1 and Dt2 hold the category-0 data for PC and mobile. Dt3 to Dt6 hold the PC tables
        ' and Dt7 to Dt9 plus Dt12 the mobile tables for SEIYAKU, SYOUDAN, URIDOME and
        ' KAKAKU_HENKOU, in that order. Every one of them is disposed in Finally, whichever path
        ' returns.
        Dim Dt1 As DataTable = Nothing '通常送信・PC用
        Dim Dt2 As DataTable = Nothing '通常送信・携帯用

        Dim Dt3 As DataTable '物件送信用
        Dim Dt4 As DataTable '物件送信用
        Dim Dt5 As DataTable '物件送信用
        Dim Dt6 As DataTable '物件送信用
        Dim Dt7 As DataTable '物件送信用
        Dim Dt8 As DataTable '物件送信用
        Dim Dt9 As DataTable '物件送信用
        Dim Dt12 As DataTable '物件送信用

        ' MailSendPc is set only after a successful category-0 PC send. Category 1 records its own
        ' PC success in MailSendPh instead, and the mobile failure check in each case reads the
        ' matching flag.
        Dim MailSendPc As Boolean = False
        Dim MailSendPh As Boolean = False
        ' ErrCellularFlg becomes True only when the mobile send fails after the PC send of the
        ' same call succeeded. In that case the method keeps going instead of returning ServerErr,
        ' so the PC data is still recorded, and the final result becomes ErrLevel.ErrCellular.
        Dim ErrCellularFlg As Boolean = False
        ' SendFlgPC and SendFlgPH are set when a variant has non-empty content and a send is
        ' attempted, before its outcome is known. They only decide the NoErr, PcOnly, PhOnly and
        ' NoSend result at the end.
        Dim SendFlgPC As Boolean = False
        Dim SendFlgPH As Boolean = False
        Try

            ' The substitution helper is stored in a class field rather than a local. It must get
            ' the log, ini, send data and customer row before any ReplaceKey call, and Finally
            ' disposes it and sets it to Nothing, so other members cannot rely on it after this
            ' method returns.
            oFixedKey = New clsFixedKey
            oFixedKey.cLog = cLog
            oFixedKey.cIniString = cIniString
            oFixedKey.cSendData = cSendData

            oFixedKey.CustRow = CustRow


            Dim MailSubject As String = ""
            Dim MailBody As String = ""
            Dim MailEnd As String = ""

            Dim MailSubjectPH As String = ""
            Dim MailBodyPH As String = ""
            Dim MailEndPH As String = ""
            Dim SendBukken As String = ""


            ' Each array has four slots, indexes 0 to 3, filled at the configured ...Pos index of
            ' each category. The final text therefore follows the configured positions, not the
            ' order the categories are fetched in. A configured position outside 0 to 3 throws,
            ' which the Catch turns into DataErr.
            Dim JoinFunePc(3) As String
            Dim ExpTextPc As String = ""
            Dim MailExpTextPc As String = ""
            Dim MailExpTextHtmlPc As String = ""

            Dim JoinFunePh(3) As String
            Dim ExpTextMailPh As String = ""
            Dim MailExpTextPh As String = ""

            Dim JoinFuneHtml(3) As String
            Dim HtmlBodyField As String = ""
            Dim ExpTextHTMLPc As String = ""
            Dim ExpTextHTMLPh As String = ""
            Dim SendBukkenPh As String = ""
            Dim SendBukkenPc As String = ""
            Dim SendBukkenNo As String = ""
            Dim SendBukkenKakaku As String = ""
            Dim ExpTextKibou As String = ""
            Dim LblBuilder As String = ""
            Dim LblBuilderHtml As String = ""
            Dim LblBuilderPh As String = ""


            SendFlgPC = False
            SendFlgPH = False

            ErrCellularFlg = False

            ' A MailCategoryParent other than 0 or 1 matches no Case. In that case both texts stay
            ' empty, nothing is sent or written, and the method returns NoSend.
            Select Case MailCategoryParent

                Case 0 '通常送信
                    '///// ■ PC向け送信 ひな型設定取得 //////
                    If SendPc = True Then

                        ' The subject, body and signature come from the cHinagata settings with
                        ' the fixed keys replaced for this customer. They are built even when no
                        ' data rows exist, but they are only used if a send actually happens.
                        MailSubject = oFixedKey.ReplaceKey(cHinagata.Hinagatas.NormalSubject, clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")
                        MailBody = oFixedKey.ReplaceKey(cHinagata.Hinagatas.NormalBody, clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")
                        '定型句語尾設定
                        MailEnd = oFixedKey.ReplaceKey(cHinagata.Hinagatas.NormalSignature, clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")

                        '通常文面データ取得
                        Dt1 = GetSendData(CustRow, SENDMAIL_TYPE.TYPE_PC, 0)

                        ' The template is rendered only when the data table has rows. Otherwise
                        ' MailExpTextPc stays empty, and the check before sending skips the PC
                        ' mail altogether.
                        If Not Dt1 Is Nothing AndAlso Dt1.Rows.Count > 0 Then
                            '///// テンプレート置換処理 /////
                            ExpTextPc = ReadTemplate(CustRow, Dt1, SENDMAIL_TYPE.TYPE_PC, SENDMAIL_HTML.TYPE_TEXT, 0)

                            MailExpTextPc = ExpTextPc

                            ' The HTML rendering of the same rows is produced only when the
                            ' configured send type is HTML. With any other type, ExpTextHTMLPc
                            ' stays empty and the HTML body is left blank.
                            If cIniString.Config.MailSendType = SENDMAIL_HTML.TYPE_HTML Then

                                ExpTextHTMLPc = ReadTemplate(CustRow, Dt1, SENDMAIL_TYPE.TYPE_PC, SENDMAIL_HTML.TYPE_HTML, 0)

                            End If
                        End If
                    End If


                    '///// ■ 携帯向け送信 ひな型設定取得 //////
                    If SendPh = True Then
                        ' The mobile variant mirrors the PC one but uses the ...Ph settings and
                        ' renders text only. No HTML body is ever built for mobile.
                        MailSubjectPH = oFixedKey.ReplaceKey(cHinagata.Hinagatas.NormalSubjectPh, clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")
                        MailBodyPH = oFixedKey.ReplaceKey(cHinagata.Hinagatas.NormalBodyPh, clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")
                        '定型句語尾設定
                        MailEndPH = oFixedKey.ReplaceKey(cHinagata.Hinagatas.NormalSignaturePh, clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")

                        '通常文面データ取得
                        Dt2 = GetSendData(CustRow, SENDMAIL_TYPE.TYPE_PH, 0)
                        If Not Dt2 Is Nothing AndAlso Dt2.Rows.Count > 0 Then
                            '///// テンプレート置換処理 /////
                            ExpTextMailPh = ReadTemplate(CustRow, Dt2, SENDMAIL_TYPE.TYPE_PH, SENDMAIL_HTML.TYPE_TEXT, 0)
                            MailExpTextPh = ExpTextMailPh
                        End If
                    End If

                    ' A send happens only when the variant was requested and its rendered text is
                    ' non-empty. An empty template result therefore counts as nothing to send
                    ' rather than as an error.
                    If SendPc = True And MailExpTextPc <> "" Then

                        ResultWrite.WriteResult("送信データ有(PC向け帯送信)", True)

                        SendFlgPC = True



                        ' With CustHopeIn = 1, a block built by GetKibouData from the customer's
                        ' KBreadSet data is inserted between the body and the template text. With
                        ' any other value, no such block is added.
                        If cIniString.Config.CustHopeIn = 1 Then
                            ExpTextKibou = GetKibouData(cHinagata.TextTemplates.Matching_req, KBreadSet(CustRow), SENDMAIL_HTML.TYPE_TEXT) & vbCrLf
                        Else
                            ExpTextKibou = ""
                        End If



                        If cIniString.Config.MailSendType = SENDMAIL_HTML.TYPE_HTML Then

                            If cIniString.Config.CustHopeIn = 1 Then

                                ExpTextHTMLPh = GetKibouData(cHinagata.HtmlTemplates.Matching_req, KBreadSet(CustRow), SENDMAIL_HTML.TYPE_HTML) & "<br>" & vbCrLf

                            Else
                                ExpTextHTMLPh = ""
                            End If

                            ' Appending vbCrLf before replacing guarantees at least one break
                            ' after the body. For example, a body "A" becomes "A" CRLF "<br>"
                            ' CRLF. Every line break in the body and signature becomes a visible
                            ' <br> while the CRLFs are kept for readability.
                            HtmlBodyField = (MailBody & vbCrLf).Replace(vbCrLf, vbCrLf & "<br>" & vbCrLf) & ExpTextHTMLPh & ExpTextHTMLPc & (vbCrLf & MailEnd).Replace(vbCrLf, vbCrLf & "<br>" & vbCrLf)

                        Else
                            HtmlBodyField = ""
                        End If
                        ' The plain-text PC body is the body, a blank line, the optional hope
                        ' block, the template text, a line break, then the signature. A failed PC
                        ' send returns ServerErr at once, which skips the recording and history
                        ' steps below.
                        If MailSend(CustRow, MailSubject, MailBody & vbCrLf & ExpTextKibou & ExpTextPc & vbCrLf & MailEnd, HtmlBodyField, SENDMAIL_TYPE.TYPE_PC) Then
                            MailSendPc = True
                        Else
                            Return ErrLevel.ServerErr
                        End If
                    Else
                        ResultWrite.WriteResult("送信データ無(PC向け帯送信)", True)
                    End If
                    If SendPh = True And MailExpTextPh <> "" Then

                        ResultWrite.WriteResult("送信データ有(携帯向け帯送信)", True)

                        SendFlgPH = True


                        ' The mobile body has no separator between the body and the template text,
                        ' unlike the PC body. A failure is tolerated only if the PC mail already
                        ' went out; otherwise the call ends with ServerErr.
                        If MailSend(CustRow, MailSubjectPH, MailBodyPH & ExpTextMailPh & vbCrLf & MailEndPH, "", SENDMAIL_TYPE.TYPE_PH) Then

                        Else
                            If MailSendPc = True Then
                                ErrCellularFlg = True
                            Else
                                Return ErrLevel.ServerErr
                            End If
                        End If
                    Else
                        ResultWrite.WriteResult("送信データ無(携帯向け帯送信)", True)
                    End If

                    ' Only one variant's rows are written back even when both were sent. When both
                    ' were requested, the PC table is used if MailCount >= MailCountPh or the
                    ' mobile send failed, and the mobile table is used otherwise.
                    If SendPc = True And SendPh = True Then
                        If cIniString.Config.MailCount >= cIniString.Config.MailCountPh Or ErrCellularFlg = True Then
                            If Not Dt1 Is Nothing AndAlso Dt1.Rows.Count > 0 Then
                                SendDatabase_AddWrite(CustRow, Dt1)
                                ' SendBukken keeps the numbers returned by GetSendBukkenNo for the
                                ' table that was recorded. It is later passed to SchedulRequest.
                                SendBukken = GetSendBukkenNo(CustRow, Dt1)
                            End If
                        Else
                            If Not Dt2 Is Nothing AndAlso Dt2.Rows.Count > 0 Then
                                SendDatabase_AddWrite(CustRow, Dt2)
                                SendBukken = GetSendBukkenNo(CustRow, Dt2)
                            End If
                        End If
                    ElseIf SendPc = True Then
                        If Not Dt1 Is Nothing AndAlso Dt1.Rows.Count > 0 Then
                            SendDatabase_AddWrite(CustRow, Dt1)
                            SendBukken = GetSendBukkenNo(CustRow, Dt1)
                        End If
                    ElseIf SendPh = True Then
                        ' A mobile-only send writes its rows back only when no mobile failure was
                        ' flagged.
                        If ErrCellularFlg = False Then
                            If Not Dt2 Is Nothing AndAlso Dt2.Rows.Count > 0 Then
                                SendDatabase_AddWrite(CustRow, Dt2)
                                SendBukken = GetSendBukkenNo(CustRow, Dt2)
                            End If
                        End If
                    End If


                Case 1 '物件情報送信（通常）

                    '///// ■ PC向け送信 定型句取得 //////
                    If SendPc = True Then
                        ' Category 1 uses the NotNormal subject, body and signature. Each of the
                        ' four categories is fetched only when its SendCategoryN switch equals 1.
                        MailSubject = oFixedKey.ReplaceKey(cHinagata.Hinagatas.NotNormalSubject, clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")
                        MailBody = oFixedKey.ReplaceKey(cHinagata.Hinagatas.NotNormalBody, clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")
                        '定型句語尾設定
                        MailEnd = oFixedKey.ReplaceKey(cHinagata.Hinagatas.NotNormalSignature, clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")

                        If cIniString.Config.SendCategory1 = 1 Then
                            '成約文面データ取得
                            Dt3 = GetSendData(CustRow, SENDMAIL_TYPE.TYPE_PC, SENDMAIL_CATEGORY.CATEGORY_SEIYAKU)
                            If Not Dt3 Is Nothing AndAlso Dt3.Rows.Count > 0 Then
                                ' The PC text label is trimmed and joined directly to the rendered
                                ' text with no separator. The HTML label, by contrast, is
                                ' untrimmed, has its CRLFs turned into <br> breaks, and is wrapped
                                ' in CRLFs.
                                LblBuilder = cHinagata.Hinagatas.ExpSeiyaku.Trim
                                '///// テンプレート置換処理 //////
                                JoinFunePc(cHinagata.Hinagatas.ExpSeiyakuPos) = LblBuilder & ReadTemplate(CustRow, Dt3, SENDMAIL_TYPE.TYPE_PC, SENDMAIL_HTML.TYPE_TEXT, SENDMAIL_CATEGORY.CATEGORY_SEIYAKU)
                                If cIniString.Config.MailSendType = SENDMAIL_HTML.TYPE_HTML Then
                                    LblBuilderHtml = cHinagata.Hinagatas.ExpSeiyaku.Replace(vbCrLf, vbCrLf & "<br>" & vbCrLf)
                                    JoinFuneHtml(cHinagata.Hinagatas.ExpSeiyakuPos) = vbCrLf & LblBuilderHtml & vbCrLf & ReadTemplate(CustRow, Dt3, SENDMAIL_TYPE.TYPE_PC, SENDMAIL_HTML.TYPE_HTML, SENDMAIL_CATEGORY.CATEGORY_SEIYAKU)
                                End If
                            End If
                        End If

                        If cIniString.Config.SendCategory2 = 1 Then
                            '商談中文面データ取得
                            Dt4 = GetSendData(CustRow, SENDMAIL_TYPE.TYPE_PC, SENDMAIL_CATEGORY.CATEGORY_SYOUDAN)
                            If Not Dt4 Is Nothing AndAlso Dt4.Rows.Count > 0 Then
                                LblBuilder = cHinagata.Hinagatas.ExpSyoudan.Trim
                                '///// テンプレート置換処理 //////
                                JoinFunePc(cHinagata.Hinagatas.ExpSyoudanPos) = LblBuilder & ReadTemplate(CustRow, Dt4, SENDMAIL_TYPE.TYPE_PC, SENDMAIL_HTML.TYPE_TEXT, SENDMAIL_CATEGORY.CATEGORY_SYOUDAN)
                                If cIniString.Config.MailSendType = SENDMAIL_HTML.TYPE_HTML Then
                                    LblBuilderHtml = cHinagata.Hinagatas.ExpSyoudan.Replace(vbCrLf, vbCrLf & "<br>" & vbCrLf)
                                    JoinFuneHtml(cHinagata.Hinagatas.ExpSyoudanPos) = vbCrLf & LblBuilderHtml & vbCrLf & ReadTemplate(CustRow, Dt4, SENDMAIL_TYPE.TYPE_PC, SENDMAIL_HTML.TYPE_HTML, SENDMAIL_CATEGORY.CATEGORY_SYOUDAN)
                                End If
                            End If
                        End If

                        If cIniString.Config.SendCategory3 = 1 Then
                            '売止め文面データ取得
                            Dt5 = GetSendData(CustRow, SENDMAIL_TYPE.TYPE_PC, SENDMAIL_CATEGORY.CATEGORY_URIDOME)
                            If Not Dt5 Is Nothing AndAlso Dt5.Rows.Count > 0 Then
                                LblBuilder = cHinagata.Hinagatas.ExpUridome.Trim
                                '///// テンプレート置換処理 //////
                                JoinFunePc(cHinagata.Hinagatas.ExpUridomePos) = LblBuilder & ReadTemplate(CustRow, Dt5, SENDMAIL_TYPE.TYPE_PC, SENDMAIL_HTML.TYPE_TEXT, SENDMAIL_CATEGORY.CATEGORY_URIDOME)
                                If cIniString.Config.MailSendType = SENDMAIL_HTML.TYPE_HTML Then
                                    LblBuilderHtml = cHinagata.Hinagatas.ExpUridome.Replace(vbCrLf, vbCrLf & "<br>" & vbCrLf)
                                    JoinFuneHtml(cHinagata.Hinagatas.ExpUridomePos) = vbCrLf & LblBuilderHtml & vbCrLf & ReadTemplate(CustRow, Dt5, SENDMAIL_TYPE.TYPE_PC, SENDMAIL_HTML.TYPE_HTML, SENDMAIL_CATEGORY.CATEGORY_URIDOME)
                                End If
                            End If
                        End If

                        If cIniString.Config.SendCategory4 = 1 Then
                            '価格変更文面データ取得
                            Dt6 = GetSendData(CustRow, SENDMAIL_TYPE.TYPE_PC, SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU)
                            If Not Dt6 Is Nothing AndAlso Dt6.Rows.Count > 0 Then
                                LblBuilder = cHinagata.Hinagatas.ExpKakakuHenkou.Trim
                                '///// テンプレート置換処理 //////
                                JoinFunePc(cHinagata.Hinagatas.ExpKakakuHenkouPos) = LblBuilder & ReadTemplate(CustRow, Dt6, SENDMAIL_TYPE.TYPE_PC, SENDMAIL_HTML.TYPE_TEXT, SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU)
                                If cIniString.Config.MailSendType = SENDMAIL_HTML.TYPE_HTML Then
                                    LblBuilderHtml = cHinagata.Hinagatas.ExpKakakuHenkou.Replace(vbCrLf, vbCrLf & "<br>" & vbCrLf)
                                    JoinFuneHtml(cHinagata.Hinagatas.ExpKakakuHenkouPos) = vbCrLf & LblBuilderHtml & vbCrLf & ReadTemplate(CustRow, Dt6, SENDMAIL_TYPE.TYPE_PC, SENDMAIL_HTML.TYPE_HTML, SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU)
                                End If
                            End If
                        End If

                        ' Reconciles the SEIYAKU and URIDOME labels when exactly one of the two
                        ' has data. For example, suppose ExpUridomePos = 1, ExpSeiyakuPos = 2, the
                        ' SEIYAKU label is blank and the URIDOME label is "X", and only SEIYAKU
                        ' has rows. Then slot 2 becomes "X" followed by the SEIYAKU text, so the
                        ' adjacent label is not lost. The HTML slot is rebuilt the same way from a
                        ' fresh HTML rendering.
                        If cIniString.Config.SendCategory1 = 1 And cIniString.Config.SendCategory3 = 1 Then
                            If Not Dt3 Is Nothing AndAlso Dt3.Rows.Count > 0 Then
                                If Dt5 Is Nothing OrElse Dt5.Rows.Count <= 0 Then
                                    If cHinagata.Hinagatas.ExpUridomePos = cHinagata.Hinagatas.ExpSeiyakuPos - 1 And cHinagata.Hinagatas.ExpSeiyaku.Trim = "" And cHinagata.Hinagatas.ExpUridome.Trim <> "" Then
                                        JoinFunePc(cHinagata.Hinagatas.ExpSeiyakuPos) = cHinagata.Hinagatas.ExpUridome.Trim & JoinFunePc(cHinagata.Hinagatas.ExpSeiyakuPos)
                                        If cIniString.Config.MailSendType = SENDMAIL_HTML.TYPE_HTML Then
                                            JoinFuneHtml(cHinagata.Hinagatas.ExpSeiyakuPos) = vbCrLf & cHinagata.Hinagatas.ExpUridome.Replace(vbCrLf, vbCrLf & "<br>" & vbCrLf) & vbCrLf & ReadTemplate(CustRow, Dt3, SENDMAIL_TYPE.TYPE_PC, SENDMAIL_HTML.TYPE_HTML, SENDMAIL_CATEGORY.CATEGORY_SEIYAKU)
                                        End If
                                    End If
                                End If
                            ElseIf Not Dt5 Is Nothing AndAlso Dt5.Rows.Count > 0 Then
                                If cHinagata.Hinagatas.ExpSeiyakuPos = cHinagata.Hinagatas.ExpUridomePos - 1 And cHinagata.Hinagatas.ExpUridome.Trim = "" And cHinagata.Hinagatas.ExpSeiyaku.Trim <> "" Then
                                    JoinFunePc(cHinagata.Hinagatas.ExpUridomePos) = cHinagata.Hinagatas.ExpSeiyaku.Trim & JoinFunePc(cHinagata.Hinagatas.ExpUridomePos)
                                    If cIniString.Config.MailSendType = SENDMAIL_HTML.TYPE_HTML Then
                                        JoinFuneHtml(cHinagata.Hinagatas.ExpUridomePos) = vbCrLf & cHinagata.Hinagatas.ExpSeiyaku.Replace(vbCrLf, vbCrLf & "<br>" & vbCrLf) & vbCrLf & ReadTemplate(CustRow, Dt5, SENDMAIL_TYPE.TYPE_PC, SENDMAIL_HTML.TYPE_HTML, SENDMAIL_CATEGORY.CATEGORY_URIDOME)
                                    End If
                                End If
                            End If
                        End If

                        ' Empty slots add nothing, because concatenating Nothing yields an empty
                        ' string. If no enabled category had rows, MailExpTextPc stays empty and
                        ' no PC mail is sent.
                        For i As Integer = 0 To 3
                            MailExpTextPc &= JoinFunePc(i)
                        Next

                        If cIniString.Config.MailSendType = SENDMAIL_HTML.TYPE_HTML Then
                            ' Only non-empty HTML slots are joined. From the second section on,
                            ' each is preceded by "<br><br>", so the sections are separated
                            ' without a leading gap before the first one.
                            For i As Integer = 0 To 3
                                If JoinFuneHtml(i) <> "" Then
                                    If MailExpTextHtmlPc <> "" Then
                                        MailExpTextHtmlPc &= vbCrLf & "<br><br>" & JoinFuneHtml(i)
                                    Else
                                        MailExpTextHtmlPc &= vbCrLf & JoinFuneHtml(i)
                                    End If
                                End If
                            Next
                        End If
                    End If


                    '///// ■ 携帯向け送信 定型句取得 //////
                    If SendPh = True Then
                        MailSubjectPH = oFixedKey.ReplaceKey(cHinagata.Hinagatas.NotNormalSubjectPh, clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")
                        MailBodyPH = oFixedKey.ReplaceKey(cHinagata.Hinagatas.NotNormalBodyPh, clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_START, False, "") & vbCrLf
                        '定型句語尾設定
                        MailEndPH = oFixedKey.ReplaceKey(cHinagata.Hinagatas.NotNormalSignaturePh, clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_START, False, "")

                        If cIniString.Config.SendCategory1 = 1 Then
                            '成約文面データ取得
                            Dt7 = GetSendData(CustRow, SENDMAIL_TYPE.TYPE_PH, SENDMAIL_CATEGORY.CATEGORY_SEIYAKU)
                            If Not Dt7 Is Nothing AndAlso Dt7.Rows.Count > 0 Then
                                ' A non-blank mobile label is followed by a blank line. Each
                                ' mobile section is trimmed and then ends with two CRLFs, so
                                ' consecutive sections are separated by exactly one blank line.
                                LblBuilderPh = cHinagata.Hinagatas.ExpSeiyakuPh.Trim
                                If LblBuilderPh.Trim <> "" Then
                                    LblBuilderPh = LblBuilderPh & vbCrLf & vbCrLf
                                End If
                                '///// テンプレート置換処理 //////

                                JoinFunePh(cHinagata.Hinagatas.ExpSeiyakuPhPos) = LblBuilderPh & ReadTemplate(CustRow, Dt7, SENDMAIL_TYPE.TYPE_PH, SENDMAIL_HTML.TYPE_TEXT, SENDMAIL_CATEGORY.CATEGORY_SEIYAKU).Trim & vbCrLf & vbCrLf
                            End If
                        End If

                        If cIniString.Config.SendCategory2 = 1 Then
                            '商談中文面データ取得
                            Dt8 = GetSendData(CustRow, SENDMAIL_TYPE.TYPE_PH, SENDMAIL_CATEGORY.CATEGORY_SYOUDAN)
                            If Not Dt8 Is Nothing AndAlso Dt8.Rows.Count > 0 Then
                                LblBuilderPh = cHinagata.Hinagatas.ExpSyoudanPh.Trim
                                If LblBuilderPh.Trim <> "" Then
                                    LblBuilderPh = LblBuilderPh & vbCrLf & vbCrLf
                                End If

                                '///// テンプレート置換処理 //////
                                JoinFunePh(cHinagata.Hinagatas.ExpSyoudanPhPos) = LblBuilderPh & ReadTemplate(CustRow, Dt8, SENDMAIL_TYPE.TYPE_PH, SENDMAIL_HTML.TYPE_TEXT, SENDMAIL_CATEGORY.CATEGORY_SYOUDAN).Trim & vbCrLf & vbCrLf
                            End If
                        End If

                        If cIniString.Config.SendCategory3 = 1 Then
                            '売止め文面データ取得
                            Dt9 = GetSendData(CustRow, SENDMAIL_TYPE.TYPE_PH, SENDMAIL_CATEGORY.CATEGORY_URIDOME)
                            If Not Dt9 Is Nothing AndAlso Dt9.Rows.Count > 0 Then
                                LblBuilderPh = cHinagata.Hinagatas.ExpUridomePh.Trim
                                If LblBuilderPh.Trim <> "" Then
                                    LblBuilderPh = LblBuilderPh & vbCrLf & vbCrLf
                                End If

                                '///// テンプレート置換処理 //////
                                JoinFunePh(cHinagata.Hinagatas.ExpUridomePhPos) = LblBuilderPh & ReadTemplate(CustRow, Dt9, SENDMAIL_TYPE.TYPE_PH, SENDMAIL_HTML.TYPE_TEXT, SENDMAIL_CATEGORY.CATEGORY_URIDOME).Trim & vbCrLf & vbCrLf
                            End If
                        End If

                        If cIniString.Config.SendCategory4 = 1 Then
                            '価格変更文面データ取得
                            Dt12 = GetSendData(CustRow, SENDMAIL_TYPE.TYPE_PH, SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU)
                            If Not Dt12 Is Nothing AndAlso Dt12.Rows.Count > 0 Then
                                LblBuilderPh = cHinagata.Hinagatas.ExpKakakuHenkouPh.Trim
                                If LblBuilderPh.Trim <> "" Then
                                    LblBuilderPh = LblBuilderPh & vbCrLf & vbCrLf
                                End If

                                '///// テンプレート置換処理 //////
                                JoinFunePh(cHinagata.Hinagatas.ExpKakakuHenkouPhPos) = LblBuilderPh & ReadTemplate(CustRow, Dt12, SENDMAIL_TYPE.TYPE_PH, SENDMAIL_HTML.TYPE_TEXT, SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU).Trim & vbCrLf & vbCrLf
                            End If
                        End If

                        If cIniString.Config.SendCategory1 = 1 And cIniString.Config.SendCategory3 = 1 Then
                            If Not Dt7 Is Nothing AndAlso Dt7.Rows.Count > 0 Then
                                If Dt9 Is Nothing OrElse Dt9.Rows.Count <= 0 Then
                                    If cHinagata.Hinagatas.ExpUridomePhPos = cHinagata.Hinagatas.ExpSeiyakuPhPos - 1 And cHinagata.Hinagatas.ExpSeiyakuPh.Trim = "" And cHinagata.Hinagatas.ExpUridomePh.Trim <> "" Then
                                        JoinFunePh(cHinagata.Hinagatas.ExpSeiyakuPhPos) = cHinagata.Hinagatas.ExpUridomePh.Trim & vbCrLf & vbCrLf & JoinFunePh(cHinagata.Hinagatas.ExpSeiyakuPhPos).Trim & vbCrLf & vbCrLf
                                    End If
                                End If
                            ElseIf Not Dt9 Is Nothing AndAlso Dt9.Rows.Count > 0 Then
                                If cHinagata.Hinagatas.ExpSeiyakuPhPos = cHinagata.Hinagatas.ExpUridomePhPos - 1 And cHinagata.Hinagatas.ExpUridomePh.Trim = "" And cHinagata.Hinagatas.ExpSeiyakuPh.Trim <> "" Then
                                    JoinFunePh(cHinagata.Hinagatas.ExpUridomePhPos) = cHinagata.Hinagatas.ExpSeiyakuPh.Trim & vbCrLf & vbCrLf & JoinFunePh(cHinagata.Hinagatas.ExpUridomePhPos).Trim & vbCrLf & vbCrLf
                                End If
                            End If
                        End If
                        ' Unlike the PC variant, the mobile sections are concatenated with no
                        ' extra separator. The two trailing CRLFs already separate them.
                        For i As Integer = 0 To 3
                            MailExpTextPh &= JoinFunePh(i)
                        Next

                    End If

                    If SendPc = True And MailExpTextPc <> "" Then
                        ResultWrite.WriteResult("送信データ有(PC向け物件変更送信)", True)

                        SendFlgPC = True


                        If cIniString.Config.CustHopeIn = 1 Then
                            ExpTextKibou = GetKibouData(cHinagata.TextTemplates.Matching_req, KBreadSet(CustRow), SENDMAIL_HTML.TYPE_TEXT) & vbCrLf
                        Else
                            ExpTextKibou = ""
                        End If

                        If cIniString.Config.MailSendType = SENDMAIL_HTML.TYPE_HTML Then

                            If cIniString.Config.CustHopeIn = 1 Then

                                ExpTextHTMLPh = GetKibouData(cHinagata.HtmlTemplates.Matching_req, KBreadSet(CustRow), SENDMAIL_HTML.TYPE_HTML) & "<br>" & vbCrLf

                            Else
                                ExpTextHTMLPh = ""
                            End If

                            HtmlBodyField = (MailBody & vbCrLf).Replace(vbCrLf, vbCrLf & "<br>" & vbCrLf) & ExpTextHTMLPh & MailExpTextHtmlPc & (vbCrLf & MailEnd).Replace(vbCrLf, vbCrLf & "<br>" & vbCrLf)

                        Else
                            HtmlBodyField = ""
                        End If

                        If MailSend(CustRow, MailSubject, MailBody & vbCrLf & ExpTextKibou & MailExpTextPc & vbCrLf & MailEnd, HtmlBodyField, SENDMAIL_TYPE.TYPE_PC) Then
                            MailSendPh = True
                        Else
                            Return ErrLevel.ServerErr
                        End If
                    Else
                        ResultWrite.WriteResult("送信データ無(PC向け物件変更送信)", True)
                    End If

                    If SendPh = True And MailExpTextPh <> "" Then

                        ResultWrite.WriteResult("送信データ有(携帯向け物件変更送信)", True)

                        SendFlgPH = True

                        If MailSend(CustRow, MailSubjectPH, MailBodyPH & vbCrLf & MailExpTextPh & vbCrLf & MailEndPH, "", SENDMAIL_TYPE.TYPE_PH) Then

                        Else
                            If MailSendPh = True Then
                                ErrCellularFlg = True
                            Else
                                Return ErrLevel.ServerErr
                            End If
                        End If
                    Else
                        ResultWrite.WriteResult("送信データ無(携帯向け物件変更送信)", True)
                    End If

                    If SendPc = True And SendPh = True Then
                        If cIniString.Config.MailCount >= cIniString.Config.MailCountPh Or ErrCellularFlg = True Then
                            '物件成約
                            If cIniString.Config.SendCategory1 = 1 Then
                                If Not Dt3 Is Nothing AndAlso Dt3.Rows.Count > 0 Then
                                    SendDatabase_EditWrite(CustRow, Dt3, SENDMAIL_CATEGORY.CATEGORY_SEIYAKU)
                                    ' SendBukkenPc, SendBukkenPh, SendBukkenNo and
                                    ' SendBukkenKakaku here hold the SEIYAKU, SYOUDAN, URIDOME and
                                    ' KAKAKU_HENKOU numbers, whichever variant's table they came
                                    ' from.
                                    SendBukkenPc = GetSendBukkenNo(CustRow, Dt3)
                                End If
                            End If
                            '物件商談中
                            If cIniString.Config.SendCategory2 = 1 Then
                                If Not Dt4 Is Nothing AndAlso Dt4.Rows.Count > 0 Then
                                    SendDatabase_EditWrite(CustRow, Dt4, SENDMAIL_CATEGORY.CATEGORY_SYOUDAN)
                                    SendBukkenPh = GetSendBukkenNo(CustRow, Dt4)
                                End If
                            End If
                            '物件売止め
                            If cIniString.Config.SendCategory3 = 1 Then
                                If Not Dt5 Is Nothing AndAlso Dt5.Rows.Count > 0 Then
                                    SendDatabase_EditWrite(CustRow, Dt5, SENDMAIL_CATEGORY.CATEGORY_URIDOME)
                                    SendBukkenNo = GetSendBukkenNo(CustRow, Dt5)
                                End If
                            End If
                            '物件価格変更
                            If cIniString.Config.SendCategory4 = 1 Then
                                If Not Dt6 Is Nothing AndAlso Dt6.Rows.Count > 0 Then
                                    SendDatabase_EditWrite(CustRow, Dt6, SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU)
                                    SendBukkenKakaku = GetSendBukkenNo(CustRow, Dt6)
                                End If
                            End If
                        Else

                            '物件成約
                            If cIniString.Config.SendCategory1 = 1 Then
                                If Not Dt7 Is Nothing AndAlso Dt7.Rows.Count > 0 Then
                                    SendDatabase_EditWrite(CustRow, Dt7, SENDMAIL_CATEGORY.CATEGORY_SEIYAKU)
                                    SendBukkenPc = GetSendBukkenNo(CustRow, Dt7)
                                End If
                            End If
                            '物件商談中
                            If cIniString.Config.SendCategory2 = 1 Then
                                If Not Dt8 Is Nothing AndAlso Dt8.Rows.Count > 0 Then
                                    SendDatabase_EditWrite(CustRow, Dt8, SENDMAIL_CATEGORY.CATEGORY_SYOUDAN)
                                    SendBukkenPh = GetSendBukkenNo(CustRow, Dt8)
                                End If
                            End If
                            '物件売止め
                            If cIniString.Config.SendCategory3 = 1 Then
                                If Not Dt9 Is Nothing AndAlso Dt9.Rows.Count > 0 Then
                                    SendDatabase_EditWrite(CustRow, Dt9, SENDMAIL_CATEGORY.CATEGORY_URIDOME)
                                    SendBukkenNo = GetSendBukkenNo(CustRow, Dt9)
                                End If
                            End If
                            '物件価格変更
                            If cIniString.Config.SendCategory4 = 1 Then
                                If Not Dt12 Is Nothing AndAlso Dt12.Rows.Count > 0 Then
                                    SendDatabase_EditWrite(CustRow, Dt12, SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU)
                                    SendBukkenKakaku = GetSendBukkenNo(CustRow, Dt12)
                                End If
                            End If

                        End If
                    ElseIf SendPc = True Then
                        '物件成約
                        If cIniString.Config.SendCategory1 = 1 Then
                            If Not Dt3 Is Nothing AndAlso Dt3.Rows.Count > 0 Then
                                SendDatabase_EditWrite(CustRow, Dt3, SENDMAIL_CATEGORY.CATEGORY_SEIYAKU)
                                SendBukkenPc = GetSendBukkenNo(CustRow, Dt3)
                            End If
                        End If
                        '物件商談中
                        If cIniString.Config.SendCategory2 = 1 Then
                            If Not Dt4 Is Nothing AndAlso Dt4.Rows.Count > 0 Then
                                SendDatabase_EditWrite(CustRow, Dt4, SENDMAIL_CATEGORY.CATEGORY_SYOUDAN)
                                SendBukkenPh = GetSendBukkenNo(CustRow, Dt4)
                            End If
                        End If
                        '物件売止め
                        If cIniString.Config.SendCategory3 = 1 Then
                            If Not Dt5 Is Nothing AndAlso Dt5.Rows.Count > 0 Then
                                SendDatabase_EditWrite(CustRow, Dt5, SENDMAIL_CATEGORY.CATEGORY_URIDOME)
                                SendBukkenNo = GetSendBukkenNo(CustRow, Dt5)
                            End If
                        End If
                        '物件価格変更
                        If cIniString.Config.SendCategory4 = 1 Then
                            If Not Dt6 Is Nothing AndAlso Dt6.Rows.Count > 0 Then
                                SendDatabase_EditWrite(CustRow, Dt6, SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU)
                                SendBukkenKakaku = GetSendBukkenNo(CustRow, Dt6)
                            End If
                        End If

                    ElseIf SendPh = True Then
                        ' The edits for a mobile-only send are skipped when a mobile failure was
                        ' flagged.
                        If ErrCellularFlg = False Then
                            '物件成約
                            If cIniString.Config.SendCategory1 = 1 Then
                                If Not Dt7 Is Nothing AndAlso Dt7.Rows.Count > 0 Then
                                    SendDatabase_EditWrite(CustRow, Dt7, SENDMAIL_CATEGORY.CATEGORY_SEIYAKU)
                                    SendBukkenPc = GetSendBukkenNo(CustRow, Dt7)
                                End If
                            End If
                            '物件商談中
                            If cIniString.Config.SendCategory2 = 1 Then
                                If Not Dt8 Is Nothing AndAlso Dt8.Rows.Count > 0 Then
                                    SendDatabase_EditWrite(CustRow, Dt8, SENDMAIL_CATEGORY.CATEGORY_SYOUDAN)
                                    SendBukkenPh = GetSendBukkenNo(CustRow, Dt8)
                                End If
                            End If
                            '物件売止め
                            If cIniString.Config.SendCategory3 = 1 Then
                                If Not Dt9 Is Nothing AndAlso Dt9.Rows.Count > 0 Then
                                    SendDatabase_EditWrite(CustRow, Dt9, SENDMAIL_CATEGORY.CATEGORY_URIDOME)
                                    SendBukkenNo = GetSendBukkenNo(CustRow, Dt9)
                                End If
                            End If
                            '物件価格変更
                            If cIniString.Config.SendCategory4 = 1 Then
                                If Not Dt12 Is Nothing AndAlso Dt12.Rows.Count > 0 Then
                                    SendDatabase_EditWrite(CustRow, Dt12, SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU)
                                    SendBukkenKakaku = GetSendBukkenNo(CustRow, Dt12)
                                End If
                            End If
                        End If
                    End If

            End Select

            ' Because And binds tighter than Or, this reads as MailExpTextPc <> "" Or
            ' (MailExpTextPh <> "" And ErrCellularFlg = False). Reaching it requires that no send
            ' returned ServerErr.
            If MailExpTextPc <> "" Or MailExpTextPh <> "" And ErrCellularFlg = False Then
                'メール送信実行後、テンプレート文面が空白でない場合は帯送信更新を行う
                '帯送信更新処理

                Dim NowDateSet As String

                ' SendCust_Update runs once per call, whichever category was handled.
                SendCust_Update(CustRow)

                ' Produces "yy/MM/dd HH:mm " with a trailing space. That string prefixes the
                ' history text written by UpCustHistory.
                NowDateSet = Format(Now, "yy/MM/dd") & " " & Format(Now, "HH:mm") & " "


                Select Case MailCategoryParent

                    Case 0 '通常送信

                        SchedulRequest("最終帯送信日", CustRow("顧客番号").ToString, CustRow("氏名").ToString, SendBukken, False)
                        UpCustHistory(CustRow, NowDateSet & "帯送信(自動)")

                    Case 1 '物件情報送信（通常）
                        '顧客履歴テーブルへ書き込み

                        UpCustHistory(CustRow, NowDateSet & "物件情報変更送信(自動)")
                        ' Joins the non-empty category numbers with commas in SEIYAKU, SYOUDAN,
                        ' URIDOME, KAKAKU_HENKOU order, skipping empty ones. For example, "A", "",
                        ' "B" and "" give "A,B". SendBukken starts empty here because only case 0
                        ' sets it.
                        If SendBukkenPc <> "" Then
                            SendBukken = SendBukkenPc
                        End If
                        If SendBukkenPh <> "" Then
                            If SendBukken <> "" Then
                                SendBukken = SendBukken & "," & SendBukkenPh
                            Else
                                SendBukken = SendBukkenPh
                            End If
                        End If
                        If SendBukkenNo <> "" Then
                            If SendBukken <> "" Then
                                SendBukken = SendBukken & "," & SendBukkenNo
                            Else
                                SendBukken = SendBukkenNo
                            End If
                        End If
                        If SendBukkenKakaku <> "" Then
                            If SendBukken <> "" Then
                                SendBukken = SendBukken & "," & SendBukkenKakaku
                            Else
                                SendBukken = SendBukkenKakaku
                            End If
                        End If
                        SchedulRequest("最終帯送信日", CustRow("顧客番号").ToString, CustRow("氏名").ToString, SendBukken, False)

                End Select

            End If


            ' ErrCellular takes priority over the other outcomes. Otherwise the attempted-send
            ' flags decide the result: both gives NoErr, PC only gives PcOnly, mobile only gives
            ' PhOnly, and neither gives NoSend.
            If ErrCellularFlg = True Then
                Return ErrLevel.ErrCellular

            Else
                If SendFlgPC = True And SendFlgPH = True Then
                    Return ErrLevel.NoErr
                ElseIf SendFlgPC = True And SendFlgPH = False Then
                    Return ErrLevel.PcOnly
                ElseIf SendFlgPC = False And SendFlgPH = True Then
                    Return ErrLevel.PhOnly
                Else
                    Return ErrLevel.NoSend
                End If
            End If

        Catch ex As Exception
            ' Any exception is logged with the method tag and mapped to DataErr. This includes an
            ' invalid slot position or a failure in rendering or recording, even when a mail has
            ' already been sent by that point.
            cLog.WriteLog("【CreateMailSend】" & ex.Message.ToString)
            Return ErrLevel.DataErr
        Finally
            ' Finally also runs after every early Return. It releases the helper and every table
            ' that was fetched, including on the ServerErr paths.
            If Not oFixedKey Is Nothing Then
                oFixedKey.Dispose()
                oFixedKey = Nothing
            End If
            If Not Dt1 Is Nothing Then
                Dt1.Dispose()
                Dt1 = Nothing
            End If
            If Not Dt2 Is Nothing Then
                Dt2.Dispose()
                Dt2 = Nothing
            End If
            If Not Dt3 Is Nothing Then
                Dt3.Dispose()
                Dt3 = Nothing
            End If
            If Not Dt4 Is Nothing Then
                Dt4.Dispose()
                Dt4 = Nothing
            End If
            If Not Dt5 Is Nothing Then
                Dt5.Dispose()
                Dt5 = Nothing
            End If
            If Not Dt6 Is Nothing Then
                Dt6.Dispose()
                Dt6 = Nothing
            End If
            If Not Dt7 Is Nothing Then
                Dt7.Dispose()
                Dt7 = Nothing
            End If
            If Not Dt8 Is Nothing Then
                Dt8.Dispose()
                Dt8 = Nothing
            End If
            If Not Dt9 Is Nothing Then
                Dt9.Dispose()
                Dt9 = Nothing
            End If
            If Not Dt12 Is Nothing Then
                Dt12.Dispose()
                Dt12 = Nothing
            End If
        End Try
    End Function

End Class
