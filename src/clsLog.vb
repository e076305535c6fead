''' <summary>
''' Keeps a text log file in the application's startup folder, read and written as Shift JIS. The
''' constructor makes sure the file exists, optionally empties it, and loads its contents into
''' LogText. WriteLog puts each new entry at the top and rewrites the whole file from LogText,
''' capping it at about 1000 lines. WriteResult appends lines to the end of the file and does not
''' touch LogText.
''' </summary>
Public Class clsLog
    Implements IDisposable
    Private LogFile As String
    Public LogText As String = ""

    Public Sub New(ByVal FileName As String, Optional ByVal Delete As Boolean = False)
        ' Every exception is swallowed, so construction completes even when the file cannot be
        ' created or read.
        Try
            LogFile = FileName
            If Not LogFileExists() Then
                LogFileCreate()
            Else
                ' Delete matters only for an existing file, which is removed and then recreated
                ' empty.
                If Delete = True Then
                    LogFileDelete()
                    LogFileCreate()
                End If
            End If
            ' WriteLog splits LogText, which stays empty when this read fails.
            LogFileRead()
        Catch ex As Exception

        End Try
    End Sub

    Public Sub WriteLog(ByVal strLog As String) '★ログを書き込みます
        ' Splitting on CR alone leaves each LF at the start of the next piece, so rejoining the
        ' pieces with CR restores CRLF. For example, "a" CRLF "b" splits into "a" and LF "b".
        Dim rLine As String() = LogText.Split(Chr(13))
        Dim strWrite As String
        Dim i As Integer

        ' With 1000 or more pieces, only pieces 0 through 998 are kept after the new entry, so the
        ' oldest lines drop off.
        If rLine.Length >= 1000 Then
            strWrite = strLog & vbCrLf
            i = 0
            Do
                If i > 0 Then strWrite = strWrite & vbCr
                strWrite = strWrite & rLine(i)
                i = i + 1
                If i > 998 Then Exit Do
            Loop
        Else
            strWrite = strLog & vbCrLf & LogText
        End If

        ' The timestamp is added only to the new entry; older lines keep their own.
        strWrite = Now() & " " & strWrite

        '書き込み
        LogFileWrite(strWrite)
        ' LogText mirrors the file so that the next call builds on it. Lines appended by
        ' WriteResult are not in LogText, so the next WriteLog rewrites the file without them.
        LogText = strWrite
    End Sub

    Private Function LogFileExists() As Boolean 'ファイルが存在するかチェックします
        Return (System.IO.File.Exists(Application.StartupPath & "\" & LogFile))
    End Function

    Private Function LogFileCreate() As Boolean '新しいファイルを作成します
        LogFileCreate = True
        Dim fs As System.IO.FileStream
        Try
            'ファイルを新規作成
            fs = System.IO.File.Create(Application.StartupPath & "\" & LogFile)
            '後始末
            If Not fs Is Nothing Then
                fs.Close()
                fs.Dispose()
            End If
        Catch ex As Exception
            LogFileCreate = False
        End Try
    End Function

    Private Function LogFileRead() As Boolean '★ファイル内容を読み込みます
        Try
            'StreamReaderで読み込む（Shift JISで読み込む）
            Using sr As New System.IO.StreamReader( _
                    Application.StartupPath & "\" & LogFile, _
                    System.Text.Encoding.GetEncoding("shift_jis"))
                '内容をすべて読み込む
                Try
                    LogText = sr.ReadToEnd()
                Catch ex As Exception
                    Return False
                Finally

                End Try
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function LogFileWrite(ByVal strWrite As String) As Boolean '★ログを書き込みます
        LogFileWrite = True
        'StreamWriterを作成（Shift JIS）
        Try
            ' The False argument overwrites the file, which is why WriteLog passes the full text
            ' every time.
            Using sw As New System.IO.StreamWriter( _
                    Application.StartupPath & "\" & LogFile, False, System.Text.Encoding.GetEncoding("shift_jis"))
                Try
                    '書き込む
                    sw.Write(strWrite)
                Catch ex As Exception
                    LogFileWrite = False
                End Try
            End Using
        Catch ex As Exception
            LogFileWrite = False
        End Try
    End Function

    Public Function WriteResult(ByVal strWrite As String, Optional ByVal ClockingOn As Boolean = True) As Boolean '累積追加します
        WriteResult = True
        'StreamWriterを作成（Shift JIS）
        Try
            ' The True argument appends, so earlier content stays in place and no line cap
            ' applies.
            Using sw As New System.IO.StreamWriter( _
                Application.StartupPath & "\" & LogFile, True, System.Text.Encoding.GetEncoding("shift_jis"))
                Try
                    If ClockingOn = True Then
                        '書き込む
                        sw.Write(Now() & " " & strWrite & vbCrLf)
                    Else
                        sw.Write(strWrite & vbCrLf)
                    End If
                Catch ex As Exception
                    WriteResult = False
                End Try
            End Using
        Catch ex As Exception
            WriteResult = False
        End Try
    End Function

    Private Sub LogFileDelete()
        Try
            System.IO.File.Delete(Application.StartupPath & "\" & LogFile)
        Catch ex As Exception
            ' After a failure the constructor still calls LogFileCreate.
            MessageBox.Show("ログ", "ログ", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Me.disposedValue = False Then
            If disposing Then

            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Visual Basic によって追加されたコード。誤ったコード化を防ぐ目的でここに移動。
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードで Dispose(ByVal disposing As Boolean) を上のオーバーロードに入れます。
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region
End Class
