''' <summary>Jobs 3, 4 and 5: the three loaders that ProcStart runs before sending.</summary>
Public Class LoadTests
    ''' <summary>
    ''' Each call returns a fresh clsIniString, because GetIni fills it. The UniqueName "name"
    ''' matches the prefix of nameB_SysMail.ini, which Lay writes.
    ''' </summary>
    Private Function Settings() As clsIniString
        Settings = New clsIniString With {.cLog = New clsLog("AutoSenderLog.txt"), .SelectNum = 0, .UniqueName = "name"}
    End Function

    <Fact>
    Public Sub GetIniReadsShiftJisFilesAndDefaults()
        Lay()
        ' With B_SysHp.ini gone, NewUpdate must fall back to its default: 1 is expected where Lay
        ' writes 3.
        File.Delete(Path.Combine(Folder, "B_system", "B_SysHp.ini"))
        ' The section and key are written in upper case but are still read, so the lookup ignores
        ' case.
        Ini("dyn_srv.ini", "[pc]" & vbCrLf & "detail=http://dyn.example.jp/?no=" & vbCrLf & "[ACCOUNT]" & vbCrLf & "Account=True" & vbCrLf)
        Dim cIniString As clsIniString = Settings()
        Assert.True(cIniString.GetIni())

        Assert.Equal("山田不動産", cIniString.Config.Company)
        Assert.Equal("沿線", cIniString.Config.TrainNm)
        Assert.Equal(1, cIniString.Config.MailSendType)
        ' AutoReturn comes from SysMail. MailCount, MailCountPh and EkiTitle are not written by
        ' Lay, so the asserted values are defaults.
        Assert.Equal(75, cIniString.Config.AutoReturn)
        Assert.Equal(5, cIniString.Config.MailCount)
        Assert.Equal(2, cIniString.Config.MailCountPh)
        Assert.Equal("FF962D", cIniString.Config.EkiTitle)
        Assert.Equal(1, cIniString.Config.NewUpdate)
        Assert.Equal("http://dyn.example.jp/?no=", cIniString.Dyn.PC_Detail)
        Assert.True(cIniString.Dyn.AccountShow)

        ' An empty account value is expected to read as False.
        Ini("dyn_srv.ini", "[pc]" & vbCrLf & "detail=http://dyn.example.jp/?no=" & vbCrLf & "[account]" & vbCrLf & "account=" & vbCrLf)
        cIniString = Settings()
        Assert.True(cIniString.GetIni())
        Assert.False(cIniString.Dyn.AccountShow)
    End Sub

    <Fact>
    Public Sub TemplatesComeByNumberOrDefaultAndFailWithoutARow()
        Lay()
        ' Row 7 is picked for the PC normal template by PcNormalTemplateNo=7. The other subjects
        ' and 雛形説明マスタ texts still come from the rows that Lay inserts.
        Exec("INSERT INTO 雛形署名マスタ VALUES (7, 1, 1, 2, 0, '七番の件名', '七番')")
        Ini("nameB_SysMail.ini", SysMail("PcNormalTemplateNo=7"))
        Dim cIniString As clsIniString = Settings()
        cIniString.GetIni()
        Dim cHinagata As New clsHinagata With {.cLog = cIniString.cLog, .cIniString = cIniString}
        Assert.True(cHinagata.Initialize())
        Assert.Equal("七番の件名", cHinagata.Hinagatas.NormalSubject)
        Assert.Equal("物件情報変更のお知らせ", cHinagata.Hinagatas.NotNormalSubject)
        Assert.Equal("【価格変更】", cHinagata.Hinagatas.ExpKakakuHenkou)
        Assert.Equal(2, cHinagata.Hinagatas.ExpSeiyakuPos)
        Assert.Equal("成約", cHinagata.Hinagatas.ExpSeiyakuPh)
        Assert.StartsWith(vbCrLf & "----", cHinagata.TextTemplates.Matching_c)

        ' Removing template row 6 makes Initialize fail. So does a missing main database.
        Exec("DELETE FROM 雛形署名マスタ WHERE 番号 = 6")
        Assert.False(New clsHinagata With {.cLog = cIniString.cLog, .cIniString = cIniString}.Initialize())
        File.Delete(Path.Combine(Folder, "B_db", "B6ProDB.mdb"))
        Assert.False(New clsHinagata With {.cLog = cIniString.cLog, .cIniString = cIniString}.Initialize())
    End Sub

    <Fact>
    Public Sub SendDataFailsWithoutTheMailDatabase()
        Lay()
        Dim cIniString As clsIniString = Settings()
        cIniString.GetIni()
        Dim cSendData As New clsSendData With {.cLog = cIniString.cLog, .cIniString = cIniString}
        Assert.True(cSendData.Initialize())
        ' All three customers of Lay are loaded, including customer 3 with no PC address.
        Assert.Equal(3, cSendData.DtCust.Rows.Count)
        Assert.Equal("info@example.jp", cSendData.DtAccount.Rows(0)("Email"))

        ' Without the mail database, Initialize returns False rather than throwing.
        File.Delete(Path.Combine(Folder, "B_db", "B6ProMailDB.mdb"))
        Assert.False(New clsSendData With {.cLog = cIniString.cLog, .cIniString = cIniString}.Initialize())
    End Sub
End Class
