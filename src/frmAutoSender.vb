' Runs one unattended mail-sending job from command-line arguments, guarded by a shared lock file
' so that only one machine sends at a time. On show, the form claims or takes over the lock,
' starts a worker that rewrites the lock every ten seconds, loads settings, templates and send
' data, then starts the sending worker. Progress events from clsMailCreate arrive on the worker
' thread and are marshalled to the labels and progress bars through Invoke. Closing the form stops
' both workers, deletes the lock only if this instance wrote it, and disposes the helper objects,
' with the log disposed last.
Imports System.Runtime.InteropServices

Public Class frmAutoSender
    ''' <summary>
    ''' Created in ProcStart and shared with the sending worker; they stay Nothing if startup stops
    ''' early, which is why FormClosing checks each one before disposing it.
    ''' </summary>
    Dim cHinagata As clsHinagata
    Dim cIniString As clsIniString
    Dim cSendData As clsSendData
    ''' <summary>
    ''' Set in Load to a file named Interlock in the startup folder; every lock routine reads,
    ''' writes or deletes this one path.
    ''' </summary>
    Dim LockFileName As String = ""
    Dim cLog As clsLog
    ''' <summary>
    ''' Becomes True only after this instance has written its own time stamp, so closing never
    ''' deletes a lock held by another machine.
    ''' </summary>
    Dim Locked As Boolean = False

#Region "Win API"
    ' タスクバーボタンを点滅させるための定義

    ' 点滅条件
    Private Const FLASHW_CAPTION As Integer = 1
    Private Const FLASHW_TRAY As Integer = 2
    ''' <summary>
    ''' Equals FLASHW_CAPTION Or FLASHW_TRAY (1 Or 2), flashing both the caption and the taskbar
    ''' button.
    ''' </summary>
    Private Const FLASHW_ALL As Integer = 3

    'FlashWindowEx関数を使用できるようにする
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure FLASHWINFO
        Dim cbSize As Integer         ' この構造体のサイズ
        Dim hWnd As IntPtr            ' フラッシュする対象のウィンドウハンドル
        Dim dwFlags As Integer        ' 点滅条件
        Dim uCount As Integer         ' 点滅回数
        Dim dwTimeout As Integer      ' フラッシュの間隔
    End Structure

    ''' <summary>
    ''' The structure is passed ByRef, so the API receives a pointer to it; cbSize must be filled
    ''' before the call.
    ''' </summary>
    Private Declare Function FlashWindowEx Lib "User32.dll" _
        (ByRef pfwi As FLASHWINFO) As Integer
#End Region

