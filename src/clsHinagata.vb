' Loads mail subjects, bodies, signatures, status explanation texts and template files into
' memory, so callers can read them from the Hinagatas, TextTemplates and HtmlTemplates properties.
' Initialize drives the whole load. It opens a database connection and fills DtModel and
' DtExplanation from two master tables. It then copies single rows from those tables into the PC
' and phone fields of Hinagatas, and finally reads the template files from disk. cIniString and
' cLog must be assigned before Initialize, because every step reads configuration or writes
' failures to the log. The connection and both DataTables exist only while Initialize runs, so the
' three structure properties are the lasting result.
Imports System.IO
Imports System.Data.OleDb

Public Class clsHinagata
    Implements IDisposable

    ''' <summary>
    ''' Opened at the start of Initialize and closed in its Finally; GetModel and GetExplanation
    ''' return False when it is Nothing.
    ''' </summary>
    Private Cn As OleDbConnection
    ''' <summary>
    ''' Filled by GetModel and read by GetHinagata. Initialize disposes it and sets it to Nothing on
    ''' every exit, so it is Nothing whenever Initialize is not running.
    ''' </summary>
    Public Property DtModel() As DataTable
    ''' <summary>
    ''' Same lifetime as DtModel; filled by GetExplanation and read by GetSetsumei.
    ''' </summary>
    Public Property DtExplanation() As DataTable
    ''' <summary>
    ''' Supplies the table-name suffix and the eight configured template and signature numbers; it
    ''' must be set before Initialize is called.
    ''' </summary>
    Public Property cIniString() As clsIniString
    ''' <summary>
    ''' Receives one line per failure, tagged with the method name in 【】 brackets.
    ''' </summary>
    Public Property cLog() As clsLog

    ''' <summary>
    ''' Holds one subject, body or signature for each PC and phone variant, plus the four
    ''' explanation texts and their display order. The methods fill it field by field through the
    ''' _Hinagatas backing field, because assigning a field through the property would change only a
    ''' returned copy of the structure.
    ''' </summary>
    Public Structure Model
        Public NormalSubject As String          '標準雛形・件名
        Public NormalBody As String             '標準雛形・本体
        Public NotNormalSubject As String       '標準以外雛形・件名
        Public NotNormalBody As String          '標準以外雛形・本体
        Public NormalSubjectPh As String        '標準雛形・件名（携帯）
        Public NormalBodyPh As String           '標準雛形・本体（携帯）
        Public NotNormalSubjectPh As String     '標準以外雛形・件名（携帯）
        Public NotNormalBodyPh As String        '標準以外雛形・本体（携帯）
        Public NormalSignature As String        '標準署名雛形・本体
        Public NotNormalSignature As String     '標準以外署名雛形・本体
        Public NormalSignaturePh As String      '標準署名雛形・本体（携帯）
        Public NotNormalSignaturePh As String   '標準以外署名雛形・本体（携帯）

        '説明定型
        Public ExpSyoudan As String             '説明定型・商談
        Public ExpSeiyaku As String             '説明定型・成約
        Public ExpUridome As String             '説明定型・売止
        Public ExpKakakuHenkou As String        '説明定型・価格変更
        ''' <summary>
        ''' The display order is stored even when the matching text is blanked because 表示 is false.
        ''' </summary>
        Public ExpSyoudanPos As Integer         '説明定型・商談・表示順
        Public ExpSeiyakuPos As Integer         '説明定型・成約・表示順
        Public ExpUridomePos As Integer         '説明定型・売止・表示順
        Public ExpKakakuHenkouPos As Integer    '説明定型・価格変更・表示順
        Public ExpSyoudanPh As String           '説明定型・商談（携帯）
        Public ExpSeiyakuPh As String           '説明定型・成約（携帯）
        Public ExpUridomePh As String           '説明定型・売止（携帯）
        Public ExpKakakuHenkouPh As String      '説明定型・価格変更（携帯）
        Public ExpSyoudanPhPos As Integer       '説明定型・商談（携帯）・表示順
        Public ExpSeiyakuPhPos As Integer       '説明定型・成約（携帯）・表示順
        Public ExpUridomePhPos As Integer       '説明定型・売止（携帯）・表示順
        Public ExpKakakuHenkouPhPos As Integer  '説明定型・価格変更（携帯）・表示順
    End Structure
    ''' <summary>
    ''' Holds one field per text template file read by GetTemplate. The two _ph fields have no
    ''' counterpart in HtmlTemplate.
    ''' </summary>
    Public Structure TextTemplate
        Public Matching_e As String
        Public Matching_parts As String
        Public Matching_c As String
        Public Matching_req As String
        Public Matching_ph As String
        Public Matching_parts_ph As String
        Public Agent_m As String
        Public Agent_parts_m As String
        Public Agent_k As String
        Public Agent_parts_k As String
    End Structure
    ''' <summary>
    ''' A field holds an empty string when its file could not be read, because ReadTemplate returns
    ''' "" on error.
    ''' </summary>
    Public Structure HtmlTemplate
        Public Matching_e As String
        Public Matching_parts As String
        Public Matching_c As String
        Public Matching_req As String
        Public Agent_m As String
        Public Agent_parts_m As String
        Public Agent_k As String
        Public Agent_parts_k As String
    End Structure

    ''' <summary>
    ''' These three properties are complete only after Initialize returns True. On False, the fields
    ''' filled before the failing step keep their values and the rest stay at their defaults.
    ''' </summary>
    Public Property Hinagatas() As Model
    Public Property TextTemplates() As TextTemplate
    Public Property HtmlTemplates() As HtmlTemplate

    ''' <summary>
    ''' 初期処理
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Initialize() As Boolean

        ' Each step returns False on failure and ends the chain. GetHinagata needs the DtModel
        ' that GetModel fills, and GetSetsumei needs the DtExplanation that GetExplanation fills,
        ' so each pair must keep its order.
        Try
            'DB接続
            Cn = clsDB.OpenDB(False)
            If Cn Is Nothing Then
                Return False
            End If
            '雛形署名設定マスタを取得
            If Not GetModel() Then
                Return False
            End If
            '雛形を取得
            If Not GetHinagata() Then
                Return False
            End If
            '説明定型を取得
            If Not GetExplanation() Then
                Return False
            End If
            If Not GetSetsumei() Then
                Return False
            End If
            'テンプレートを取得
            If Not GetTemplate() Then
                Return False
            End If

            Return True

        Catch ex As Exception
            ' Only exceptions that escape the step methods arrive here, since each step catches
            ' and logs its own; the Finally below still runs.
            cLog.WriteLog("【Initialize】" + ex.Message.ToString)
            Return False
        Finally
            ' Runs on success, on False and on exceptions alike. The tables can be dropped here
            ' because everything needed from them has already been copied into Hinagatas.
            If Cn IsNot Nothing Then
                clsDB.CloseDB(Cn)
            End If
            If DtModel IsNot Nothing Then
                DtModel.Dispose()
                DtModel = Nothing
            End If
            If DtExplanation IsNot Nothing Then
                DtExplanation.Dispose()
                DtExplanation = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' 雛形署名設定マスタを取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>作成日：2011/06/06　</remarks>
    Private Function GetModel() As Boolean

        Try
            If Cn Is Nothing Then
                Return False
            End If

            'DB選択
            DtModel = clsDB.GetData(Cn, "雛形署名マスタ" & cIniString.SelectNumString)
            ' The table name passed to GetData is the master name with cIniString.SelectNumString
            ' appended; a Nothing result counts as failure.
            If DtModel Is Nothing Then
                Return False
            End If

            Return True

        Catch ex As Exception
            cLog.WriteLog("【GetModel】" + ex.Message.ToString)
            ' Drops a partly loaded table so that no half-filled DtModel is left for later steps.
            If DtModel IsNot Nothing Then
                DtModel.Dispose()
                DtModel = Nothing
            End If
            Return False
        Finally

        End Try

    End Function

    ''' <summary>
    ''' 雛形を取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>作成日：2011/06/06　</remarks>
    Private Function GetHinagata() As Boolean
        ' Each of the eight lookups below follows one rule. A configured number of 0 picks the row
        ' with 規定 = True, and any other value picks the row whose 番号 equals it; for example,
        ' PcNormalTemplateNo = 5 gives a filter ending "番号 = 5". Only the first matching row is
        ' used. An empty result returns False at once and leaves the later fields unset.
        Dim r() As System.Data.DataRow

        Try
            'PC標準（雛形）：マスタ６（切替=１）の戻り値(携帯フラグ＝該当なし) 
            If cIniString.Config.PcNormalTemplateNo = 0 Then
                ''★★デフォルト(規定＝True)
                r = DtModel.Select("切替フラグ = 1 AND 携帯フラグ = 1 AND 動作 = 2 AND 規定 = True")
            Else
                '指定されている場合
                r = DtModel.Select("切替フラグ = 1 AND 携帯フラグ = 1 AND 動作 = 2 AND 番号 = " & cIniString.Config.PcNormalTemplateNo)
            End If
            If r Is Nothing Then
                Return False
            End If
            If r.Length <= 0 Then
                Return False
            End If
            ' Rows with 切替フラグ = 1 supply both 件名 and 本体, while the signature lookups (切替フラグ = 2)
            ' copy only 本体.
            _Hinagatas.NormalSubject = r(0).Item("件名").ToString
            _Hinagatas.NormalBody = r(0).Item("本体").ToString

            'PC標準以外（雛形）：マスタ６（切替=１）の戻り値(携帯フラグ＝該当なし)
            If cIniString.Config.PcChangedTemplateNo = 0 Then
                ''★★デフォルト(規定＝True)
                r = DtModel.Select("切替フラグ = 1 AND 携帯フラグ = 1 AND 動作 = 11 AND 規定 = True")
            Else
                '指定されている場合
                r = DtModel.Select("切替フラグ = 1 AND 携帯フラグ = 1 AND 動作 = 11 AND 番号 = " & cIniString.Config.PcChangedTemplateNo)
            End If
            If r Is Nothing Then
                Return False
            End If
            If r.Length <= 0 Then
                Return False
            End If
            _Hinagatas.NotNormalSubject = r(0).Item("件名").ToString
            _Hinagatas.NotNormalBody = r(0).Item("本体").ToString

            'PC標準（署名）：マスタ６（切替=２）の戻り値(携帯フラグ＝該当なし)
            If cIniString.Config.PcNormalSignatureNo = 0 Then
                ''★★デフォルト(規定＝True)
                r = DtModel.Select("切替フラグ = 2 AND 携帯フラグ = 1 AND 動作 = -1 AND 規定 = True")
            Else
                '指定されている場合
                r = DtModel.Select("切替フラグ = 2 AND 携帯フラグ = 1 AND 動作 = -1 AND 番号 = " & cIniString.Config.PcNormalSignatureNo)
            End If
            If r Is Nothing Then
                Return False
            End If
            If r.Length <= 0 Then
                Return False
            End If
            _Hinagatas.NormalSignature = r(0).Item("本体").ToString

            'PC標準以外（署名）：マスタ６（切替=２）の戻り値(携帯フラグ＝該当なし)
            If cIniString.Config.PcChangedSignatureNo = 0 Then
                ''★★デフォルト(規定＝True)
                r = DtModel.Select("切替フラグ = 2 AND 携帯フラグ = 1 AND 動作 = -1 AND 規定 = True")
            Else
                '指定されている場合
                r = DtModel.Select("切替フラグ = 2 AND 携帯フラグ = 1 AND 動作 = -1 AND 番号 = " & cIniString.Config.PcChangedSignatureNo)
            End If
            If r Is Nothing Then
                Return False
            End If
            If r.Length <= 0 Then
                Return False
            End If
            ' When both PC signature numbers are 0, this lookup and the previous one use the same
            ' filter, so NormalSignature and NotNormalSignature receive the same default row; the
            ' phone pair behaves the same way.
            _Hinagatas.NotNormalSignature = r(0).Item("本体").ToString

            'ph標準（雛形）：マスタ６（切替=１）の戻り値(携帯フラグ＝２）
            If cIniString.Config.PhNormalTemplateNo = 0 Then
                ''★★デフォルト(規定＝True)
                r = DtModel.Select("切替フラグ = 1 AND 携帯フラグ = 2 AND 動作 = 2 AND 規定 = True")
            Else
                '指定されている場合
                r = DtModel.Select("切替フラグ = 1 AND 携帯フラグ = 2 AND 動作 = 2 AND 番号 = " & cIniString.Config.PhNormalTemplateNo)
            End If
            If r Is Nothing Then
                Return False
            End If
            If r.Length <= 0 Then
                Return False
            End If
            ' From here on, 携帯フラグ = 2 rows fill the Ph fields; the four lookups above used 携帯フラグ =
            ' 1.
            _Hinagatas.NormalSubjectPh = r(0).Item("件名").ToString
            _Hinagatas.NormalBodyPh = r(0).Item("本体").ToString

            'ph標準以外（雛形）：マスタ６（切替=１）の戻り値(携帯フラグ＝２)
            If cIniString.Config.PhChangedTemplateNo = 0 Then
                ''★★デフォルト(規定＝True)
                r = DtModel.Select("切替フラグ = 1 AND 携帯フラグ = 2 AND 動作 = 11 AND 規定 = True")
            Else
                '指定されている場合
                r = DtModel.Select("切替フラグ = 1 AND 携帯フラグ = 2 AND 動作 = 11 AND 番号 = " & cIniString.Config.PhChangedTemplateNo)
            End If
            If r Is Nothing Then
                Return False
            End If
            If r.Length <= 0 Then
                Return False
            End If
            _Hinagatas.NotNormalSubjectPh = r(0).Item("件名").ToString
            _Hinagatas.NotNormalBodyPh = r(0).Item("本体").ToString

            'ph標準（署名）：マスタ６（切替=２）の戻り値(携帯フラグ＝２)
            If cIniString.Config.PhNormalSignatureNo = 0 Then
                ''★★デフォルト(規定＝True)
                r = DtModel.Select("切替フラグ = 2 AND 携帯フラグ = 2 AND 動作 = -1 AND 規定 = True")
            Else
                '指定されている場合
                r = DtModel.Select("切替フラグ = 2 AND 携帯フラグ = 2 AND 動作 = -1 AND 番号 = " & cIniString.Config.PhNormalSignatureNo)
            End If
            If r Is Nothing Then
                Return False
            End If
            If r.Length <= 0 Then
                Return False
            End If
            _Hinagatas.NormalSignaturePh = r(0).Item("本体").ToString

            'ph標準以外（署名）：マスタ６（切替=２）の戻り値(携帯フラグ＝２)
            If cIniString.Config.PhChangedSignatureNo = 0 Then
                ''★★デフォルト(規定＝True)
                r = DtModel.Select("切替フラグ = 2 AND 携帯フラグ = 2 AND 動作 = -1 AND 規定 = True")
            Else
                '指定されている場合
                r = DtModel.Select("切替フラグ = 2 AND 携帯フラグ = 2 AND 動作 = -1 AND 番号 = " & cIniString.Config.PhChangedSignatureNo)
            End If
            If r Is Nothing Then
                Return False
            End If
            If r.Length <= 0 Then
                Return False
            End If
            _Hinagatas.NotNormalSignaturePh = r(0).Item("本体").ToString

            Return True

        Catch ex As Exception
            ' Exceptions such as a filter naming a column that DtModel lacks, or a missing 件名 or
            ' 本体 column, end here and return False.
            cLog.WriteLog("【GetHinagata】" + ex.Message.ToString)
            Return False
        Finally

        End Try

    End Function

    ''' <summary>
    ''' 雛形説明マスタを取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetExplanation() As Boolean
        Try
            If Cn Is Nothing Then
                Return False
            End If

            'DB選択
            DtExplanation = clsDB.GetData(Cn, "雛形説明マスタ" & cIniString.SelectNumString)
            ' Built the same way as in GetModel, with the master name followed by SelectNumString.
            If DtExplanation Is Nothing Then
                Return False
            End If

            Return True

        Catch ex As Exception
            cLog.WriteLog("【GetExplanation】" + ex.Message.ToString)
            ' Releases a partly loaded table, as GetModel does for DtModel.
            If DtExplanation IsNot Nothing Then
                DtExplanation.Dispose()
                DtExplanation = Nothing
            End If
            Return False
        Finally

        End Try

    End Function

    ''' <summary>
    ''' 説明定型を取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSetsumei() As Boolean
        ' Takes the first DtExplanation row for each 情報 value from 1 to 4 and each 携帯フラグ value 1
        ' and 2, eight lookups in all; a missing row returns False. 情報 1 fills the Syoudan fields,
        ' 2 Seiyaku, 3 Uridome and 4 KakakuHenkou. 表示 decides whether 説明 is copied or replaced by
        ' "", while 表示順 is stored in either case.
        Dim r() As System.Data.DataRow
        Try
            '成約 
            r = DtExplanation.Select("情報 = 2 AND 携帯フラグ = 1")
            If r Is Nothing Then
                Return False
            End If
            If r.Length <= 0 Then
                Return False
            End If
            ' CBool here and CInt below throw on a DBNull value, which sends control to the Catch
            ' and returns False, leaving later fields unset.
            If CBool(r(0).Item("表示")) = True Then
                _Hinagatas.ExpSeiyaku = r(0).Item("説明").ToString
            Else
                _Hinagatas.ExpSeiyaku = ""
            End If
            _Hinagatas.ExpSeiyakuPos = CInt(r(0).Item("表示順"))

            '商談 
            r = DtExplanation.Select("情報 = 1 AND 携帯フラグ = 1")
            If r Is Nothing Then
                Return False
            End If
            If r.Length <= 0 Then
                Return False
            End If
            If CBool(r(0).Item("表示")) = True Then
                _Hinagatas.ExpSyoudan = r(0).Item("説明").ToString
            Else
                _Hinagatas.ExpSyoudan = ""
            End If
            _Hinagatas.ExpSyoudanPos = CInt(r(0).Item("表示順"))

            '売止 
            r = DtExplanation.Select("情報 = 3 AND 携帯フラグ = 1")
            If r Is Nothing Then
                Return False
            End If
            If r.Length <= 0 Then
                Return False
            End If
            If CBool(r(0).Item("表示")) = True Then
                _Hinagatas.ExpUridome = r(0).Item("説明").ToString
            Else
                _Hinagatas.ExpUridome = ""
            End If
            _Hinagatas.ExpUridomePos = CInt(r(0).Item("表示順"))

            '価格変更 
            r = DtExplanation.Select("情報 = 4 AND 携帯フラグ = 1")
            If r Is Nothing Then
                Return False
            End If
            If r.Length <= 0 Then
                Return False
            End If
            If CBool(r(0).Item("表示")) = True Then
                _Hinagatas.ExpKakakuHenkou = r(0).Item("説明").ToString
            Else
                _Hinagatas.ExpKakakuHenkou = ""
            End If
            _Hinagatas.ExpKakakuHenkouPos = CInt(r(0).Item("表示順"))

            '成約 
            r = DtExplanation.Select("情報 = 2 AND 携帯フラグ = 2")
            If r Is Nothing Then
                Return False
            End If
            If r.Length <= 0 Then
                Return False
            End If
            If CBool(r(0).Item("表示")) = True Then
                _Hinagatas.ExpSeiyakuPh = r(0).Item("説明").ToString
            Else
                _Hinagatas.ExpSeiyakuPh = ""
            End If
            _Hinagatas.ExpSeiyakuPhPos = CInt(r(0).Item("表示順"))

            '商談 
            r = DtExplanation.Select("情報 = 1 AND 携帯フラグ = 2")
            If r Is Nothing Then
                Return False
            End If
            If r.Length <= 0 Then
                Return False
            End If
            If CBool(r(0).Item("表示")) = True Then
                _Hinagatas.ExpSyoudanPh = r(0).Item("説明").ToString
            Else
                _Hinagatas.ExpSyoudanPh = ""
            End If
            _Hinagatas.ExpSyoudanPhPos = CInt(r(0).Item("表示順"))

            '売止 
            r = DtExplanation.Select("情報 = 3 AND 携帯フラグ = 2")
            If r Is Nothing Then
                Return False
            End If
            If r.Length <= 0 Then
                Return False
            End If
            If CBool(r(0).Item("表示")) = True Then
                _Hinagatas.ExpUridomePh = r(0).Item("説明").ToString
            Else
                _Hinagatas.ExpUridomePh = ""
            End If
            _Hinagatas.ExpUridomePhPos = CInt(r(0).Item("表示順"))

            '価格変更 
            r = DtExplanation.Select("情報 = 4 AND 携帯フラグ = 2")
            If r Is Nothing Then
                Return False
            End If
            If r.Length <= 0 Then
                Return False
            End If
            If CBool(r(0).Item("表示")) = True Then
                _Hinagatas.ExpKakakuHenkouPh = r(0).Item("説明").ToString
            Else
                _Hinagatas.ExpKakakuHenkouPh = ""
            End If
            _Hinagatas.ExpKakakuHenkouPhPos = CInt(r(0).Item("表示順"))

            ' Reached only when all eight rows were found and converted.
            Return True
        Catch ex As Exception
            cLog.WriteLog("【GetSetsumei】" + ex.Message.ToString)
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' テンプレートメール文のテンプレートファイルを読み込む
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetTemplate() As Boolean
        ' Every file comes from B_Temp\TempMail under the application's startup folder, as 10 text
        ' files and 8 HTML files. ReadTemplate catches its own errors and returns "", so a missing
        ' file is only logged and this method still returns True.
        Try
            'TextHtmlTemplate
            _TextTemplates.Matching_e = ReadTemplate(Application.StartupPath & "\B_Temp\TempMail\matching_e.txt")
            _TextTemplates.Matching_parts = ReadTemplate(Application.StartupPath & "\B_Temp\TempMail\matching_parts.txt")
            _TextTemplates.Matching_c = ReadTemplate(Application.StartupPath & "\B_Temp\TempMail\matching_c.txt")
            _TextTemplates.Matching_req = ReadTemplate(Application.StartupPath & "\B_Temp\TempMail\matching_req.txt")
            _TextTemplates.Matching_ph = ReadTemplate(Application.StartupPath & "\B_Temp\TempMail\matching_ph.txt")
            _TextTemplates.Matching_parts_ph = ReadTemplate(Application.StartupPath & "\B_Temp\TempMail\matching_parts_ph.txt")
            _TextTemplates.Agent_m = ReadTemplate(Application.StartupPath & "\B_Temp\TempMail\agent_m.txt")
            _TextTemplates.Agent_parts_m = ReadTemplate(Application.StartupPath & "\B_Temp\TempMail\agent_parts_m.txt")
            _TextTemplates.Agent_k = ReadTemplate(Application.StartupPath & "\B_Temp\TempMail\agent_k.txt")
            _TextTemplates.Agent_parts_k = ReadTemplate(Application.StartupPath & "\B_Temp\TempMail\agent_parts_k.txt")

            'HtmlTemplate
            _HtmlTemplates.Matching_e = ReadTemplate(Application.StartupPath & "\B_Temp\TempMail\matching_e.html")
            _HtmlTemplates.Matching_parts = ReadTemplate(Application.StartupPath & "\B_Temp\TempMail\matching_parts.html")
            _HtmlTemplates.Matching_c = ReadTemplate(Application.StartupPath & "\B_Temp\TempMail\matching_c.html")
            _HtmlTemplates.Matching_req = ReadTemplate(Application.StartupPath & "\B_Temp\TempMail\matching_req.html")
            _HtmlTemplates.Agent_m = ReadTemplate(Application.StartupPath & "\B_Temp\TempMail\agent_m.html")
            _HtmlTemplates.Agent_parts_m = ReadTemplate(Application.StartupPath & "\B_Temp\TempMail\agent_parts_m.html")
            _HtmlTemplates.Agent_k = ReadTemplate(Application.StartupPath & "\B_Temp\TempMail\agent_k.html")
            _HtmlTemplates.Agent_parts_k = ReadTemplate(Application.StartupPath & "\B_Temp\TempMail\agent_parts_k.html")

            Return True
        Catch ex As Exception
            cLog.WriteLog("【GetTemplate】" + ex.Message.ToString)
            Return False
        Finally

        End Try

    End Function

    ''' <summary>
    ''' テンプレートファイルを読み込む
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReadTemplate(ByVal FileName As String) As String
        ' Reads the whole file as Shift_JIS text in one call. On any error it logs the message and
        ' returns "", so callers cannot tell an empty file from an unreadable one.
        Dim sr As StreamReader = Nothing
        Try
            sr = New StreamReader(FileName, System.Text.Encoding.GetEncoding("shift_jis"))
            ReadTemplate = sr.ReadToEnd()

        Catch ex As Exception
            cLog.WriteLog("【ReadTemplate】" + ex.Message.ToString)
            ReadTemplate = ""
        Finally
            ' Closes the reader on both paths; sr stays Nothing if the constructor threw, which is
            ' why it is checked.
            If sr IsNot Nothing Then
                sr.Close()
            End If
        End Try
    End Function

#Region " IDisposable Support "
    ''' <summary>
    ''' Set by Dispose(Boolean) to record that it has run.
    ''' </summary>
    Private disposedValue As Boolean             ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The disposing branch releases nothing, because Initialize already closes the connection
        ' and disposes both tables in its own Finally; repeated calls only set the flag again.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

#End Region

#Region " IDisposable Support "
    ' Visual Basic は Dispose パターンを実装する際にこのコードを追加して、
    ' 正しく実装できるようにします。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Dispose(True)
        ' Called after Dispose(True), so the garbage collector skips finalization for this object.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
