' Helpers for a mail-creation class. Most turn property or customer fields into display text: road
' access, era-style build dates, tsubo area, floor counts and the previous price. Others record
' sends in the database, register schedules from rule rows, and look up action colours or names.
' Each database helper opens its own connection through clsDB.OpenDB(False) and closes it through
' clsDB.CloseDB. Each table name carries the cIniString.SelectNumString suffix.
' SendDatabase_EditWrite updates 送信済みリスト rows by customer and property number, and
' SendDatabase_AddWrite inserts rows with those same keys.
Option Strict Off
Option Explicit On
Imports System.Windows.Forms
Imports System.Drawing.Color
Imports System.Drawing
Imports Dart.PowerTCP.Mime
Imports Dart.PowerTCP.Ftp
Imports Dart.PowerTCP.Sockets
Imports Obdelor.TargetErrCtl

Partial Public Class clsMailCreate
    Implements IDisposable

    ''' <summary>
    ''' Reads only row 0 and the columns whose names end in No, so No=1 uses 接道方向1, 幅員1 and so on.
    ''' Each piece is included only when present, and every piece but 接面 ends with a space. For
    ''' example, direction 南, width 4 and the other fields empty give "南 4m(幅員) ". If all pieces are
    ''' empty the result is "---".
    ''' </summary>
    Private Function GetRoad(ByRef Dt As DataTable, ByVal No As Integer) As String
        Dim strTemp As String
        Dim strRoadDir As String = ""
        Dim strRoadHaba As String = ""
        Dim strRoadSyu As String = ""
        Dim strRoadPos As String = ""
        Dim strRoadMen As String = ""
        Dim rCust As DataRow
        rCust = Dt.Rows(0)

        If rCust.Item("接道方向" & No).ToString <> "" Then
            strRoadDir = rCust.Item("接道方向" & No).ToString & " "
        End If
        If Val(rCust.Item("幅員" & No).ToString) > 0 Then
            strRoadHaba = Val(rCust.Item("幅員" & No).ToString) & "m(幅員) "
        End If
        ' 接道種別 goes through Val, so only its leading numeric part appears, and non-numeric text
        ' becomes "0 ".
        If rCust.Item("接道種別" & No).ToString <> "" Then
            strRoadSyu = Val(rCust.Item("接道種別" & No).ToString) & " "
        End If
        ' 位置指定 is shown only alongside a road type, never on its own.
        If strRoadSyu = "" Then
            strRoadPos = ""
        Else
            If rCust.Item("位置指定" & No).ToString <> "" Then strRoadPos = "位置指定" & rCust.Item("位置指定" & No).ToString & " "
        End If
        If Val(rCust.Item("接面" & No).ToString) > 0 Then
            strRoadMen = (Val(rCust.Item("接面" & No).ToString)) & "m(接面)"
        End If
        rCust = Nothing

        strTemp = strRoadDir & strRoadHaba & strRoadSyu & strRoadPos & strRoadMen
        Return IIf(strTemp <> "", strTemp, "---").ToString
    End Function


    ''' <summary>
    ''' Returns the 金額変更前 value with its 単位 from the newest history row for the property. Newest
    ''' means the highest ID. No history or any error gives "---".
    ''' </summary>
    Private Function GetbeforeKakaku(ByVal Cn As System.Data.OleDb.OleDbConnection, ByVal BukkenNo As String) As String
        Dim Dt As DataTable = Nothing
        Try
            ' Val turns the property number into a number, so the WHERE clause compares it
            ' unquoted.
            Dt = clsDB.GetData(Cn, "価格履歴マスタ WHERE 物件No=" & Val(BukkenNo) & " ORDER BY ID DESC")
            If Not Dt Is Nothing AndAlso Dt.Rows.Count > 0 Then
                Return Dt.Rows(0).Item("金額変更前").ToString & Dt.Rows(0).Item("単位").ToString
            End If
            Return "---"
        Catch ex As Exception
            cLog.WriteLog("【GetbeforeKakaku】" & ex.Message.ToString)
            Return "---"
        Finally
            If Not Dt Is Nothing Then
                Dt.Dispose()
                Dt = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Converts a Western "yyyy/MM"-style value to the Shōwa or Heisei era. For example, "1975/06"
    ''' gives 1975-1925=50, so 昭和50年06月. The year 1989 gives 平成01. With no month, or month 0, the 月
    ''' part is left off.
    ''' </summary>
    Private Function TikuADDateKanjiConv(ByVal strTikuDate As String) As String
        Dim intYear As Integer
        Dim intMonth As Integer
        Dim intADYear As Integer
        Dim strRet As String = ""

        If strTikuDate <> "" Then
            intADYear = CInt(Left(strTikuDate, 4))
            If intADYear <= 1988 Then
                strRet = "昭和"
                intYear = intADYear - 1925
            Else
                strRet = "平成"
                intYear = intADYear - 1988
            End If
            If Len(strTikuDate) >= 5 Then
                ' Takes the characters after position 5, so "2001/04" gives "04".
                intMonth = CInt(Right(strTikuDate, Len(strTikuDate) - 5))
            End If
            strRet = strRet & Format(intYear, "00") & "年" & IIf(intMonth > 0, Format(intMonth, "00") & "月", "").ToString
        End If
        Return strRet
    End Function


    ''' <summary>
    ''' Expects a value such as "H13/04", with the era letter first, year digits at positions 2–3
    ''' and month digits at 5–6. That example gives 平成13年04月. A month of "00" drops the 月 part, and
    ''' an unknown letter leaves the era prefix empty.
    ''' </summary>
    Private Function TikuDateKanjiConv(ByVal strTikuDate As String) As String
        Dim strRet As String = ""

        If strTikuDate <> "" Then
            Select Case Left(strTikuDate, 1)
                Case "S"
                    strRet = "昭和"
                Case "H"
                    strRet = "平成"
            End Select
            strRet = strRet & Format(Mid(strTikuDate, 2, 2), "") & "年" & IIf(Mid(strTikuDate, 5, 2) <> "00", Format(Mid(strTikuDate, 5, 2), "") & "月", "").ToString
        Else
            ' An empty build date shows the configured placeholder when intTikunenNoInput is 1,
            ' and "---" otherwise.
            If cIniString.Config.intTikunenNoInput = 1 Then
                strRet = cIniString.Config.strTikunenNoInput
            Else
                strRet = "---"
            End If
        End If
        Return strRet
    End Function


    ''' <summary>
    ''' Integer division groups properties 5000 to a folder: 0–4999 give "0", and 12345 gives "2".
    ''' </summary>
    Private Function DetailPageFolder(ByVal BukkenNo As Long) As String
        Return CStr(BukkenNo \ 5000)
    End Function


    ''' <summary>
    ''' Days 1–10 map to 上旬, 11–20 to 中旬, and anything higher to 下旬. The text must be numeric or
    ''' CInt throws.
    ''' </summary>
    Private Function DaysGetSeason(ByVal strDay As String) As String
        If CInt(strDay) <= 10 Then
            Return "上旬"
        ElseIf CInt(strDay) <= 20 Then
            Return "中旬"
        Else
            Return "下旬"
        End If
    End Function


    ''' <summary>
    ''' Multiplies the area by the FUJITUBO factor and cuts the result to two decimals through
    ''' VBVarOmit.
    ''' </summary>
    Private Function ConvTuboMenseki(ByVal strMenseki As String) As String
        Return VBVarOmit(Val(strMenseki) * FUJITUBO, 2)
    End Function


    ''' <summary>
    ''' Truncates toward zero rather than rounding. For 12.3456 with nPos 2: 1234.56 → Fix → 1234 →
    ''' 12.34. Whole numbers come back unchanged. The Decimal step keeps the scaled value from
    ''' picking up binary fraction error before Fix.
    ''' </summary>
    Private Function VBVarOmit(ByVal vValue As Double, ByVal nPos As Long) As String
        Dim strRet As String
        Try
            If IsNumeric(vValue) Then
                If Val(vValue) = Fix(Val(vValue)) Then
                    strRet = vValue.ToString
                Else
                    strRet = (CDbl(Fix(CDec(vValue * 10 ^ nPos))) / 10 ^ nPos).ToString
                End If
            Else
                strRet = vValue.ToString
            End If
            Return strRet
        Catch ex As Exception
            cLog.WriteLog("【KBreadSet】" & ex.Message.ToString)
            Return vValue.ToString
        End Try
    End Function


    ''' <summary>
    ''' Builds floor text. Types 0 and 1 get no "地上:" prefix, and type 1 also never shows basements.
    ''' For example, type 2 with 5 up, 1 down and 6 total gives "地上:5階 地下:1階／6階建". Type 0 with 3 up
    ''' and nothing else gives "3階". The "／" separator appears only when both parts are present.
    ''' </summary>
    Public Function GetKaiString(ByVal intSyubetu As Integer, ByVal intUpKai As Integer, ByVal intDownKai As Integer, ByVal intKaidate As Integer) As String
        Dim strKai As String = String.Empty
        Dim strKaidate As String = String.Empty

        If intKaidate > 0 Then
            strKaidate = intKaidate & "階建"
        End If
        If intUpKai > 0 Then
            If Not intSyubetu = 0 And Not intSyubetu = 1 Then
                strKai = "地上:"
            End If
            strKai = strKai & intUpKai & "階"
        End If
        If intDownKai > 0 And Not intSyubetu = 1 Then
            strKai = strKai & " 地下:" & intDownKai & "階"
        End If
        If strKaidate = "" Then
            Return strKai
        End If
        Return strKai & IIf(strKai = "", "", "／").ToString & strKaidate
    End Function


    ''' <summary>
    ''' Stamps the customer's 最終帯送信日 with today's date as yyyy/MM/dd. Unlike SendDatabase_AddWrite,
    ''' a failure is logged and then rethrown to the caller.
    ''' </summary>
    Private Sub SendCust_Update(ByVal CustRow As DataRow)
        Dim Cn As System.Data.OleDb.OleDbConnection = Nothing
        Dim Flg As Boolean
        Dim strSQL As String
        Dim dtNow As DateTime = Now

        Try
            Cn = clsDB.OpenDB(False)
            strSQL = "UPDATE 顧客マスタ" & cIniString.SelectNumString &
                        " SET 最終帯送信日 = '" & Format(dtNow, "yyyy/MM/dd") & "'" &
                        " WHERE 顧客番号 = " & CustRow.Item("顧客番号").ToString
            Flg = clsDB.UpdateData(Cn, strSQL)
        Catch ex As Exception
            cLog.WriteLog("【SendCust_Update】" & ex.Message.ToString)
            Throw
        Finally
            If Not Cn Is Nothing Then
                clsDB.CloseDB(Cn)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Inserts one 送信済みリスト row per sent property, all on a single connection.
    ''' </summary>
    Private Sub SendDatabase_AddWrite(ByVal CustRow As DataRow, ByVal DtEstate As DataTable)
        Dim Cn As System.Data.OleDb.OleDbConnection = Nothing
        Dim i As Integer
        Dim Flg As Boolean
        Dim strSQL As String
        Dim dtNow As DateTime = Now

        Try
            Cn = clsDB.OpenDB(False)

            ' Text values double their single quotes. Numeric keys go in unquoted, area gets ㎡,
            ' and price gets 万円. ランク is left empty, 案内 is False, and 帯送信 gets today's date as
            ' yy/MM/dd.
            For i = 0 To DtEstate.Rows.Count - 1
                strSQL = "INSERT INTO 送信済みリスト" & cIniString.SelectNumString &
                            " (顧客番号, 顧客コード, 氏名, 物件番号, 物件コード, 種目, 物件名, 希望番号, 物件種別, 住所, 面積, 建物面積, 価格, 業者名, 業者Tel, 特色, ランク, 案内, 帯送信, 和暦築年月, 西暦築年月, 小学校区, 中学校区) VALUES (" &
                            CustRow.Item("顧客番号").ToString & ", '" &
                            CustRow.Item("顧客コード").ToString.Replace("'", "''") & "', '" &
                            CustRow.Item("氏名").ToString.Replace("'", "''") & "', " &
                            DtEstate.Rows(i).Item("物件番号").ToString & ", '" &
                            DtEstate.Rows(i).Item("物件コード").ToString.Replace("'", "''") & "', '" &
                            DtEstate.Rows(i).Item("種目").ToString.Replace("'", "''") & "', '" &
                            DtEstate.Rows(i).Item("物件名").ToString.Replace("'", "''") & "', " &
                            DtEstate.Rows(i).Item("希望番号").ToString & ", " &
                            DtEstate.Rows(i).Item("種別").ToString & ", '" &
                            DtEstate.Rows(i).Item("住所1").ToString.Replace("'", "''") & "', '" &
                            DtEstate.Rows(i).Item("土地面積").ToString.Replace("'", "''") & "㎡', '" &
                            DtEstate.Rows(i).Item("建物面積").ToString.Replace("'", "''") & "㎡', '" &
                            DtEstate.Rows(i).Item("価格").ToString.Replace("'", "''") & "万円', '" &
                            DtEstate.Rows(i).Item("元付業者名").ToString.Replace("'", "''") & "', '" &
                            DtEstate.Rows(i).Item("元付業者Tel").ToString.Replace("'", "''") & "', '" &
                            DtEstate.Rows(i).Item("特色").ToString.Replace("'", "''") & "', '', False, '" &
                            Format(dtNow, "yy/MM/dd") & "', '" &
                            DtEstate.Rows(i).Item("和暦築年月").ToString.Replace("'", "''") & "', '" &
                            DtEstate.Rows(i).Item("西暦築年月").ToString.Replace("'", "''") & "', '" &
                            DtEstate.Rows(i).Item("小学校区").ToString.Replace("'", "''") & "', '" &
                            DtEstate.Rows(i).Item("中学校区").ToString.Replace("'", "''") & "')"
                '送信済みリスト登録
                Flg = clsDB.UpdateData(Cn, strSQL)
            Next
        Catch ex As Exception
            ' An exception ends the loop, so later properties are not inserted. It is logged here
            ' and not rethrown.
            cLog.WriteLog("【SendDatabase_AddWrite】" & ex.Message.ToString)
        Finally
            If Not Cn Is Nothing Then
                clsDB.CloseDB(Cn)
            End If
        End Try
    End Sub


    ''' <param name="CustRow">送信した物件を取得する顧客のDataRow</param>
    ''' <param name="DtEstate">送信した物件のDataTable</param>

    Private Sub SendDatabase_EditWrite(ByVal CustRow As DataRow, ByVal DtEstate As DataTable, ByVal intEditAction As Integer)
        ' The connection opens before the Try, so if opening fails, the exception reaches the
        ' caller without CloseDB being called.
        Dim Cn As System.Data.OleDb.OleDbConnection = Nothing

        Dim Flg As Boolean
        Dim strSQL As String
        Dim dtNow As DateTime = Now
        Dim i As Integer

        Cn = clsDB.OpenDB(False)
        ' There is no Catch, so any failed update closes the connection and passes the exception
        ' up.
        Try

            For i = 0 To DtEstate.Rows.Count - 1
                strSQL = "UPDATE 送信済みリスト" & cIniString.SelectNumString &
                            " SET 帯送信 = '" & Format(dtNow, "yy/MM/dd") & "'"
                ' Every row gets today's 帯送信 date. Each category also marks its own sent columns, and
                ' any other code updates only the date.
                Select Case intEditAction
                    Case SENDMAIL_CATEGORY.CATEGORY_SEIYAKU      '成約済み情報
                        strSQL = strSQL & ", 成約済送信 = True"
                    Case SENDMAIL_CATEGORY.CATEGORY_SYOUDAN      '商談中
                        strSQL = strSQL & ", 商談中送信 = True"
                    Case SENDMAIL_CATEGORY.CATEGORY_URIDOME      '売止め
                        strSQL = strSQL & ", 売止め送信 = True"
                    Case SENDMAIL_CATEGORY.CATEGORY_KAKAKU_HENKOU      '価格変更送信
                        ' The new count comes from the value carried in DtEstate, not from the
                        ' database. An empty value counts as 0, so it becomes 1, and "2" becomes
                        ' 3. The price-change flag is cleared at the same time.
                        strSQL = strSQL & ", 価格変更送信回数 = " & CInt(IIf(DtEstate.Rows(i).Item("価格変更送信回数").ToString = "", "0", DtEstate.Rows(i).Item("価格変更送信回数").ToString)) + 1
                        strSQL = strSQL & ", 価格変更Flg = False"
                End Select

                ' Only the row for this customer and property is changed, and if no such row
                ' exists nothing is updated.
                strSQL = strSQL & " WHERE 顧客番号 = " & CustRow.Item("顧客番号").ToString &
                            " AND 物件番号 = " & DtEstate.Rows(i).Item("物件番号").ToString
                '送信済みリスト更新
                Flg = clsDB.UpdateData(Cn, strSQL)

            Next

        Finally
            clsDB.CloseDB(Cn)
        End Try

    End Sub


