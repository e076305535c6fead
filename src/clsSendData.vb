' Loads, for a mail-sending job, the customer rows, send list, property-type, line and station
' masters and the sender account into DataTables, then supplies per-customer and per-number
' property queries. Initialize is the single entry point that fills every table. It opens the
' shared connection Cn, runs the private loaders in a fixed order that stops at the first failure,
' then reopens Cn with OpenDB(True) for the account lookup. The caller must set cIniString and
' cLog beforehand. GetEstateFromCust and GetEstateFromNum take their own connection, because Cn is
' closed once Initialize returns.
Imports System.Data.OleDb

Public Class clsSendData
    Implements IDisposable

    ''' <summary>
    ''' Shared by all Get* loaders. Only Initialize assigns it, and its Finally closes it, so the
    ''' loaders work only while Initialize is running.
    ''' </summary>
    Private Cn As OleDbConnection

    ''' <summary>
    ''' Each table is Nothing until its loader succeeds, and is disposed and reset to Nothing when
    ''' that loader or Initialize catches an exception.
    ''' </summary>
    Private _DtCust As DataTable
    Private _DtSendData As DataTable
    Private _DtSyubetu As DataTable
    Private _DtTrainStation As DataTable
    Private _DtTrain As DataTable
    Private _DtStation As DataTable
    Private _DtAccount As DataTable
    ''' <summary>
    ''' Must be set before Initialize runs: GetCust and GetEstateFromCust append its SelectNumString
    ''' to table names, and GetAccount reads Config.SenderAccountNo from it.
    ''' </summary>
    Private _cIniString As clsIniString
    ''' <summary>
    ''' Must be set before any method runs, since every Catch block writes the exception message
    ''' through it.
    ''' </summary>
    Private _cLog As clsLog


    Property DtCust() As DataTable
        Get
            Return _DtCust
        End Get
        Set(ByVal Value As DataTable)
            _DtCust = Value
        End Set
    End Property
    Property DtSendData() As DataTable
        Get
            Return _DtSendData
        End Get
        Set(ByVal Value As DataTable)
            _DtSendData = Value
        End Set
    End Property
    Property DtSyubetu() As DataTable
        Get
            Return _DtSyubetu
        End Get
        Set(ByVal Value As DataTable)
            _DtSyubetu = Value
        End Set
    End Property
    Property DtTrainStation() As DataTable
        Get
            Return _DtTrainStation
        End Get
        Set(ByVal Value As DataTable)
            _DtTrainStation = Value
        End Set
    End Property
    Property DtTrain() As DataTable
        Get
            Return _DtTrain
        End Get
        Set(ByVal Value As DataTable)
            _DtTrain = Value
        End Set
    End Property
    Property DtStation() As DataTable
        Get
            Return _DtStation
        End Get
        Set(ByVal Value As DataTable)
            _DtStation = Value
        End Set
    End Property
    Property DtAccount() As DataTable
        Get
            Return _DtAccount
        End Get
        Set(ByVal Value As DataTable)
            _DtAccount = Value
        End Set
    End Property

    '設定
    Property cIniString() As clsIniString
        Get
            Return _cIniString
        End Get
        Set(ByVal Value As clsIniString)
            _cIniString = Value
        End Set
    End Property
    Property cLog() As clsLog
        Get
            Return _cLog
        End Get
        Set(ByVal Value As clsLog)
            _cLog = Value
        End Set
    End Property
    ''' <summary>
    ''' 初期化処理
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Initialize() As Boolean
        ' Holds each loader's result so the sequence can stop at the first False.
        Dim ret As Boolean

        Try
            '接続を開く
            Cn = clsDB.OpenDB(False)
            If Cn Is Nothing Then
                Return False
            End If

            '顧客情報を取得する
            ret = GetCust()
            If ret = False Then
                Return False
            End If

            '選択送信リストを取得する
            ret = GetSendData()
            If ret = False Then
                Return False
            End If

            '対象物件の種別名情報を取得する
            ret = GetSyubetuName()
            If ret = False Then
                Return False
            End If

            '顧客の希望沿線・駅を取得する
            ret = GetTrainStation()
            If ret = False Then
                Return False
            End If

            '顧客の希望沿線を取得する
            ret = GetTrain()
            If ret = False Then
                Return False
            End If

            '顧客の希望駅を取得する
            ret = GetStation()
            If ret = False Then
                Return False
            End If

            '接続を閉じる
            clsDB.CloseDB(Cn)

            '読取専用アクセス可能なマスタテーブルを取得
            Cn = clsDB.OpenDB(True)
            If Cn Is Nothing Then
                Return False
            End If

            '送信元アカウント情報を取得する
            ret = GetAccount()
            If ret = False Then
                Return False
            End If

            Return True
        Catch ex As Exception
            ' An exception from any step disposes every table loaded so far. Each loader's own
            ' Catch has already cleaned up its own table, so the caller sees all tables as
            ' Nothing.
            cLog.WriteLog("【Initialize】" & ex.Message.ToString)

            'オブジェクトの後始末
            If Not DtCust Is Nothing Then
                DtCust.Dispose()
                DtCust = Nothing
            End If
            If Not DtSendData Is Nothing Then
                DtSendData.Dispose()
                DtSendData = Nothing
            End If
            If Not DtSyubetu Is Nothing Then
                DtSyubetu.Dispose()
                DtSyubetu = Nothing
            End If
            If Not DtTrainStation Is Nothing Then
                DtTrainStation.Dispose()
                DtTrainStation = Nothing
            End If
            If Not DtTrain Is Nothing Then
                DtTrain.Dispose()
                DtTrain = Nothing
            End If
            If Not DtStation Is Nothing Then
                DtStation.Dispose()
                DtStation = Nothing
            End If
            If Not DtAccount Is Nothing Then
                DtAccount.Dispose()
                DtAccount = Nothing
            End If

            Return False
        Finally
            ' Runs on every exit path, including the early Return False branches. It is skipped
            ' only when the last OpenDB call returned Nothing.
            If Not Cn Is Nothing Then
                '接続を閉じる
                clsDB.CloseDB(Cn)
            End If
        End Try

    End Function

    ''' <summary>
    ''' 未送信の方の顧客情報を取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCust() As Boolean
        Try
            If Cn Is Nothing Then
                Return False
            End If
            ' The customer master's table name is completed with SelectNumString. The INNER JOIN
            ' yields one row per send-list entry whose customer exists, so a customer with three
            ' list entries appears three times.
            DtCust = clsDB.GetData(Cn, "選択送信リスト INNER JOIN 顧客マスタ" & cIniString.SelectNumString & " ON 顧客マスタ" & cIniString.SelectNumString & ".顧客番号 = 選択送信リスト.顧客番号", _
                                   "選択送信リスト.顧客番号, 顧客コード, 氏名, Email, Email送信, Email2, Email送信2, Email3, Email送信3, " _
                                 & "携帯Email, 携帯送信, 携帯Email2, 携帯送信2, 携帯Email3, 携帯送信3, 担当者, 勤務先, 部署名, 役職, 接客履歴")
            If DtCust Is Nothing Then
                Return False
            End If

            Return True
        Catch ex As Exception
            cLog.WriteLog("【GetCust】" & ex.Message.ToString)

            'オブジェクトの後始末
            If Not DtCust Is Nothing Then
                DtCust.Dispose()
                DtCust = Nothing
            End If

            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' 選択送信リストを取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSendData() As Boolean
        Try
            If Cn Is Nothing Then
                Return False
            End If
            ' Loads the whole send list, with no filter or ordering.
            DtSendData = clsDB.GetData(Cn, "選択送信リスト")
            If DtSendData Is Nothing Then
                Return False
            End If

            Return True
        Catch ex As Exception
            cLog.WriteLog("【GetSendData】" & ex.Message.ToString)

            'オブジェクトの後始末
            If Not DtSendData Is Nothing Then
                DtSendData.Dispose()
                DtSendData = Nothing
            End If

            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' 対象物件の種別名情報を取得する
    ''' </summary>
    ''' <returns>種別名情報</returns>
    ''' <remarks></remarks>
    Private Function GetSyubetuName() As Boolean
        Try
            If Cn Is Nothing Then
                Return False
            End If
            ' The ORDER BY is passed inside the table argument, so rows come back sorted by type
            ' number.
            DtSyubetu = clsDB.GetData(Cn, "B_種別マスタ ORDER BY 種別番号")
            If DtSyubetu Is Nothing Then
                Return False
            End If

            Return True
        Catch ex As Exception
            cLog.WriteLog("【GetSyubetuName】" & ex.Message.ToString)

            'オブジェクトの後始末
            If Not DtSyubetu Is Nothing Then
                DtSyubetu.Dispose()
                DtSyubetu = Nothing
            End If

            Return False
        Finally

        End Try
    End Function
    ''' <summary>
    ''' 顧客の希望沿線・駅を取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTrainStation() As Boolean
        Try
            If Cn Is Nothing Then
                Return False
            End If
            ' Sorted first by line display order and then by station display order. Each station
            ' row carries its line's name and the line's rank as 沿線表示順位, because the station
            ' columns come through 駅名マスタ.*.
            DtTrainStation = clsDB.GetData(Cn, "沿線マスタ.表示順位 AS 沿線表示順位, 沿線マスタ.沿線名, 駅名マスタ.*", "沿線マスタ", "INNER JOIN 駅名マスタ ON 沿線マスタ.沿線番号 = 駅名マスタ.沿線番号 ORDER BY 沿線マスタ.表示順位, 駅名マスタ.表示順位")
            If DtTrainStation Is Nothing Then
                Return False
            End If

            Return True
        Catch ex As Exception
            cLog.WriteLog("【GetTrainStation】" & ex.Message.ToString)

            'オブジェクトの後始末
            If Not DtTrainStation Is Nothing Then
                DtTrainStation.Dispose()
                DtTrainStation = Nothing
            End If

            Return False
        Finally

        End Try
    End Function
    ''' <summary>
    ''' 顧客の希望沿線を取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetTrain() As Boolean
        Try
            If Cn Is Nothing Then
                Return False
            End If
            ' Lines in display order, independent of the combined line-station table above.
            DtTrain = clsDB.GetData(Cn, "沿線マスタ ORDER BY 表示順位")
            If DtTrain Is Nothing Then
                Return False
            End If

            Return True
        Catch ex As Exception
            cLog.WriteLog("【GetTrain】" & ex.Message.ToString)

            'オブジェクトの後始末
            If Not DtTrain Is Nothing Then
                DtTrain.Dispose()
                DtTrain = Nothing
            End If

            Return False
        Finally

        End Try
    End Function
    ''' <summary>
    ''' 顧客の希望駅を取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetStation() As Boolean
        Try
            If Cn Is Nothing Then
                Return False
            End If
            ' Stations are grouped by line number and ordered within each line by display order.
            DtStation = clsDB.GetData(Cn, "駅名マスタ ORDER BY 沿線番号, 表示順位")
            If DtStation Is Nothing Then
                Return False
            End If

            Return True
        Catch ex As Exception
            cLog.WriteLog("【GetStation】" & ex.Message.ToString)

            'オブジェクトの後始末
            If Not DtStation Is Nothing Then
                DtStation.Dispose()
                DtStation = Nothing
            End If

            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' 送信元アカウント情報を取得する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetAccount() As Boolean
        Try
            If Cn Is Nothing Then
                Return False
            End If
            ' Restricts the account master to the configured sender number. If no row matches, the
            ' empty table is not Nothing, so this still returns True.
            DtAccount = clsDB.GetData(Cn, "メールアカウントマスタ WHERE 番号 = " & cIniString.Config.SenderAccountNo)
            If DtAccount Is Nothing Then
                Return False
            End If

            Return True
        Catch ex As Exception
            cLog.WriteLog("【GetAccount】" & ex.Message.ToString)

            'オブジェクトの後始末
            If Not DtAccount Is Nothing Then
                DtAccount.Dispose()
                DtAccount = Nothing
            End If

            Return False
        End Try
    End Function

    ''' <summary>
    ''' 選択送信リストから送信する物件を読み込む
    ''' </summary>
    ''' <param name="CustNum">顧客番号</param>
    ''' <param name="IncludeNum">送信含み枚数</param>
    ''' <returns>物件データ</returns>
    ''' <remarks></remarks>
    Public Function GetEstateFromCust(ByVal lCn As OleDbConnection, ByVal CustNum As Integer, ByVal IncludeNum As Integer, ByVal Category As Integer, ByVal PublishCount As Integer, ByVal Order As String) As DataTable
        ' Stays Nothing if GetData throws, so the Catch disposes only a table that was actually
        ' assigned.
        Dim dt As DataTable = Nothing
        Try
            ' Uses the caller's connection rather than Cn, because Cn is closed after Initialize.
            If lCn Is Nothing Then
                Return Nothing
            End If

            '物件を取得する
            dt = clsDB.GetData(lCn, _
                                   "TOP " & PublishCount & " B_物件.*, 選択送信リスト.希望番号, Q_元付業者.*, 送信済みリスト" & cIniString.SelectNumString & ".価格変更送信回数", _
                                   "(((B_物件", _
                                   "INNER JOIN 選択送信リスト ON B_物件.物件番号 = 選択送信リスト.物件番号) LEFT OUTER JOIN Q_元付業者 ON B_物件.元付業者No = Q_元付業者.元付業者番号) LEFT OUTER JOIN Q_客付業者 ON B_物件.客付業者No = Q_客付業者.客付業者番号) LEFT OUTER JOIN " & _
                                   "(SELECT * FROM 送信済みリスト" & cIniString.SelectNumString & " WHERE 顧客番号 = " & CustNum & ") AS 送信済みリスト" & cIniString.SelectNumString & " ON B_物件.物件番号 = 送信済みリスト" & cIniString.SelectNumString & ".物件番号 " & _
                                   "WHERE 選択送信リスト.顧客番号 = " & CustNum & " AND 選択送信リスト.希望番号 <= " & IncludeNum & " AND 選択送信リスト.カテゴリ = " & Category & Order)

            ' An empty table means the customer has no qualifying entries in this category.
            ' Nothing means no connection or a failed query.
            Return dt
        Catch ex As Exception
            cLog.WriteLog("【GetEstateFromCust】" & ex.Message.ToString)

            'オブジェクトの後始末
            If Not dt Is Nothing Then
                dt.Dispose()
                dt = Nothing
            End If

            Return Nothing
        Finally
        End Try
    End Function
    ''' <summary>
    ''' 物件番号から物件情報を取得する
    ''' </summary>
    ''' <param name="EstateNum">物件番号</param>
    ''' <returns>物件データ</returns>
    ''' <remarks></remarks>
    Public Function GetEstateFromNum(ByVal lCn As OleDbConnection, ByVal EstateNum As Integer) As DataTable
        Dim dt As DataTable = Nothing
        Try
            If lCn Is Nothing Then
                Return Nothing
            End If

            '物件を取得する
            dt = clsDB.GetData(lCn, "B_物件 WHERE 物件番号 = " & EstateNum)

            Return dt
        Catch ex As Exception
            cLog.WriteLog("【GetEstateFromNum】" & ex.Message.ToString)

            'オブジェクトの後始末
            If Not dt Is Nothing Then
                dt.Dispose()
                dt = Nothing
            End If

            Return Nothing
        Finally
        End Try
    End Function


#Region " IDisposable Support "
    ''' <summary>
    ''' Set after the first Dispose call, so later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean = False        ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Neither branch releases anything: the DataTables and Cn are left untouched, and only the
        ' flag changes.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Dispose(True)
        ' Called after Dispose(True) so that a finalizer, if one is ever added, does not repeat
        ' the cleanup.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region
End Class
