' Loads one SMS service's settings from the tblCtcLookup table into public fields. It reads the
' shared AppSettings rows first, then the SMSSvcConfig rows whose keys end with the service index.
' The constructor stores the connection string, index and log directory and then calls
' RefreshSettingsFromDB, which can be called again later to reload. On request, keys absent from
' the database are inserted with default values, and errors during a refresh are appended to the
' caller's ErrMsg rather than thrown. GetConfigDetails renders the loaded values as text, and the
' private helpers run SQL, quote values and convert nullable database values.
Imports System.Data.SqlClient
Public Class clsSettings
    ''' <summary>
    ''' A refresh does not reset these fields, so a field whose row has since been deleted keeps its
    ''' previous or initial value. Per-service values come from keys suffixed with iCtcIndex; for
    ''' example, index 2 reads SMSBatchSize2.
    ''' </summary>
    Public SvcName As String = "",
           LogDir As String = "C:\Log",
           DebugLvl As Integer = 0,
           RunCnt As Integer = 0,
           UDPPort As Integer = 0,
           iCtcIndex As Integer = 1,
           ConnStr As String = "",
           SendDelayMS As Integer = 0,
           SMSBatchSize As Integer = 0,
           SMSErrorTag As String = "",
           NoSMSAddrTag As String = "",
           SMSDefaultSenderName As String = "",
           SMSForceDefaultSenderName As Boolean = False,
           SMSLogDir As String = "C:\Log",
           TransportType As String,
           Username As String,
           Password As String,
           TransportURL As String,
           TransportVarA As String,
           TransportVarB As String,
           TransportVarC As String,
           DoNotSend_StartTime As Date = #1/1/2000#,
           DoNotSend_EndTime As Date = #1/1/2000#,
           DoNotSend_AllowSingleMsgs As Boolean = False,
           TransientSMSErr_NoOfRetries As Integer = 3

    ''' <summary>
    ''' Cleared at the start of each refresh and set again at its end.
    ''' </summary>
    Public Initialized As Boolean = False
    ''' <summary>
    ''' ConnStr, iCtcIndex and LogDir must be assigned before the refresh, because it builds its
    ''' queries, key suffixes and log-directory fallback from them.
    ''' </summary>
    Public Sub New(ByVal My_ConnStr As String, ByVal My_iCtcIndex As Integer,
                   Optional ByVal My_LogDir As String = "C:\Log",
                   Optional ByVal InitMissingValuesInDB As Boolean = False,
                   Optional ByRef ErrMsg As String = "")
        ConnStr = My_ConnStr
        iCtcIndex = My_iCtcIndex
        LogDir = My_LogDir
        RefreshSettingsFromDB(InitMissingValuesInDB, ErrMsg)
    End Sub
    Public Sub RefreshSettingsFromDB(Optional ByVal InitMissingValuesInDB As Boolean = False,
                                     Optional ByRef ErrMsg As String = "")
        ' Errors here, including a connection that fails to open inside the helpers, are routed to
        ' ErrHandler.
        On Error GoTo ErrHandler

        ' Because ErrHandler resumes at the next statement, a trapped error does not stop the
        ' method, and the line that sets this flag back to True is still reached. Callers can see
        ' the failure only in ErrMsg.
        Initialized = False

        ' Holds each expected "Category|Key" pair with the default to insert. Every row found
        ' removes its pair, so only missing keys remain at the end. The table stays Nothing unless
        ' creation was requested.
        Dim htSvcConfigMissingValues As Hashtable = Nothing
        If InitMissingValuesInDB Then
            htSvcConfigMissingValues = New Hashtable
            htSvcConfigMissingValues.Add("AppSettings|SMSErrorTag", "")
            htSvcConfigMissingValues.Add("AppSettings|NoSMSTag", "")
            htSvcConfigMissingValues.Add("AppSettings|SMSDefaultSenderName", "")
            htSvcConfigMissingValues.Add("AppSettings|SMSForceDefaultSenderName", "1")
            ' The default stored is whatever SMSLogDir holds before this refresh reads anything:
            ' "C:\Log" on first load, or the previous refresh's value.
            htSvcConfigMissingValues.Add("AppSettings|SMSLogDir", SMSLogDir)

            ' Per-service keys carry the index as a suffix, so with iCtcIndex 3 this entry is
            ' "SMSSvcConfig|SMSBatchSize3" with default "5".
            htSvcConfigMissingValues.Add("SMSSvcConfig|SMSBatchSize" & iCtcIndex, "5")
            htSvcConfigMissingValues.Add("SMSSvcConfig|SendDelayMS" & iCtcIndex, "500")
            htSvcConfigMissingValues.Add("SMSSvcConfig|TransportType" & iCtcIndex, "FD")
            htSvcConfigMissingValues.Add("SMSSvcConfig|Username" & iCtcIndex, "Username")
            htSvcConfigMissingValues.Add("SMSSvcConfig|Password" & iCtcIndex, "Password")
            htSvcConfigMissingValues.Add("SMSSvcConfig|TransportURL" & iCtcIndex, "")
            htSvcConfigMissingValues.Add("SMSSvcConfig|TransportVarA" & iCtcIndex, "")
            htSvcConfigMissingValues.Add("SMSSvcConfig|TransportVarB" & iCtcIndex, "")
            htSvcConfigMissingValues.Add("SMSSvcConfig|TransportVarC" & iCtcIndex, "")
            htSvcConfigMissingValues.Add("SMSSvcConfig|DoNotSend_StartTime" & iCtcIndex, "00:00")
            htSvcConfigMissingValues.Add("SMSSvcConfig|DoNotSend_EndTime" & iCtcIndex, "00:00")
            htSvcConfigMissingValues.Add("SMSSvcConfig|DoNotSend_AllowSingleMsgs" & iCtcIndex, "0")
        End If

        'Read AppSettings.
        Dim DT As DataTable = Nothing, DT2 As DataTable = Nothing, SvcConfigDR As DataRow, sSQL As String = ""
        sSQL = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat='AppSettings'"
        ' A read that fails tells nothing of which rows exist, so no missing row is created.
        If ExecSQLDR(sSQL, DT, ErrMsg) < 0 Then InitMissingValuesInDB = False

        For Each Sett As DataRow In DT.Rows
            ' Keys are upper-cased before matching, so stored keys match in any letter case. A
            ' null key becomes "" and matches no case.
            Select Case UCase(NZStr(Sett("LookupKey"), ""))
                Case "SMSERRORTAG"
                    SMSErrorTag = NZStr(Sett("Description"), "")
                    If InitMissingValuesInDB Then htSvcConfigMissingValues.Remove("AppSettings|SMSErrorTag")
                Case "NOSMSTAG"
                    NoSMSAddrTag = NZStr(Sett("Description"), "")
                    If InitMissingValuesInDB Then htSvcConfigMissingValues.Remove("AppSettings|NoSMSTag")
                Case "SMSDEFAULTSENDERNAME"
                    SMSDefaultSenderName = NZStr(Sett("Description"), "")
                    If InitMissingValuesInDB Then htSvcConfigMissingValues.Remove("AppSettings|SMSDefaultSenderName")
                Case "SMSFORCEDEFAULTSENDERNAME"
                    SMSForceDefaultSenderName = NZInt(Sett("Description"), 0) <> 0
                    If InitMissingValuesInDB Then htSvcConfigMissingValues.Remove("AppSettings|SMSForceDefaultSenderName")
                Case "SMSLOGDIR"
                    SMSLogDir = NZStr(Sett("Description"), "")
                    If InitMissingValuesInDB Then htSvcConfigMissingValues.Remove("AppSettings|SMSLogDir")
            End Select
        Next

        ' LIKE '%2' also returns keys such as SMSBatchSize12. The Select Case below matches the
        ' exact upper-cased name with the suffix, so those rows are ignored for index 2.
        sSQL = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat='SMSSvcConfig' AND LookupKey LIKE '%" & iCtcIndex & "'"
        If ExecSQLDR(sSQL, DT2, ErrMsg) < 0 Then InitMissingValuesInDB = False
        For Each SvcConfigDR In DT2.Rows
            Select Case UCase(NZStr(SvcConfigDR("LookupKey"), ""))
                Case "SMSBATCHSIZE" & iCtcIndex
                    SMSBatchSize = NZInt(SvcConfigDR("Description"), 0)
                    If InitMissingValuesInDB Then htSvcConfigMissingValues.Remove("SMSSvcConfig|SMSBatchSize" & iCtcIndex)
                Case "SENDDELAYMS" & iCtcIndex
                    SendDelayMS = NZInt(SvcConfigDR("Description"), 0)
                    If InitMissingValuesInDB Then htSvcConfigMissingValues.Remove("SMSSvcConfig|SendDelayMS" & iCtcIndex)
                Case "TRANSPORTTYPE" & iCtcIndex
                    TransportType = NZStr(SvcConfigDR("Description"), "")
                    If InitMissingValuesInDB Then htSvcConfigMissingValues.Remove("SMSSvcConfig|TransportType" & iCtcIndex)
                Case "USERNAME" & iCtcIndex
                    Username = NZStr(SvcConfigDR("Description"), "")
                    If InitMissingValuesInDB Then htSvcConfigMissingValues.Remove("SMSSvcConfig|Username" & iCtcIndex)
                Case "PASSWORD" & iCtcIndex
                    Password = NZStr(SvcConfigDR("Description"), "")
                    If InitMissingValuesInDB Then htSvcConfigMissingValues.Remove("SMSSvcConfig|Password" & iCtcIndex)
                Case "TRANSPORTURL" & iCtcIndex
                    TransportURL = NZStr(SvcConfigDR("Description"), "")
                    If InitMissingValuesInDB Then htSvcConfigMissingValues.Remove("SMSSvcConfig|TransportURL" & iCtcIndex)
                Case "TRANSPORTVARA" & iCtcIndex
                    TransportVarA = NZStr(SvcConfigDR("Description"), "")
                    If InitMissingValuesInDB Then htSvcConfigMissingValues.Remove("SMSSvcConfig|TransportVarA" & iCtcIndex)
                Case "TRANSPORTVARB" & iCtcIndex
                    TransportVarB = NZStr(SvcConfigDR("Description"), "")
                    If InitMissingValuesInDB Then htSvcConfigMissingValues.Remove("SMSSvcConfig|TransportVarB" & iCtcIndex)
                Case "TRANSPORTVARC" & iCtcIndex
                    TransportVarC = NZStr(SvcConfigDR("Description"), "")
                    If InitMissingValuesInDB Then htSvcConfigMissingValues.Remove("SMSSvcConfig|TransportVarC" & iCtcIndex)

                Case "DONOTSEND_STARTTIME" & iCtcIndex
                    ' The stored value is a time of day such as "22:30", which is prefixed with a
                    ' fixed date to give 1 Jan 2000 22:30. A value that will not convert leaves 1
                    ' Jan 2000 midnight, the same as "00:00".
                    DoNotSend_StartTime = NZDate("1 Jan 2000 " & SvcConfigDR("Description"), #1/1/2000#)
                    If InitMissingValuesInDB Then htSvcConfigMissingValues.Remove("SMSSvcConfig|DoNotSend_StartTime" & iCtcIndex)
                Case "DONOTSEND_ENDTIME" & iCtcIndex
                    DoNotSend_EndTime = NZDate("1 Jan 2000 " & SvcConfigDR("Description"), #1/1/2000#)
                    If InitMissingValuesInDB Then htSvcConfigMissingValues.Remove("SMSSvcConfig|DoNotSend_EndTime" & iCtcIndex)
                Case "DONOTSEND_ALLOWSINGLEMSGS" & iCtcIndex
                    DoNotSend_AllowSingleMsgs = NZInt(SvcConfigDR("Description"), 0) <> 0
                    If InitMissingValuesInDB Then htSvcConfigMissingValues.Remove("SMSSvcConfig|DoNotSend_AllowSingleMsgs" & iCtcIndex)

                ' The port key is not among the default entries, so it is never created and
                ' UDPPort stays 0 unless a row exists.
                Case "SERVICELISTENPORT" & iCtcIndex
                    UDPPort = NZInt(SvcConfigDR("Description"), 0)

            End Select
        Next


        ' These fallbacks run after both reads and before defaults are inserted, so the fields are
        ' corrected even when the rows exist. For example, a stored batch size of 0 becomes 5 and
        ' a delay of -100 becomes 0.
        If Len(SMSLogDir) = 0 Then SMSLogDir = LogDir
        If SMSBatchSize <= 0 Then SMSBatchSize = 5
        If SendDelayMS < 0 Then SendDelayMS = 0

        ' This flag is False here if either read failed, even when creation was requested by the
        ' caller.
        If InitMissingValuesInDB Then
            Dim InitMissingValues As String = "", sVarValues As String,
                LookupCat As String, LookupKey As String, sVar As String
            ' Each leftover pair is split at "|" into category and key. All three values are
            ' quoted with the default N'...' form, and embedded single quotes are doubled.
            For Each sVar In htSvcConfigMissingValues.Keys
                LookupCat = SQLQuotes(Split(sVar, "|")(0))
                LookupKey = SQLQuotes(Split(sVar, "|")(1))
                sVarValues = SQLQuotes(htSvcConfigMissingValues(sVar))

                ' The statements are concatenated into one batch. For example, a missing
                ' SMSBatchSize2 row gives INSERT ... VALUES (N'SMSSvcConfig', N'SMSBatchSize2',
                ' N'5',1);
                InitMissingValues &= "INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES (" & LookupCat & ", " & LookupKey & ", " & sVarValues & ",1);" & vbCrLf
            Next

            ' The generated SQL is added to ErrMsg before it runs, so the caller is told which
            ' rows were created even when the insert succeeds.
            If Len(InitMissingValues) > 0 Then
                ErrMsg &= IIf(Len(ErrMsg) > 0, vbCrLf, "") & "!!! Lookup Values Missing & Created: " & InitMissingValues
                ExecSQLNonQuery(InitMissingValues, ErrMsg)
            End If
        End If

        Initialized = True
        Exit Sub

ErrHandler:
        ErrMsg &= IIf(Len(ErrMsg) > 0, vbCrLf, "") _
               & "clsSettings.RefreshSettingsFromDB() Err " & Err.Number & ": " & Err.Description
        ' Appends the error and continues with the statement after the one that failed. Later
        ' steps therefore run on whatever values were already loaded.
        Resume Next
    End Sub

    Public Function GetConfigDetails(ByVal Detailed As Boolean) As String
        ' The password is shown as asterisks of the same length, so an 8-character password prints
        ' as ********. Times show only the clock part, because the date is always the fixed 1 Jan
        ' 2000.
        GetConfigDetails = vbCrLf & "----- Begin Configuration Settings -----" _
                       & vbCrLf & "SvcName/iCtcIndex: " & SvcName & " / " & iCtcIndex _
                       & vbCrLf & "DBCnnStr: " & ConnStr _
                       & vbCrLf & "SMSDefaultSenderName: " & SMSDefaultSenderName & " / SMSForceDefaultSenderName: " & SMSForceDefaultSenderName _
                       & vbCrLf & "SendDelayMS: " & SendDelayMS & " / SMSBatchSize: " & SMSBatchSize _
                       & vbCrLf & "Err/No SMS Tags: " & SMSErrorTag & " / " & NoSMSAddrTag _
                       & vbCrLf & "TransportType: " & TransportType _
                       & vbCrLf & "Username/Password: " & Username & " / " & Replace("".PadLeft(Len(Password)), " ", "*") _
                       & vbCrLf & "TransportURL: " & TransportURL _
                       & vbCrLf & "Transport VarA/VarB/VarC: " & TransportVarA & " / " & TransportVarB & " / " & TransportVarC _
                       & vbCrLf & "Do not send Start/End/Allow Single Msg: " & Format(DoNotSend_StartTime, "HH:mm:ss") & " / " & Format(DoNotSend_EndTime, "HH:mm:ss") & " / " & DoNotSend_AllowSingleMsgs _
                       & vbCrLf & "------ End Configuration Settings ------" & vbCrLf
    End Function

#Region "Private Functions"
    Private Function ExecSQLNonQuery(ByVal strSQL As String, ByRef SQLErr As String) As Integer
        Dim cnn As SqlConnection = New SqlConnection(ConnStr)
        Dim cmd As SqlCommand = New SqlCommand(strSQL, cnn)

        Dim iRes As Integer
        ' Open is outside the Try, so a connection failure is not caught here and goes to the
        ' caller's error handling. Only a SqlException from the command is caught.
        cnn.Open()
        Try
            iRes = cmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' A failed command returns 0 affected rows and appends the SQL text with the error to
            ' SQLErr, so it cannot be told apart from a statement that matched nothing.
            iRes = 0
            SQLErr &= IIf(Len(SQLErr) > 0, vbCrLf, "") _
                   & strSQL & vbTab & "ErNo/Msg: " & Err.Number & "/" & Err.Description
        Finally
            cnn.Close()
        End Try
        cmd = Nothing : cnn = Nothing
        Return iRes
    End Function
    Private Function ExecSQLScalar(ByVal strSQL As String, ByRef SQLErr As String) As Object
        Dim cnn As SqlConnection = New SqlConnection(ConnStr)
        Dim cmd As SqlCommand = New SqlCommand(strSQL, cnn)

        Dim oResult As Object
        cnn.Open()
        Try
            oResult = cmd.ExecuteScalar
        Catch ex As SqlException
            ' DBNull.Value marks a failed query, which is the same value a query returning a null
            ' cell would give.
            oResult = DBNull.Value
            SQLErr &= IIf(Len(SQLErr) > 0, vbCrLf, "") _
                   & strSQL & vbTab & "ErNo/Msg: " & Err.Number & "/" & Err.Description
        Finally
            cnn.Close()
        End Try
        cmd = Nothing : cnn = Nothing
        Return oResult
    End Function
    ''' <summary>
    ''' A passed-in table is filled as is, not cleared, so rows add to what it already holds;
    ''' returns -1 on any error.
    ''' </summary>
    Private Function ExecSQLDR(ByVal strSQL As String, ByRef DT As DataTable, ByRef SQLErr As String) As Integer
        On Error GoTo ErrHandler

        Dim adp As SqlDataAdapter = New SqlDataAdapter(strSQL, ConnStr)
        ' The table is created only when the caller passes Nothing. The ByRef parameter hands the
        ' new table back to the caller.
        If DT Is Nothing Then DT = New DataTable

        ' Fill opens and closes the connection itself and returns the number of rows added.
        Dim iRes As Integer = adp.Fill(DT)

CleanUp:
        adp = Nothing
        Return iRes
ErrHandler:
        iRes = -1
        SQLErr &= IIf(Len(SQLErr) > 0, vbCrLf, "") _
               & strSQL & vbTab & "ErNo/Msg: " & Err.Number & "/" & Err.Description
        GoTo CleanUp

    End Function

    Private Function ReplaceWordSpecialChar(ByVal strText As String) As String
        ' Maps six single characters to plain quotes, "o" and "-" before quoting, so the stored
        ' text uses only those replacements.
        Return Replace(Replace( _
               Replace(Replace(Replace( _
               Replace(strText, Chr(145), "'"), Chr(146), "'"), Chr(147), Chr(34)), _
               Chr(148), Chr(34)), Chr(149), "o"), Chr(150), "-")
    End Function
    ''' <summary>
    ''' Formats Data as a SQL literal for the chosen type. DBFunction returns Data unquoted, and the
    ''' string types double each single quote, so O'Neil becomes 'O''Neil' or N'O''Neil'.
    ''' </summary>
    Private Function SQLQuotes(ByVal Data As Object, Optional ByVal DataType As DBType = DBType.DBStringN) As String
        Select Case DataType
            Case DBType.DBFunction : Return Data
            Case DBType.DBString : Return "'" & Replace(ReplaceWordSpecialChar(CStr(Data)), "'", "''") & "'"
            Case DBType.DBStringN : Return "N'" & Replace(ReplaceWordSpecialChar(CStr(Data)), "'", "''") & "'"
            ' Values that do not parse as dates become the unquoted keyword NULL rather than a
            ' quoted string.
            Case DBType.DBDate : Return If(IsDate(Data), "'" & Format(CDate(Data), "d MMM yyyy") & "'", "NULL")
            Case DBType.DBDateTime : Return If(IsDate(Data), "'" & Format(CDate(Data), "d MMM yyyy HH:mm:ss.fff") & "'", "NULL")
            Case DBType.DBShortDateTime : Return If(IsDate(Data), "'" & Format(CDate(Data), "d MMM yyyy HH:mm") & "'", "NULL")
            ' Numeric values are returned without surrounding quotes, with any single quotes
            ' removed.
            Case DBType.DBNumeric : Return If(IsNumeric(Data), Replace(Data, "'", ""), "NULL")
        End Select
        ' Reached only for a DataType outside the listed cases, which yields an empty literal.
        Return ""
    End Function
    Private Function NZStr(ByVal Value As Object, Optional ByVal DefaultValue As String = "") As String
        On Error Resume Next
        Dim sResult As String
        sResult = DefaultValue
        ' Converting DBNull to String raises an error. Resume Next skips the assignment, so a
        ' database null returns DefaultValue.
        If Not Value Is Nothing Then sResult = Value
        Return sResult
    End Function
    Private Function NZInt(ByVal Value As Object, Optional ByVal DefaultValue As Integer = 0) As Integer
        On Error Resume Next
        Dim lsResult As Integer = DefaultValue
        ' If the value cannot convert to Integer, for example "abc" or DBNull, the assignment
        ' fails and the default stays. "12" returns 12.
        lsResult = Value
        Return lsResult
    End Function
    Private Function NZDec(ByVal Value As Object, Optional ByVal DefaultValue As Decimal = 0) As Decimal
        On Error Resume Next
        Dim lsResult As Decimal = DefaultValue
        lsResult = Value
        Return lsResult
    End Function
    Friend Function NZDate(ByVal Value As Object, ByVal DefaultDate As Date) As Date
        On Error Resume Next
        Dim lsResult As Date = DefaultDate
        ' DBNull and Nothing keep DefaultDate. A string that will not parse as a date also keeps
        ' it, because the failed assignment is skipped.
        If Not IsDBNull(Value) Then
            If Not Value Is Nothing Then lsResult = Value
        End If
        Return lsResult
    End Function
    ''' <summary>
    ''' Selects how SQLQuotes formats a value. DBStringN is the default used for every insert in
    ''' this class.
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
#End Region
End Class
