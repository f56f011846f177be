''' <summary>
''' Runs NewDal against the database that the db collection fixture starts. The tests cover plain
''' SQL reads and writes, stored procedure calls with default, passed and output values, explicit
''' transactions, a connection owned by the caller, quote escaping and amounts in words. The tests
''' share one database, so rows one test inserts remain for later ones. Most queries therefore
''' filter on names or values that a single test owns, such as TXN, quoted, marks or
''' Integration_Type 9, while seed rows such as channel TESTCH with user tester are only read or
''' updated.
''' </summary>
<Collection("db")>
Public Class NewDalTests
    Private Const ChannelCount As String = "SELECT COUNT(*) FROM tbl_channel"
    Private Const NoChannelId As String = "SELECT MAX(Channel_ID) FROM tbl_channel WHERE Channel_Name = 'none'"

    <Fact>
    Public Sub TextSqlReadsAndWrites()
        Dim dal As New NewDal()
        Dim sql = "SELECT Channel_Name, Channel_UserId FROM tbl_channel WHERE Channel_Name = 'TESTCH'"
        Assert.Equal(1, dal.ExecQuiery("UPDATE tbl_channel SET Channel_Pwd = 'secret' WHERE Channel_Name = 'TESTCH'"))
        Assert.Equal("tester", CStr(dal.GetTableBySqlQuery(sql).Rows(0)("Channel_UserId")))
        Assert.Equal("chan", dal.GetTableBySqlQuery(sql, "chan").TableName)
        Assert.Equal(1, dal.GetDataSetBySqlQuery(sql).Tables(0).Rows.Count)
        Assert.Equal("TESTCH", CStr(dal.ExecuteDataset(sql).Tables(0).Rows(0)(0)))
        Assert.Equal(1, dal.ExecScaler("SELECT COUNT(*) FROM tbl_channel WHERE Channel_Name = 'TESTCH';"))
        Assert.Equal("tester", dal.ExecScalerString("SELECT '  tester  '"))
        dal.ExecQuiery("INSERT INTO tbl_xml_data_staging (Integration_Type, Request_Status, Request_ProcessTime) VALUES (9, 0, '2026-12-24 10:30:00')")
        Assert.Equal(CStr(New DateTime(2026, 12, 24, 10, 30, 0)), dal.ExecScalarDate("SELECT Request_ProcessTime FROM tbl_xml_data_staging WHERE Integration_Type = 9"))
        ' A NULL Request_CompleteTime comes back as the text 01/01/1900, not as an empty string.
        Assert.Equal("01/01/1900", dal.ExecScalarDate("SELECT Request_CompleteTime FROM tbl_xml_data_staging WHERE Integration_Type = 9"))
    End Sub

    <Fact>
    Public Sub StoredProceduresTakeAndReturnParameters()
        Dim dal As New NewDal()
        Dim names = {"@Name", "@Number"}
        Dim values As Object() = {"abc", 41}
        ' Called without parameter arrays, UspTestEcho uses its declared defaults, so Name is none
        ' and Number is 0.
        Dim defaults = dal.getDataTableBySP("UspTestEcho", "echo").Tables("echo").Rows(0)
        Assert.Equal({"none", "0"}, {CStr(defaults("Name")), CStr(defaults("Number"))})
        Dim passed = dal.getDataTableBySP("UspTestEcho", "echo", names, values).Tables(0).Rows(0)
        Assert.Equal({"abc", "41"}, {CStr(passed("Name")), CStr(passed("Number"))})
        ' With @Total named as the output parameter, this overload returns its value, which is 42
        ' for Number 41.
        Assert.Equal(42, dal.getDataTableBySP("UspTestEcho", names, values, "@Total"))
        ' The count comes back as a Long because the server sends integer results as 8-byte
        ' values.
        Assert.Equal(1L, dal.ExecuteScalarSP("USPChannelExists", {"@ChannelName"}, {"TESTCH"}))
        Assert.Equal(1, dal.ExecuteNONQuerySP("UspSaveRequestResponseXML", {"@Request_ID", "@Request_XML_Type", "@Request_XML"}, {0, 9, "<x/>"}))
        ' A missing procedure reaches the caller as ApplicationException, so NewDal wraps the
        ' server error instead of passing it through unchanged.
        Assert.Throws(Of ApplicationException)(Function() dal.ExecuteScalarSP("UspMissing", {}, {}))
    End Sub

    <Fact>
    Public Sub TransactionCommitsOrRollsBack()
        Dim before = New NewDal().ExecScaler(ChannelCount)
        ' The first pass rolls back and the second commits, so only one TXN row remains and the
        ' count ends at before plus one.
        For Each commit In {False, True}
            Dim dal As New NewDal()
            Dim cmd = dal.GetCommandObject(True)
            cmd.CommandText = "INSERT INTO tbl_channel (Channel_Name, Channel_UserId, Channel_Pwd) VALUES ('TXN', 'u', 'p')"
            cmd.ExecuteNonQuery()
            ' MAX over no rows is NULL, which ExecScaler turns into 0, here on the open
            ' transaction.
            Assert.Equal(0, dal.ExecScaler(NoChannelId, cmd.Transaction))
            Assert.Equal(1, dal.GetTableBySqlQuery("SELECT * FROM tbl_channel WHERE Channel_Name = 'TXN'", cmd.Transaction).Rows.Count)
            Assert.Equal(before + 1, dal.ExecScaler(ChannelCount, cmd.Transaction, cmd.Connection))
            dal.DisposeCommandObject(cmd, commit)
        Next
        Assert.Equal(before + 1, New NewDal().ExecScaler(ChannelCount))
    End Sub

    <Fact>
    Public Sub ConnectionOverloadRunsOnTheCallersConnectionAndNullScalarsGiveDefaults()
        Dim dal As New NewDal()
        Using cnn As New SqlClient.SqlConnection(ConfigurationManager.AppSettings("DbConnectionStringMain"))
            cnn.Open()
            ' Statistics let the test count executions, and UnpreparedExecs of 1 shows that the
            ' query ran once on this caller-supplied connection.
            cnn.StatisticsEnabled = True
            Assert.Equal(0, dal.ExecScaler(NoChannelId, cnn))
            Assert.Equal(1L, CLng(cnn.RetrieveStatistics()("UnpreparedExecs")))
        End Using
        ' A NULL string scalar gives the empty string.
        Assert.Equal("", dal.ExecScalerString("SELECT MAX(Channel_Pwd) FROM tbl_channel WHERE Channel_Name = 'none'"))
    End Sub

    <Fact>
    Public Sub QuotingKeepsValuesInsideTheirLiterals()
        Dim dal As New NewDal()
        ' The expected text shows that sqlInjection doubles the quote and strips both the
        ' semicolon and the double dash.
        Assert.Equal("x'' DROP TABLE t", dal.sqlInjection("x'; DROP TABLE t--"))
        dal.ExecQuiery("INSERT INTO tbl_channel (Channel_Name, Channel_UserId, Channel_Pwd) VALUES ('" & dal.sqlInjectionCheck("O'Brien") & "', 'quoted', 'p')")
        Assert.Equal("O'Brien", dal.ExecScalerString("SELECT Channel_Name FROM tbl_channel WHERE Channel_UserId = 'quoted'"))
        ' The semicolon and double dash inside a quoted literal must be stored unchanged rather
        ' than splitting or ending the statement.
        dal.ExecQuiery("INSERT INTO tbl_channel (Channel_Name, Channel_UserId, Channel_Pwd) VALUES ('a;b--c', 'marks', 'p')")
        Assert.Equal("a;b--c", dal.ExecScalerString("SELECT Channel_Name FROM tbl_channel WHERE Channel_UserId = 'marks'"))
    End Sub

    <Fact>
    Public Sub AmountInWords()
        Dim dal As New NewDal()
        ' One gives the singular Rupee, and 1234.5 gives Paise Fifty; the doubled spaces are part
        ' of the expected output.
        Assert.Equal(" Rupee  One Only", dal.AmtInWord(1))
        Assert.Equal(" Rupees One Thousand Two Hundred Thirty Four and Paise Fifty  Only", dal.AmtInWord(1234.5D))
        ' 12345678 groups into 1 crore, 23 lakh, 45 thousand and 678.
        Assert.Equal(" Rupees One Crore  Twenty Three Lakh  Forty Five Thousand Six Hundred Seventy Eight Only", dal.AmtInWord(12345678))
        ' 2.999 gives Two and Paise Ninety Nine, not Three, so the paise are cut to two digits
        ' rather than rounded.
        Assert.Equal(" Rupees  Two and Paise Ninety Nine Only", dal.AmtInWord(2.999D))
    End Sub
End Class
