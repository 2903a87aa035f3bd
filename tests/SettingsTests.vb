''' <summary>
''' Each test gets a fresh SQLite file made from src/tblCtcLookup.sql behind the SQL Server
''' stand-in of stubs/, and constructs clsSettings as the email service does.
''' </summary>
Public Class SettingsTests
    Implements IDisposable

    ''' <summary>
    ''' GetTempFileName creates an empty file, and SQLite opens a zero-length file as a new empty
    ''' database, so the schema script can be run into it.
    ''' </summary>
    Private ReadOnly DataFile As String = Path.GetTempFileName()
    Private ReadOnly Server As TdsServer
    Private ReadOnly ConnStr As String

    Public Sub New()
        Exec(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "tblCtcLookup.sql")))
        Server = New TdsServer(DataFile)
        ConnStr = "Server=127.0.0.1," & Server.Port & ";User ID=sa;Password=secret"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub

    ''' <summary>
    ''' Parameters are named $0, $1, ... by position, and Nothing becomes DBNull so that Put can
    ''' store NULL Descriptions. The result is the first column of the first row, and SQLite counts
    ''' come back as Long, hence the 27L style of the assertions.
    ''' </summary>
    Private Function Exec(ByVal SQL As String, ParamArray Values() As Object) As Object
        Using DB As New SqliteConnection("Data Source=" & DataFile), Cmd As New SqliteCommand(SQL, DB)
            DB.Open()
            For i As Integer = 0 To Values.Length - 1
                Cmd.Parameters.AddWithValue("$" & i, If(Values(i), DBNull.Value))
            Next
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    Private Function Stored(ByVal LookupKey As String) As String
        Return CStr(Exec("SELECT Description FROM tblCtcLookup WHERE LookupKey = $0", LookupKey))
    End Function

    ''' <summary>Puts rows of one category in; KeysAndValues alternate key and Description (Nothing for NULL).</summary>
    Private Sub Put(ByVal LookupCat As String, ParamArray KeysAndValues() As String)
        ' Takes the list two at a time, so it expects an even number of entries, one key and one
        ' Description per row.
        For i As Integer = 0 To KeysAndValues.Length - 1 Step 2
            Exec("INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description) VALUES ($0, $1, $2)", LookupCat, KeysAndValues(i), KeysAndValues(i + 1))
        Next
    End Sub

    <Fact>
    Public Sub AppSettingsFillTheirFields()
        ' The keys are written in mixed case, such as appip and APPPROTOCOL, so the test expects
        ' lookup keys to be matched regardless of case. The empty EmailApp* rows are expected to
        ' fall back to the AppProtocol, AppIP and AppName values, with "/" put before the name.
        Put("AppSettings", "appip", "mail.example.com", "AppName", "crm", "APPPROTOCOL", "https://",
            "EmailHeader", "1", "noEmailTag", "[none]", "EmailLogDir", "/var/mail",
            "EmailAppIP", "", "EmailAppName", "", "EmailAppProtocol", "")
        Dim ErrMsg As String = ""
        Dim Settings As New clsSettings(ConnStr, 1, , , ErrMsg)
        Assert.Equal("", ErrMsg)
        Assert.Equal("mail.example.com", Settings.AppIP)
        Assert.Equal("/crm", Settings.AppName)
        Assert.True(Settings.AddURLLinkToMsgBody)
        Assert.Equal("[none]", Settings.NoEmailAddrTag)
        Assert.Equal("/var/mail", Settings.EmailsDir)
        Assert.Equal("https://mail.example.com/crm", Settings.EmailAppProtocol & Settings.EmailAppIP & Settings.EmailAppName)
    End Sub

    <Fact>
    Public Sub InstanceSettingsComeFromTheirOwnIndex()
        ' The rows for index 2 carry the suffix 2. SMTPSvr1 and SMTPSvr12 are decoys: SMTPSvr must
        ' come from SMTPSvr2, and must not be taken from a key that merely ends in 2. MLSender and
        ' ServiceListenPort feed SMTPEmailAddr and UDPPort.
        Put("SvcConfig", "SMTPSvr1", "smtp.one", "SMTPSvr2", "smtp.two", "smtpsvrport2", "587", "SMTPSvrUseSSL2", "True",
            "SMTPSvr12", "smtp.twelve", "POP3SVR2", "pop.two", "POPUser2", "popper", "POPB4SMTP2", "1",
            "MLSender2", "sender@example.com", "ServiceListenPort2", "9000")
        Dim Settings As New clsSettings(ConnStr, 2)
        Assert.Equal("smtp.two", Settings.SMTPSvr)
        Assert.Equal(587, Settings.SMTPSvrPort)
        Assert.True(Settings.SMTPSvrUseSSL)
        Assert.Equal("pop.two", Settings.POPSvr)
        Assert.Equal("popper", Settings.POPUser)
        Assert.True(Settings.POPb4SMTP)
        Assert.Equal("sender@example.com", Settings.SMTPEmailAddr)
        Assert.Equal(9000, Settings.UDPPort)
    End Sub

    <Fact>
    Public Sub MissingRowsAreInsertedOnce()
        Dim ErrMsg As String = ""
        ' Passing True for init on an empty table makes clsSettings insert its defaults. The log
        ' directory argument is stored as EmailLogDir.
        Dim Settings As New clsSettings(ConnStr, 1, "/var/log/mail", True, ErrMsg)
        Assert.Contains("!!! Lookup Values Missing & Created: ", ErrMsg)
        Assert.Equal(27L, Exec("SELECT COUNT(*) FROM tblCtcLookup WHERE LookupCat = 'AppSettings'"))
        Assert.Equal(16L, Exec("SELECT COUNT(*) FROM tblCtcLookup WHERE LookupCat = 'SvcConfig' AND LookupKey LIKE '%1'"))
        Assert.Equal("ZenmeRia", Stored("AppName"))
        Assert.Equal("5", Stored("EmailBatchSize1"))
        Assert.Equal("/var/log/mail", Stored("EmailLogDir"))

        ErrMsg = ""
        Settings = New clsSettings(ConnStr, 1, "/var/log/mail", True, ErrMsg)
        Assert.DoesNotContain("Missing", ErrMsg)
        ' The first run created 27 AppSettings rows plus 16 SvcConfig rows for index 1, 43 in all.
        ' An unchanged total shows that the second run added nothing.
        Assert.Equal(43L, Exec("SELECT COUNT(*) FROM tblCtcLookup"))
        Assert.Equal(5, Settings.EmailBatchSize)
    End Sub

    <Fact>
    Public Sub LocalOrPrivateAppIPIsWarnedAbout()
        Put("AppSettings", "AppIP", "localhost", "EmailAppIP", "mail.example.com")
        Dim ErrMsg As String = ""
        Dim Settings As New clsSettings(ConnStr, 1, , , ErrMsg)
        Assert.Equal("Possible misconfiguration on AppServer (tblCtcLookup): http://localhost/", ErrMsg)

        For Each PublicIP As String In {"mail.example.com", "172.32.0.1"}
            Exec("UPDATE tblCtcLookup SET Description = $0 WHERE LookupKey = 'AppIP'", PublicIP)
            ErrMsg = ""
            Settings = New clsSettings(ConnStr, 1, , , ErrMsg)
            Assert.Equal("", ErrMsg)
        Next
    End Sub

    <Fact>
    Public Sub ReportMasksSecretsAndDetailsAddTexts()
        ' The passwords are 3 and 4 characters long and are expected back as the same number of
        ' asterisks. The connection string password "secret" is instead shown as a fixed ****, and
        ' the other connection string parts are kept.
        Put("SvcConfig", "SMTPUser1", "smtpuser", "SMTPPwd1", "abc", "POPUser1", "popuser", "POPPwd1", "wxyz")
        Put("AppSettings", "NoPermissionReply", "Not allowed", "HeaderForForwarding", "Forwarded:", "FooterForForwardingHTML", "<hr>")
        Dim Settings As New clsSettings(ConnStr & ";Connect Timeout=5", 1)
        Dim Report As String = Settings.GetConfigDetails(False)
        Assert.Contains("DBCnnStr: Server=127.0.0.1," & Server.Port & ";User ID=sa;Password=****;Connect Timeout=5" & vbCrLf, Report)
        Assert.Contains("SMTPUser/Pwd: smtpuser / ***" & vbCrLf, Report)
        Assert.Contains("POPUser/Pwd: popuser / ****" & vbCrLf, Report)
        Assert.DoesNotContain("Forwarded:", Report)

        ' With True the report also lists the reply, header and footer texts that the False report
        ' left out.
        Report = Settings.GetConfigDetails(True)
        Assert.DoesNotContain("secret", Report)
        Assert.Contains("NoPermissionReply: Not allowed" & vbCrLf, Report)
        Assert.Contains("HeaderForForwarding: Forwarded:" & vbCrLf, Report)
        Assert.Contains("FooterForForwardingHTML: <hr>" & vbCrLf, Report)
    End Sub

    <Fact>
    Public Sub DatabaseErrorsEndInErrMsg()
        Dim ErrMsg As String = ""
        ' With the listener stopped, the connection fails within the 1 second timeout. The
        ' constructor is still expected to finish as Initialized, collecting into ErrMsg the
        ' failed query and the error from RefreshSettingsFromDB.
        Server.Stop()
        Dim Settings As New clsSettings("Server=127.0.0.1," & Server.Port & ";User ID=sa;Password=secret;Connect Timeout=1", 1, , True, ErrMsg)
        Assert.True(Settings.Initialized)
        Assert.Contains("SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat='AppSettings'" & vbTab & "ErNo/Msg: ", ErrMsg)
        Assert.Contains("clsSettings.RefreshSettingsFromDB() Err ", ErrMsg)

        Exec("DROP TABLE tblCtcLookup")
        Dim Other As New TdsServer(DataFile)
        ErrMsg = ""
        Settings = New clsSettings("Server=127.0.0.1," & Other.Port & ";User ID=sa;Password=secret", 1, , , ErrMsg)
        Other.Stop()
        Assert.True(Settings.Initialized)
        Assert.Contains("ErNo/Msg: 5/SQLite Error 1: 'no such table: tblCtcLookup'.", ErrMsg)
    End Sub

    <Fact>
    Public Sub StoredValuesAreCorrected()
        ' Each stored value is out of range or empty. MaxSizeForForwarding 0 is expected to become
        ' 51200, EmailLogDir "" the directory passed in, EmailBatchSize 0 becomes 10, SendDelayMS
        ' -1 becomes 0, and a NULL port becomes 0.
        Put("AppSettings", "MaxSizeForForwarding", "0", "AppIP", Nothing, "EmailLogDir", "")
        Put("SvcConfig", "EmailBatchSize1", "0", "SendDelayMS1", "-1", "SMTPSvrPort1", Nothing)
        Dim Settings As New clsSettings(ConnStr, 1, "/var/log/mail")
        Assert.Equal(51200, Settings.MaxSizeForForwarding)
        Assert.Equal("", Settings.AppIP)
        Assert.Equal("/var/log/mail", Settings.EmailsDir)
        Assert.Equal(10, Settings.EmailBatchSize)
        Assert.Equal(0, Settings.SendDelayMS)
        Assert.Equal(0, Settings.SMTPSvrPort)
    End Sub

    <Fact>
    Public Sub ApostrophesInLogDirAreStoredPlain()
        ' ChrW(&H2019) is the right single quotation mark. It is expected to be stored as a plain
        ' apostrophe, giving "it's's", which a second instance without a LogDir argument then
        ' reads back unchanged.
        Dim LogDir As String = "/var/log/it's" & ChrW(&H2019) & "s"
        Dim Settings As New clsSettings(ConnStr, 1, LogDir, True)
        Assert.Equal("/var/log/it's's", Stored("EmailLogDir"))
        Settings = New clsSettings(ConnStr, 1)
        Assert.Equal("/var/log/it's's", Settings.EmailsDir)
    End Sub
End Class
