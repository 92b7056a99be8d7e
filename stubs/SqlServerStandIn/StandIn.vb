' A stand-in for SQL Server, not SQL Server itself: it speaks just enough of SQL Server's wire
' protocol (TDS) on 127.0.0.1 for System.Data.SqlClient (pre-login without encryption, any login
' accepted, SQL batches) and runs each batch on a SQLite database file through Microsoft.Data.Sqlite.
Public Module StandIn
    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: SqlServerStandIn <port> <database file> [<sql file>...]")
            Return 1
        End If
        Console.WriteLine("Listening on 127.0.0.1:" & Start(CInt(args(0)), args(1), args.Skip(2).ToArray()))
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function

    ''' <summary>
    ''' Opens the database file (running the SQL files when it creates it), listens on 127.0.0.1
    ''' and returns the bound port; port 0 takes a free one. Each client is served on its own thread.
    ''' </summary>
    Public Function Start(ByVal Port As Integer, ByVal DbFile As String, ByVal ParamArray SqlFiles As String()) As Integer
        Dim IsNew As Boolean = Not File.Exists(DbFile)
        Dim Db As New SqliteConnection("Data Source=" & DbFile)
        Db.Open()
        If IsNew Then
            For Each SqlFile As String In SqlFiles
                Using Cmd As New SqliteCommand(File.ReadAllText(SqlFile), Db)
                    Cmd.ExecuteNonQuery()
                End Using
            Next
        End If
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Dim Accept As New Thread(Sub()
                                     Do
                                         Dim Client As TcpClient = Listener.AcceptTcpClient()
                                         Dim Worker As New Thread(Sub() Serve(Client, Db)) With {.IsBackground = True}
                                         Worker.Start()
                                     Loop
                                 End Sub) With {.IsBackground = True}
        Accept.Start()
        Return CType(Listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Serve(ByVal Client As TcpClient, ByVal Db As SqliteConnection)
        Dim Stream As NetworkStream = Client.GetStream()
        Try
            Do
                Dim Type As Byte
                Dim Request As Byte() = ReadMessage(Stream, Type)
                Dim Reply As New MemoryStream
                Dim W As New BinaryWriter(Reply)
                Select Case Type
                    Case &H12 ' PRELOGIN: option table (VERSION, ENCRYPTION, INSTOPT, THREADID, MARS), then their data
                        W.Write(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                                            16, 0, 0, 0, 0, 0, 2, 0, 0})
                    Case &H10 ' LOGIN7: LOGINACK with TDS 7.4, then DONE
                        Dim Name As String = "SqlServerStandIn"
                        W.Write(CByte(&HAD))
                        W.Write(CShort(10 + 2 * Name.Length))
                        W.Write(New Byte() {1, &H74, 0, 0, 4})
                        WriteBVarChar(W, Name)
                        W.Write(New Byte() {16, 0, 0, 0})
                        WriteDone(W, 0, 0, 0)
                    Case &H1 ' SQL batch: ALL_HEADERS (its first u32 is its length), then the text
                        Dim Skip As Integer = BitConverter.ToInt32(Request, 0)
                        SyncLock Db
                            RunBatch(Db, Encoding.Unicode.GetString(Request, Skip, Request.Length - Skip), W)
                        End SyncLock
                    Case &H6 ' ATTENTION
                        WriteDone(W, &H20, 0, 0)
                End Select
                Send(Stream, Reply.ToArray())
            Loop
        Catch ex As IOException ' the client closed the connection
        Finally
            Client.Close()
        End Try
    End Sub

    ''' <summary>Joins the packets of one request until the end-of-message bit.</summary>
    Private Function ReadMessage(ByVal Stream As Stream, ByRef Type As Byte) As Byte()
        Dim Message As New MemoryStream, Header(7) As Byte
        Do
            Stream.ReadExactly(Header, 0, 8)
            Type = Header(0)
            Dim Body(Header(2) * 256 + Header(3) - 9) As Byte
            Stream.ReadExactly(Body, 0, Body.Length)
            Message.Write(Body, 0, Body.Length)
            If (Header(1) And 1) <> 0 Then Return Message.ToArray()
        Loop
    End Function

    ''' <summary>Sends a reply as packets of type 4 of at most 4096 bytes, the last with status 1.</summary>
    Private Sub Send(ByVal Stream As Stream, ByVal Payload As Byte())
        Dim Offset As Integer = 0, PacketId As Integer = 1, Last As Boolean
        Do
            Dim Size As Integer = Math.Min(4088, Payload.Length - Offset)
            Last = Offset + Size = Payload.Length
            Stream.Write(New Byte() {4, If(Last, 1, 0), (Size + 8) >> 8, (Size + 8) And 255, 0, 0, PacketId Mod 256, 0}, 0, 8)
            Stream.Write(Payload, Offset, Size)
            Offset += Size : PacketId += 1
        Loop Until Last
    End Sub

    ''' <summary>
    ''' Runs the batch as one command and writes each result set as NVARCHAR columns, then the
    ''' closing DONE; an SQLite error is written as an ERROR token.
    ''' </summary>
    Private Sub RunBatch(ByVal Db As SqliteConnection, ByVal Sql As String, ByVal W As BinaryWriter)
        Try
            Dim Changed As Integer
            Using Cmd As New SqliteCommand(PlainLiterals(Sql), Db), Reader As SqliteDataReader = Cmd.ExecuteReader()
                Do
                    If Reader.FieldCount > 0 Then
                        W.Write(CByte(&H81))
                        W.Write(CShort(Reader.FieldCount))
                        For i As Integer = 0 To Reader.FieldCount - 1
                            W.Write(0) ' UserType
                            W.Write(CShort(1)) ' Flags: nullable
                            W.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}) ' NVARCHAR(4000), collation
                            WriteBVarChar(W, Reader.GetName(i))
                        Next
                        Dim Rows As Long = 0
                        While Reader.Read()
                            W.Write(CByte(&HD1))
                            For i As Integer = 0 To Reader.FieldCount - 1
                                If Reader.IsDBNull(i) Then
                                    W.Write(&HFFFFUS)
                                Else
                                    Dim Value As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(Reader.GetValue(i), CultureInfo.InvariantCulture))
                                    W.Write(CShort(Value.Length))
                                    W.Write(Value)
                                End If
                            Next
                            Rows += 1
                        End While
                        WriteDone(W, &H11, &HC1, Rows)
                    End If
                Loop While Reader.NextResult()
                Changed = Reader.RecordsAffected
            End Using
            If Changed >= 0 Then WriteDone(W, &H10, &HC3, Changed) Else WriteDone(W, 0, 0, 0)
        Catch ex As SqliteException
            W.Write(CByte(&HAA))
            W.Write(CShort(14 + 2 * ex.Message.Length))
            W.Write(ex.SqliteErrorCode)
            W.Write(New Byte() {1, 16}) ' state, class
            W.Write(CShort(ex.Message.Length))
            W.Write(Encoding.Unicode.GetBytes(ex.Message))
            W.Write(New Byte() {0, 0}) ' server and procedure names, empty
            W.Write(1) ' line
            WriteDone(W, 2, 0, 0)
        End Try
    End Sub

    ''' <summary>T-SQL's national literals N'...' run as plain '...' on SQLite.</summary>
    Private Function PlainLiterals(ByVal Sql As String) As String
        Dim Result As New StringBuilder, InQuote As Boolean = False
        For i As Integer = 0 To Sql.Length - 1
            If Sql(i) = "'"c Then InQuote = Not InQuote
            If Not InQuote AndAlso Sql(i) = "N"c AndAlso i + 1 < Sql.Length AndAlso Sql(i + 1) = "'"c _
               AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(Sql(i - 1)) OrElse Sql(i - 1) = "_"c)) Then Continue For
            Result.Append(Sql(i))
        Next
        Return Result.ToString()
    End Function

    Private Sub WriteBVarChar(ByVal W As BinaryWriter, ByVal Text As String)
        W.Write(CByte(Text.Length))
        W.Write(Encoding.Unicode.GetBytes(Text))
    End Sub

    Private Sub WriteDone(ByVal W As BinaryWriter, ByVal Status As Integer, ByVal CurCmd As Integer, ByVal Count As Long)
        W.Write(CByte(&HFD))
        W.Write(CShort(Status))
        W.Write(CShort(CurCmd))
        W.Write(Count)
    End Sub
End Module