#Region " 申込書登録関連(未使用) "

    ''' <summary>スケジュール登録</summary>
    Public Function SchedulRequest(ByVal strSelectField As String, ByVal strCustNo As String, ByVal strCustName As String, Optional ByVal strNo As String = "", Optional ByVal blnWarning As Boolean = False) As Boolean
        ' Unless ScheduleRule is 1, returns True without touching the database. Otherwise it
        ' returns True only if at least one rule detail query returned rows, and False if nothing
        ' matched or an error occurred.
        Dim blnRet As Boolean
        Dim Cn As System.Data.OleDb.OleDbConnection
        Dim DtCust As DataTable
        Dim DtSchedule As DataTable
        Dim DtRuleDetail As DataTable
        Dim DtRule As DataTable
        Dim strSQL As String = ""
        Dim strWhere As String = ""
        Dim strTemp As String
        Dim strThisMonth As String
        Dim strNextMonth As String
        Dim strMsg As String = ""
        Dim i As Integer
        Dim j As Integer

        strTemp = ""
        strThisMonth = ""
        strNextMonth = ""
        Cn = Nothing
        DtRule = Nothing
        DtSchedule = Nothing
        DtCust = Nothing
        DtRuleDetail = Nothing
        Dim dtNow As DateTime = Now

        blnRet = False
        Try
            If cIniString.Config.ScheduleRule = 1 Then
                Cn = clsDB.OpenDB(False)
                ' Matches every rule whose 固定条件 contains the field name anywhere, through LIKE
                ' '%…%'.
                DtRule = clsDB.GetData(Cn, "ルールマスタ" & cIniString.SelectNumString & " WHERE 固定条件 LIKE '%" & strSelectField.Replace("'", "''") & "%'")
                If Not DtRule Is Nothing AndAlso DtRule.Rows.Count > 0 Then
                    For i = 0 To DtRule.Rows.Count - 1
                        ' Re-reads the rule master by ルールNo. An empty ルールNo leaves out the WHERE,
                        ' so the whole table is read.
                        DtRuleDetail = clsDB.GetData(Cn, "ルールマスタ" & cIniString.SelectNumString & IIf(DtRule.Rows(i).Item("ルールNo").ToString = "", "", " WHERE ルールNo=" & DtRule.Rows(i).Item("ルールNo").ToString).ToString)
                        If Not DtRuleDetail Is Nothing AndAlso DtRuleDetail.Rows.Count > 0 Then
                            strThisMonth = Format(dtNow, "yyyy/MM")
                            strNextMonth = Format(DateAdd("M", 1, Format(dtNow, "yyyy/MM/dd")), "yyyy/MM")
                            For j = 0 To DtRuleDetail.Rows.Count - 1
                                ' Each detail row is scheduled against the current month as
                                ' yyyy/MM.
                                Call MakeCustSchedul(DtRuleDetail.Rows(j), strThisMonth, True, strCustNo, strNo)
                            Next
                            blnRet = True
                            DtRuleDetail.Dispose()
                            DtRuleDetail = Nothing
                        End If
                    Next
                End If
                Return blnRet
            End If
            Return True
        Catch ex As Exception
            cLog.WriteLog("【SchedulRequest】" & ex.Message.ToString)
            Return False
        Finally
            ' Closes the connection and disposes any table still held, whether the method returned
            ' early or failed.
            If Not Cn Is Nothing Then
                clsDB.CloseDB(Cn)
            End If
            If Not DtRule Is Nothing Then
                DtRule.Dispose()
                DtRule = Nothing
            End If
            If Not DtSchedule Is Nothing Then
                DtSchedule.Dispose()
                DtSchedule = Nothing
            End If
            If Not DtCust Is Nothing Then
                DtCust.Dispose()
                DtCust = Nothing
            End If
            If Not DtRuleDetail Is Nothing Then
                DtRuleDetail.Dispose()
                DtRuleDetail = Nothing
            End If
        End Try
    End Function

#End Region

#Region " アクションマスタ関連 "


    ''' <summary>アクション情報取得</summary>
    ''' <param name="intActionNo">アクションNo</param>
    ''' <param name="blnReturnMode">取得内容FALSE:色,TRUE:アクション名</param>
    Public Function GetActionInfo(ByVal intActionNo As Integer, Optional ByVal blnReturnMode As Boolean = False) As String
        ' Looks up a single action by number. In colour mode a missing action gives a fixed
        ' numeric default as a string, and in name mode it gives "". Any error returns "" in
        ' either mode.
        Dim Cn As System.Data.OleDb.OleDbConnection = Nothing
        Dim Dt As DataTable = Nothing
        Try
            Dim strRet As String
            Dim strSQL As String = "SELECT アクションNo,表示色,アクション名 FROM アクションマスタ" & cIniString.SelectNumString & " WHERE アクションNo=" & intActionNo
            Cn = clsDB.OpenDB(False)
            Dt = clsDB.GetDataFromSql(Cn, strSQL)
            If Not Dt Is Nothing AndAlso Dt.Rows.Count > 0 Then
                ' IIf evaluates both column reads, so both columns must exist in the result even
                ' though only one value is returned.
                strRet = IIf(Not blnReturnMode, Dt.Rows(0).Item("表示色").ToString, Dt.Rows(0).Item("アクション名").ToString).ToString
            Else
                strRet = IIf(Not blnReturnMode, -2147483643, "").ToString
            End If
            Return strRet
        Catch ex As Exception
            cLog.WriteLog("【GetActionInfo】" & ex.Message.ToString)
            Return ""
        Finally
            If Not Cn Is Nothing Then
                clsDB.CloseDB(Cn)
            End If
            If Not Dt Is Nothing Then
                Dt.Dispose()
                Dt = Nothing
            End If
        End Try
    End Function


#End Region

End Class