#Region "フォームイベント"
    Private Sub frmAutoSender_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.lblSendCust.Text = ""
        Me.lblSendCount.Text = ""

        ' Must run before Shown, because ProcStart and every lock routine use this path.
        LockFileName = Application.StartupPath & "\" & "Interlock"

        cLog = New clsLog("AutoSenderLog.txt", False)
        cLog.WriteLog("【frmAutoSender_Load】起動")
    End Sub

    Private Sub frmAutoSender_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Dim strArg As System.Collections.Generic.IList(Of String)
        ' My.Application.CommandLineArgs excludes the program path, so items 1 to 4 are the fifth
        ' to second arguments and item 0 is not used here.
        strArg = My.Application.CommandLineArgs()

        ' Four or fewer arguments would leave item 4 out of range, so the form closes before any
        ' lock is taken.
        If strArg.Count <= 4 Then
            MessageBox.Show("情報が不足しています。", "自動送信停止", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()
        Else
            ProcStart(strArg.Item(1), strArg.Item(2), strArg.Item(3), strArg.Item(4))
        End If
    End Sub

    Private Sub frmAutoSender_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Choosing Yes falls through to the cancel code below; No keeps the form open.
        If bwSend.IsBusy = True Then
            Select Case MessageBox.Show("送信処理中です。" & vbCrLf & "送信処理を中止しますか？", "送信処理中", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                Case System.Windows.Forms.DialogResult.Yes
                Case System.Windows.Forms.DialogResult.No
                    e.Cancel = True
                    Exit Sub
            End Select

            ' DoEvents keeps the UI thread pumping messages, so Invoke calls from the worker can
            ' finish and the posted completion can clear IsBusy; without it this wait loop would
            ' never end.
            Application.DoEvents()
            bwSend.CancelAsync()
            Threading.Thread.Sleep(100)
            Do While bwSend.IsBusy = True
                Application.DoEvents()
                bwSend.CancelAsync()
                Threading.Thread.Sleep(100)
            Loop
        End If

        If bwLockFile.IsBusy = True Then
            Application.DoEvents()
            bwLockFile.CancelAsync()
            Threading.Thread.Sleep(100)
        End If

        ' The lock worker checks for cancellation every 100 ms, so this loop normally ends after a
        ' few passes.
        Do While bwLockFile.IsBusy = True
            Application.DoEvents()
            bwLockFile.CancelAsync()
            Threading.Thread.Sleep(100)
        Loop

        ' The lock is deleted only after its refresh worker has stopped, so the worker cannot
        ' recreate the file after deletion.
        If Me.Locked = True Then
            LockFileDelete()
        End If

        cLog.WriteLog("【frmAutoSender_FormClosing】終了")

        If cHinagata IsNot Nothing Then
            cHinagata.Dispose()
        End If

        If cIniString IsNot Nothing Then
            cIniString.Dispose()
        End If

        If cSendData IsNot Nothing Then
            cSendData.Dispose()
        End If

        ' The log is disposed last because the steps above may still write to it.
        If cLog IsNot Nothing Then
            cLog.Dispose()
        End If
    End Sub
#End Region

#Region "ボタン制御"
    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        Select Case MessageBox.Show("メール送信を中止しますか？", "メール送信中止", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
            Case System.Windows.Forms.DialogResult.Yes
                'メール送信処理を中止
                bwSend.CancelAsync()
        End Select
    End Sub
#End Region

#Region "自動送信処理"
    Private Sub ProcStart(ByVal SelectNum As String, ByVal UniqueName As String, ByVal PopPass As String, ByVal SmtpPass As String)

        ' With an existing lock, the run goes ahead only if its time stamp is stale; with no lock,
        ' an empty file is created first. Either way the write below puts in this run's time stamp
        ' and name.
        If LockFileExists() = True Then
            '排他ロック中
            cLog.WriteLog("【ProcStart】ロックファイル有")
            If LockFileCheck() = False Then
                cLog.WriteLog("【ProcStart】排他ロック中")
                MessageBox.Show("他のPCが自動送信中の為実行できません。", "排他ロック中", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.Close()
                Exit Sub
            End If
        Else
            cLog.WriteLog("【ProcStart】ロックファイル無")
            If LockFileCreate() = False Then
                cLog.WriteLog("【ProcStart】排他ロック失敗")
                MessageBox.Show("自動送信処理の排他ロックに失敗しました。", "排他ロック失敗", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.Close()
                Exit Sub
            End If
        End If

        If LockFileWrite(UniqueName) = False Then
            cLog.WriteLog("【ProcStart】排他ロック失敗")
            MessageBox.Show("自動送信処理の排他ロックに失敗しました。", "排他ロック失敗", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()
            Exit Sub
        End If

        ' From here on the lock belongs to this instance, so any Me.Close below deletes it through
        ' FormClosing.
        Me.Locked = True
        ' The refresh worker starts before settings are loaded, so the lock stays fresh even while
        ' the loads below take time.
        Me.bwLockFile.RunWorkerAsync(UniqueName)

        Try
            cIniString = New clsIniString
            cIniString.cLog = Me.cLog
            ' A non-numeric first argument makes CInt throw, which lands in the Catch below.
            cIniString.SelectNum = CInt(SelectNum)
            cIniString.UniqueName = UniqueName
            cIniString.PopPass = PopPass
            cIniString.SmtpPass = SmtpPass

            ' The order matters: templates and send data both read cIniString, so settings must
            ' load first.
            If cIniString.GetIni() = False Then
                MessageBox.Show("送信設定の取得に失敗しました。" & vbCrLf & "処理を中止します。", "データ取得失敗", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.Close()
                Exit Sub
            End If

            cHinagata = New clsHinagata
            cHinagata.cLog = Me.cLog
            cHinagata.cIniString = cIniString
            If cHinagata.Initialize() = False Then
                MessageBox.Show("ひな形・署名の取得に失敗しました。" & vbCrLf & "処理を中止します。", "データ取得失敗", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.Close()
                Exit Sub
            End If

            cSendData = New clsSendData
            cSendData.cLog = Me.cLog
            cSendData.cIniString = cIniString
            If cSendData.Initialize() = False Then
                MessageBox.Show("送信データの取得に失敗しました。" & vbCrLf & "処理を中止します。", "データ取得失敗", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.Close()
                Exit Sub
            End If

            Me.bwSend.RunWorkerAsync()

        Catch ex As Exception
            cLog.WriteLog("【ProcStart】" & ex.Message.ToString)

            ' If sending already started, the form is not closed here, because
            ' bwSend_RunWorkerCompleted closes it once cancellation finishes.
            If bwSend.IsBusy = True Then
                Application.DoEvents()
                bwSend.CancelAsync()
                Threading.Thread.Sleep(100)
            End If

            MessageBox.Show("送信処理中にエラーが発生しました。" & vbCrLf & "処理を中止します。", "送信エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)

            If bwSend.IsBusy = True Then
                Application.DoEvents()
                bwSend.CancelAsync()
                Threading.Thread.Sleep(100)
            Else
                Me.Close()
            End If

        Finally
        End Try
    End Sub

    ''' <summary>
    ''' WithEvents attaches the Handles cMailCreate.* handlers each time a new instance is assigned
    ''' in bwSend_DoWork.
    ''' </summary>
    Private WithEvents cMailCreate As clsMailCreate

    '送信
    Private Sub bwSend_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwSend.DoWork
        ' Runs on a worker thread; the objects built in ProcStart are handed to clsMailCreate, and
        ' the worker and event args are passed on to StartProc.
        Dim bw As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)

        cMailCreate = New clsMailCreate

        Try
            cLog.WriteLog("【bwSend_DoWork】送信スレッド開始")

            cMailCreate.cLog = Me.cLog
            cMailCreate.cHinagata = Me.cHinagata
            cMailCreate.cIniString = Me.cIniString
            cMailCreate.cSendData = Me.cSendData

            If cMailCreate.StartProc(bw, e) = False Then
                '異常終了
                e.Result = "送信処理でエラーが発生しました。"
            Else
                '正常終了
                e.Result = "送信処理が完了しました。"
            End If

            ' An empty name makes CustSendChange clear the customer label once sending ends.
            Invoke(New CustSendChangeDelegate(AddressOf CustSendChange), "")


        Catch ex As Exception
            cLog.WriteLog("【bwSend_DoWork】" & ex.Message.ToString)
            e.Result = "送信処理でエラーが発生しました。"
        Finally
            ' The field is disposed and cleared in every case, including after an exception.
            cMailCreate.Dispose()
            cMailCreate = Nothing
        End Try
    End Sub

    '送信完了
    Private Sub bwSend_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwSend.RunWorkerCompleted

        'タスクバーアイコンを点滅するよう設定
        Dim cfi As FLASHWINFO

        'FLASHWINFO構造体のcbSizeメンバをこの構造体のサイズに、hwndメンバを
        '点滅するウィンドウのハンドルに、uCountメンバを点滅回数に、uTimeoutメンバを
        '間隔（ms単位。0ならデフォルト）にそれぞれ設定する
        cfi = New FLASHWINFO()
        ' Windows checks cbSize against the real structure size, so it is taken from
        ' Marshal.SizeOf rather than written as a number.
        cfi.cbSize = System.Runtime.InteropServices.Marshal.SizeOf(cfi)
        cfi.hWnd = Me.Handle
        cfi.dwFlags = FLASHW_ALL
        cfi.uCount = 5
        cfi.dwTimeout = 0

        'FlashWindowEx関数を呼ぶ
        FlashWindowEx(cfi)

        ' When the worker was cancelled, reading e.Result throws, so the result text is shown only
        ' in the other branch.
        If e.Cancelled = True Then
            '送信キャンセル
            cLog.WriteLog("【bwSend_RunWorkerCompleted】送信キャンセル")
            MessageBox.Show("送信処理が途中でキャンセルされました。", "送信キャンセル", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            cLog.WriteLog("【bwSend_RunWorkerCompleted】送信完了")
            ' e.Result is always one of the two strings set in bwSend_DoWork.
            MessageBox.Show(e.Result.ToString, "送信結果", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        '送信リザルト表示
        Select Case MessageBox.Show("送信結果を確認しますか？", "結果確認", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            Case System.Windows.Forms.DialogResult.Yes
                Using frm As New frmResult
                    frm.ShowDialog()
                End Using
            Case Else
        End Select

        ' Closing here goes through FormClosing, where bwSend is no longer busy, so the lock is
        ' released without a prompt.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Used with Invoke so that calls from the sending thread run on the UI thread that owns the
    ''' labels.
    ''' </summary>
    Public Delegate Sub CustSendChangeDelegate(ByVal CustName As String)
    Private Sub CustSendChange(ByVal CustName As String)
        If CustName <> "" Then
            Me.lblSendCust.Text = CustName & "　様向けメール送信中"
        Else
            Me.lblSendCust.Text = ""
        End If
    End Sub

    Private Sub cMailCreate_CustSendChange(ByVal CustName As String) Handles cMailCreate.CustSendChange
        ' This event is raised on the sending thread, and Invoke blocks that thread until the
        ' label has been updated.
        Invoke(New CustSendChangeDelegate(AddressOf CustSendChange), CustName)
    End Sub

    Public Delegate Sub ProgressChangeDelegate(ByVal min As Integer, ByVal max As Integer, ByVal value As Integer)
    Private Sub ProgressChange(ByVal min As Integer, ByVal max As Integer, ByVal value As Integer)
        Me.prgCust.Minimum = min
        Me.prgCust.Maximum = max
        ' Value must lie between Minimum and Maximum or the control throws; min 0, max 50, value
        ' 12 gives "12 送信済 / 50 対象顧客".
        Me.prgCust.Value = value
        Me.lblSendCount.Text = value.ToString() & " 送信済 / " & max.ToString & " 対象顧客"
    End Sub
    Public Delegate Sub ProgressZeroDelegate(ByVal CustCnt As Integer)
    Private Sub ProgressZero(ByVal CustCnt As Integer)
        ' Only Value is reset; Minimum and Maximum keep their last values.
        Me.lblSendCount.Text = "0 送信済/ " & CustCnt.ToString & " 対象顧客"
        Me.prgCust.Value = 0
    End Sub

    Private Sub cMailCreate_ProgressChange(ByVal min As Integer, ByVal max As Integer, ByVal value As Integer) Handles cMailCreate.ProgressChange
        Try
            ' An exception here, such as an out-of-range value, is logged instead of reaching the
            ' sending thread.
            Invoke(New ProgressChangeDelegate(AddressOf ProgressChange), min, max, value)
        Catch ex As Exception
            cLog.WriteLog("【cMailCreate_ProgressChange】" & ex.Message.ToString)
        End Try
    End Sub

    Private Sub cMailCreate_ProgressZero(ByVal CustCnt As Integer) Handles cMailCreate.ProgressZero
        Invoke(New ProgressZeroDelegate(AddressOf ProgressZero), CustCnt)
    End Sub

    Public Delegate Sub OneMailProgressChangeDelegate(ByVal min As Integer, ByVal max As Integer, ByVal value As Integer)
    Private Sub OneMailProgressChange(ByVal min As Integer, ByVal max As Integer, ByVal value As Integer)
        Me.prgOneMail.Minimum = min
        Me.prgOneMail.Maximum = max
        Me.prgOneMail.Value = value
        ' Logs each step, so a long mail gives one log line per progress event.
        cLog.WriteLog("【OneMailProgressChange】" & value & "/" & max)
    End Sub
    Public Delegate Sub OneMailProgressZeroDelegate()
    Private Sub OneMailProgressZero()
        Me.prgOneMail.Value = 0
    End Sub

    ''' <summary>
    ''' Works like cMailCreate_ProgressChange, but for the progress of a single mail.
    ''' </summary>
    Private Sub cMailCreate_OneMailProgressChange(ByVal min As Integer, ByVal max As Integer, ByVal value As Integer) Handles cMailCreate.OneMailProgressChange
        Try
            Invoke(New OneMailProgressChangeDelegate(AddressOf OneMailProgressChange), min, max, value)
        Catch ex As Exception
            cLog.WriteLog("【cMailCreate_OneMailProgressChange】" & ex.Message.ToString)
        End Try
    End Sub

    Private Sub cMailCreate_OneMailProgressZero() Handles cMailCreate.OneMailProgressZero
        Invoke(New OneMailProgressZeroDelegate(AddressOf OneMailProgressZero))
    End Sub
#End Region

#Region "排他ロック制御"
    Private Function LockFileExists() As Boolean
        Return System.IO.File.Exists(LockFileName)
    End Function

    ''' <summary>
    ''' Returns True when the lock is stale enough to take over. For example, a time stamp of
    ''' 10:00:00 checked at 10:06:00 gives 360 s &gt; 300, so True; checked at 10:04:00 it gives 240
    ''' s, so False.
    ''' </summary>
    Private Function LockFileCheck() As Boolean
        Dim arrLine As String()
        Dim dateCheck As Date
        Dim tSpan As TimeSpan

        ' The lock file holds the time stamp on its first line and the sender's name on the
        ' second. A file without a time stamp is dated by its last write.
        arrLine = Split(LockFileRead(), vbCrLf)
        ' An unreadable or empty file gives a one-element array holding "", so arrLine(0) is
        ' always safe to read.
        If IsDate(arrLine(0)) Then dateCheck = CDate(arrLine(0)) Else dateCheck = System.IO.File.GetLastWriteTime(LockFileName)

        tSpan = Now - dateCheck
        If tSpan.TotalSeconds > 300 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function LockFileCreate() As Boolean
        Dim Success As Boolean = True

        Try
            Dim fileStr As System.IO.FileStream
            '排他書込みファイルを作成
            fileStr = System.IO.File.Create(LockFileName)
            If fileStr IsNot Nothing Then
                'ファイル閉じる
                fileStr.Close()
                fileStr.Dispose()
            End If
        Catch ex As Exception
            cLog.WriteLog("【LockFileCreate】" & ex.Message.ToString)
            Success = False
        Finally
        End Try

        Return Success
    End Function

    Private Function LockFileRead() As String
        Dim Ret As String = ""
        Try
            ' Read as Shift_JIS to match LockFileWrite; any failure returns "", and LockFileCheck
            ' then uses the file's write time.
            Dim reader As New System.IO.StreamReader(LockFileName, _
                System.Text.Encoding.GetEncoding("shift_jis"))

            Try
                Ret = reader.ReadToEnd()

            Catch ex As Exception
                cLog.WriteLog("【LockFileRead】" & ex.Message.ToString)
                Ret = ""
            Finally
                If reader IsNot Nothing Then
                    'ファイル閉じる
                    reader.Close()
                    reader.Dispose()
                End If
            End Try

        Catch ex As Exception
            cLog.WriteLog("【LockFileRead】" & ex.Message.ToString)
            Ret = ""
        Finally
        End Try

        Return Ret
    End Function

    Private Function LockFileWrite(ByVal UniqueName As String) As Boolean
        Dim Ret As Boolean = True
        Try
            ' Append is False, so each call replaces the whole file with a single time stamp and
            ' name.
            Dim writer As New System.IO.StreamWriter(LockFileName, False, _
                System.Text.Encoding.GetEncoding("shift_jis"))

            Try
                ' This layout of date, CRLF, then name is what LockFileCheck splits on vbCrLf.
                writer.Write(Format(Now, "yyyy/MM/dd HH:mm:ss").ToString & vbCrLf & UniqueName)

            Catch ex As Exception
                cLog.WriteLog("【LockFileWrite】" & ex.Message.ToString)
                Ret = False
            Finally
                If writer IsNot Nothing Then
                    'ファイル閉じる
                    writer.Close()
                    writer.Dispose()
                End If
            End Try

        Catch ex As Exception
            cLog.WriteLog("【LockFileWrite】" & ex.Message.ToString)
            Ret = False
        Finally
        End Try

        Return Ret
    End Function

    Private Sub LockFileDelete()
        Dim RetryCnt As Integer = 0

        ' Each failed delete is retried at once, up to ten attempts in all; for example, three
        ' failures and then a success make four passes before Exit Do.
        Do
            Try
                RetryCnt += 1
                If LockFileExists() = True Then
                    System.IO.File.Delete(LockFileName)
                End If
            Catch ex As Exception
                cLog.WriteLog("【LockFileDelete】" & ex.Message.ToString)
                If RetryCnt < 10 Then
                    Continue Do
                Else
                    MessageBox.Show("排他ロックの解除に失敗しました。", "ロック解除失敗", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Finally
            End Try
            Exit Do
        Loop

    End Sub

    '排他制御ファイル更新スレッド
    Private Sub bwLockFile_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwLockFile.DoWork
        ' Runs for the life of the job and stops only when cancelled.
        Dim bw As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        Dim LoopCnt As Integer = 0
        Dim UniqueName As String = e.Argument.ToString

        cLog.WriteLog("【bwLockFile_DoWork】ロックファイルスレッド開始")

        Do While True
            If bw.CancellationPending = True Then
                e.Cancel = True
                Exit Do
            Else
                ' Cancellation is checked every 100 ms, while the rewrite below runs every 100
                ' passes, about every ten seconds, well inside the 300-second limit that
                ' LockFileCheck uses.
                Threading.Thread.Sleep(100)
                LoopCnt += 1
                If LoopCnt >= 100 Then
                    ' The result is ignored, so a failed refresh is only logged and the loop goes
                    ' on.
                    Call LockFileWrite(UniqueName)
                    LoopCnt = 0
                End If
            End If
        Loop
    End Sub

    '排他制御ファイル更新スレッド完了
    Private Sub bwLockFile_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwLockFile.RunWorkerCompleted
    End Sub
#End Region
End Class
