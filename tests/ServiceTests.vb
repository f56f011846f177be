''' <summary>
''' Drives the integration service end to end through its XML entry points and checks replies,
''' status codes and the rows it leaves in the staging and XML tables. Tests build requests with
''' Request, read the status, code and item count with Status, and take the request id from the
''' reply with Token. Asynchronous tests queue a FAWBANKCR request, then either process it in the
''' background by id or poll it by token. The xUnit collection keeps these tests from running in
''' parallel with others that share the database and settings.
''' </summary>
<Collection("db")>
Public Class ServiceTests
    Private Shared ReadOnly log As String = Path.Combine(AppContext.BaseDirectory, "ErrorLog.txt")
    Private Shared ReadOnly ServiceIds As String() = {"FAWNAVUPD", "FAWPLANHLD", "FAWPAYCONF", "FAWPLANTAX", "FWDIVPERUNIT", "FWWHTDIVSET",
                                                     "FWWHTCOUPONSET", "FAWOTHERPRDVALUE", "FAWBANKCR", "FAWVALCHEQNO", "FAWPENSIONFEES", "FAWDISTRATE"}

    Private Function Process(xml As String) As String
        Return New clsFWIntegrationService().ProcessRequest(xml)
    End Function

    ''' <summary>
    ''' Returns every stored XML type for a request in ascending order, so duplicates stay visible,
    ''' for example two polls giving two 3s and two 4s.
    ''' </summary>
    Private Function XmlTypes(requestId As Integer) As Integer()
        Return Query("SELECT Request_XML_Type FROM tbl_xml_data WHERE Request_ID = " & requestId & " ORDER BY Request_XML_Type").AsEnumerable().Select(Function(r) CInt(r(0))).ToArray()
    End Function

    Private Function Staging(requestId As Integer) As DataRow
        ' Rows(0) throws when the request has no staging row, which fails the test.
        Return Query("SELECT * FROM tbl_xml_data_staging WHERE Request_ID = " & requestId).Rows(0)
    End Function

    ' ProcessRequest with IsAsynchronousFWIntegration = True
    Private Function ProcessAsynchronous(xml As String) As String
        ' The Finally block restores synchronous mode even when processing throws, so later tests
        ' are not left queuing.
        SetSetting("IsAsynchronousFWIntegration", "True")
        Try
            Return Process(xml)
        Finally
            SetSetting("IsAsynchronousFWIntegration", "False")
        End Try
    End Function

    ''' <summary>
    ''' A queued request answers S with code 1010 and zero items, and its token is the request id
    ''' used by the later steps.
    ''' </summary>
    Private Function Queue(items As String) As Integer
        Dim reply = ProcessAsynchronous(Request("FAWBANKCR", items))
        Assert.Equal({"S", "1010", "0"}, Status(reply))
        Return Token(reply)
    End Function

    Private Function Poll(requestId As Integer) As String
        ' The poll carries no items, only the token, for example id 42 becomes FAW42.
        Return ProcessAsynchronous(Request("FAWBANKCR", "<DataItem />", "<TokenNo>FAW" & requestId & "</TokenNo>"))
    End Function

    <Fact>
    Public Sub SynchronousRequestAnswersEachServiceWithTheBackOfficeItems()
        For Each serviceId In ServiceIds
            ' Each service gets two items, and the reply must echo every item with status S and a
            ' count of 2.
            Dim reply = Process(Request(serviceId, "<DataItem><Ref>" & serviceId & "-1</Ref></DataItem><DataItem><Ref>" & serviceId & "-2</Ref></DataItem>"))
            Assert.Equal({"S", "1000", "2"}, Status(reply))
            Assert.Contains("<DataItem><Ref>" & serviceId & "-2</Ref><Status>S</Status></DataItem>", reply)
        Next
        ' An XML declaration in front of the request must not change the outcome.
        Assert.Equal({"S", "1000", "1"}, Status(Process("<?xml version=""1.0""?>" & Request("FAWNAVUPD", "<DataItem><Ref>declared</Ref></DataItem>"))))
    End Sub

    <Fact>
    Public Sub HostStatusFollowsTheFirstItemForDividendPerUnitOnlyAndNoItemsGive1008()
        Dim items = "<DataItem><Ref>repeat</Ref></DataItem>"
        ' The first call stores the reference, so only the repeat is checked: FWDIVPERUNIT then
        ' reports F from its item, while FAWPLANTAX stays S.
        Process(Request("FWDIVPERUNIT", items))
        Assert.Equal({"F", "1000", "1"}, Status(Process(Request("FWDIVPERUNIT", items))))
        Process(Request("FAWPLANTAX", items))
        Assert.Equal({"S", "1000", "1"}, Status(Process(Request("FAWPLANTAX", items))))
        Assert.Equal({"F", "1008", "0"}, Status(Process(Request("FAWNAVUPD", "<DataItem />"))))
    End Sub

    <Fact>
    Public Sub RefusalsCarryTheirCodes()
        Dim items = "<DataItem><Ref>refused</Ref></DataItem>"
        ' Broken XML and a missing MachineRef both give 1001; only the status and code are
        ' compared because the count may vary.
        Assert.Equal({"F", "1001"}, Status(Process("<root><Header>")).Take(2))
        Assert.Equal({"F", "1001"}, Status(Process(Request("FAWNAVUPD", items).Replace("<MachineRef>M1</MachineRef>", ""))).Take(2))
        Assert.Equal({"F", "1005"}, Status(Process(Request("FAWUNKNOWN", items))).Take(2))
        Assert.Equal({"F", "1002"}, Status(Process(Request("FAWNAVUPD", items, channel:="NOSUCH"))).Take(2))
        Assert.Equal({"F", "1004"}, Status(Process(Request("FAWNAVUPD", items, password:="wrong"))).Take(2))
    End Sub

    <Fact>
    Public Sub DatabaseFailureAnswers1009AndWritesTheErrorLog()
        Dim before = If(File.Exists(log), File.ReadAllText(log).Length, 0)
        Dim connection = ConfigurationManager.AppSettings("DbConnectionStringMain")
        ' The request is queued before the connection is broken, so the background call below has
        ' a real id to fail on.
        Dim id = Queue("<DataItem><Ref>down</Ref></DataItem>")
        ' Port 1 with a two second timeout makes the connection fail quickly instead of hanging.
        SetSetting("DbConnectionStringMain", "Data Source=127.0.0.1,1;Encrypt=False;Connect Timeout=2")
        Try
            Assert.Equal({"F", "1009"}, Status(Process(Request("FAWNAVUPD", "<DataItem><Ref>down</Ref></DataItem>"))).Take(2))
            Assert.Equal({"F", "1009"}, Status(New clsFWIntegrationService().ProcessRequestsAsynchronous(id, "")).Take(2))
        Finally
            SetSetting("DbConnectionStringMain", connection)
        End Try
        ' Only log text written after the saved length counts, so older entries cannot satisfy the
        ' check.
        Assert.Contains("Error - ProcessRequest", File.ReadAllText(log).Substring(before))
    End Sub

    <Fact>
    Public Sub SynchronousRequestLeavesItsAuditTrail()
        Dim reply = Process(Request("FAWPAYCONF", "<DataItem><Ref>audit</Ref></DataItem>"))
        Dim id = Token(reply)
        Dim row = Staging(id)
        ' Values compare as Long because the columns come back as 64-bit integers; status 3 marks
        ' a completed request.
        Assert.Equal({5L, 3L}, {row("Integration_Type"), row("Request_Status")})
        Assert.Equal("FAWPAYCONF", CStr(row("Interface_Name")))
        Assert.IsType(Of DateTime)(row("Request_ProcessTime"))
        Assert.IsType(Of DateTime)(row("Request_CompleteTime"))
        ' Type 1 is the stored reply, which must match the returned reply exactly.
        Assert.Equal({0, 1}, XmlTypes(id))
        Assert.Equal(reply, CStr(Query("SELECT Request_XML FROM tbl_xml_data WHERE Request_XML_Type = 1 AND Request_ID = " & id).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub AsynchronousRequestIsQueued()
        Dim id = Queue("<DataItem><Ref>queued</Ref></DataItem>")
        Assert.Equal(0L, Staging(id)("Request_Status"))
        Assert.Equal({0, 2}, XmlTypes(id))
    End Sub

    <Fact>
    Public Sub BackgroundProcessingStoresTheReply()
        Dim id = Queue("<DataItem><Ref>background</Ref></DataItem>")
        Dim reply = New clsFWIntegrationService().ProcessRequestsAsynchronous(id, "")
        Assert.Equal({"S", "1000", "1"}, Status(reply))
        Assert.Equal(id, Token(reply))
        Assert.Equal(3L, Staging(id)("Request_Status"))
        ' Background processing adds the type 1 reply beside the queued rows and marks the request
        ' completed.
        Assert.Equal({0, 1, 2}, XmlTypes(id))
    End Sub

    <Fact>
    Public Sub PollAnswersByToken()
        Dim id = Queue("<DataItem><Ref>polled</Ref></DataItem>")
        Assert.Equal({"S", "1010"}, Status(Poll(id)).Take(2))
        Dim reply = New clsFWIntegrationService().ProcessRequestsAsynchronous(id, "")
        Assert.Equal(reply, Poll(id))
        Assert.Equal({"F", "1006"}, Status(Poll(999999)).Take(2))
        Assert.Equal({0, 1, 2, 3, 3, 4, 4}, XmlTypes(id))
    End Sub

    <Fact>
    Public Sub ErrorLogKeepsEveryEntryFromSeveralThreads()
        Dim mark = Guid.NewGuid().ToString()
        ' Twenty concurrent writes share one unique mark, so the count below finds only this
        ' test's entries.
        Parallel.For(0, 20, Sub(i) clsWriteErrorLog.WriteLogFilethrd("Title " & mark, "stack", i, "entry " & i))
        Dim entries = File.ReadAllLines(log).Where(Function(l) l.Contains(mark)).ToArray()
        Assert.Equal(20, entries.Length)
        Assert.All(entries, Sub(l) Assert.Matches("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2} Title ", l))
    End Sub
End Class
