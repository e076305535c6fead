<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What every test lays in its own output folder (the program's folder when tests run): the
''' databases made from the shipped schema with a few rows, Shift_JIS INI files, an SMTP server on
''' loopback that keeps each mail in a Maildir; and the program's own objects, joined as
''' frmAutoSender.ProcStart and bwSend_DoWork join them.
''' </summary>
Friend Module World
    ''' <summary>
    ''' Tests run in the program's own folder, so the program finds the INI files, databases and
    ''' schema where it looks for them.
    ''' </summary>
    Friend ReadOnly Folder As String = Application.StartupPath
    Friend ReadOnly Maildir As String = Path.Combine(Folder, "maildir")
    Friend ReadOnly SJIS As Encoding = Encoding.GetEncoding("shift_jis")
    ''' <summary>
    ''' The server is started once and shared by all tests. It is killed at process exit.
    ''' </summary>
    Private Server As Process
    ''' <summary>
    ''' SmtpPort is set by StartServer before Lay inserts the account row that uses it.
    ''' </summary>
    Friend SmtpPort As Integer

    ''' <summary>The default listing-mail settings of the sender "name"; the given lines win.</summary>
    Friend Function SysMail(ParamArray Parameters() As String) As String
        ' The given lines go first in [Parameter]. Changing a [Property] value needs a Replace on
        ' the result, as SendTests does.
        Return "[Property]" & vbCrLf & "AutoReturn=75" & vbCrLf & "BccAddress=bcc@example.jp" & vbCrLf & "SendOpenConfirm=1" & vbCrLf &
            "[Parameter]" & vbCrLf & String.Join(vbCrLf, Parameters) & vbCrLf &
            "SenderAccountNo=1" & vbCrLf & "SendTimeSpan=0" & vbCrLf & "SendCategory0=1" & vbCrLf & "RequestMax=1" & vbCrLf
    End Function

    Friend Sub Ini(ByVal Name As String, ByVal Text As String)
        Directory.CreateDirectory(Path.Combine(Folder, "B_system"))
        ' dyn_srv.ini lives in the program folder; every other INI goes to B_system.
        File.WriteAllText(If(Name = "dyn_srv.ini", Path.Combine(Folder, Name), Path.Combine(Folder, "B_system", Name)), Text, SJIS)
    End Sub

    ''' <summary>
    ''' Mail picks the mail database. Values bind by position to each ?, and the empty name is not
    ''' used.
    ''' </summary>
    Friend Sub Exec(ByVal Sql As String, Optional ByVal Mail As Boolean = False, Optional ByVal Values As Object() = Nothing)
        Dim cn = clsDB.OpenDB(Mail)
        Using cmd = cn.CreateCommand()
            cmd.CommandText = Sql
            For Each Value As Object In If(Values, {})
                cmd.Parameters.AddWithValue("", Value)
            Next
            cmd.ExecuteNonQuery()
        End Using
        clsDB.CloseDB(cn)
    End Sub

    Friend Function Rows(ByVal Sql As String, Optional ByVal Mail As Boolean = False) As DataTable
        Dim cn = clsDB.OpenDB(Mail)
        Rows = clsDB.GetDataFromSql(cn, Sql)
        clsDB.CloseDB(cn)
    End Function

    ''' <summary>
    ''' An empty .mdb file is written first, so that opening the database finds a file. The schema
    ''' script then fills it.
    ''' </summary>
    Private Sub MakeDb(ByVal Name As String, ByVal Mail As Boolean)
        Directory.CreateDirectory(Path.Combine(Folder, "B_db"))
        File.WriteAllBytes(Path.Combine(Folder, "B_db", Name & ".mdb"), New Byte() {})
        Exec(File.ReadAllText(Path.Combine(Folder, "schema", Name & ".sql")), Mail)
    End Sub

    ''' <summary>
    ''' A fresh world: customer 1 (PC and mobile), customer 2 (PC only) and customer 3 (no
    ''' address) are to get listing 101 (戸建) and, for customer 1, listing 102 (マンション).
    ''' </summary>
    Friend Sub Lay()
        ' The server must start first, because SmtpPort is bound into the account row below.
        StartServer()
        For Each f As String In Directory.GetFiles(Path.Combine(Maildir, "new"))
            File.Delete(f)
        Next
        ' File.Delete raises no error for files already missing, so leftovers of any earlier test
        ' are cleared.
        For Each f As String In {"Interlock", "SendResult.txt", "SendResultSimple.txt", "SendResultCust.txt", "dyn_srv.ini"}
            File.Delete(Path.Combine(Folder, f))
        Next
        If Directory.Exists(Path.Combine(Folder, "B_log")) Then Directory.Delete(Path.Combine(Folder, "B_log"), True)
        If Directory.Exists(Path.Combine(Folder, "B_mail")) Then Directory.Delete(Path.Combine(Folder, "B_mail"), True)
        Ini("B_SysCfg.ini", "[Option]" & vbCrLf & "BCodeMode=0" & vbCrLf & "[Printer]" & vbCrLf & "Company=山田不動産" & vbCrLf &
            "Tel=03-1111-2222" & vbCrLf & "Email=info@example.jp" & vbCrLf & "[Area]" & vbCrLf & "TrainNm=沿線" & vbCrLf)
        Ini("B_SysDat.ini", "[System]" & vbCrLf & "Logging=0" & vbCrLf & "[CustomFixedProperty]" & vbCrLf & "TodayStyle=2" & vbCrLf &
            "[MatchingProperty]" & vbCrLf & "MailSendType=1" & vbCrLf & "CustHopeIn=1" & vbCrLf)
        Ini("B_SysHp.ini", "[HomePage]" & vbCrLf & "Syousai=http://hp.example.jp/" & vbCrLf & "NewUpDate=3" & vbCrLf)
        Ini("nameB_SysMail.ini", SysMail())
        MakeDb("B6ProDB", False)
        MakeDb("B6ProMailDB", True)
        Exec("INSERT INTO メールアカウントマスタ VALUES (1, '山田不動産', 'info@example.jp', '127.0.0.1', ?, 0, '127.0.0.1', 'info', '', 30)", True, {SmtpPort})
        ' char(13,10) puts a CRLF into template 1's body. Rows 1 to 6 cover PC and mobile, normal,
        ' change and signature templates.
        Exec("INSERT INTO 雛形署名マスタ VALUES (1, 1, 1, 2, 1, '[[ %顧客名% ]]様 新着物件のご案内', '[[ %顧客名% ]]様' || char(13,10) || '[[ %会社名% ]]です。');
            INSERT INTO 雛形署名マスタ VALUES (2, 1, 1, 11, 1, '物件情報変更のお知らせ', '[[ %顧客名% ]]様 変更のお知らせです。');
            INSERT INTO 雛形署名マスタ VALUES (3, 2, 1, -1, 1, '', '[[ %会社名% ]] TEL [[ %TEL% ]]');
            INSERT INTO 雛形署名マスタ VALUES (4, 1, 2, 2, 1, '携帯 新着物件', '[[ %顧客名% ]]様');
            INSERT INTO 雛形署名マスタ VALUES (5, 1, 2, 11, 1, '携帯 変更', '変更です。');
            INSERT INTO 雛形署名マスタ VALUES (6, 2, 2, -1, 1, '', '[[ %会社名% ]]');
            INSERT INTO 雛形説明マスタ VALUES (1, 1, 1, '【商談中】', 1), (2, 1, 1, '【成約】', 2), (3, 1, 1, '【売止め】', 3), (4, 1, 1, '【価格変更】', 0),
              (1, 2, 1, '商談中', 1), (2, 2, 1, '成約', 0), (3, 2, 1, '売止め', 2), (4, 2, 1, '価格変更', 3);
            INSERT INTO 顧客マスタ (顧客番号, 顧客コード, 氏名, Email, Email送信, 携帯Email, 携帯送信, 接客履歴) VALUES
              (1, 'C1', '山田太郎', 'taro@example.jp', 1, 'taro@mobile.example.jp', 1, '前の履歴'),
              (2, 'C2', '鈴木花子', 'hanako@example.jp', 1, '', 0, ''),
              (3, 'C3', '佐藤次郎', '', 0, 'jiro@mobile.example.jp', 0, '');
            INSERT INTO B_種別マスタ VALUES (0, '戸建'), (1, 'マンション'), (2, '土地');
            INSERT INTO Q_元付業者 VALUES (1, '元付商事', '03-9999-0000', '', '', '');
            INSERT INTO 選択送信リスト VALUES (1, 101, 1, 0), (1, 102, 1, 0), (2, 101, 1, 0), (3, 101, 1, 0);")
        ' The three values are: listing 101 built 40 months back, listing 101 registered today,
        ' and listing 102 built 314 months back.
        Exec("INSERT INTO B_物件 (物件番号, 物件コード, 物件分類, 種別, 種目, 物件名, 住所1, 住所2, 価格, 土地面積, 建物面積, 部屋数, 間取,
              地上階, 地下階, 階建, 西暦築年月, 引渡時期, 引渡年月, HP公開, 公開オプション, 登録日, 元付業者No) VALUES
              (101, 'K101', 0, 0, '新築戸建', '緑町の家', '東京都緑町', '1-2-3', 3980, 100, 80, 3, 'LDK', 2, 0, 2, ?, '相談', '2027/03/25', 1, 0, ?, 1),
              (102, 'M102', 1, 1, '中古マンション', 'グリーンハイツ', '東京都青町', '4-5', 2500, 0, 60, 2, 'LDK', 5, 1, 10, ?, '', '', 1, 1, '20/01/01', 0)", Values:={Format(Now.AddMonths(-40), "yyyy/MM"), Format(Now, "yy/MM/dd"), Format(Now.AddMonths(-314), "yyyy/MM")})
    End Sub

    Private Sub StartServer()
        If Server IsNot Nothing Then Exit Sub
        ' Port 0 lets the system pick a free loopback port. The listener is then stopped so the
        ' server can bind the same port.
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        SmtpPort = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
        For Each Sub_ As String In {"new", "cur", "tmp"}
            Directory.CreateDirectory(Path.Combine(Maildir, Sub_))
        Next
        ' aiosmtpd's Mailbox handler writes each mail into the Maildir and adds X-RcptTo with the
        ' envelope recipients, which Mails reads.
        Server = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:" & SmtpPort & " -c aiosmtpd.handlers.Mailbox " & Maildir) With {.UseShellExecute = False})
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() Server.Kill()
        ' The loop waits up to 100 × 100 ms = 10 s for the port to accept connections, and returns
        ' quietly if it never does.
        For i As Integer = 1 To 100
            Try
                Using Client As New Net.Sockets.TcpClient("127.0.0.1", SmtpPort)
                End Using
                Exit Sub
            Catch ex As Exception
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>The mails the server received, by envelope recipient.</summary>
    Friend Function Mails(ByVal Recipient As String) As List(Of MimeMessage)
        Mails = New List(Of MimeMessage)
        For Each f As String In Directory.GetFiles(Path.Combine(Maildir, "new"))
            Dim Message As MimeMessage = MimeMessage.Load(f)
            If Message.Headers("X-RcptTo").Contains(Recipient) Then Mails.Add(Message)
        Next
    End Function

    Friend Function Result(ByVal Name As String) As String
        Return File.ReadAllText(Path.Combine(Folder, Name), SJIS)
    End Function

    ''' <summary>Loads settings, templates and send data, then runs StartProc as bwSend_DoWork does.</summary>
    Friend Function Send(Optional ByVal Worker As BackgroundWorker = Nothing, Optional ByVal Cancel As Boolean = False) As Boolean
        ' The objects are joined in the order that StartProc needs: settings first, then templates
        ' and send data, which both read the settings.
        Dim cLog As New clsLog("AutoSenderLog.txt", False)
        Dim cIniString As New clsIniString With {.cLog = cLog, .SelectNum = 0, .UniqueName = "name", .PopPass = "-n", .SmtpPass = "-n"}
        Assert.True(cIniString.GetIni())
        Dim cHinagata As New clsHinagata With {.cLog = cLog, .cIniString = cIniString}
        Assert.True(cHinagata.Initialize())
        Dim cSendData As New clsSendData With {.cLog = cLog, .cIniString = cIniString}
        Assert.True(cSendData.Initialize())
        Using cMailCreate As New clsMailCreate With {.cLog = cLog, .cHinagata = cHinagata, .cIniString = cIniString, .cSendData = cSendData}
            Dim bw As New BackgroundWorker With {.WorkerSupportsCancellation = True}
            ' Every progress report requests cancellation. StartProc is expected to finish the
            ' current customer first.
            If Cancel Then AddHandler cMailCreate.ProgressChange, Sub(min, max, value) bw.CancelAsync()
            Dim e As New DoWorkEventArgs(Nothing)
            Send = cMailCreate.StartProc(bw, e)
            ' e.Cancel must be set exactly when a cancel was requested.
            Assert.Equal(Cancel, e.Cancel)
        End Using
    End Function
End Module
