' Loads settings from several INI files under the application's startup folder into the Config and
' Dyn structures, using the Windows profile API. GetIni builds each file name from SelectNumString
' and UniqueName, so callers set SelectNum, SelectNumString or UniqueName before calling it. Every
' read or write helper logs its exceptions through cLog, so cLog must also be assigned first.
' GetIni fills Config field by field through the overloaded ReadIni, which picks the string or
' integer API from the type of the default value. It fills Dyn only when dyn_srv.ini exists.
Option Strict Off
Option Explicit On
Public Class clsIniString
    Implements IDisposable

#Region "iniファイルへの入出力APIの宣言"
    'iniへの入力
    Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" Alias "WritePrivateProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    'iniからの出力(文字列)
    Declare Auto Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileString" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As UInt32, ByVal lpFileName As String) As UInt32
    'iniへの入力
    Declare Function WritePrivateProfileInt Lib "KERNEL32.DLL" Alias "WritePrivateProfileIntA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpInt As Integer, ByVal lpFileName As String) As Integer
    'iniからの出力(数字)
    Declare Auto Function GetPrivateProfileInt Lib "kernel32" Alias "GetPrivateProfileInt" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal intDefault As Integer, ByVal lpFileName As String) As UInt32
#End Region

    ''' <summary>
    ''' The class never creates this logger, and every catch block in the class writes to it, so it
    ''' must be assigned before any read can fail.
    ''' </summary>
    Private _cLog As clsLog
    Public Property cLog() As clsLog
        Get
            Return _cLog
        End Get
        Set(ByVal Value As clsLog)
            _cLog = Value
        End Set
    End Property

    Private _SelectNum As Integer
    Public Property SelectNum() As Integer
        Get
            Return _SelectNum
        End Get
        Set(ByVal Value As Integer)
            ' The setter keeps SelectNumString in step. With 0 the suffix is "", so GetIni reads
            ' B_SysCfg.ini and B_SysDat.ini; with 3 it reads B_SysCfg3.ini and B_SysDat3.ini.
            _SelectNum = Value
            If Value = 0 Then
                _SelectNumString = ""
            Else
                _SelectNumString = Value.ToString
            End If
        End Set
    End Property
    Private _SelectNumString As String
    Public Property SelectNumString() As String
        Get
            Return _SelectNumString
        End Get
        Set(ByVal Value As String)
            ' Setting the suffix directly changes the file names without updating SelectNum. Until
            ' either property is set, the suffix is Nothing, which string concatenation treats as
            ' empty.
            _SelectNumString = Value
        End Set
    End Property
    Private _UniqueName As String
    Public Property UniqueName() As String
        Get
            Return _UniqueName
        End Get
        Set(ByVal Value As String)
            ' Used as a prefix of the mail settings file name, so "abc" makes GetIni read
            ' abcB_SysMail.ini, and Nothing gives plain B_SysMail.ini.
            _UniqueName = Value
        End Set
    End Property

    Private _PopPass As String
    Public Property PopPass() As String
        Get
            Return _PopPass
        End Get
        Set(ByVal Value As String)
            ' The literal "-n" is stored as an empty string; any other value, including Nothing,
            ' is kept unchanged.
            If Value = "-n" Then
                _PopPass = ""
            Else
                _PopPass = Value
            End If
        End Set
    End Property
    Private _SmtpPass As String
    Public Property SmtpPass() As String
        Get
            Return _SmtpPass
        End Get
        Set(ByVal Value As String)
            ' Same "-n" rule as PopPass.
            If Value = "-n" Then
                _SmtpPass = ""
            Else
                _SmtpPass = Value
            End If
        End Set
    End Property

    'メールINIファイル構造体
    Public Structure MailConfig
        ''' <summary>
        ''' GetIni fills these fields from four files. Option, Printer and Area come from B_SysCfg;
        ''' System, CustomFixedProperty, MatchingProperty, PcMail and PhMail come from B_SysDat;
        ''' HomePage and Kyojyu come from B_SysHp.ini; Property and Parameter come from the
        ''' B_SysMail file.
        ''' </summary>
        Public BCodeMode As Integer
        Public MailMax As Integer
        Public BukkenAddMode As Integer
        Public AddText As String
        Public intTikunenNoInput As Integer
        Public strTikunenNoInput As String
        Public Company As String
        Public Address As String
        Public Tel As String
        Public Fax As String
        Public URL As String
        Public PhURL As String
        Public Email As String
        Public License As String
        Public Member1 As String
        Public Member2 As String
        Public Member3 As String
        Public Member4 As String
        Public Member5 As String
        Public WalkMode As Integer
        Public TrainNm As String
        Public StationNm As String
        Public Logging As Integer
        Public LogErrMode As Integer
        Public InHPUp As Integer
        Public TodayStyle As Integer
        Public MailSendType As Integer
        Public CustHopeIn As Integer
        Public CustHopeNum As Integer
        Public MailCount As Integer
        Public MailCountPh As Integer
        Public Syousai As String
        Public Cellular As Integer
        Public PhDescriptionPageMake As Integer
        Public AttestMode As Integer
        Public NewUpdate As Integer
        Public EkiTitle As String
        Public EkiTitleFont As String
        Public EkiOddLine As String
        Public EkiOddLineFont As String
        Public EkiEvenLine As String
        Public EkiEvenLineFont As String
        Public AutoReturn As Integer
        Public BccAddress As String
        Public SendOpenConfirm As Integer
        Public SenderAccountNo As Integer
        Public PcNormalTemplateNo As Integer
        Public PcNormalSignatureNo As Integer
        ''' <summary>
        ''' The four Changed fields are read from keys spelled Change, for example
        ''' PcChangeTemplateNo, so the key names do not match the field names.
        ''' </summary>
        Public PcChangedTemplateNo As Integer
        Public PcChangedSignatureNo As Integer
        Public PhNormalTemplateNo As Integer
        Public PhNormalSignatureNo As Integer
        Public PhChangedTemplateNo As Integer
        Public PhChangedSignatureNo As Integer
        Public SendTimeSpan As Integer
        Public SendCategory0 As Integer
        Public SendCategory1 As Integer
        Public SendCategory2 As Integer
        Public SendCategory3 As Integer
        Public SendCategory4 As Integer
        Public RequestMax As Integer
        Public SortItem As String
        Public SortMode As String
        Public ScheduleRule As Integer
    End Structure
    Public Structure DynConfig
        '------------------------ADD 2008/06/20 不具合修正------------------------
        Public Domain As String
        Public PC_Detail As String
        Public SMF_Detail As String
        Public AccountShow As Boolean
        '------------------------ADD 2008/06/20 不具合修正------------------------
    End Structure
    Private _Config As MailConfig
    Public Property Config() As MailConfig
        Get
            ' The getter returns a copy of the structure, so changing a field on the returned
            ' value leaves _Config untouched; assign a whole structure through the setter instead.
            Config = _Config
        End Get
        Set(ByVal Value As MailConfig)
            _Config = Value
        End Set
    End Property

    Private _Dyn As DynConfig
    Public Property Dyn() As DynConfig
        Get
            Dyn = _Dyn
        End Get
        Set(ByVal Value As DynConfig)
            _Dyn = Value
        End Set
    End Property

    'iniから文字列を取得
    Private Function ReadIni(ByVal SectionName As String, ByVal KeyName As String, ByVal Defaults As String, ByVal FileName As String) As String
        ' The capacity of 255 is also passed as nSize, so the API copies at most 254 characters
        ' plus the terminator and longer values come back cut off. A missing file, section or key
        ' yields Defaults.
        Dim sb As New System.Text.StringBuilder(255)
        Try
            ' The API's returned character count is ignored, and the result is taken from the
            ' buffer.
            GetPrivateProfileString(SectionName, KeyName, Defaults, sb, sb.Capacity, FileName)
            ReadIni = sb.ToString
        Catch ex As Exception
            cLog.WriteLog("【ReadIni】" & ex.Message.ToString)
            ' Any exception yields "", which callers cannot tell apart from a key that is set to
            ' an empty value.
            ReadIni = ""
        End Try
    End Function
    'iniから数字を取得(型が違う)
    Private Function ReadIni(ByVal SectionName As String, ByVal KeyName As String, ByVal Defaults As Integer, ByVal FileName As String) As Integer
        Try
            ' A missing file or key returns intDefault. The UInt32 result is converted to Integer
            ' implicitly, which Option Strict Off allows.
            ReadIni = GetPrivateProfileInt(SectionName, KeyName, Defaults, FileName)
        Catch ex As Exception
            cLog.WriteLog("【ReadIni】" & ex.Message.ToString)
            ' -1 marks a failed call, and GetIni stores it in the field as it is.
            ReadIni = -1
        End Try
    End Function
    'ini値を設定
    Private Function WriteIni(ByVal SectionName As String, ByVal KeyName As String, ByVal Param As String, ByVal FileName As String) As Boolean
        Try
            WritePrivateProfileString(SectionName, KeyName, Param, FileName)
            ' True means only that no exception was thrown; the API's own return value is not
            ' examined.
            WriteIni = True
        Catch ex As Exception
            cLog.WriteLog("【WriteIni】" & ex.Message.ToString)
            WriteIni = False
        End Try
    End Function

    ''' <summary>
    ''' iniセット
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetIni() As Boolean
        ' The same variable points at each of the five files in turn, and each block of reads uses
        ' whichever file was assigned last.
        Dim iniFile As String
        Try
            '------------------------ADD 2008/06/20 不具合修正------------------------
            'B_SysCfg
            iniFile = Application.StartupPath & "\B_system\B_SysCfg" & _SelectNumString & ".ini"
            ' An integer default selects the GetPrivateProfileInt overload and a string default
            ' selects the string one, so the type of the literal decides how each field is read.
            ' For example, MailMax falls back to 100 when the key is absent.
            _Config.BCodeMode = ReadIni("Option", "BCodeMode", 0, iniFile)
            _Config.MailMax = ReadIni("Option", "MailMax", 100, iniFile)
            _Config.BukkenAddMode = ReadIni("Option", "BukkenAddMode", 0, iniFile)
            _Config.AddText = ReadIni("Option", "AddText", "", iniFile)
            _Config.intTikunenNoInput = ReadIni("Option", "intTikunenNoInput", 0, iniFile)
            _Config.strTikunenNoInput = ReadIni("Option", "strTikunenNoInput", "", iniFile)
            _Config.Company = ReadIni("Printer", "Company", "", iniFile)
            _Config.Address = ReadIni("Printer", "Address", "", iniFile)
            _Config.Tel = ReadIni("Printer", "Tel", "", iniFile)
            _Config.Fax = ReadIni("Printer", "Fax", "", iniFile)
            _Config.URL = ReadIni("Printer", "URL", "", iniFile)
            _Config.PhURL = ReadIni("Printer", "PhURL", "", iniFile)
            _Config.Email = ReadIni("Printer", "Email", "", iniFile)
            _Config.License = ReadIni("Printer", "License", "", iniFile)
            _Config.Member1 = ReadIni("Printer", "Member1", "", iniFile)
            _Config.Member2 = ReadIni("Printer", "Member2", "", iniFile)
            _Config.Member3 = ReadIni("Printer", "Member3", "", iniFile)
            _Config.Member4 = ReadIni("Printer", "Member4", "", iniFile)
            _Config.Member5 = ReadIni("Printer", "Member5", "", iniFile)
            _Config.WalkMode = ReadIni("Area", "WalkMode", 0, iniFile)
            _Config.TrainNm = ReadIni("Area", "TrainNm", "", iniFile)
            _Config.StationNm = ReadIni("Area", "StationNm", "", iniFile)
            '------------------------ADD 2008/06/20 不具合修正------------------------

            'B_SysDat
            iniFile = Application.StartupPath & "\B_system\B_SysDat" & _SelectNumString & ".ini"
            ' Logging and LogErrMode default to 1, so a missing B_SysDat file leaves both enabled
            ' values rather than 0.
            _Config.Logging = ReadIni("System", "Logging", 1, iniFile)
            _Config.LogErrMode = ReadIni("System", "LogErrMode", 1, iniFile)
            _Config.InHPUp = ReadIni("CustomFixedProperty", "InHPUp", 0, iniFile)
            _Config.TodayStyle = ReadIni("CustomFixedProperty", "TodayStyle", 0, iniFile)
            _Config.MailSendType = ReadIni("MatchingProperty", "MailSendType", 0, iniFile)
            _Config.CustHopeIn = ReadIni("MatchingProperty", "CustHopeIn", 0, iniFile)
            _Config.CustHopeNum = ReadIni("MatchingProperty", "CustHopeNum", 1, iniFile)
            _Config.MailCount = ReadIni("PcMail", "MailCount", 5, iniFile)
            ' The PC and phone counts use the same key name MailCount, kept apart only by the
            ' PcMail and PhMail sections, with defaults 5 and 2.
            _Config.MailCountPh = ReadIni("PhMail", "MailCount", 2, iniFile)
            '------------------------ADD 2008/06/20 不具合修正------------------------
            'B_SysHp.ini
            iniFile = Application.StartupPath & "\B_system\B_SysHp.ini"
            ' B_SysHp.ini is shared by every selection: it takes neither the SelectNum suffix nor
            ' the UniqueName prefix.
            _Config.Syousai = ReadIni("HomePage", "Syousai", "", iniFile)
            _Config.Cellular = ReadIni("HomePage", "Cellular", 0, iniFile)
            _Config.PhDescriptionPageMake = ReadIni("HomePage", "PhDescriptionPageMake", 0, iniFile)
            _Config.AttestMode = ReadIni("HomePage", "AttestMode", 0, iniFile)
            ' The key is spelled NewUpDate, and profile key lookup ignores case.
            _Config.NewUpdate = ReadIni("HomePage", "NewUpDate", 1, iniFile)
            ' The Kyojyu values stay as text, and each default is a six-character string.
            _Config.EkiTitle = ReadIni("Kyojyu", "EkiTitle", "FF962D", iniFile)
            _Config.EkiTitleFont = ReadIni("Kyojyu", "EkiTitleFont", "FFFFFF", iniFile)
            _Config.EkiOddLine = ReadIni("Kyojyu", "EkiOddLine", "FFFFFF", iniFile)
            _Config.EkiOddLineFont = ReadIni("Kyojyu", "EkiOddLineFont", "000000", iniFile)
            _Config.EkiEvenLine = ReadIni("Kyojyu", "EkiEvenLine", "E6E6E6", iniFile)
            _Config.EkiEvenLineFont = ReadIni("Kyojyu", "EkiEvenLineFont", "000000", iniFile)

            'B_SysMail
            iniFile = Application.StartupPath & "\B_system\" & _UniqueName & "B_SysMail.ini"
            ' AutoReturn defaults to 75, unlike most other integer keys, which default to 0 or 1.
            _Config.AutoReturn = ReadIni("Property", "AutoReturn", 75, iniFile)
            _Config.BccAddress = ReadIni("Property", "BccAddress", "", iniFile)
            _Config.SendOpenConfirm = ReadIni("Property", "SendOpenConfirm", 0, iniFile)
            _Config.SenderAccountNo = ReadIni("Parameter", "SenderAccountNo", 0, iniFile)
            _Config.PcNormalTemplateNo = ReadIni("Parameter", "PcNormalTemplateNo", 0, iniFile)
            _Config.PcNormalSignatureNo = ReadIni("Parameter", "PcNormalSignatureNo", 0, iniFile)
            _Config.PcChangedTemplateNo = ReadIni("Parameter", "PcChangeTemplateNo", 0, iniFile)
            _Config.PcChangedSignatureNo = ReadIni("Parameter", "PcChangeSignatureNo", 0, iniFile)
            _Config.PhNormalTemplateNo = ReadIni("Parameter", "PhNormalTemplateNo", 0, iniFile)
            _Config.PhNormalSignatureNo = ReadIni("Parameter", "PhNormalSignatureNo", 0, iniFile)
            _Config.PhChangedTemplateNo = ReadIni("Parameter", "PhChangeTemplateNo", 0, iniFile)
            _Config.PhChangedSignatureNo = ReadIni("Parameter", "PhChangeSignatureNo", 0, iniFile)
            _Config.SendTimeSpan = ReadIni("Parameter", "SendTimeSpan", 1, iniFile)
            _Config.SendCategory0 = ReadIni("Parameter", "SendCategory0", 0, iniFile)
            _Config.SendCategory1 = ReadIni("Parameter", "SendCategory1", 0, iniFile)
            _Config.SendCategory2 = ReadIni("Parameter", "SendCategory2", 0, iniFile)
            _Config.SendCategory3 = ReadIni("Parameter", "SendCategory3", 0, iniFile)
            _Config.SendCategory4 = ReadIni("Parameter", "SendCategory4", 0, iniFile)
            _Config.RequestMax = ReadIni("Parameter", "RequestMax", 1, iniFile)
            _Config.SortItem = ReadIni("Parameter", "SortItem", "", iniFile)
            _Config.SortMode = ReadIni("Parameter", "SortMode", "", iniFile)
            _Config.ScheduleRule = ReadIni("Parameter", "ScheduleRule", 0, iniFile)

            ' This file sits directly in the startup folder, not in B_system.
            iniFile = Application.StartupPath & "\dyn_srv.ini"
            ' Reading a missing file would just return the empty defaults, so the existence check
            ' makes Dyn keep its earlier values instead of being overwritten.
            If System.IO.File.Exists(iniFile) Then
                '------------------------ADD 2008/06/20 不具合修正------------------------
                _Dyn.Domain = ReadIni("srv", "domain", "", iniFile)
                _Dyn.PC_Detail = ReadIni("pc", "detail", "", iniFile)
                _Dyn.SMF_Detail = ReadIni("smf", "detail", "", iniFile)
                ' The string becomes a Boolean on assignment. "True", "False" or a number convert.
                ' An empty or missing value gives False.
                Dim strAccount As String = ReadIni("account", "account", "", iniFile)
                ' AndAlso skips CBool for an empty string. A non-empty value that CBool cannot
                ' convert, such as "yes", throws, and GetIni's catch then returns False after
                ' Config is already filled.
                _Dyn.AccountShow = strAccount <> "" AndAlso CBool(strAccount)
                '------------------------ADD 2008/06/20 不具合修正------------------------
            End If

            ' Returns True even when individual reads failed, because ReadIni catches its own
            ' exceptions and returns "" or -1.
            Return True
        Catch ex As Exception
            cLog.WriteLog("【GetIni】" & ex.Message.ToString)
            ' Reached only for exceptions outside ReadIni, such as the CBool conversion. Fields
            ' assigned before the failure keep their new values.
            Return False
        End Try
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Me.disposedValue = False Then
            If disposing Then
            End If
        End If
        ' Nothing is released here; the only work is setting the flag.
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
