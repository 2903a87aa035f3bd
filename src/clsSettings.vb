' Loads the settings of one mail-service instance from the tblCtcLookup table of a SQL Server
' database into public fields, choosing the instance by iCtcIndex. The constructor stores the
' connection string, index and log folder, then calls RefreshSettingsFromDB. That method reads the
' 'AppSettings' rows and the 'SvcConfig' rows whose keys end in the index, applies fallbacks, and
' can insert rows for keys it did not find. Private helpers run SQL through SqlClient, quote
' values as SQL literals and convert database values with defaults. RefreshSettingsFromDB does not
' throw: failures are appended to the ByRef ErrMsg string, one per line, and GetConfigDetails
' renders the loaded fields as text with passwords masked.
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Xml.XPath
Imports System.Security
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Data.SqlClient
Imports System.Collections.Generic

''' <summary>
''' Callers read the settings straight from the public fields. A refresh only overwrites a field
''' when a matching row exists, so a value loaded earlier stays in place if its row later
''' disappears.
''' </summary>
Public Class clsSettings
    ''' <summary>
    ''' Chooses how SQLQuotes renders a value: quoted text, a formatted date, a bare number, or raw
    ''' SQL text.
    ''' </summary>
    Private Enum DBType
        DBString = 1
        DBStringN = 2
        DBDate = 3
        DBDateTime = 4
        DBShortDateTime = 5
        DBNumeric = 6
        DBFunction = 7
    End Enum
    ''' <summary>
    ''' RefreshSettingsFromDB does not assign this field. It keeps its initializer unless a caller
    ''' sets it, and GetConfigDetails prints it.
    ''' </summary>
    Public SvcName As String = ""
    Public SMTPSvr As String = ""
    Public SMTPSvrUseSSL As Boolean = False
    ''' <summary>
    ''' Stays -1 until a SMTPSVRPORT row for this index is read.
    ''' </summary>
    Public SMTPSvrPort As Integer = -1
    Public SMTPUser As String = ""
    Public SMTPPwd As String = ""
    ''' <summary>
    ''' Filled from the MLSENDER key, not from a key named after the field.
    ''' </summary>
    Public SMTPEmailAddr As String = ""
    Public SendDelayMS As Integer = 0
    Public SMTPAuth As Integer = 0
    Public ProcessIncomingPOPOnly As Boolean = False
    Public POPSvr As String = ""
    Public POPb4SMTP As Boolean = False
    Public POPSvrUseSSL As Boolean = False
    Public POPSvrPort As Integer = -1
    Public POPUser As String = ""
    Public POPPwd As String = ""
    ''' <summary>
    ''' Read from EMAILBATCHSIZE. A value of zero or below, including an unreadable one, becomes 10
    ''' after loading.
    ''' </summary>
    Public EmailBatchSize As Integer = 0
    Public AppIP As String = "127.0.0.1"
    Public AppName As String = ""
    Public AppProtocol As String = "http://"
    Public EmailAppIP As String = "127.0.0.1"
    Public EmailAppName As String = ""
    Public EmailAppProtocol As String = "http://"
    Public DefaultForwardEmail As String = ""
    ''' <summary>
    ''' Filled from the EMAILHEADER key. It is true only when that value converts to the integer 1,
    ''' so "2" or "yes" both give False.
    ''' </summary>
    Public AddURLLinkToMsgBody As Boolean = False
    Public Embed As Boolean = False
    Public AutoReversePath As Boolean = False
    Public HardBounceTag As String = ""
    Public SoftBounceTag As String = ""
    Public EmailErrorTag As String = ""
    ''' <summary>
    ''' Filled from the NOEMAILTAG key.
    ''' </summary>
    Public NoEmailAddrTag As String = ""
    ''' <summary>
    ''' Filled from EMAILLOGDIR. If the result is empty it falls back to LogDir.
    ''' </summary>
    Public EmailsDir As String = "C:\Log"
    Public DefaultFromName As String = ""
    Public DefaultFromAddress As String = ""
    ''' <summary>
    ''' A database value replaces this only when it converts to a positive integer.
    ''' </summary>
    Public MaxSizeForForwarding As Integer = 51200
    Public AttachmentsTooLargeReply As String = ""
    Public AttachmentsTooLargeReplySubject As String = ""
    Public NoPermissionReply As String = ""
    Public NoPermissionReplySubject As String = ""
    Public HeaderForForwarding As String = ""
    Public HeaderForForwardingHTML As String = ""
    Public FooterForForwarding As String = ""
    Public FooterForForwardingHTML As String = ""
    Public ProcessIncomingSpecialEmails As Boolean = False
    ''' <summary>
    ''' TransientEmailErr_NoOfRetries, DebugLvl and RunCnt are not assigned anywhere in this class.
    ''' </summary>
    Public TransientEmailErr_NoOfRetries As Integer = 3
    Public DebugLvl As Integer = 999
    Public RunCnt As Integer = 0
    ''' <summary>
    ''' Filled from the SERVICELISTENPORT key. That key is not in the seeding list, so it is never
    ''' created automatically.
    ''' </summary>
    Public UDPPort As Integer = 0
    ''' <summary>
    ''' Appended to every SvcConfig key name. For example, index 2 reads SMTPSVR2, POPUSER2 and so
    ''' on.
    ''' </summary>
    Public iCtcIndex As Integer = 1
    ''' <summary>
    ''' False while a refresh runs and True once it finishes.
    ''' </summary>
    Public Initialized As Boolean
    Public ConnStr As String = ""
    Public LogDir As String = "C:\Log"

    ''' <summary>
    ''' Chr(145) to Chr(150) in ReplaceWordSpecialChar convert through code page 1252, which .NET
    ''' only has once the code-pages encoding provider is registered.
    ''' </summary>
    Shared Sub New()
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>
    ''' ConnStr, iCtcIndex and LogDir must be set before the refresh. The queries use ConnStr, the
    ''' key names use iCtcIndex, and LogDir is both the seeded EmailLogDir value and the EmailsDir
    ''' fallback. Errors from the initial load arrive through ErrMsg.
    ''' </summary>
    Public Sub New(ByVal My_ConnStr As String, My_iCtcIndex As Integer, Optional ByVal My_LogDir As String = "C:\Log", Optional ByVal InitMissingValuesInDB As Boolean = False, Optional ByRef ErrMsg As String = "")
        Initialized = False
        ConnStr = My_ConnStr
        iCtcIndex = My_iCtcIndex
        LogDir = My_LogDir
        RefreshSettingsFromDB(InitMissingValuesInDB, ErrMsg)
    End Sub

    ''' <summary>
    ''' Reads both lookup categories and applies fallbacks. When InitMissingValuesInDB is set, it
    ''' also inserts a row for each expected key that no row matched. ErrMsg is only appended to, so
    ''' messages from earlier calls are kept.
    ''' </summary>
    Public Sub RefreshSettingsFromDB(Optional ByVal InitMissingValuesInDB As Boolean = False, Optional ByRef ErrMsg As String = "")
        Dim DT As DataTable = Nothing
        Dim DR As DataRow = Nothing
        Dim HT As Hashtable = Nothing
        Dim SQL As String = ""
        Dim DR2 As DataRow = Nothing
        Dim Val As Integer = 0
        Dim Description As String = ""
        Dim InitSQL As String = ""
        Dim LookupCat As String = ""
        Dim LookupKey As String = ""
        Dim tmpDT As DataTable = Nothing

        ' Any runtime error jumps to the handler at the end, which records it and resumes at the
        ' statement after the failing one.
        On Error GoTo Err

        ' Because the handler resumes, execution still reaches Initialized = True even after
        ' recorded errors. ErrMsg, not this flag, shows whether anything failed.
        Initialized = False


        'Need to check if all lookupkeys are there, at least a blank in DB, and initialized here after a bit of cleanup
        If InitMissingValuesInDB Then
            ' Keys have the form "Category|Key" with a default value. Each key whose row is found
            ' is removed below, so after both loops the table holds only the keys that are missing
            ' from the database.
            HT = New Hashtable()

            HT.Add("AppSettings|AppIP", "127.0.0.1")
            HT.Add("AppSettings|AppName", "ZenmeRia")
            HT.Add("AppSettings|AppProtocol", "http://")
            HT.Add("AppSettings|EmailAppIP", "127.0.0.1")
            HT.Add("AppSettings|EmailAppName", "ZenmeRia")
            HT.Add("AppSettings|EmailAppProtocol", "http://")
            HT.Add("AppSettings|EmailHeader", "0")
            HT.Add("AppSettings|EmailEmbed", "0")
            HT.Add("AppSettings|AutoReversePath", "1")
            HT.Add("AppSettings|HardBounceTag", "")
            HT.Add("AppSettings|SoftBounceTag", "")
            HT.Add("AppSettings|EmailErrorTag", "")
            HT.Add("AppSettings|NoEmailTag", "")
            HT.Add("AppSettings|DefaultForwardEmail", "")
            HT.Add("AppSettings|DefaultFromName", "")
            HT.Add("AppSettings|DefaultFromAddress", "")
            HT.Add("AppSettings|HeaderForForwarding", "")
            HT.Add("AppSettings|HeaderForForwardingHTML", "")
            HT.Add("AppSettings|FooterForForwarding", "")
            HT.Add("AppSettings|FooterForForwardingHTML", "")
            HT.Add("AppSettings|MaxSizeForForwarding", "51200")
            HT.Add("AppSettings|AttachmentsTooLargeReply", "")
            HT.Add("AppSettings|AttachmentsTooLargeReplySubject", "")
            HT.Add("AppSettings|NoPermissionReply", "")
            HT.Add("AppSettings|NoPermissionReplySubject", "")
            ' Seeded with the LogDir passed to the constructor, so a newly created row points at
            ' that folder.
            HT.Add("AppSettings|EmailLogDir", LogDir)
            HT.Add("AppSettings|ProcessSpecialEmails", "0")

            ' These keys carry the instance suffix, so seeding creates rows only for the current
            ' iCtcIndex.
            HT.Add("SvcConfig|SMTPSvr" & iCtcIndex, "")
            HT.Add("SvcConfig|SMTPSvrUseSSL" & iCtcIndex, "False")
            HT.Add("SvcConfig|SMTPSvrPort" & iCtcIndex, "-1")
            HT.Add("SvcConfig|SMTPUser" & iCtcIndex, "")
            HT.Add("SvcConfig|SMTPPWD" & iCtcIndex, "")
            HT.Add("SvcConfig|SMTPAUTH" & iCtcIndex, "")
            HT.Add("SvcConfig|POP3SVR" & iCtcIndex, "")
            HT.Add("SvcConfig|POPB4SMTP" & iCtcIndex, "0")
            HT.Add("SvcConfig|POPSvrUseSSL" & iCtcIndex, "False")
            HT.Add("SvcConfig|POPSvrPort" & iCtcIndex, "-1")
            HT.Add("SvcConfig|POPUser" & iCtcIndex, "")
            HT.Add("SvcConfig|POPPwd" & iCtcIndex, "")
            HT.Add("SvcConfig|MLSender" & iCtcIndex, "")
            HT.Add("SvcConfig|EmailBatchSize" & iCtcIndex, "5")
            HT.Add("SvcConfig|SendDelayMS" & iCtcIndex, "15000")
            HT.Add("SvcConfig|ProcessIncomingPOPOnly" & iCtcIndex, "0")

        End If

        'Lookup App Level Settings
        DT = Nothing
        SQL = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat='AppSettings'"
        ' A failed query adds its SQL text and error to ErrMsg rather than throwing. The fields
        ' then keep their defaults or earlier values.
        ExecSQLDR(SQL, DT, ErrMsg)

        For Each DR In DT.Rows
            ' Keys are compared in upper case, so they match the database case-insensitively. Keys
            ' not listed here are ignored.
            Select Case UCase(NZStr(DR("LookupKey"), ""))
                Case "APPIP"
                    AppIP = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|AppIP")
                Case "APPNAME"
                    AppName = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|AppName")
                Case "APPPROTOCOL"
                    AppProtocol = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|AppProtocol")

                Case "EMAILAPPIP"
                    EmailAppIP = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|EmailAppIP")
                Case "EMAILAPPNAME"
                    EmailAppName = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|EmailAppName")
                Case "EMAILAPPPROTOCOL"
                    EmailAppProtocol = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|EmailAppProtocol")
                Case "EMAILHEADER"
                    ' The flag keys here and below use the NZInt(...) = 1 rule, so an empty or
                    ' non-numeric value reads as False.
                    AddURLLinkToMsgBody = (NZInt(DR("Description"), 0) = 1)
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|EmailHeader")
                Case "EMAILEMBED"
                    Embed = (NZInt(DR("Description"), 0) = 1)
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|EmailEmbed")
                Case "AUTOREVERSEPATH"
                    AutoReversePath = (NZInt(DR("Description"), 0) = 1)
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|AutoReversePath")

                Case "HARDBOUNCETAG"
                    HardBounceTag = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|HardBounceTag")
                Case "SOFTBOUNCETAG"
                    SoftBounceTag = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|SoftBounceTag")
                Case "EMAILERRORTAG"
                    EmailErrorTag = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|EmailErrorTag")
                Case "NOEMAILTAG"
                    NoEmailAddrTag = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|NoEmailTag")

                Case "DEFAULTFORWARDEMAIL"
                    DefaultForwardEmail = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|DefaultForwardEmail")
                Case "DEFAULTFROMNAME"
                    DefaultFromName = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|DefaultFromName")
                Case "DEFAULTFROMADDRESS"
                    DefaultFromAddress = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|DefaultFromAddress")

                Case "HEADERFORFORWARDING"
                    HeaderForForwarding = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|HeaderForForwarding")
                Case "HEADERFORFORWARDINGHTML"
                    HeaderForForwardingHTML = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|HeaderForForwardingHTML")
                Case "FOOTERFORFORWARDING"
                    FooterForForwarding = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|FooterForForwarding")
                Case "FOOTERFORFORWARDINGHTML"
                    FooterForForwardingHTML = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|FooterForForwardingHTML")

                Case "MAXSIZEFORFORWARDING"
                    ' A value that is zero, negative or unreadable leaves the field unchanged. It
                    ' also leaves the key in HT, so seeding inserts another row with 51200 for it.
                    Val = NZInt(DR("Description"), 0)
                    If Val > 0 Then
                        MaxSizeForForwarding = Val
                        If InitMissingValuesInDB Then HT.Remove("AppSettings|MaxSizeForForwarding")
                    End If
                Case "ATTACHMENTSTOOLARGEREPLY"
                    AttachmentsTooLargeReply = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|AttachmentsTooLargeReply")
                Case "ATTACHMENTSTOOLARGEREPLYSUBJECT"
                    AttachmentsTooLargeReplySubject = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|AttachmentsTooLargeReplySubject")
                Case "NOPERMISSIONREPLY"
                    NoPermissionReply = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|NoPermissionReply")
                Case "NOPERMISSIONREPLYSUBJECT"
                    NoPermissionReplySubject = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|NoPermissionReplySubject")

                Case "EMAILLOGDIR"
                    EmailsDir = NZStr(DR("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|EmailLogDir")
                Case "PROCESSSPECIALEMAILS"
                    ProcessIncomingSpecialEmails = (NZInt(DR("Description"), 0) = 1)
                    If InitMissingValuesInDB Then HT.Remove("AppSettings|ProcessSpecialEmails")
            End Select
        Next

        'default Settings/Corrections
        If Len(EmailAppIP) = 0 Then EmailAppIP = AppIP
        If Len(EmailAppName) = 0 Then EmailAppName = AppName
        If Len(EmailAppProtocol) = 0 Then EmailAppProtocol = AppProtocol


        'correct AppName & EmailAppName if it is missing the leading slash
        If InStr(AppName, "/") <> 1 Then AppName = "/" & AppName
        If InStr(EmailAppName, "/") <> 1 Then EmailAppName = "/" & EmailAppName

        'Lookup AppServer Level Settings
        SQL = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat='SvcConfig' AND LookupKey LIKE '%" & iCtcIndex & "'"
        tmpDT = Nothing
        ' LIKE '%' & index matches every key ending in those digits, so index 1 also returns rows
        ' such as SMTPSVR11. The exact Select Case comparison below then skips those rows.
        ExecSQLDR(SQL, tmpDT, ErrMsg)

        For Each DR2 In tmpDT.Rows
            Select Case UCase(NZStr(DR2("LookupKey"), ""))
                ' The Case text is built from the same index. With index 1, the upper-cased key
                ' "SMTPSVR1" matches here, while "SMTPSVR11" matches no Case.
                Case "SMTPSVR" & iCtcIndex
                    SMTPSvr = NZStr(DR2("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("SvcConfig|SMTPSvr" & iCtcIndex)
                Case "SMTPSVRUSESSL" & iCtcIndex
                    ' The text converts to Boolean implicitly: "True"/"False" in any case, or a
                    ' number where nonzero means True. Empty text raises an error that the handler
                    ' records, and the field stays as it was.
                    SMTPSvrUseSSL = NZStr(DR2("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("SvcConfig|SMTPSvrUseSSL" & iCtcIndex)
                Case "SMTPSVRPORT" & iCtcIndex
                    SMTPSvrPort = NZInt(DR2("Description"), 0)
                    If InitMissingValuesInDB Then HT.Remove("SvcConfig|SMTPSvrPort" & iCtcIndex)
                Case "SMTPUSER" & iCtcIndex
                    SMTPUser = NZStr(DR2("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("SvcConfig|SMTPUser" & iCtcIndex)
                Case "SMTPPWD" & iCtcIndex
                    SMTPPwd = NZStr(DR2("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("SvcConfig|SMTPPWD" & iCtcIndex)
                Case "SMTPAUTH" & iCtcIndex
                    SMTPAuth = NZInt(DR2("Description"), 0)
                    If InitMissingValuesInDB Then HT.Remove("SvcConfig|SMTPAUTH" & iCtcIndex)
                Case "POP3SVR" & iCtcIndex
                    POPSvr = NZStr(DR2("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("SvcConfig|POP3SVR" & iCtcIndex)
                Case "POPB4SMTP" & iCtcIndex
                    POPb4SMTP = (NZInt(DR2("Description"), 0) = 1)
                    If InitMissingValuesInDB Then HT.Remove("SvcConfig|POPB4SMTP" & iCtcIndex)
                Case "POPSVRUSESSL" & iCtcIndex
                    POPSvrUseSSL = NZStr(DR2("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("SvcConfig|POPSvrUseSSL" & iCtcIndex)
                Case "POPSVRPORT" & iCtcIndex
                    POPSvrPort = NZInt(DR2("Description"), 0)
                    If InitMissingValuesInDB Then HT.Remove("SvcConfig|POPSvrPort" & iCtcIndex)
                Case "POPUSER" & iCtcIndex
                    POPUser = NZStr(DR2("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("SvcConfig|POPUser" & iCtcIndex)
                Case "POPPWD" & iCtcIndex
                    POPPwd = NZStr(DR2("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("SvcConfig|POPPwd" & iCtcIndex)
                Case "MLSENDER" & iCtcIndex
                    SMTPEmailAddr = NZStr(DR2("Description"), "")
                    If InitMissingValuesInDB Then HT.Remove("SvcConfig|MLSender" & iCtcIndex)
                Case "EMAILBATCHSIZE" & iCtcIndex
                    EmailBatchSize = NZInt(DR2("Description"), 0)
                    If InitMissingValuesInDB Then HT.Remove("SvcConfig|EmailBatchSize" & iCtcIndex)
                Case "SENDDELAYMS" & iCtcIndex
                    SendDelayMS = NZInt(DR2("Description"), 0)
                    If InitMissingValuesInDB Then HT.Remove("SvcConfig|SendDelayMS" & iCtcIndex)
                Case "PROCESSINCOMINGPOPONLY" & iCtcIndex
                    ProcessIncomingPOPOnly = (NZInt(DR2("Description"), 0) = 1)
                    If InitMissingValuesInDB Then HT.Remove("SvcConfig|ProcessIncomingPOPOnly" & iCtcIndex)
                ' No HT.Remove here, because this key is never seeded.
                Case "SERVICELISTENPORT" & iCtcIndex
                    UDPPort = NZInt(DR2("Description"), 0)
            End Select
        Next

        'Overwrites
        If Len(EmailsDir) = 0 Then EmailsDir = LogDir
        ' These corrections run after loading, so they also cover values that were missing or
        ' unreadable. The in-memory batch fallback (10) differs from the seeded database default
        ' (5).
        If (EmailBatchSize <= 0) Then EmailBatchSize = 10
        If (SendDelayMS < 0) Then SendDelayMS = 0

        If InitMissingValuesInDB Then
            InitSQL = ""

            ' Each remaining key is split at "|" into category and key. Every part is quoted as an
            ' N'...' literal, so a value such as O'Brien becomes N'O''Brien'.
            For Each strKey As String In HT.Keys
                LookupCat = SQLQuotes(Split(strKey, "|")(0), DBType.DBStringN)
                LookupKey = SQLQuotes(Split(strKey, "|")(1), DBType.DBStringN)
                Description = SQLQuotes(HT.Item(strKey), DBType.DBStringN)

                ' The statements are concatenated, one per line, and run as a single batch.
                InitSQL &= "INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description) VALUES (" & LookupCat & ", " & LookupKey & ", " & Description & ");" & vbCrLf
            Next

            If Len(InitSQL) > 0 Then
                ' The generated SQL is added to ErrMsg before it runs, so callers see which rows
                ' were created even when the insert succeeds.
                ErrMsg &= IIf(Len(ErrMsg) > 0, vbCrLf, "") & "!!! Lookup Values Missing & Created: " & InitSQL
                ExecSQLNonQuery(InitSQL, ErrMsg)
            End If

        End If

        'validate configuration, contains local-IP?
        If Regex.IsMatch(AppProtocol & AppIP & AppName, "https?\:\/\/(localhost|127\.0\.0\.1|10\.\d+\.\d+\.\d+|172\.(16|17|18|19|20|21|22|23|24|25|26|27|28|29|30|31)\.\d+\.\d+|192\.168\.\d+\.\d+)", RegexOptions.IgnoreCase) Then
            ErrMsg &= IIf(Len(ErrMsg) > 0, vbCrLf, "") & "Possible misconfiguration on AppServer (tblCtcLookup): " & AppProtocol & AppIP & AppName
        End If

        ' The same check applies to the email link parts, after they have inherited any empty
        ' values from the app parts.
        If Regex.IsMatch(EmailAppProtocol & EmailAppIP & EmailAppName, "https?\:\/\/(localhost|127\.0\.0\.1|10\.\d+\.\d+\.\d+|172\.(16|17|18|19|20|21|22|23|24|25|26|27|28|29|30|31)\.\d+\.\d+|192\.168\.\d+\.\d+)", RegexOptions.IgnoreCase) Then
            ErrMsg &= IIf(Len(ErrMsg) > 0, vbCrLf, "") & "Possible misconfiguration on EmailAppServer (tblCtcLookup): " & EmailAppProtocol & EmailAppIP & EmailAppName
        End If

        ' Reached on both the normal path and, through Resume Next, after handled errors.
        Initialized = True
        Exit Sub
Err:
        ' Messages are joined with a line break only when ErrMsg already has text, so the result
        ' never starts with a blank line.
        ErrMsg &= IIf(Len(ErrMsg) > 0, vbCrLf, "") & "clsSettings.RefreshSettingsFromDB() Err " & Err.Number & ": " & Err.Description
        Resume Next
    End Sub


    ''' <summary>
    ''' Builds a multi-line report of the current fields. Detailed adds the reply texts and the
    ''' forwarding headers and footers, which can be long.
    ''' </summary>
    Public Function GetConfigDetails(ByVal Detailed As Boolean) As String
        ' The connection string's password or pwd value is replaced up to the next ";". For
        ' example, "Pwd = abc;" becomes "Pwd=****;". The SMTP and POP passwords print as one "*"
        ' per character: PadLeft gives n spaces, and Replace turns them into asterisks.
        GetConfigDetails = vbCrLf & "----- Begin Configuration Settings -----" _
            & vbCrLf & "SvcName/iCtcIndex: " & SvcName & " / " & iCtcIndex _
            & vbCrLf & "DBCnnStr: " & Regex.Replace(ConnStr & "", "(password|pwd)\s*=\s*[^;]*", "$1=****", RegexOptions.IgnoreCase) _
            & vbCrLf & "SMTPSvr: " & SMTPSvr & " / SMTPSvrPort: " & SMTPSvrPort & " / SMTPSvrUseSSL: " & SMTPSvrUseSSL _
            & vbCrLf & "SMTPUser/Pwd: " & SMTPUser & " / " & Replace("".PadLeft(Len(SMTPPwd)), " ", "*") _
            & vbCrLf & "SMTPEmailAddr (MLSENDER): " & SMTPEmailAddr & " / SendDelayMS: " & SendDelayMS & " / SMTPAuth: " & SMTPAuth _
            & vbCrLf & "POPSvr: " & POPSvr & " / POPSvrPort: " & POPSvrPort & " / POPSvrUseSSL: " & POPSvrUseSSL _
            & vbCrLf & "POPUser/Pwd: " & POPUser & " / " & Replace("".PadLeft(Len(POPPwd)), " ", "*") _
            & vbCrLf & "POPb4SMTP: " & POPb4SMTP _
            & vbCrLf & "ProcessIncomingPOPOnly: " & ProcessIncomingPOPOnly _
            & vbCrLf & "EmailBatchSize: " & EmailBatchSize _
            & vbCrLf & "AppProtocol,AppIP,AppName: " & AppProtocol & AppIP & AppName _
            & vbCrLf & "EmailAppProtocol,EmailAppIP,EmailAppName: " & EmailAppProtocol & EmailAppIP & EmailAppName _
            & vbCrLf & "DefaultForwardEmail: " & DefaultForwardEmail _
            & vbCrLf & "AddURLLinkToMsgBody (Header): " & AddURLLinkToMsgBody & " / Embed: " & Embed & " / AutoReversePath: " & AutoReversePath & " (Reverse to SMTPEmailAddr specified)" _
            & vbCrLf & "DefaultFromName/FromAddress: " & DefaultFromName & " / " & DefaultFromAddress _
            & vbCrLf & "MaxSizeForForwarding: " & MaxSizeForForwarding _
            & vbCrLf & "EmailsDir: " & EmailsDir _
            & vbCrLf & "Hard/Soft/Err/No Email Tags: " & HardBounceTag & " / " & SoftBounceTag & " / " & EmailErrorTag & " / " & NoEmailAddrTag _
            & vbCrLf

        ' The detailed section is inserted before the closing marker line.
        If Detailed Then
            GetConfigDetails = GetConfigDetails _
            & "AttachmentsTooLargeReplySubject: " & AttachmentsTooLargeReplySubject _
            & vbCrLf & "AttachmentsTooLargeReply: " & AttachmentsTooLargeReply _
            & vbCrLf & "NoPermissionReplySubject: " & NoPermissionReplySubject _
            & vbCrLf & "NoPermissionReply: " & NoPermissionReply _
            & vbCrLf & "HeaderForForwarding: " & HeaderForForwarding _
            & vbCrLf & "HeaderForForwardingHTML: " & HeaderForForwardingHTML _
            & vbCrLf & "FooterForForwarding: " & FooterForForwarding _
            & vbCrLf & "FooterForForwardingHTML: " & FooterForForwardingHTML _
            & vbCrLf & "ProcessIncomingSpecialEmails: " & ProcessIncomingSpecialEmails _
            & vbCrLf
        End If

        ' The closing marker is appended last in both modes.
        GetConfigDetails = GetConfigDetails & "------ End Configuration Settings ------" & vbCrLf

    End Function

    ''' <summary>
    ''' Runs a statement on a connection opened for this call and returns the affected-row count, or
    ''' 0 after a SqlException. Open is outside the Try, so a connection failure goes to the
    ''' caller's error handling instead of this Catch.
    ''' </summary>
    Private Function ExecSQLNonQuery(ByVal strSQL As String, ByRef SQLErr As String) As Integer
        Dim iResult As Integer = 0
        Dim cn As SqlConnection = New SqlConnection(ConnStr)
        Dim cmd As SqlCommand = New SqlCommand(strSQL, cn)

        cn.Open()

        Try
            iResult = cmd.ExecuteNonQuery()

        Catch sc As SqlException
            iResult = 0
            SQLErr &= IIf(Len(SQLErr) > 0, vbCrLf, "") & strSQL & vbTab & "ErNo/Msg: " & Err.Number & "/" & Err.Description
        Finally
            ' The connection is closed in Finally, so it is closed after both success and a
            ' SqlException.
            cn.Close()
        End Try

        cmd = Nothing
        cn = Nothing

        Return iResult

    End Function
    ''' <summary>
    ''' Returns the first column of the first row, or DBNull.Value when a SqlException is caught.
    ''' Failures are recorded in SQLErr the same way as in ExecSQLNonQuery.
    ''' </summary>
    Private Function ExecSQLScalar(ByVal strSQL As String, ByRef SQLErr As String) As Object
        Dim oResult As Object = DBNull.Value
        Dim cn As SqlConnection = New SqlConnection(ConnStr)
        Dim cmd As SqlCommand = New SqlCommand(strSQL, cn)

        cn.Open()

        Try
            oResult = cmd.ExecuteScalar()

        Catch sc As SqlException
            oResult = DBNull.Value
            SQLErr &= IIf(Len(SQLErr) > 0, vbCrLf, "") & strSQL & vbTab & "ErNo/Msg: " & Err.Number & "/" & Err.Description
        Finally
            cn.Close()
        End Try

        cmd = Nothing
        cn = Nothing

        Return oResult
    End Function
    ''' <summary>
    ''' Fills DT with the query result and returns the number of rows, or 0 after any error. The
    ''' adapter opens and closes its own connection.
    ''' </summary>
    Private Function ExecSQLDR(ByVal strSQL As String, ByRef DT As DataTable, ByRef SQLErr As String) As Integer
        Dim iResult As Integer = 0
        Dim DA As SqlDataAdapter

        On Error GoTo Err

        DA = New SqlDataAdapter(strSQL, ConnStr)

        ' A table passed in is reused, so Fill adds rows to whatever it already holds.
        ' RefreshSettingsFromDB sets its tables to Nothing first to get a fresh one.
        If DT Is Nothing Then DT = New DataTable()
        iResult = DA.Fill(DT)

