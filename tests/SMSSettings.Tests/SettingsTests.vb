' What clsSettings does, each part against the SQL Server stand-in started in-process on a free port
' with a new SQLite database file made from src/tblCtcLookup.sql; rows are set up in that file.
Public Class SettingsTests
    ''' <summary>
    ''' Each instance gets its own new file name in the temp folder, so StandIn.Start never finds
    ''' the file, creates it and runs tblCtcLookup.sql into it; xUnit builds a new instance for
    ''' every test, so tests never share rows.
    ''' </summary>
    Private ReadOnly DbFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")
    Private ReadOnly ConnStr As String

    Public Sub New()
        ' Port 0 lets Start bind a free port and return it. The table script is read from the test
        ' output folder.
        Dim Port As Integer = StandIn.Start(0, DbFile, Path.Combine(AppContext.BaseDirectory, "tblCtcLookup.sql"))
        ' Start answers any login, so the user and password only satisfy the connection string's
        ' syntax; the short timeout limits how long a failed connect can hold a test.
        ConnStr = "Data Source=127.0.0.1," & Port & ";User ID=sa;Password=any;Connect Timeout=5"
    End Sub

    ''' <summary>Runs SQL on the database file with the values as @p0, @p1, ...</summary>
    Private Function Sql(ByVal Text As String, ByVal ParamArray Values As Object()) As Object
        ' Opens the SQLite file directly, so setup and checks skip both clsSettings and the
        ' network server; each call opens its own connection, and Using closes it.
        Using Db As New SqliteConnection("Data Source=" & DbFile), Cmd As New SqliteCommand(Text, Db)
            Db.Open()
            For i As Integer = 0 To Values.Length - 1
                ' Values bind by position: Values(0) is @p0, Values(1) is @p1, and so on.
                Cmd.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            ' ExecuteScalar returns the first column of the first row, or Nothing for INSERT,
            ' UPDATE or DELETE; callers convert the result with CStr or CLng.
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    Private Sub Put(ByVal Cat As String, ByVal Key As String, ByVal Value As String)
        ' DispOrder is always 1, the same order the created rows carry in
        ' CreatesOnlyTheMissingRows.
        Sql("INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES (@p0, @p1, @p2, 1)", Cat, Key, Value)
    End Sub

    ''' <summary>
    ''' AppSettings keys have no number, while SMSSvcConfig keys end in the instance number. The
    ''' keys mix case (nosmstag, PASSWORD1), and SMSBatchSize11 also ends in 1, yet the next test
    ''' expects 20 and the mixed-case values, not 99.
    ''' </summary>
    Private Sub PutInstanceOne()
        Put("AppSettings", "SMSErrorTag", "ERR")
        Put("AppSettings", "nosmstag", "NOSMS")
        Put("AppSettings", "SMSDefaultSenderName", "Sender")
        Put("AppSettings", "SMSForceDefaultSenderName", "2")
        Put("AppSettings", "SMSLogDir", "/var/log/sms")
        Put("SMSSvcConfig", "SMSBatchSize1", "20")
        Put("SMSSvcConfig", "SMSBatchSize11", "99")
        Put("SMSSvcConfig", "sendDelayMs1", "250")
        Put("SMSSvcConfig", "TransportType1", "HTTP")
        Put("SMSSvcConfig", "Username1", "user")
        Put("SMSSvcConfig", "PASSWORD1", "secret")
        Put("SMSSvcConfig", "TransportURL1", "http://localhost/send")
        Put("SMSSvcConfig", "TransportVarA1", "a")
        Put("SMSSvcConfig", "TransportVarB1", "b")
        Put("SMSSvcConfig", "TransportVarC1", "c")
        Put("SMSSvcConfig", "DoNotSend_StartTime1", "22:30")
        Put("SMSSvcConfig", "DoNotSend_EndTime1", "06:15")
        Put("SMSSvcConfig", "DoNotSend_AllowSingleMsgs1", "1")
        Put("SMSSvcConfig", "ServiceListenPort1", "5001")
    End Sub

    <Fact>
    Public Sub LoadsOneInstancesSettings()
        PutInstanceOne()
        Dim ErrMsg As String = ""
        Dim S As New clsSettings(ConnStr, 1, ErrMsg:=ErrMsg)
        Assert.Equal("", ErrMsg)
        Assert.True(S.Initialized)
        Assert.Equal({"ERR", "NOSMS", "Sender", "/var/log/sms"}, {S.SMSErrorTag, S.NoSMSAddrTag, S.SMSDefaultSenderName, S.SMSLogDir})
        Assert.True(S.SMSForceDefaultSenderName)
        Assert.Equal({20, 250, 5001}, {S.SMSBatchSize, S.SendDelayMS, S.UDPPort})
        Assert.Equal({"HTTP", "user", "secret", "http://localhost/send", "a", "b", "c"},
                     {S.TransportType, S.Username, S.Password, S.TransportURL, S.TransportVarA, S.TransportVarB, S.TransportVarC})
        ' Times come back as DateTime values whose time part is the stored HH:mm, so "22:30" reads
        ' as 10:30 PM.
        Assert.Equal(#1/1/2000 10:30:00 PM#, S.DoNotSend_StartTime)
        Assert.Equal(#1/1/2000 6:15:00 AM#, S.DoNotSend_EndTime)
        Assert.True(S.DoNotSend_AllowSingleMsgs)
    End Sub

    <Fact>
    Public Sub CreatesOnlyTheMissingRows()
        ' Only SMSBatchSize2 exists for instance 2, so InitMissingValuesInDB inserts every other
        ' setting with its default, and ErrMsg reports the INSERT without an ErNo/Msg part.
        Put("SMSSvcConfig", "SMSBatchSize2", "7")
        Dim ErrMsg As String = ""
        Dim S As New clsSettings(ConnStr, 2, InitMissingValuesInDB:=True, ErrMsg:=ErrMsg)
        Assert.StartsWith("!!! Lookup Values Missing & Created: INSERT INTO tblCtcLookup", ErrMsg)
        Assert.DoesNotContain("ErNo/Msg", ErrMsg)
        ' There are 17 rows: the kept one with 7 and 16 created ones. SQLite sorts by code point,
        ' so SMSLogDir comes before SendDelayMS2 because "M" sorts before "e".
        Assert.Equal("SMSSvcConfig|DoNotSend_AllowSingleMsgs2|0|1;SMSSvcConfig|DoNotSend_EndTime2|00:00|1;" &
                     "SMSSvcConfig|DoNotSend_StartTime2|00:00|1;AppSettings|NoSMSTag||1;SMSSvcConfig|Password2|Password|1;" &
                     "SMSSvcConfig|SMSBatchSize2|7|1;AppSettings|SMSDefaultSenderName||1;AppSettings|SMSErrorTag||1;" &
                     "AppSettings|SMSForceDefaultSenderName|1|1;AppSettings|SMSLogDir|C:\Log|1;SMSSvcConfig|SendDelayMS2|500|1;" &
                     "SMSSvcConfig|TransportType2|FD|1;SMSSvcConfig|TransportURL2||1;SMSSvcConfig|TransportVarA2||1;" &
                     "SMSSvcConfig|TransportVarB2||1;SMSSvcConfig|TransportVarC2||1;SMSSvcConfig|Username2|Username|1",
                     CStr(Sql("SELECT group_concat(LookupCat || '|' || LookupKey || '|' || Description || '|' || DispOrder, ';') " &
                              "FROM (SELECT * FROM tblCtcLookup ORDER BY LookupKey)")))

        ' On a second run all 17 rows are found, so ErrMsg stays empty and the row count does not
        ' grow.
        ErrMsg = ""
        S = New clsSettings(ConnStr, 2, InitMissingValuesInDB:=True, ErrMsg:=ErrMsg)
        Assert.Equal("", ErrMsg)
        Assert.Equal({7, 500}, {S.SMSBatchSize, S.SendDelayMS})
        Assert.Equal(17L, CLng(Sql("SELECT COUNT(*) FROM tblCtcLookup")))
    End Sub

    <Fact>
    Public Sub CreatedRowsHavePlainQuotes()
        ' The stored value contains U+2019, a curly apostrophe. Once the row is deleted, it is
        ' recreated from the loaded value with a plain apostrophe, as the assertion at the end
        ' shows.
        Put("AppSettings", "SMSLogDir", "C:\It" & ChrW(&H2019) & "s")
        Dim ErrMsg As String = ""
        Dim S As New clsSettings(ConnStr, 1)
        Sql("DELETE FROM tblCtcLookup WHERE LookupKey = @p0", "SMSLogDir")
        ' Passing True makes the refresh recreate missing rows, like InitMissingValuesInDB does in
        ' the constructor.
        S.RefreshSettingsFromDB(True, ErrMsg)
        Assert.DoesNotContain("RefreshSettingsFromDB() Err", ErrMsg)
        Assert.Equal("C:\It's", CStr(Sql("SELECT Description FROM tblCtcLookup WHERE LookupKey = @p0", "SMSLogDir")))
        S.RefreshSettingsFromDB()
        Assert.Equal("C:\It's", S.SMSLogDir)
    End Sub

    <Fact>
    Public Sub RefreshPicksUpChangedRows()
        Put("SMSSvcConfig", "SMSBatchSize1", "10")
        Dim S As New clsSettings(ConnStr, 1)
        ' The change is made after construction, and the next refresh reads it, so a refresh
        ' reloads values from the table.
        Sql("UPDATE tblCtcLookup SET Description = @p0 WHERE LookupKey = @p1", "30", "SMSBatchSize1")
        S.RefreshSettingsFromDB()
        Assert.Equal(30, S.SMSBatchSize)
    End Sub

    <Fact>
    Public Sub DescribesTheSettings()
        PutInstanceOne()
        ' With True, the details mask the password as ****** and print times as HH:mm:ss.
        Dim Details As String = New clsSettings(ConnStr, 1).GetConfigDetails(True)
        Assert.StartsWith(vbCrLf & "----- Begin Configuration Settings -----" & vbCrLf, Details)
        Assert.Contains("SendDelayMS: 250 / SMSBatchSize: 20" & vbCrLf, Details)
        Assert.Contains("Username/Password: user / ******" & vbCrLf, Details)
        Assert.Contains("Do not send Start/End/Allow Single Msg: 22:30:00 / 06:15:00 / True" & vbCrLf, Details)
        Assert.EndsWith(vbCrLf & "------ End Configuration Settings ------" & vbCrLf, Details)
    End Sub

    <Fact>
    Public Sub AppliesTheDefaults()
        ' Out-of-range values get defaults: a batch size of 0 becomes 5, a delay of -100 becomes
        ' 0, and an empty log dir takes the constructor's third argument.
        Put("SMSSvcConfig", "SMSBatchSize1", "0")
        Put("SMSSvcConfig", "SendDelayMS1", "-100")
        Put("AppSettings", "SMSLogDir", "")
        Dim S As New clsSettings(ConnStr, 1, "/tmp/smslog")
        Assert.Equal({5, 0}, {S.SMSBatchSize, S.SendDelayMS})
        Assert.Equal("/tmp/smslog", S.SMSLogDir)
    End Sub

    <Fact>
    Public Sub ReportsAServerThatIsNotThere()
        ' Binding port 0 and stopping at once gives a port with no listener, so the connect fails
        ' within the 2-second timeout.
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Dim Port As Integer = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
        Dim ErrMsg As String = ""
        Dim S As New clsSettings("Data Source=127.0.0.1," & Port & ";User ID=sa;Password=any;Connect Timeout=2", 1, InitMissingValuesInDB:=True, ErrMsg:=ErrMsg)
        ' An error is reported as the failing SQL, a tab and "ErNo/Msg: ". When reading fails, no
        ' rows are created, yet the defaults still apply.
        Assert.Contains("SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat='AppSettings'" & vbTab & "ErNo/Msg: ", ErrMsg)
        Assert.DoesNotContain("Lookup Values Missing & Created", ErrMsg)
        Assert.Equal(5, S.SMSBatchSize)
        Assert.True(S.Initialized)
    End Sub

    <Fact>
    Public Sub ReportsADatabaseWithoutTheTable()
        ' SQLite's error comes back as a TDS ERROR token, so its message follows the instance-1
        ' query on SMSSvcConfig.
        Sql("DROP TABLE tblCtcLookup")
        Dim ErrMsg As String = ""
        Dim S As New clsSettings(ConnStr, 1, ErrMsg:=ErrMsg)
        Assert.Contains("WHERE LookupCat='SMSSvcConfig' AND LookupKey LIKE '%1'" & vbTab & "ErNo/Msg: ", ErrMsg)
        Assert.Contains("no such table: tblCtcLookup", ErrMsg)
        Assert.True(S.Initialized)
    End Sub
End Class
