' Reads one customer's stored property-wish conditions, turns each condition into display text,
' and substitutes that text and some configuration values into the placeholder keys of a mail
' template. KBreadSet runs the database query and formats the first returned row into a
' MATCH_KIBOUHTML_STRUCT, using the lookup tables held in cSendData to turn type, railway and
' station numbers into names. GetKibouData takes that struct and walks the FIXED_KEY_INDEX range,
' replacing each key with its matching struct field or configuration value, and then hands the
' text to RePlaceDaedFixedKey. FixedKeyCheck and GetFixedKeyFromText share the same "[[ % ... %
' ]]" placeholder pattern; the latter stores every match in the shared m_MatchKey array.
Option Strict Off
Option Explicit On

Imports System
Imports System.Text
Imports System.Text.RegularExpressions
Imports Dart.PowerTCP.SecureMail

Partial Public Class clsMailCreate
    Implements IDisposable

    ' 沿線名ヘッダ
    ' 駅名ヘッダ


        '''----------------------------------------------------------------------------
        ''' <summary>
        '''     物件希望条件を読み込む</summary>
        ''' <param name="CustRow">
        '''     顧客情報(データロウ) </param>
        ''' <returns>
        '''     物件希望条件  </returns>
        ''' <remarks>
        ''' </remarks>
        '''----------------------------------------------------------------------------
        Private Function KBreadSet(ByVal CustRow As DataRow) As MATCH_KIBOUHTML_STRUCT
            Dim cn As OleDb.OleDbConnection = Nothing
            Dim DtKb As System.Data.DataTable = Nothing
            ' The struct is created before the query, so a database failure still returns an
            ' instance, with every field left at its default.
            KBreadSet = New MATCH_KIBOUHTML_STRUCT

            Try

                ' The connection is open only for this one query and is closed in the Finally
                ' block, so all later formatting works on the detached DataTable.
                cn = clsDB.OpenDB(False)
                ' The customer number and the configured CustHopeNum together pick the wish
                ' record; only the first row of the result is read below.
                DtKb = clsDB.GetData(cn, _
                       "B_顧客希望管理" & _
                       cIniString.SelectNumString & _
                       " WHERE 顧客番号=" & _
                       CustRow("顧客番号").ToString & _
                       " AND 希望番号=" & _
                       Me.cIniString.Config.CustHopeNum)

            Catch ex As Exception
                ' Database errors are logged and swallowed, and the blank struct is returned.
                ' Errors in the formatting block below are logged and rethrown instead.
                Me.cLog.WriteLog("【KBreadSet】" & ex.Message.ToString())
                Exit Function

            Finally
                If cn IsNot Nothing Then clsDB.CloseDB(cn)

            End Try

            Try

                ' With no row, every string field keeps its default value and never becomes "---",
                ' so the template receives empty replacements.
                If Not DtKb Is Nothing AndAlso DtKb.Rows.Count > 0 Then
                    ' This numeric type is kept because it later decides whether the land area and
                    ' the building area are shown.
                    KBreadSet.lngSyubetu = DtKb.Rows(0)("物件種別")

                    Dim DtrSubSet() As DataRow

                    '物件種別
                    DtrSubSet = Me.cSendData.DtSyubetu.Select("種別番号 = " & DtKb.Rows(0)("物件種別").ToString())
                    ' If the type number has no entry in DtSyubetu, strSyubetu stays unset rather
                    ' than becoming "---".
                    If DtrSubSet IsNot Nothing AndAlso DtrSubSet.Length > 0 Then
                        KBreadSet.strSyubetu = DtrSubSet(0)("種別").ToString()
                    End If

                    '物件種目
                    KBreadSet.strSyumoku = IIf(DtKb.Rows(0)("物件種目").ToString() <> "", DtKb.Rows(0)("物件種目").ToString(), "---").ToString()

                    '価格
                    KBreadSet.strKakaku = _
                        IIf(Val(DtKb.Rows(0)("価格min")) > 0, Val(DtKb.Rows(0)("価格min")) & "万円", " ").ToString() & "～" & _
                        IIf(Val(DtKb.Rows(0)("価格max")) > 0, Val(DtKb.Rows(0)("価格max")) & "万円", " ").ToString()
                    ' Each bound becomes its value plus a unit only when Val is above zero,
                    ' otherwise a single space. For example, min 3000 and max 0 give "3000万円～ ",
                    ' while both at zero give " ～ ", which is turned into "---".
                    If KBreadSet.strKakaku = " ～ " Then
                        KBreadSet.strKakaku = "---"
                    End If

                    '間取
                    KBreadSet.strMadori = _
                        IIf(Val(DtKb.Rows(0)("部屋数min")) > 0 And DtKb.Rows(0)("間取min").ToString() <> "", Val(DtKb.Rows(0)("部屋数min")) & DtKb.Rows(0)("間取min").ToString(), " ").ToString() & "～" & _
                        IIf(Val(DtKb.Rows(0)("部屋数max")) > 0 And DtKb.Rows(0)("間取max").ToString() <> "", Val(DtKb.Rows(0)("部屋数max")) & DtKb.Rows(0)("間取max").ToString(), " ").ToString()
                    ' Each side needs both a positive room count and a non-empty layout text. For
                    ' example, 3 and "LDK" give "3LDK"; if either is missing, that side becomes a
                    ' space.
                    If KBreadSet.strMadori = " ～ " Then
                        KBreadSet.strMadori = "---"
                    End If

                    '土地面積
                    If KBreadSet.lngSyubetu <> 1 Then
                        ' Land area is formatted for every type except 1, which always shows
                        ' "---". It uses the same space-and-collapse rule as the price range.
                        KBreadSet.strTochiMen = _
                            IIf(Val(DtKb.Rows(0)("面積min")) > 0, Val(DtKb.Rows(0)("面積min")) & "平米", " ").ToString() & "～" & _
                            IIf(Val(DtKb.Rows(0)("面積max")) > 0, Val(DtKb.Rows(0)("面積max")) & "平米", " ").ToString()
                        If KBreadSet.strTochiMen = " ～ " Then
                            KBreadSet.strTochiMen = "---"
                        End If
                    Else
                        KBreadSet.strTochiMen = "---"
                    End If

                    '建物面積
                    If KBreadSet.lngSyubetu <> 2 Then
                        ' Building area is suppressed only for type 2, the mirror of the land-area
                        ' rule above.
                        KBreadSet.strTateMen = _
                            IIf(Val(DtKb.Rows(0)("建物面積min")) > 0, Val(DtKb.Rows(0)("建物面積min")) & "平米", " ").ToString() & "～" & _
                            IIf(Val(DtKb.Rows(0)("建物面積max")) > 0, Val(DtKb.Rows(0)("建物面積max")) & "平米", " ").ToString()

                        If KBreadSet.strTateMen = " ～ " Then
                            KBreadSet.strTateMen = "---"
                        End If
                    Else
                        KBreadSet.strTateMen = "---"
                    End If

                    '沿線名
                    If Val(DtKb.Rows(0)("沿線番号")) > -1 Then

                        ' A railway number of -1 or below means none was chosen. Otherwise the
                        ' number is matched against 表示順位 in DtTrain, and both a missing row and an
                        ' empty name give "---".
                        DtrSubSet = Me.cSendData.DtTrain.Select("表示順位 = " & DtKb.Rows(0)("沿線番号").ToString())
                        If DtrSubSet.Length > 0 Then
                            KBreadSet.strTrainName = DtrSubSet(0)("沿線名").ToString()
                            If KBreadSet.strTrainName = "" Then
                                KBreadSet.strTrainName = "---"

                            End If
                        Else
                            KBreadSet.strTrainName = "---"

                        End If
                    Else
                        KBreadSet.strTrainName = "---"
                    End If

                    '駅名
                    If Val(DtKb.Rows(0)("沿線番号")) > -1 Then
                        If Val(DtKb.Rows(0)("駅番号min")) > -1 Then
                            ' A station is found by matching both the railway's display order and
                            ' the station's display order. If no match is found, strStationName
                            ' stays Nothing, and appending "～" to it yields just "～".
                            DtrSubSet = Me.cSendData.DtTrainStation.Select("沿線表示順位 = " & DtKb.Rows(0)("沿線番号").ToString() + " AND 表示順位 = " & DtKb.Rows(0)("駅番号min").ToString())
                            If DtrSubSet.Length > 0 Then
                                KBreadSet.strStationName = DtrSubSet(0)("駅名").ToString()
                            End If
                        End If
                        ' The separator is always appended, so a range with only a max station
                        ' looks like "～B", and one with only a min station looks like "A～".
                        KBreadSet.strStationName = KBreadSet.strStationName + "～"

                        If Val(DtKb.Rows(0)("駅番号max")) > -1 Then
                            DtrSubSet = Me.cSendData.DtTrainStation.Select("沿線表示順位 = " & DtKb.Rows(0)("沿線番号").ToString() + " AND 表示順位 = " & DtKb.Rows(0)("駅番号max").ToString())
                            If DtrSubSet.Length > 0 Then
                                KBreadSet.strStationName = KBreadSet.strStationName + DtrSubSet(0)("駅名").ToString()
                            End If
                        End If
                    Else
                        KBreadSet.strStationName = "---"
                    End If
                    ' Only the case where neither station was found is collapsed to "---";
                    ' one-sided ranges are kept as they are.
                    If KBreadSet.strStationName = "～" Then
                        KBreadSet.strStationName = "---"
                    End If

                    '築年月
                    KBreadSet.strBuild = _
                        IIf(DtKb.Rows(0)("築年月min").ToString() <> "", TikuADDateKanjiConv(DtKb.Rows(0)("築年月min").ToString()), " ").ToString() & "～" & _
                        IIf(DtKb.Rows(0)("築年月max").ToString() <> "", TikuADDateKanjiConv(DtKb.Rows(0)("築年月max").ToString()), " ").ToString()
                    If KBreadSet.strBuild = " ～ " Then
                        KBreadSet.strBuild = "---"
                    End If


                    'バス
                    KBreadSet.strBusChk = IIf(DtKb.Rows(0)("バス").ToString() <> "", DtKb.Rows(0)("バス").ToString(), "---").ToString()

                    '徒歩
                    KBreadSet.strWalk = IIf(Val(DtKb.Rows(0)("徒歩max")) >= 0, Val(DtKb.Rows(0)("徒歩max")) & "分以下", "---").ToString()

                    '住所
                    KBreadSet.strAddress = IIf(DtKb.Rows(0)("住所").ToString() <> "", DtKb.Rows(0)("住所").ToString(), "---").ToString()

                    '小学校区
                    KBreadSet.strSyougaku = IIf(DtKb.Rows(0)("小学校区").ToString() <> "", DtKb.Rows(0)("小学校区").ToString(), "---").ToString()

                    '中学校区
                    KBreadSet.strChuugaku = IIf(DtKb.Rows(0)("中学校区").ToString() <> "", DtKb.Rows(0)("中学校区").ToString(), "---").ToString()

                End If
            Catch ex As Exception
                Me.cLog.WriteLog("【KBreadSet】" & ex.Message.ToString())
                ' Formatting errors are rethrown to the caller after logging; the Finally block
                ' still disposes the DataTable.
                Throw

            Finally
                If DtKb IsNot Nothing Then
                    DtKb.Dispose()
                    DtKb = Nothing
                End If

            End Try
        End Function


        '''----------------------------------------------------------------------------
        ''' <summary>
        '''     選択された物件希望条件をHTML変換する </summary>
        ''' <param name="strText">
        '''     変換前HTMLデータ</param>
        ''' <returns>
        '''     変換後HTMLデータ </returns>
        '''----------------------------------------------------------------------------
        Private Function GetKibouData(ByVal strText As String, _
                                      ByVal KibouStruct As MATCH_KIBOUHTML_STRUCT, _
                                      ByVal MailType As Integer) As String

            ' The template text is copied into the return value and then rewritten one key at a
            ' time.
            GetKibouData = strText

            Dim strChangeTerget As String
            Dim strChange As String
            ' Iterates the enum range from ENUM_KEY_REQ_HEADBACK_COLOR through KEY_INDEX_END. Any
            ' index in that range with no Case below leaves both strings empty.
            For nIdx As Integer = FIXED_KEY_INDEX.ENUM_KEY_REQ_HEADBACK_COLOR To FIXED_KEY_INDEX.KEY_INDEX_END

                strChangeTerget = ""
                strChange = ""

                ' Rechecked before each key, so the loop ends as soon as the text holds no "[[ %
                ' ... % ]]" placeholder. This also means an empty template is never scanned
                ' further.
                If FixedKeyCheck(GetKibouData) = False Then
                    Exit For
                End If

                ' Each Case pairs one placeholder constant with its replacement value. Replace
                ' with an empty search string returns the text unchanged, so unmatched indices
                ' have no effect.
                Select Case nIdx
                    Case FIXED_KEY_INDEX.ENUM_KEY_REQ_TYPE
                        strChangeTerget = FIXED_KEY_REQ_TYPE
                        strChange = KibouStruct.strSyubetu

                    Case FIXED_KEY_INDEX.ENUM_KEY_REQ_ITEM
                        strChangeTerget = FIXED_KEY_REQ_ITEM
                        strChange = KibouStruct.strSyumoku

                    Case FIXED_KEY_INDEX.ENUM_KEY_REQ_PRISE
                        strChangeTerget = FIXED_KEY_REQ_PRISE
                        strChange = KibouStruct.strKakaku

                    Case FIXED_KEY_INDEX.ENUM_KEY_REQ_LANDAREA
                        strChangeTerget = FIXED_KEY_REQ_LANDAREA
                        strChange = KibouStruct.strTochiMen

                    Case FIXED_KEY_INDEX.ENUM_KEY_REQ_BUILDAREA
                        strChangeTerget = FIXED_KEY_REQ_BUILDAREA
                        strChange = KibouStruct.strTateMen

                    Case FIXED_KEY_INDEX.ENUM_KEY_REQ_RAILWAY
                        strChangeTerget = FIXED_KEY_REQ_RAILWAY
                        strChange = KibouStruct.strTrainName

                    Case FIXED_KEY_INDEX.ENUM_KEY_REQ_STATION
                        strChangeTerget = FIXED_KEY_REQ_STATION
                        strChange = KibouStruct.strStationName

                    Case FIXED_KEY_INDEX.ENUM_KEY_REQ_BUS
                        strChangeTerget = FIXED_KEY_REQ_BUS
                        strChange = KibouStruct.strBusChk

                    Case FIXED_KEY_INDEX.ENUM_KEY_REQ_WALK
                        strChangeTerget = FIXED_KEY_REQ_WALK
                        strChange = KibouStruct.strWalk

                    Case FIXED_KEY_INDEX.ENUM_KEY_REQ_ADDRESS
                        strChangeTerget = FIXED_KEY_REQ_ADDRESS
                        strChange = KibouStruct.strAddress

                    Case FIXED_KEY_INDEX.ENUM_KEY_REQ_YEARSOFOLD
                        strChangeTerget = FIXED_KEY_REQ_YEARSOFOLD
                        strChange = KibouStruct.strBuild

                    Case FIXED_KEY_INDEX.ENUM_KEY_REQ_MADORI
                        strChangeTerget = FIXED_KEY_REQ_MADORI
                        strChange = KibouStruct.strMadori

                    Case FIXED_KEY_INDEX.ENUM_KEY_REQ_SYOUGAKU
                        strChangeTerget = FIXED_KEY_REQ_SYOUGAKU
                        strChange = KibouStruct.strSyougaku

                    Case FIXED_KEY_INDEX.ENUM_KEY_REQ_CHUUGAKU
                        strChangeTerget = FIXED_KEY_REQ_CHUUGAKU
                        strChange = KibouStruct.strChuugaku

                    Case FIXED_KEY_INDEX.ENUM_KEY_ENSEN_HEADER
                        strChangeTerget = FIXED_KEY_ENSEN_HEADER
                        strChange = cIniString.Config.TrainNm

                    Case FIXED_KEY_INDEX.ENUM_KEY_EKI_HEADER
                        strChangeTerget = FIXED_KEY_EKI_HEADER
                        strChange = cIniString.Config.StationNm

                    Case FIXED_KEY_INDEX.ENUM_KEY_NUM_HEADER
                        strChangeTerget = FIXED_KEY_NUM_HEADER
                        ' The header label depends on the configured BCodeMode: "物件番号" when it
                        ' equals BukkenNoDisp, "物件コード" otherwise.
                        strChange = IIf(cIniString.Config.BCodeMode = BukkenNoDisp, "物件番号", "物件コード").ToString()


                    Case FIXED_KEY_INDEX.ENUM_KEY_REQ_HEADBACK_COLOR
                        ' The four colour keys get "#" plus a configured value only for HTML mail.
                        ' For other mail types strChange stays empty, so the key is removed from
                        ' the text.
                        If MailType = SENDMAIL_HTML.TYPE_HTML Then strChange = "#" & Me.cIniString.Config.EkiTitle
                        strChangeTerget = FIXED_KEY_REQ_HEADBACK_COLOR

                    Case FIXED_KEY_INDEX.ENUM_KEY_REQ_BACK_COLOR
                        If MailType = SENDMAIL_HTML.TYPE_HTML Then strChange = "#" & Me.cIniString.Config.EkiOddLine
                        strChangeTerget = FIXED_KEY_REQ_BACK_COLOR

                    Case FIXED_KEY_INDEX.ENUM_KEY_REQ_HEADFONT_COLOR
                        If MailType = SENDMAIL_HTML.TYPE_HTML Then strChange = "#" & Me.cIniString.Config.EkiTitleFont
                        strChangeTerget = FIXED_KEY_REQ_HEADFONT_COLOR

                    Case FIXED_KEY_INDEX.ENUM_KEY_REQ_FONT_COLOR
                        If MailType = SENDMAIL_HTML.TYPE_HTML Then strChange = "#" & Me.cIniString.Config.EkiOddLineFont
                        strChangeTerget = FIXED_KEY_REQ_FONT_COLOR

                    Case FIXED_KEY_INDEX.ENUM_KEY_MAIL
                        strChangeTerget = FIXED_KEY_MAIL
                        strChange = cIniString.Config.Email

                End Select
                ' Replaces every occurrence of the key, not only the first, so a placeholder used
                ' twice in the template is filled in both places.
                GetKibouData = Replace(GetKibouData, strChangeTerget, strChange)
            Next nIdx

            ' Whatever text is left after the loop, including any placeholders not handled above,
            ' is passed to RePlaceDaedFixedKey.
            GetKibouData = RePlaceDaedFixedKey(GetKibouData)
        End Function

        '-----------------------------------------------------------------------------
        ' 置き換え文字(固定キー)をすべて取得
        '-----------------------------------------------------------------------------
        Private Function GetFixedKeyFromText(ByVal strText As String) As Boolean
            GetFixedKeyFromText = False
            ' m_MatchKey is cleared first, so it holds only the keys from this call and stays
            ' Nothing when there are no matches.
            Me.m_MatchKey = Nothing

            Me.m_MatchKey = Nothing

            Dim nbound As Integer

            Dim Regex1 As Regex
            Dim matchItem As System.Text.RegularExpressions.Match
            Dim mc As MatchCollection

            ' The pattern is literal "[[ %" and "% ]]" with exactly one space, and the lazy ".*?"
            ' keeps adjacent keys apart. Because "." does not match a newline, a key broken across
            ' lines is not found.
            Regex1 = New Regex("\[\[ \%.*?\% \]\]", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            Try
                With Regex1

                    If .IsMatch(strText) = True Then
                        mc = Regex1.Matches(strText)
                        '取得した置き換え文字をすべて取得
                        For Each matchItem In mc
                            If Me.m_MatchKey Is Nothing Then
                                nbound = 0
                            Else
                                ' The array grows by one slot per match using ReDim Preserve, so
                                ' keys are kept in the order they appear in the text, duplicates
                                ' included.
                                nbound = UBound(Me.m_MatchKey) + 1
                            End If

                            ReDim Preserve Me.m_MatchKey(nbound)
                            Me.m_MatchKey(nbound) = matchItem.Value

                        Next matchItem
                        mc = Nothing
                        matchItem = Nothing

                        '取得成功！
                        GetFixedKeyFromText = True

                    End If

                End With

            Catch ex As Exception
                Me.cLog.WriteLog("【GetFixedKeyFromText】" & ex.Message.ToString())
                ' Errors are logged and rethrown; the caller receives the exception, and
                ' m_MatchKey may be left partly filled.
                Throw

            Finally

                Regex1 = Nothing

            End Try

        End Function

        '-----------------------------------------------------------------------------
        ' 置き換え文字(固定キー)かチェック
        '-----------------------------------------------------------------------------
        Private Function FixedKeyCheck(ByVal strText As String) As Boolean

            ' Uses the same pattern as GetFixedKeyFromText and returns True when any placeholder
            ' remains. A new Regex is built on each call, which happens once per loop pass in
            ' GetKibouData.
            FixedKeyCheck = False

            Dim Regex1 As Regex
            Regex1 = New Regex("\[\[ \%.*?\% \]\]", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            With Regex1

                If .IsMatch(strText) = True Then
                    FixedKeyCheck = True

                End If

            End With

            Regex1 = Nothing

        End Function

    End Class