Exit_Function:
        DA = Nothing

        Return iResult

Err:
        iResult = 0
        SQLErr &= IIf(Len(SQLErr) > 0, vbCrLf, "") & strSQL & vbTab & "ErNo/Msg: " & Err.Number & "/" & Err.Description
        GoTo Exit_Function

    End Function

    ''' <summary>
    ''' Replaces six characters in the 145–150 range with plain ASCII characters before text is
    ''' quoted into SQL.
    ''' </summary>
    Private Function ReplaceWordSpecialChar(ByVal strText As String) As String
        Return Replace(Replace(Replace(Replace(Replace(Replace(strText, Chr(145), "'"), Chr(146), "'"), Chr(147), """"), Chr(148), """"), Chr(149), "o"), Chr(150), "-")
    End Function

    ''' <summary>
    ''' Returns a SQL literal for Data. Strings get single quotes doubled, dates that fail IsDate
    ''' and non-numeric values become NULL, and DBFunction text passes through unquoted.
    ''' </summary>
    Private Function SQLQuotes(ByVal Data As Object, Optional ByVal DataType As DBType = DBType.DBStringN) As String
        Select Case DataType
            Case DBType.DBFunction
                Return CStr(Data)
            Case DBType.DBString
                Return "'" & Replace(ReplaceWordSpecialChar(CStr(Data)), "'", "''") & "'"
            Case DBType.DBStringN
                ' The N prefix makes SQL Server treat the literal as Unicode text.
                Return "N'" & Replace(ReplaceWordSpecialChar(CStr(Data)), "'", "''") & "'"
            Case DBType.DBDate
                If IsDate(Data) Then
                    ' Format uses a month abbreviation, and Format follows the current culture, so
                    ' the text of the month name depends on that culture.
                    Return "'" & Format(CDate(Data), "d MMM yyyy") & "'"
                Else
                    Return "NULL"
                End If
            Case DBType.DBDateTime
                If IsDate(Data) Then
                    Return "'" & Format(CDate(Data), "d MMM yyyy HH:mm:ss.fff") & "'"
                Else
                    Return "NULL"
                End If
            Case DBType.DBShortDateTime
                If IsDate(Data) Then
                    Return "'" & Format(CDate(Data), "d MMM yyyy HH:mm") & "'"
                Else
                    Return "NULL"
                End If
            Case DBType.DBNumeric
                If IsNumeric(Data) Then
                    ' Quotes are stripped even though IsNumeric has already accepted the value.
                    Return Replace(CStr(Data), "'", "")
                Else
                    Return "NULL"
                End If
        End Select

        ' Reached only for an enum value not handled above.
        Return ""
    End Function

    ''' <summary>
    ''' Nothing yields DefaultValue. DBNull.Value is not Nothing, but CStr on it raises an error;
    ''' Resume Next skips the assignment, so a database NULL also returns DefaultValue.
    ''' </summary>
    Private Function NZStr(ByVal Value As Object, Optional ByVal DefaultValue As String = "") As String
        On Error Resume Next
        Dim strResult As String = DefaultValue
        If Not Value Is Nothing Then strResult = CStr(Value)
        Return strResult
    End Function
    ''' <summary>
    ''' Any failed conversion leaves DefaultValue. For example, "abc" or DBNull gives the default,
    ''' while "12" gives 12. CInt rounds halves to even, so "2.5" gives 2.
    ''' </summary>
    Private Function NZInt(ByVal Value As Object, Optional ByVal DefaultValue As Integer = 0) As Integer
        On Error Resume Next
        Dim iResult As Integer = DefaultValue
        iResult = CInt(Value)
        Return iResult
    End Function
    ''' <summary>
    ''' Same pattern as NZInt with CDec: any value that fails to convert returns DefaultValue.
    ''' </summary>
    Private Function NZDec(ByVal Value As Object, Optional ByVal DefaultValue As Decimal = 0) As Decimal
        On Error Resume Next
        Dim dResult As Decimal = DefaultValue
        dResult = CDec(Value)
        Return dResult
    End Function


End Class
