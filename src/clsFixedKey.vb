' Expands placeholder keys of the form "[[ %name% ]]" inside a text. ReplaceKey first substitutes
' the built-in keys, using company settings from cIniString, customer columns from CustRow,
' today's date and property counts queried from the database. It then looks up every remaining key
' in the 固定キーマスタ table through GetFixedKeyMast. A master row can be a search condition whose row
' count is used, an arithmetic expression over other keys evaluated by GetUseFixedKeyData, or free
' text that a nested instance expands again. GetFixedKeyFromText fills m_MatchKey, which
' ReplaceKey reads afterwards; count results are cached in per-instance fields, so cLog,
' cIniString and CustRow must be set before ReplaceKey runs. The file also has small display
' helpers for building age, property number prefixes and kind letters.
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' 固定キーを処理するクラス
''' </summary>
''' <remarks></remarks>
Public Class clsFixedKey

    Implements System.IDisposable
    '------------------------------------------------------------
    'public定数
    '------------------------------------------------------------
    Enum FIXED_KEY_INDEX As Integer
        ''' <summary>
        ''' KEY_INDEX_START (-1) is the "no key" default for ReplaceKey's optional argument. The
        ''' members from COMPANY (0) to MEMBER_COUNT (20) are the numbers that GetFixedKey accepts
        ''' and that ReplaceKey's Select cases handle, so inserting a member here shifts every later
        ''' number in both places.
        ''' </summary>
        KEY_INDEX_START = -1            '初期値
        KEY_INDEX_COMPANY               '会社名
        KEY_INDEX_EMAIL                 'メールアドレス
        KEY_INDEX_TEL                   '電話番号
        KEY_INDEX_FAX                   'FAX番号
        KEY_INDEX_ADDRESS               '住所
        KEY_INDEX_URL                   'ホームページアドレス
        KEY_INDEX_PH_URL                '携帯用ＵＲＬ
        KEY_INDEX_CUSTNAME              '顧客名
        KEY_INDEX_TANTO                 '担当者
        KEY_INDEX_OFFICE                '勤務先
        KEY_INDEX_SECTION               '部署名
        KEY_INDEX_POST                  '役職
        KEY_INDEX_TODAY                 '今日
        KEY_INDEX_ALL_COUNT             '全物件数
        KEY_INDEX_OPEN_COUNT            '空き物件数
        KEY_INDEX_REACH_COUNT           '成約物件数
        KEY_INDEX_SYODAN_COUNT          '商談中件数
        KEY_INDEX_HPUP_COUNT            'HP公開数
        KEY_INDEX_NONE_HPUP_COUNT       'HP未公開数
        KEY_INDEX_NEW_COUNT             '新着
        KEY_INDEX_MEMBER_COUNT          '会員物件
        ''' <summary>
        ''' These three mode members (21 to 23) have no placeholder text, but ReplaceKey's loop
        ''' still runs up to KEY_INDEX_FREE_MODE and reaches them.
        ''' </summary>
        KEY_INDEX_BUKKEN_SEARCH_MODE    '物件検索
        KEY_INDEX_USE_FIXEDKEY_MODE     '固定キー利用
        KEY_INDEX_FREE_MODE             'フリー
        KEY_INDEX_BUKKEN_FIELDS_MODE    '物件フィールド
        KEY_INDEX_END                   '終了
    End Enum

    ''' <summary>
    ''' 固定キーマスタ作成用Enum
    ''' </summary>
    ''' <remarks></remarks>
    Enum FIXED_KEY_MAKEMODE As Integer
        ''' <summary>
        ''' The values 0 and 1 are written into the モード filter by GetCountFromFixedKey.
        ''' GetFixedKeyMast also handles mode 2 (free text), but only as a bare number in its
        ''' Select.
        ''' </summary>
        enmBukkenSearch                 '物件検索
        enmUseFixedKey                  '固定キー利用
        enmFreeMake                     'フリー
    End Enum

    Private _cLog As clsLog                                                  'ログ管理クラスのオブジェクト
    Private _cIniString As clsIniString                                      '本体設定情報クラスのオブジェクト
    Private _cSendData As clsSendData                                        '送信データ設定クラスのオブジェクト
    ''' <summary>
    ''' Must be set to a row that has the 氏名, 担当者, 勤務先, 部署名 and 役職 columns before ReplaceKey runs.
    ''' ReplaceKey reads all five columns whenever any placeholder is still left when its loop
    ''' reaches index 7, not only when the text contains customer keys.
    ''' </summary>
    Private _CustRow As System.Data.DataRow                                  '顧客用テーブルのレコード

    Private Const SOFT_EDITION_TABLE As String = "B_物件"
    ''' <summary>
    ''' Every placeholder keeps the exact "[[ %name% ]]" shape that the regex in GetFixedKeyFromText
    ''' looks for. The inner spaces are part of the pattern, so "[[%TEL%]]" is neither detected nor
    ''' replaced.
    ''' </summary>
    Private Const FIXED_KEY_COMPANY As String = "[[ %会社名% ]]"
    Private Const FIXED_KEY_EMAIL As String = "[[ %Email% ]]"
    Private Const FIXED_KEY_TEL As String = "[[ %TEL% ]]"
    Private Const FIXED_KEY_FAX As String = "[[ %FAX% ]]"
    Private Const FIXED_KEY_ADDRESS As String = "[[ %住所% ]]"
    Private Const FIXED_KEY_URL As String = "[[ %URL% ]]"
    Private Const FIXED_KEY_PH_URL As String = "[[ %携帯用URL% ]]"
    Private Const FIXED_KEY_CUSTNAME As String = "[[ %顧客名% ]]"
    Private Const FIXED_KEY_TANTO As String = "[[ %担当者% ]]"
    Private Const FIXED_KEY_OFFICE As String = "[[ %勤務先% ]]"
    Private Const FIXED_KEY_SECTION As String = "[[ %部署名% ]]"
    Private Const FIXED_KEY_POST As String = "[[ %役職% ]]"
    Private Const FIXED_KEY_TODAY As String = "[[ %本日% ]]"
    Private Const FIXED_KEY_ALL_COUNT As String = "[[ %全物件数% ]]"
    Private Const FIXED_KEY_OPEN_COUNT As String = "[[ %空き物件数% ]]"
    Private Const FIXED_KEY_REACH_COUNT As String = "[[ %成約物件数% ]]"
    Private Const FIXED_KEY_SYODAN_COUNT As String = "[[ %商談中件数% ]]"
    Private Const FIXED_KEY_HPUP_COUNT As String = "[[ %HP公開数% ]]"
    Private Const FIXED_KEY_NONE_HPUP_COUNT As String = "[[ %HP未公開数% ]]"
    Private Const FIXED_KEY_NEW_COUNT As String = "[[ %新着全物件数% ]]"
    Private Const FIXED_KEY_MEMBER_COUNT As String = "[[ %会員物件数% ]]"

    ''' <summary>
    ''' GetFixedKeyFromText rebuilds this array on each call and leaves it as Nothing when no key
    ''' matches. ReplaceKey reads it after its loop, so it reflects only the most recent scan.
    ''' </summary>
    Private m_MatchKey() As String                                           'マッチ配列
    ''' <summary>
    ''' Caches for the count placeholders. An empty string means "not fetched yet". GetBukkenCount
    ''' returns "0" on failure, which is non-empty, so a failed query is also cached as 0 for the
    ''' life of the instance.
    ''' </summary>
    Private m_SouBukken As String = ""                                       '全物件数
    Private m_AkiBukken As String = ""                                       '空き物件数
    Private m_SeiyakuBukken As String = ""                                   '成約物件数
    Private m_SyoudanBukken As String = ""                                   '商談中件数


    ''' <summary>
    ''' These four caches follow the same empty-means-unfetched rule as the ones above.
    ''' </summary>
    Private m_HpKoukai As String = ""                                   'HP公開数
    Private m_HpMiKoukai As String = ""                                 'HP未公開数
    Private m_NewBukken As String = ""                                  '新着・最新物件数
    Private m_KaiinBukken As String = ""                                '会員物件数
    Private m_NewUpDate As Integer                                           '新着

    Private Structure KeyCollections
        Dim Name As String          '固定キー文字
        Dim Value As String         '固定キー値
    End Structure
    ''' <summary>
    ''' Cache of mode-0 master key results as name/value pairs. It starts with one empty slot at
    ''' index 0 that no key fills. GetFixedKeyMast appends entries and never removes them, so
    ''' results stay fixed for the instance's lifetime.
    ''' </summary>
    Private KeyCollection(0) As KeyCollections                               '固定キーコレクション

    ''' <summary>
    ''' Win32 edit-control message numbers offset from WM_USER (0x400), so EM_GETSCROLLPOS is 0x400
    ''' + 221 and EM_SETSCROLLPOS is 0x400 + 222.
    ''' </summary>
    Private Const WM_USER As Long = &H400
    Private Const EM_GETSCROLLPOS As Long = (WM_USER + 221)
    Private Const EM_SETSCROLLPOS As Long = (WM_USER + 222)

    Private _SelectBukkenNo As String                        '選択された物件ID
    Private _TodayStyle As STRUCT_TODAY_STYLE                '今日の表示スタイル
    Private Structure POINTAPI
        Dim X As Long                'POINTAPI
        Dim Y As Long                'POINTAPI
    End Structure

    Private _SoftMode As Boolean                             'ソフトモード (true:ソフト入り, false:なし)
    Private _TableName As String                             'データベース名

    ''' <summary>
    ''' GetTodayStyle compares these values against cIniString.Config.TodayStyle, so their numbers
    ''' (0 to 6) must match what the settings store.
    ''' </summary>
    Public Enum STRUCT_TODAY_STYLE
        STYLE_MMDD = 0                  'MM/dd
        STYLE_YYMMDD                    'yy/MM/dd
        STYLE_YYYYMMDD                  'yyyy/MM/dd
        JAPAN_MMDD                      'MM月dd日
        JAPAN_YYMMDD                    'yy年MM月dd日
        JAPAN_YYYYMMDD                  'yyyy年MM月dd日
        JAPAN_STYLE                     '和暦スタイル
    End Enum

    'シンボルマークの順番
    Private Const S_KODATE As Long = 0
    ''' <summary>
    ''' Kind numbers that SyubetuSymbolGet maps to the single-letter constants below.
    ''' </summary>
    Private Const S_MANSYON As Long = 1
    Private Const S_TOCHI As Long = 2
    Private Const S_ZENBU As Long = 3
    Private Const S_ICHIBU As Long = 4
    '他のファイルで使われる定数は下に記述する
    Public Const K_SYMBOL As String = "k"
    Public Const M_SYMBOL As String = "m"
    Public Const T_SYMBOL As String = "t"
    Public Const Z_SYMBOL As String = "z"
    Public Const I_SYMBOL As String = "i"

    ''' <summary>
    ''' ログクラスのプロパティ
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property cLog() As clsLog
        Get
            Return _cLog
        End Get
        Set(ByVal Value As clsLog)
            _cLog = Value
        End Set
    End Property

    ''' <summary>
    ''' 本体設定クラスのプロパティ
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property cIniString() As clsIniString
        Get
            Return _cIniString
        End Get
        Set(ByVal Value As clsIniString)
            _cIniString = Value
        End Set
    End Property

    ''' <summary>
    ''' 顧客データ設定クラスのプロパティ
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property cSendData() As clsSendData
        Get
            Return _cSendData
        End Get
        Set(ByVal Value As clsSendData)
            _cSendData = Value
        End Set
    End Property

    ''' <summary>
    ''' 顧客用テーブルのレコード用プロパティ
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property CustRow() As System.Data.DataRow
        Get
            Return _CustRow
        End Get
        Set(ByVal Value As System.Data.DataRow)
            _CustRow = Value
        End Set
    End Property

    ''' <summary>
    ''' 選択された物件ＩＤのプロパティ
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property SelectBukkenNo() As String
        Get
            Return _SelectBukkenNo
        End Get
        Set(ByVal Value As String)
            _SelectBukkenNo = Value
        End Set
    End Property

    ''' <summary>
    ''' 今日の表示スタイルのプロパティ
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property TodayStyle() As STRUCT_TODAY_STYLE
        Get
            Return _TodayStyle
        End Get
        Set(ByVal Value As STRUCT_TODAY_STYLE)
            _TodayStyle = Value
        End Set
    End Property

    ''' <summary>
    ''' ソフトありのモードのフラグプロパティ
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property SoftMode() As Boolean
        Get
            Return _SoftMode
        End Get
        Set(ByVal Value As Boolean)
            _SoftMode = Value
        End Set
    End Property

    ''' <summary>
    ''' データベース名のプロパティ
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property TableName() As String
        Get
            Return _TableName
        End Get
        Set(ByVal Value As String)
            _TableName = Value
        End Set
    End Property

    ''' <summary>
    ''' 固定キーを取得する
    ''' </summary>
    ''' <param name="Index">インデックス</param>
    ''' <returns>[string] 固定キー</returns>
    ''' <remarks></remarks>
    Public Function GetFixedKey(ByVal Index As Integer) As String
        ' Index numbers line up with FIXED_KEY_INDEX from 0 to 20, so GetFixedKey(12) returns "[[
        ' %本日% ]]". START, the mode members and any other number return "".
        Select Case Index
            Case 0 : Return FIXED_KEY_COMPANY
            Case 1 : Return FIXED_KEY_EMAIL
            Case 2 : Return FIXED_KEY_TEL
            Case 3 : Return FIXED_KEY_FAX
            Case 4 : Return FIXED_KEY_ADDRESS
            Case 5 : Return FIXED_KEY_URL
            Case 6 : Return FIXED_KEY_PH_URL
            Case 7 : Return FIXED_KEY_CUSTNAME
            Case 8 : Return FIXED_KEY_TANTO
            Case 9 : Return FIXED_KEY_OFFICE
            Case 10 : Return FIXED_KEY_SECTION
            Case 11 : Return FIXED_KEY_POST
            Case 12 : Return FIXED_KEY_TODAY
            Case 13 : Return FIXED_KEY_ALL_COUNT
            Case 14 : Return FIXED_KEY_OPEN_COUNT
            Case 15 : Return FIXED_KEY_REACH_COUNT
            Case 16 : Return FIXED_KEY_SYODAN_COUNT
            Case 17 : Return FIXED_KEY_HPUP_COUNT
            Case 18 : Return FIXED_KEY_NONE_HPUP_COUNT
            Case 19 : Return FIXED_KEY_NEW_COUNT
            Case 20 : Return FIXED_KEY_MEMBER_COUNT
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' 固定キーを置換して結果を返す
    ''' </summary>
    ''' <param name="strText">置換元の文字列</param>
    ''' <param name="intSelectKey">置換キー (省略可能)</param>
    ''' <returns>[string] 置換後の文字列</returns>
    ''' <remarks></remarks>
    Public Function ReplaceKey(ByVal strText As String, Optional ByVal intSelectKey As FIXED_KEY_INDEX = FIXED_KEY_INDEX.KEY_INDEX_START, Optional ByVal blnPrevInstance As Boolean = False, Optional ByVal BukkenNum As String = "") As String
        Dim i As Integer                                                        'カウンタ
        Dim strFixedKey As String                                               '固定キー
        Dim strReplace As String                                                '置換文字列
        Dim strReturn As String                                                 '置換中の文字列
        Dim strBuffer As String                                                 '戻り値
        '------------------------------------------------------------
        '初期化
        '------------------------------------------------------------
        strFixedKey = ""
        strReplace = ""

        strReturn = ""
        strBuffer = ""

        '固定キーが１つも含まれていなかったらそのまま返す
        If (strText = "" Or GetFixedKeyFromText(strText) = False) Then
            strBuffer = strText
        Else
            strReturn = strText

            '------------------------------------------------------------
            '固定キーの置換編集
            '------------------------------------------------------------
            For i = 0 To clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_FREE_MODE
                '固定キー抽出
                If GetFixedKeyFromText(strReturn) = False Then Exit For
                '置換文字列取得
                strReplace = ""

                ' Indexes 21 to 23 match no case. strFixedKey keeps the MEMBER_COUNT key and
                ' strReplace is "", so the Replace below finds nothing, because that key was
                ' already replaced at index 20.
                Select Case i
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_COMPANY      '会社名
                        strFixedKey = FIXED_KEY_COMPANY
                        ' Built-in values are substituted even when empty, so an unset setting
                        ' deletes the placeholder instead of leaving it visible.
                        strReplace = cIniString.Config.Company
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_EMAIL        'メールアドレス       
                        strFixedKey = FIXED_KEY_EMAIL
                        strReplace = cIniString.Config.Email
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_TEL          '電話番号
                        strFixedKey = FIXED_KEY_TEL
                        strReplace = cIniString.Config.Tel
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_FAX          'FAX番号
                        strFixedKey = FIXED_KEY_FAX
                        strReplace = cIniString.Config.Fax
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_ADDRESS      '住所
                        strFixedKey = FIXED_KEY_ADDRESS
                        strReplace = cIniString.Config.Address
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_URL          'ホームページアドレス
                        strFixedKey = FIXED_KEY_URL
                        strReplace = cIniString.Config.URL
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_PH_URL       '携帯用
                        strFixedKey = FIXED_KEY_PH_URL
                        strReplace = cIniString.Config.PhURL
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_CUSTNAME     '顧客名
                        strFixedKey = FIXED_KEY_CUSTNAME
                        ' With CustRow Nothing or a missing column this throws. ReplaceKey has no
                        ' handler, so the exception reaches the caller.
                        strReplace = CustRow.Item("氏名").ToString
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_TANTO        '担当者
                        strFixedKey = FIXED_KEY_TANTO
                        strReplace = CustRow.Item("担当者").ToString
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_OFFICE       '勤務先
                        strFixedKey = FIXED_KEY_OFFICE
                        strReplace = CustRow.Item("勤務先").ToString
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_SECTION      '部署名
                        strFixedKey = FIXED_KEY_SECTION
                        strReplace = CustRow.Item("部署名").ToString
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_POST         '役職
                        strFixedKey = FIXED_KEY_POST
                        strReplace = CustRow.Item("役職").ToString
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_TODAY        '今日
                        strFixedKey = FIXED_KEY_TODAY
                        ' A TodayStyle value outside the enum yields "", which removes the date
                        ' key.
                        strReplace = GetTodayStyle()
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_ALL_COUNT    '全物件 
                        ' First use queries the database and stores the result; later calls on the
                        ' same instance reuse it even if the data has changed since.
                        If m_SouBukken = "" Then
                            strReplace = GetBukkenCount(i)
                            m_SouBukken = strReplace
                        Else
                            strReplace = m_SouBukken
                        End If
                        strFixedKey = FIXED_KEY_ALL_COUNT
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_OPEN_COUNT   '空き物件数
                        If m_AkiBukken = "" Then
                            strReplace = GetBukkenCount(i)
                            m_AkiBukken = strReplace
                        Else
                            strReplace = m_AkiBukken
                        End If
                        strFixedKey = FIXED_KEY_OPEN_COUNT
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_REACH_COUNT  '成約物件数
                        If m_SeiyakuBukken = "" Then
                            strReplace = GetBukkenCount(i)
                            m_SeiyakuBukken = strReplace
                        Else
                            strReplace = m_SeiyakuBukken
                        End If
                        strFixedKey = FIXED_KEY_REACH_COUNT
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_SYODAN_COUNT  '商談中件数
                        If m_SyoudanBukken = "" Then
                            strReplace = GetBukkenCount(i)
                            m_SyoudanBukken = strReplace
                        Else
                            strReplace = m_SyoudanBukken
                        End If
                        strFixedKey = FIXED_KEY_SYODAN_COUNT
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_HPUP_COUNT  'HP公開数
                        If m_HpKoukai = "" Then
                            strReplace = GetBukkenCount(i)
                            m_HpKoukai = strReplace
                        Else
                            strReplace = m_HpKoukai
                        End If
                        strFixedKey = FIXED_KEY_HPUP_COUNT
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_NONE_HPUP_COUNT  'HP未公開数
                        If m_HpMiKoukai = "" Then
                            strReplace = GetBukkenCount(i)
                            m_HpMiKoukai = strReplace
                        Else
                            strReplace = m_HpMiKoukai
                        End If
                        strFixedKey = FIXED_KEY_NONE_HPUP_COUNT
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_NEW_COUNT  '新着全物件数
                        If m_NewBukken = "" Then
                            strReplace = GetBukkenCount(i)
                            m_NewBukken = strReplace
                        Else
                            strReplace = m_NewBukken
                        End If
                        strFixedKey = FIXED_KEY_NEW_COUNT
                    Case clsFixedKey.FIXED_KEY_INDEX.KEY_INDEX_MEMBER_COUNT  '会員物件数
                        If m_KaiinBukken = "" Then
                            strReplace = GetBukkenCount(i)
                            m_KaiinBukken = strReplace
                        Else
                            strReplace = m_KaiinBukken
                        End If
                        strFixedKey = FIXED_KEY_MEMBER_COUNT
                End Select

                '置換処理
                strReturn = Replace(strReturn, strFixedKey, strReplace)

            Next i
            ' m_MatchKey comes from the last scan made inside the loop, taken before that pass's
            ' replacement. It can therefore still list built-in keys that are already replaced;
            ' those find no master row and change nothing. Duplicate keys are looked up once per
            ' occurrence.
            If Not m_MatchKey Is Nothing Then
                For i = 0 To UBound(m_MatchKey)
                    '固定キーマスタのキー抽出
                    If UBound(m_MatchKey) >= i Then

                        '固定キーマスタの定義で置換
                        strFixedKey = m_MatchKey(i)
                        strReplace = GetFixedKeyMast(m_MatchKey(i), blnPrevInstance)
                        ' Unlike built-in keys, a master key whose lookup gives "" (no row, a
                        ' failure or a nested free key) is left in the text as written.
                        If strReplace <> "" Then
                            strReturn = Replace(strReturn, strFixedKey, strReplace)
                        End If
                    End If

                Next i
            End If
            '戻り値セット
            strBuffer = strReturn

        End If
        '戻り値を返す
        Return strBuffer
    End Function

    ''' <summary>
    ''' 文字列から固定キーのみ抽出する
    ''' </summary>
    ''' <param name="strText">対象文字列</param>
    ''' <returns>[boolean] 固定キーが含まれていればTrue</returns>
    ''' <remarks></remarks>
    Private Function GetFixedKeyFromText(ByVal strText As String) As Boolean
        Dim matchItem As Match
        Dim nbound As Integer
        Dim mc As MatchCollection                    'Matchコレクション
        GetFixedKeyFromText = False
        ' Cleared first so that a text with no match, or a failed scan, leaves Nothing rather than
        ' keys from an earlier text.
        m_MatchKey = Nothing
        ' The lazy ".*?" stops at the first closing "% ]]". For example, "[[ %A% ]]x[[ %B% ]]"
        ' yields two matches, not one long one. "." does not match a line break, so a key cannot
        ' span lines.
        Dim regexObj As New Regex("\[\[ \%.*?\% \]\]", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
        Try

            If regexObj.IsMatch(strText) Then
                mc = regexObj.Matches(strText)
                For Each matchItem In mc
                    If m_MatchKey Is Nothing Then
                        nbound = 0
                    Else
                        ' The array grows by one slot per match, in text order, and keeps
                        ' duplicates.
                        nbound = UBound(m_MatchKey) + 1
                    End If
                    ReDim Preserve m_MatchKey(nbound)
                    m_MatchKey(nbound) = matchItem.Value
                Next
                mc = Nothing
                matchItem = Nothing
                GetFixedKeyFromText = True
            End If
        Catch ex As Exception
            cLog.WriteLog("【GetFixedKeyFromText】" & ex.Message.ToString)
            ' Logged and then rethrown. ReplaceKey does not catch it, so the caller of ReplaceKey
            ' receives the exception.
            Throw
        Finally
            regexObj = Nothing
        End Try

    End Function

    ''' <summary>
    ''' 固定キーマスタから指定されたキーに係る固定キー定義を取得する
    ''' </summary>
    ''' <param name="strKey">固定キー</param>
    ''' <returns>[string] 固定キー定義</returns>
    ''' <remarks></remarks>
    Private Function GetFixedKeyMast(ByVal strKey As String, Optional ByVal blnPrevInstance As Boolean = False) As String
        Dim i As Integer                                                        'カウンタ
        Dim curConn As OleDb.OleDbConnection                                    'DBコネクション
        Dim datData As DataTable                                                'データテーブル
        Dim strFixedKeyDefine As String                                         '固定キー定義
        '------------------------------------------------------------
        '初期化
        '------------------------------------------------------------
        strFixedKeyDefine = ""
        curConn = Nothing
        datData = Nothing

        Try
            'DBオープン
            curConn = clsDB.OpenDB(False)

            '固定キーマスタからレコード取得
            datData = clsDB.GetData(curConn, "固定キーマスタ WHERE 固定キー = '" & Replace(strKey, "'", "''") & "'")

            ' Only the first matching row is used. No row returns "", which leaves the key in the
            ' text.
            If datData.Rows.Count > 0 Then
                Dim dRow As System.Data.DataRow = datData.Rows.Item(0)
                ' The モード column selects the kind of definition: 0 search count, 1 arithmetic
                ' expression, 2 free text. Any other value matches no case and returns "".
                Select Case CInt(dRow("モード"))
                    Case 0  '物件検索
                        ' Cache hit: Exit Select leaves the Select block, which skips the query
                        ' and the append below and returns the cached string.
                        For i = 0 To UBound(KeyCollection)
                            If KeyCollection(i).Name = strKey Then
                                strFixedKeyDefine = KeyCollection(i).Value
                                Exit Select
                            End If
                        Next
                        ' The definition holds search text whose WHERE part GetBukkenSearchData
                        ' counts. The Long result is stored as a string such as "42".
                        strFixedKeyDefine = Me.GetBukkenSearchData(dRow("固定キー定義").ToString, "物件番号").ToString
                        ' Appended at the end of the cache, so the next lookup of the same key on
                        ' this instance takes the branch above.
                        ReDim Preserve KeyCollection(UBound(KeyCollection) + 1)
                        KeyCollection(UBound(KeyCollection)).Name = strKey
                        KeyCollection(UBound(KeyCollection)).Value = strFixedKeyDefine

                    Case 1  '固定キー利用
                        ' The expression is evaluated to a Long and returned as its string. If
                        ' evaluation throws, the outer Catch logs it and returns "".
                        strFixedKeyDefine = Me.GetUseFixedKeyData(dRow("固定キー定義").ToString).ToString

                    Case 2  'フリー
                        ' In the nested call blnPrevInstance is True, so free keys found there
                        ' return "" and stay unexpanded. A blank definition also returns "".
                        If Not blnPrevInstance And Not (Trim(dRow("固定キー定義").ToString) = "") Then
                            ' Only these four references are shared. The nested instance starts
                            ' with empty count caches and an empty KeyCollection, so it queries
                            ' counts again.
                            Dim oFixedKey As New clsFixedKey
                            Try
                                oFixedKey.cLog = Me.cLog
                                oFixedKey.cIniString = cIniString
                                oFixedKey.cSendData = cSendData
                                oFixedKey.CustRow = Me.CustRow
                                ' The nested ReplaceKey runs the full replacement, so a free
                                ' definition may itself contain fixed keys and master keys; its
                                ' free keys stay as they are, so a definition naming itself ends.
                                strFixedKeyDefine = oFixedKey.ReplaceKey(dRow("固定キー定義").ToString, , True)
                            Catch ex As Exception
                                ' A nested failure is logged and leaves strFixedKeyDefine as "",
                                ' so the key stays in the text.
                                cLog.WriteLog("【GetFixedKeyMast】" & ex.Message.ToString)
                            Finally
                                oFixedKey.Dispose()
                            End Try
                        End If
                End Select
                '戻り値を返す
                Return strFixedKeyDefine
            Else
                '戻り値を返す
                Return ""
            End If

        Catch ex As Exception
            ' Connection or query failures are logged and give "", so a broken key stays in the
            ' text rather than stopping the replacement.
            cLog.WriteLog("【GetFixedKeyMast】" & ex.Message.ToString)
            Return ""
        Finally
            '終了処理
            If Not (curConn Is Nothing) Then clsDB.CloseDB(curConn)
            If Not (datData Is Nothing) Then
                datData.Dispose()
                datData = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' 固定キーマスタの登録情報を取得する
    ''' </summary>
    ''' <param name="strFixedKey">固定キー項目名</param>
    ''' <param name="enmMode">固定キー作成モード</param>
    ''' <returns>[string] 該当固定キーから取得した情報</returns>
    ''' <remarks></remarks>
    Private Function GetCountFromFixedKey(ByVal strFixedKey As String, Optional ByVal enmMode As FIXED_KEY_MAKEMODE = FIXED_KEY_MAKEMODE.enmBukkenSearch) As String
        Dim curConn As OleDb.OleDbConnection = Nothing                          'DBコネクション
        Dim datData As DataTable = Nothing                                      'データテーブル
        Dim strCount As String = ""                                             '該当件数
        Try
            '===========================================================================
            ' DBオープン
            '===========================================================================
            curConn = clsDB.OpenDB(False)

            '===========================================================================
            ' 固定キーマスタからレコード取得
            '===========================================================================
            datData = clsDB.GetData(curConn, "固定キーマスタ WHERE モード=" & enmMode & " AND 固定キー='" & Replace(strFixedKey, "'", "''") & "'")

            If Not (datData Is Nothing) Then
                If datData.Rows.Count > 0 Then
                    Select Case enmMode
                        '===========================================================================
                        ' 物件検索結果
                        '===========================================================================
                        Case FIXED_KEY_MAKEMODE.enmBukkenSearch
                            ' The search definition is counted now and returned as a number
                            ' string. When no row matches, strCount stays "" and signals "not this
                            ' mode" to GetUseFixedKeyData.
                            strCount = GetBukkenSearchData(datData.Rows(0).Item("固定キー定義").ToString, "物件番号").ToString
                            '===========================================================================
                            ' 固定キーマスタ利用
                            '===========================================================================
                        Case FIXED_KEY_MAKEMODE.enmUseFixedKey
                            ' The raw definition text is returned without evaluation;
                            ' GetUseFixedKeyData evaluates it recursively.
                            strCount = datData.Rows(0).Item("固定キー定義").ToString
                    End Select
                End If
            End If

            '===========================================================================
            ' 戻り値を返す
            '===========================================================================
            Return strCount

        Catch ex As Exception
            '===========================================================================
            ' エラー処理
            '===========================================================================
            cLog.WriteLog("【GetCountFromFixedKey】" & ex.Message.ToString)


            '===========================================================================
            ' 戻り値を返す
            '===========================================================================
            Return ""
        Finally
            '===========================================================================
            ' 終了処理
            '===========================================================================
            If Not (curConn Is Nothing) Then clsDB.CloseDB(curConn)
            If Not (datData Is Nothing) Then
                datData.Dispose()
                datData = Nothing
            End If
        End Try

    End Function


    ''' <summary>
    ''' 物件検索結果から件数を取得する
    ''' </summary>
    ''' <param name="strSQL">キー判定値</param>
    ''' <returns>[long] 該当件数</returns>
    ''' <remarks></remarks>
    Function GetBukkenSearchData(ByVal strSQL As String, Optional ByVal strCountField As String = "物件番号") As Long
        Dim curConn As OleDb.OleDbConnection = Nothing                          'DBコネクション
        Dim datData As DataTable = Nothing                                      'データテーブル
        Dim strBukkenTable As String = ""
        Dim strFreeMode As String = ""
        Dim intWherePos As Integer
        Dim intOrderPos As Integer
        ' An empty definition counts as 0 without opening the database.
        If strSQL = "" Then Return 0
        Try
            ' InStr is 1-based and case-sensitive here, so only an upper-case "WHERE" or "ORDER"
            ' is found. Anything before WHERE, such as SELECT or FROM, is discarded.
            intWherePos = InStr(strSQL, "WHERE")
            intOrderPos = InStr(strSQL, "ORDER")
            If intWherePos > 0 Then
                If intOrderPos > 0 Then
                    ' For "SELECT * FROM B_物件 WHERE X=1 ORDER BY Y", WHERE is at 20 and ORDER at
                    ' 30, so Mid takes 10 characters: "WHERE X=1 ". The sort part is dropped.
                    strFreeMode = Mid(strSQL, intWherePos, intOrderPos - intWherePos)
                Else
                    ' With no ORDER, everything from WHERE to the end is kept.
                    strFreeMode = Mid(strSQL, intWherePos, Len(strSQL) - intWherePos + 1)
                End If
            End If
            'データベースオープン
            curConn = clsDB.OpenDB(False)

            '弊社物件からレコード取得
            strBukkenTable = "B_物件.*,Q_元付業者.元付業者名, Q_元付業者.元付業者Tel, Q_元付業者.元付業者Fax, Q_元付業者.元付業者Email, Q_元付業者.元付業者URL,Q_客付業者.客付業者名, Q_客付業者.客付業者Tel, Q_客付業者.客付業者Fax, Q_客付業者.客付業者Email, Q_客付業者.客付業者URL"
            ' The kept condition is appended after both joins, so its column names must resolve
            ' against B_物件, Q_元付業者 or Q_客付業者. Without a WHERE, every row of the join is counted.
            datData = clsDB.GetData(curConn, strBukkenTable, "(B_物件 LEFT JOIN Q_元付業者 ON B_物件.元付業者No = Q_元付業者.元付業者番号)", "LEFT JOIN Q_客付業者 ON B_物件.客付業者No = Q_客付業者.客付業者番号 " & strFreeMode)
            If Not (datData Is Nothing) Then
                ' The count comes from the number of rows fetched, not from a COUNT query.
                Return datData.Rows.Count
            End If

            Return 0

        Catch ex As Exception
            cLog.WriteLog("【GetBukkenSearchData】" & ex.Message.ToString)
            ' A failure returns 0, which callers cannot tell apart from a real zero count.
            Return 0
        Finally
            '終了処理
            If Not (curConn Is Nothing) Then clsDB.CloseDB(curConn)
            If Not (datData Is Nothing) Then
                datData.Dispose()
                datData = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' 固定キーマスタの定義値から物件数を取得する
    ''' </summary>
    ''' <param name="strData">固定キーマスタの定義値</param>
    ''' <returns>[long] 該当件数</returns>
    ''' <remarks></remarks>
    Private Function GetUseFixedKeyData(ByVal strData As String) As Long
        Dim i As Integer
        Dim lngCount As Long
        Dim strSymbol As String
        Dim strArray() As String

        ' Terms and operators must be separated by full-width spaces. A half-width space does not
        ' split, so "[[ %A% ]] ＋ 1" stays one token.
        strArray = Split(strData, "　")
        ' A definition with a single token (no separator) evaluates to 0 without any lookup.
        If UBound(strArray) <= 0 Then Return 0
        For i = 0 To UBound(strArray)
            ' Only tokens containing "[[ %" are resolved; numbers and operators are kept as they
            ' are.
            If InStr(1, strArray(i), "[[ %") <> 0 Then
                '物件検索キー
                strSymbol = GetCountFromFixedKey(strArray(i), FIXED_KEY_MAKEMODE.enmBukkenSearch)
                If strSymbol = "" Then
                    '固定キーマスタキー
                    strSymbol = GetCountFromFixedKey(strArray(i), FIXED_KEY_MAKEMODE.enmUseFixedKey)
                    If Not strSymbol = "" Then
                        strSymbol = Me.GetUseFixedKeyData(strSymbol).ToString
                    End If
                ElseIf strSymbol = "Nothing" Then
                    strSymbol = ""
                End If
                ' A key found in neither mode becomes "", which the CLng calls below reject with
                ' an exception.
                strArray(i) = strSymbol
            End If
        Next

        '件数を計算
        lngCount = CLng(strArray(0))

        ' Example: tokens "[[ %A% ]]", "＋", "[[ %B% ]]", "－", "3" with A = 10 and B = 5 give 10,
        ' then 15, then 12. Only the full-width ＋ and － act. An operator must be followed by a
        ' token, or the index i + 1 goes past the array and throws.
        For i = 0 To UBound(strArray)
            If strArray(i) = "＋" Then
                lngCount += CLng(strArray(i + 1))
            ElseIf strArray(i) = "－" Then
                lngCount -= CLng(strArray(i + 1))
            End If
        Next

        '戻り値セット
        GetUseFixedKeyData = lngCount

    End Function

    ''' <summary>
    ''' 記号ラベルの文字列を返す関数
    ''' </summary>
    ''' <param name="lngSyubetu">[long] 種別 (Enumで入れる)</param>
    ''' <returns>[string] 種別に基づいた文字列 (この文字列はマルチフォントの記号文字)</returns>
    ''' <remarks></remarks>
    Public Function SyubetuSymbolGet(ByVal lngSyubetu As Long) As String
        ' Kinds 0 to 4 map to "k", "m", "t", "z" and "i"; any other value returns "".
        SyubetuSymbolGet = ""
        Select Case lngSyubetu
            Case S_KODATE
                SyubetuSymbolGet = K_SYMBOL
            Case S_MANSYON
                SyubetuSymbolGet = M_SYMBOL
            Case S_TOCHI
                SyubetuSymbolGet = T_SYMBOL
            Case S_ZENBU
                SyubetuSymbolGet = Z_SYMBOL
            Case S_ICHIBU
                SyubetuSymbolGet = I_SYMBOL
            Case Else
        End Select

    End Function

    ''' <summary>
    ''' 今日のスタイルを取得する
    ''' </summary>
    ''' <returns>[string] 変換後の文字列</returns>
    ''' <remarks></remarks>
    Public Function GetTodayStyle() As String
        Dim strTodayStyle As String                                            '変換後の文字列
        '------------------------------------------------------------
        '初期化
        '------------------------------------------------------------
        strTodayStyle = ""

        ' The style comes from the settings, not from the TodayStyle property of this class.
        Select Case cIniString.Config.TodayStyle
            Case STRUCT_TODAY_STYLE.STYLE_YYYYMMDD
                strTodayStyle = Format(Now, "yyyy/MM/dd")
            Case STRUCT_TODAY_STYLE.STYLE_YYMMDD
                strTodayStyle = Format(Now, "yy/MM/dd")
            Case STRUCT_TODAY_STYLE.STYLE_MMDD
                strTodayStyle = Format(Now, "MM/dd")
            Case STRUCT_TODAY_STYLE.JAPAN_YYYYMMDD
                strTodayStyle = Format(Now, "yyyy年MM月dd日")
            Case STRUCT_TODAY_STYLE.JAPAN_YYMMDD
                strTodayStyle = Format(Now, "yy年MM月dd日")
            Case STRUCT_TODAY_STYLE.JAPAN_MMDD
                strTodayStyle = Format(Now, "MM月dd日")
            Case STRUCT_TODAY_STYLE.JAPAN_STYLE
                ' The era style goes through ConvWareki so that the era name can be shortened to a
                ' letter.
                strTodayStyle = ConvWareki(Now, "ggyy年MM月dd日")
        End Select

        Return strTodayStyle

    End Function

    ''' <summary>
    ''' 和暦変換
    ''' </summary>
    ''' <param name="arg">日付</param>
    ''' <param name="DateStyle">和暦の形式</param>
    ''' <returns>[string] 変換後の文字列)</returns>
    ''' <remarks></remarks>
    Private Function ConvWareki(ByVal arg As Date, ByVal DateStyle As String) As String

        ConvWareki = ""

        Dim strWareki As String

        ' A ja-JP culture set to the Japanese calendar makes "gg" print the era name and "yy" the
        ' year within that era. The second argument keeps the user's overrides of that culture.
        Dim ci As New System.Globalization.CultureInfo("ja-JP", True)
        ci.DateTimeFormat.Calendar = New System.Globalization.JapaneseCalendar()

        strWareki = arg.ToString(DateStyle, ci)

        ' These four era names become single letters, so 平成 is written as H. Any other era name
        ' stays as the calendar writes it.
        strWareki = strWareki.Replace("大正", "T")
        strWareki = strWareki.Replace("明治", "M")
        strWareki = strWareki.Replace("昭和", "S")
        strWareki = strWareki.Replace("平成", "H")

        Return strWareki

    End Function

    ''' <summary>
    ''' 物件情報の該当件数を取得する
    ''' </summary>
    ''' <param name="Index">検索対象</param>
    ''' <returns>[string] 該当件数</returns>
    ''' <remarks></remarks>
    Private Function GetBukkenCount(ByVal Index As Integer) As String
        Dim curConn As OleDb.OleDbConnection = Nothing
        Dim datData As DataTable = Nothing
        Dim strSQL As String = ""
        Dim strNo As String = ""
        Dim strNewDate As String = ""

        Try
            curConn = clsDB.OpenDB(False)

            ' The codes used here are 物件分類 0 for open, 1 for negotiating and 2 for contracted.
            ' Class 3 is excluded from both HP counts.
            Select Case Index
                Case FIXED_KEY_INDEX.KEY_INDEX_ALL_COUNT
                    strSQL = SOFT_EDITION_TABLE
                Case FIXED_KEY_INDEX.KEY_INDEX_OPEN_COUNT
                    strSQL = "B_物件 WHERE 物件分類 = 0"
                Case FIXED_KEY_INDEX.KEY_INDEX_REACH_COUNT
                    strSQL = "B_物件 WHERE 物件分類 = 2"
                Case FIXED_KEY_INDEX.KEY_INDEX_SYODAN_COUNT
                    strSQL = "B_物件 WHERE 物件分類 = 1"
                Case FIXED_KEY_INDEX.KEY_INDEX_HPUP_COUNT
                    strSQL = "B_物件 WHERE HP公開 = true AND 物件分類 <> 3"
                Case FIXED_KEY_INDEX.KEY_INDEX_NONE_HPUP_COUNT
                    strSQL = "B_物件 WHERE HP公開 = false AND 物件分類 <> 3"
                Case FIXED_KEY_INDEX.KEY_INDEX_NEW_COUNT
                    ' The window starts NewUpDate - 1 days before today. With 7 it covers seven
                    ' days including today, with 1 only today, and with 0 it starts tomorrow, so
                    ' nothing matches.
                    strNewDate = DateAdd("d", -1 * (cIniString.Config.NewUpDate - 1), Date.Now).ToString("yy/MM/dd", CultureInfo.InvariantCulture)
                    ' Both bounds use the invariant culture, so the slashes stay literal and the
                    ' values are written as quoted text in the filter.
                    strNo = Date.Now.ToString("yy/MM/dd", CultureInfo.InvariantCulture)
                    strSQL = "B_物件 WHERE 登録日>='" & strNewDate & "' AND 登録日<='" & strNo & "' AND 物件分類=0"
                Case FIXED_KEY_INDEX.KEY_INDEX_MEMBER_COUNT
                    strSQL = "B_物件 WHERE 公開オプション = 2"
                ' Indexes without a specific filter count the whole table.
                Case Else
                    strSQL = SOFT_EDITION_TABLE
            End Select

            ' The count is the number of rows returned, so every matching row is fetched.
            datData = clsDB.GetData(curConn, strSQL)

            If datData Is Nothing Then
                Return "0"
            Else
                Return datData.Rows.Count.ToString
            End If

        Catch ex As Exception
            cLog.WriteLog("【GetBukkenCount】" & ex.Message.ToString)
            ' A failure gives "0". Being non-empty, it is cached by ReplaceKey like a real count.
            Return "0"
        Finally
            'DBクローズ
            If Not (curConn Is Nothing) Then clsDB.CloseDB(curConn)
            If Not (datData Is Nothing) Then
                datData.Dispose()
                datData = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Nothing is set up here; callers assign cLog, cIniString and CustRow through the properties
    ''' before calling ReplaceKey.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' With AddText "A" and number "12", BukkenAddMode False gives "A12" and True gives "12A".
    ''' </summary>
    Public Function GetBukkenNoAdd(ByVal strBukkenNo As String) As String
        '物件Noにオプション文字を付加するかどうか
        If cIniString.Config.BukkenAddMode = False Then
            'はじめにつける
            GetBukkenNoAdd = cIniString.Config.AddText & strBukkenNo
        Else
            'うしろにつける
            GetBukkenNoAdd = strBukkenNo & cIniString.Config.AddText
        End If
    End Function


    ''' <summary>
    ''' 築年を画面表示文字に変換する (例 " ( 築1年未満 )")
    ''' </summary>
    ''' <param name="strSeireki">西暦文字列</param>
    ''' <returns>[string] 変換後の文字列</returns>
    ''' <remarks></remarks>
    Public Function ConvChikunen(ByVal strSeireki As String, Optional ByVal strDelimiter1 As String = " ( ", Optional ByVal strDelimiter2 As String = " )") As String
        Dim lngTukiZaiseki As Long                                          '築月数
        Dim strChiku As String = String.Empty                               '取得文字列

        ConvChikunen = ""

        ' Empty input or input shorter than seven characters returns the "" set above.
        If strSeireki = "" Or Len(strSeireki) < 7 Then

        Else

            ' A trailing "00" day is changed to "01" so that IsDate accepts a year-month value
            ' with an unknown day.
            If Right(strSeireki, 2) = "00" Then '末尾が00なら01に置き換える
                strSeireki = Left(strSeireki, Len(strSeireki) - 2) & "01"
            End If

            ' A string that is not a date leaves strChiku empty, so the result is "".
            If IsDate(strSeireki) Then
                '築月数を求める
                lngTukiZaiseki = DateDiff("m", CDate(strSeireki & ""), Today())
                Select Case lngTukiZaiseki
                    Case Is < 0 '未完成
                        strChiku = "未完成"
                    Case Is < 12 '1年未満
                        strChiku = "築1年未満"
                    Case Else
                        strChiku = "築" & lngTukiZaiseki \ 12 & "年"
                End Select
            End If


            '文字列があればカッコ付に編集する
            If strChiku <> "" Then
                ' With the default delimiters 30 months becomes " ( 築2年 )"; an empty result gets
                ' no brackets.
                strChiku = strDelimiter1 & strChiku & strDelimiter2
            End If

            Return strChiku

        End If

    End Function

#Region " IDisposable Support "
    ''' <summary>
    ''' Set on the first Dispose so that repeated calls do nothing more.
    ''' </summary>
    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The class holds nothing that needs releasing here; Dispose only records that it ran.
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
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
