' A stand-in for SQL Server, not SQL Server: it speaks just enough of TDS 7.4 for
' System.Data.SqlClient (PRELOGIN without encryption, LOGIN7 taken as sent, SQL_BATCH) and runs
' each batch on a SQLite database file through Microsoft.Data.Sqlite. Every column comes back as
' a nullable NVARCHAR.
Public Class TdsServer
    Private Const PacketSize As Integer = 4096
    Private ReadOnly DataFile As String
    Private ReadOnly Listener As TcpListener
    Public ReadOnly Port As Integer

    ''' <summary>Listens on 127.0.0.1:Port (0 takes a free port) at once.</summary>
    Public Sub New(ByVal DataFile As String, Optional ByVal Port As Integer = 0)
        Me.DataFile = DataFile
        Listener = New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Me.Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Dim AcceptThread As New Thread(AddressOf AcceptClients) With {.IsBackground = True}
        AcceptThread.Start()
    End Sub

    Public Sub [Stop]()
        Listener.Stop()
    End Sub

    Private Sub AcceptClients()
        Try
            Do
                Dim Client As TcpClient = Listener.AcceptTcpClient()
                Dim ClientThread As New Thread(Sub() Serve(Client)) With {.IsBackground = True}
                ClientThread.Start()
            Loop
        Catch ex As SocketException
            ' The listener was stopped while waiting.
        Catch ex As InvalidOperationException
            ' The listener was stopped before waiting.
        End Try
    End Sub

    Private Sub Serve(ByVal Client As TcpClient)
        Using DB As New SqliteConnection("Data Source=" & DataFile), Stream As NetworkStream = Client.GetStream()
            DB.Open()
            Dim MessageType As Byte
            Try
                Do
                    Dim Message As Byte() = ReadMessage(Stream, MessageType)
                    ' Only PRELOGIN, LOGIN7 and SQL_BATCH messages get a reply. Any other type,
                    ' such as the RPC request SqlClient sends for a command with parameters, is
                    ' read and then dropped, so the client waits with no answer, where SQL Server
                    ' would run it.
                    Select Case MessageType
                        Case &H12
                            ' PRELOGIN: VERSION 16.0, ENCRYPTION = ENCRYPT_NOT_SUP.
                            Send(Stream, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                        Case &H10
                            ' Unlike SQL Server, the login reply holds only LOGINACK and DONE,
                            ' with no ENVCHANGE tokens for database, language or packet size.
                            Send(Stream, LoginAck())
                        Case &H1
                            Send(Stream, RunBatch(DB, Message))
                    End Select
                Loop
            Catch ex As IOException
                ' The client closed the connection.
            End Try
        End Using
    End Sub

    ''' <summary>Joins the packets of one client message; the status bits other than end-of-message are ignored.</summary>
    Private Function ReadMessage(ByVal Stream As Stream, ByRef MessageType As Byte) As Byte()
        Dim Body As New MemoryStream()
        Dim Header(7) As Byte
        Do
            Stream.ReadExactly(Header)
            Dim Data(Header(2) * 256 + Header(3) - 9) As Byte
            Stream.ReadExactly(Data)
            Body.Write(Data)
            MessageType = Header(0)
        Loop Until (Header(1) And 1) = 1
        Return Body.ToArray()
    End Function

    ''' <summary>Sends a reply as tabular-result packets, only the last marked end-of-message.</summary>
    Private Sub Send(ByVal Stream As Stream, ByVal Reply As Byte())
        Dim Offset As Integer = 0
        Dim PacketId As Integer = 1
        Do
            Dim Size As Integer = Math.Min(PacketSize - 8, Reply.Length - Offset)
            Dim Last As Boolean = (Offset + Size = Reply.Length)
            Stream.Write(New Byte() {4, If(Last, 1, 0), (Size + 8) >> 8, (Size + 8) And 255, 0, 0, PacketId And 255, 0})
            Stream.Write(Reply, Offset, Size)
            Offset += Size
            PacketId += 1
        Loop Until Offset = Reply.Length
    End Sub

    Private Function LoginAck() As Byte()
        Dim Buffer As New MemoryStream()
        Dim W As New BinaryWriter(Buffer)
        Dim Name As Byte() = Encoding.Unicode.GetBytes("TdsServer")
        W.Write(CByte(&HAD))
        W.Write(CUShort(10 + Name.Length))
        W.Write(New Byte() {1, &H74, 0, 0, 4, CByte(Name.Length \ 2)})
        W.Write(Name)
        W.Write(New Byte() {16, 0, 0, 0})
        WriteDone(W, 0, -1)
        Return Buffer.ToArray()
    End Function

    ''' <summary>Runs the statements of a SQL_BATCH message one after another, up to the first error.</summary>
    Private Function RunBatch(ByVal DB As SqliteConnection, ByVal Message As Byte()) As Byte()
        Dim Buffer As New MemoryStream()
        Dim W As New BinaryWriter(Buffer)
        Dim HeadersLength As Integer = BitConverter.ToInt32(Message, 0)
        ' SQL Server takes a batch as a whole, but this stub splits it at unquoted semicolons into
        ' separate SQLite statements and strips the N of N'...' literals before running them.
        Dim Statements As List(Of String) = SplitStatements(Encoding.Unicode.GetString(Message, HeadersLength, Message.Length - HeadersLength))
        If Statements.Count = 0 Then WriteDone(W, 0, -1)
        For i As Integer = 0 To Statements.Count - 1
            Dim More As Integer = If(i < Statements.Count - 1, 1, 0)
            Try
                Using Cmd As New SqliteCommand(Statements(i), DB), Reader As SqliteDataReader = Cmd.ExecuteReader()
                    If Reader.FieldCount = 0 Then
                        WriteDone(W, More, Reader.RecordsAffected)
                        Continue For
                    End If
                    W.Write(CByte(&H81))
                    W.Write(CUShort(Reader.FieldCount))
                    For c As Integer = 0 To Reader.FieldCount - 1
                        Dim Name As Byte() = Encoding.Unicode.GetBytes(Reader.GetName(c))
                        ' UserType, Flags (nullable), NVARCHAR of 8000 bytes, collation Latin1_General_CI_AS.
                        W.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34, CByte(Name.Length \ 2)})
                        W.Write(Name)
                    Next
                    Dim Count As Long = 0
                    Do While Reader.Read()
                        W.Write(CByte(&HD1))
                        For c As Integer = 0 To Reader.FieldCount - 1
                            If Reader.IsDBNull(c) Then
                                W.Write(UShort.MaxValue)
                            Else
                                Dim Value As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(Reader.GetValue(c), CultureInfo.InvariantCulture))
                                W.Write(CUShort(Value.Length))
                                W.Write(Value)
                            End If
                        Next
                        Count += 1
                    Loop
                    WriteDone(W, More, Count)
                End Using
            Catch ex As SqliteException
                Dim Text As Byte() = Encoding.Unicode.GetBytes(ex.Message)
                Dim Server As Byte() = Encoding.Unicode.GetBytes("TdsServer")
                W.Write(CByte(&HAA))
                W.Write(CUShort(14 + Text.Length + Server.Length))
                ' The error number sent is SQLite's error code, and the state 1 and class 16 are
                ' fixed, whereas SQL Server sends its own error numbers and severities.
                W.Write(ex.SqliteErrorCode)
                W.Write(New Byte() {1, 16})
                W.Write(CUShort(Text.Length \ 2))
                W.Write(Text)
                W.Write(CByte(Server.Length \ 2))
                W.Write(Server)
                W.Write(CByte(0))
                W.Write(1)
                WriteDone(W, 2, -1)
                Exit For
            End Try
        Next
        Return Buffer.ToArray()
    End Function

    ''' <summary>DONE token; a Count of 0 or more is sent with DONE_COUNT.</summary>
    Private Sub WriteDone(ByVal W As BinaryWriter, ByVal Status As Integer, ByVal Count As Long)
        W.Write(CByte(&HFD))
        W.Write(CUShort(Status Or If(Count >= 0, &H10, 0)))
        W.Write(CUShort(0))
        W.Write(Math.Max(Count, 0L))
    End Sub

    ''' <summary>Splits a batch at the semicolons outside quoted text and turns N'...' literals into '...'.</summary>
    Private Function SplitStatements(ByVal SQL As String) As List(Of String)
        Dim Statements As New List(Of String)
        Dim Current As New StringBuilder()
        Dim Quoted As Boolean = False
        For i As Integer = 0 To SQL.Length - 1
            Dim Ch As Char = SQL(i)
            If Ch = "'"c Then
                Quoted = Not Quoted
            ElseIf Not Quoted AndAlso Ch = ";"c Then
                Statements.Add(Current.ToString())
                Current.Clear()
                Continue For
            ElseIf Not Quoted AndAlso "Nn".Contains(Ch) AndAlso i + 1 < SQL.Length AndAlso SQL(i + 1) = "'"c AndAlso (i = 0 OrElse Not Char.IsLetterOrDigit(SQL(i - 1))) Then
                Continue For
            End If
            Current.Append(Ch)
        Next
        Statements.Add(Current.ToString())
        Return Statements.FindAll(Function(s) s.Trim() <> "")
    End Function
End Class

Module Program
    ''' <summary>dotnet run --project stubs/SqlServer -- PORT DATAFILE</summary>
    Sub Main(ByVal args As String())
        Dim Server As New TdsServer(args(1), CInt(args(0)))
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & Server.Port & ", data in " & args(1))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
