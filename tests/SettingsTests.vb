''' <summary>
''' Each test gets a fresh SQLite file made from src/tblCtcLookup.sql behind the SQL Server
''' stand-in of stubs/, and constructs clsSettings as the email service does.
''' </summary>
Public Class SettingsTests
    Implements IDisposable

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

    Private Function Exec(ByVal SQL As String, ParamArray Values() As Object) As Object
        Using DB As New SqliteConnection("Data Source=" & DataFile), Cmd As New SqliteCommand(SQL, DB)
            DB.Open()
            For i As Integer = 0 To Values.Length - 1
                Cmd.Parameters.AddWithValue("$" & i, If(Values(i), DBNull.Value))
            Next
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Puts rows of one category in; KeysAndValues alternate key and Description (Nothing for NULL).</summary>
    Private Sub Put(ByVal LookupCat As String, ParamArray KeysAndValues() As String)
        For i As Integer = 0 To KeysAndValues.Length - 1 Step 2
            Exec("INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description) VALUES ($0, $1, $2)", LookupCat, KeysAndValues(i), KeysAndValues(i + 1))
        Next
    End Sub

    <Fact>
    Public Sub AppSettingsFillTheirFields()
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
End Class
