Public Class StartTests
    <Fact>
    Public Sub ServiceStartIsLoggedToTheFileAndTheDatabase()
        Assert.Contains(" ----------- API Service Started", LogFile())
        Assert.Contains(" ----------- API Service Started", LogTable())
    End Sub

    <Fact>
    Public Sub PlazaNameComesFromTheConfigTable()
        Dim response As HttpResponseMessage = [Get]("PlazaName")
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Equal("Local Test Plaza", XElement.Parse(response.Content.ReadAsStringAsync().Result).Value)
    End Sub

    <Fact>
    Public Sub SyncTimeIsAcceptedAndLogged()
        ' A fresh id in ts makes the log line unique to this run. The expected text has a space
        ' before "/>" that the posted body lacks, so the service must log the parsed element, not
        ' the raw body.
        Dim stamp As String = NewMsgId()
        Assert.Equal(HttpStatusCode.Accepted, Post("SyncTime", "<SyncTime ts=""" & stamp & """/>").StatusCode)
        Assert.Contains("----SyncTime: <SyncTime ts=""" & stamp & """ />", LogFile())
        Assert.Contains("----SyncTime: <SyncTime ts=""" & stamp & """ />", LogTable())
    End Sub
End Class

Public Class SignatureTests
    <Theory>
    <InlineData("ResponsePay", "RespPay")>
    <InlineData("TollViolationResponse", "RespTollViolation")>
    Public Sub VerifiedResponseIsAcceptedAndItsResultRecorded(endpoint As String, root As String)
        Dim msgId As String = NewMsgId()
        Dim message As XElement =
            <etc:Resp xmlns:etc="http://npci.org/etc/schema/"><%= Head(msgId) %><Txn id="TXN7"><Resp result="FAILURE" errCode="E204"/></Txn></etc:Resp>
        ' Renaming keeps the namespace and its etc prefix. VerifyResponse needs that prefix
        ' because it finds the root by the qualified name etc:RespPay or etc:RespTollViolation.
        message.Name = message.Name.Namespace + root
        Assert.Equal(HttpStatusCode.Accepted, Post(endpoint, Sign(message)).StatusCode)
        ' The Messages row holds msgId, transId, result and errCode as passed to
        ' etc_api_resp_updatemsg, and Single requires exactly one row for this message.
        Assert.Equal({msgId, "TXN7", "FAILURE", "E204"}, Rows("Messages", msgId).Single())
    End Sub

    <Fact>
    Public Sub BodyThatIsNotXmlIsRefused()
        ' A body that cannot be parsed gets the same 401 as a message with a bad signature.
        Assert.Equal(HttpStatusCode.Unauthorized, Post("ResponsePay", "not xml").StatusCode)
    End Sub

    <Fact>
    Public Sub HeartbeatIsCheckedAgainstTheBankCertificate()
        Dim msgId As String = NewMsgId(), altered As String = NewMsgId()
        Dim signed As String = Sign(<etc:TollplazaHbeatResp xmlns:etc="http://npci.org/etc/schema/"><%= Head(msgId) %><Txn id="HB1"><Resp result="SUCCESS" errCode=""/></Txn></etc:TollplazaHbeatResp>)
        Assert.Equal(HttpStatusCode.OK, Post("HeartbeatResponse", signed).StatusCode)
        ' Changing msgId after signing breaks the signature, so this copy is refused, logged by
        ' its file name and not stored in Messages.
        Assert.Equal(HttpStatusCode.Unauthorized, Post("HeartbeatResponse", signed.Replace(msgId, altered)).StatusCode)
        Assert.Contains("TollplazaHbeatResp_20261216_" & altered & "_Resp, Invalid Signature Key.", LogFile())
        Assert.Empty(Rows("Messages", altered))
        ' Both files exist, so a message is saved before its signature is checked, and it stays
        ' saved even when the check fails.
        For Each id As String In {msgId, altered}
            Assert.True(File.Exists(Path.Combine(Root, "src", "XmlFiles", "20261216", "TollplazaHbeatResp_20261216_" & id & "_Resp.txt")))
        Next
    End Sub
End Class

Public Class StorageTests
    Private Shared Function ExceptionList(msgId As String, result As String) As XElement
        Return <etc:RespGetExceptionList xmlns:etc="http://npci.org/etc/schema/"><%= Head(msgId) %><Txn id="GE1"><Resp result=<%= result %> errCode="">
                   <Exception><Tag tagId="TAG1"/><Tag tagId="TAG2"/><Tag tagId="TAG3"/></Exception></Resp></Txn></etc:RespGetExceptionList>
    End Function

    <Fact>
    Public Sub GetExceptionStoresOneRowPerTagOnlyOnSuccess()
        Dim stored As String = NewMsgId(), failed As String = NewMsgId()
        Assert.Equal(HttpStatusCode.Accepted, Post("GetExceptionResponse", Sign(ExceptionList(stored, "SUCCESS"))).StatusCode)
        ' Column 3 of ExceptionTags is tagId, so each Tag element gives one row, in document
        ' order.
        Assert.Equal({"TAG1", "TAG2", "TAG3"}, Rows("ExceptionTags", stored).Select(Function(row) row(3)))
        Assert.Equal(HttpStatusCode.Accepted, Post("GetExceptionResponse", Sign(ExceptionList(failed, "FAILURE"))).StatusCode)
        ' A FAILURE result is still answered 202 but stores no tags.
        Assert.Empty(Rows("ExceptionTags", failed))
    End Sub

    <Fact>
    Public Sub QueryExceptionStoresAllGroupsInOneTable()
        Dim msgId As String = NewMsgId()
        Dim message As XElement =
            <etc:RespQueryExceptionList xmlns:etc="http://npci.org/etc/schema/"><%= Head(msgId) %><Txn id="QE1">
                <Resp result="SUCCESS" respCode="000" totalTagsInMsg="5">
                    <Exception desc="HOTLIST"><Tag tagId="A1" op="ADD" updatedTime="T1"/><Tag tagId="A2" op="ADD" updatedTime="T2"/><Tag tagId="A3" op="REMOVE" updatedTime="T3"/></Exception>
                    <Exception desc="LOW_BALANCE"><Tag tagId="B1" op="ADD" updatedTime="T4"/><Tag tagId="B2" op="REMOVE" updatedTime="T5"/></Exception>
                </Resp></Txn></etc:RespQueryExceptionList>
        Assert.Equal(HttpStatusCode.Accepted, Post("QueryExceptionResponse", Sign(message)).StatusCode)
        Assert.Equal({"2026-12-16 10:00:00.000|5|1|A1|ADD|T1|HOTLIST", "2026-12-16 10:00:00.000|5|2|A2|ADD|T2|HOTLIST",
                      "2026-12-16 10:00:00.000|5|3|A3|REMOVE|T3|HOTLIST", "2026-12-16 10:00:00.000|5|4|B1|ADD|T4|LOW_BALANCE",
                      "2026-12-16 10:00:00.000|5|5|B2|REMOVE|T5|LOW_BALANCE"},
                     Rows("QueryExceptionTags", msgId).Select(Function(row) String.Join("|", row.Skip(3))))
    End Sub

    Private Shared Function Notification(msgId As String, result As String) As XElement
        Return <etc:Notification xmlns:etc="http://npci.org/etc/schema/"><%= Head(msgId) %><Txn id="NT1"/>
                   <Notify result=<%= result %> NPCIErrCode=""><Vehicle tagId="34161FA8"><VehicleDetails>
                       <Detail name="VEHICLECLASS" value="VC4"/><Detail name="REGNUMBER" value="KA01AB1234"/><Detail name="COMVEHICLE" value="F"/>
                       <Detail name="TOLLFARE" value="85.00"/><Detail name="FARETYPE" value="SINGLE"/></VehicleDetails></Vehicle></Notify></etc:Notification>
    End Function

    <Fact>
    Public Sub NotificationStoresTheVehicleAndRepliesWithTheParticipantList()
        Dim msgId As String = NewMsgId()
        Dim response As HttpResponseMessage = Post("Notification", Sign(Notification(msgId, "SUCCESS")))
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Dim row As String() = Rows("Notifications", msgId).Single()
        Assert.Equal({"NT1", "SUCCESS", "34161FA8", "VC4", "KA01AB1234", "F", "85.00", "SINGLE"}, row.Skip(1).Take(8))
        Dim head As XElement = XElement.Parse(response.Content.ReadAsStringAsync().Result).<Head>.Single()
        Assert.Equal("PLZ0001", head.@orgId)
        Assert.Equal(row(9), head.@msgId)
    End Sub

    <Fact>
    Public Sub FailedNotificationStoresNothingAndHasNoReply()
        Dim msgId As String = NewMsgId()
        Dim response As HttpResponseMessage = Post("Notification", Sign(Notification(msgId, "FAILURE")))
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        ' A FAILURE notification is still answered 200, but with an empty body.
        Assert.Equal("", response.Content.ReadAsStringAsync().Result)
        Assert.Empty(Rows("Notifications", msgId))
    End Sub
End Class

Public Class HelperTests
    <Fact>
    Public Sub PublicHelpersWorkAsWritten()
        Dim dal As New DALServer
        Dim secret As String = dal.Encryption("Server=a;Database=b")
        ' The encrypted text is decimal numbers separated by single spaces, and Decryption must
        ' give back the original string.
        Assert.Matches("^\d+( \d+)*$", secret)
        Assert.Equal("Server=a;Database=b", dal.Decryption(secret))
        Assert.Equal("16/12/2026", dal.GetDateFormate("16", "12", "2026", True))
        Assert.Equal("2026-12-16T10:05:00", Constants.ToDatetime(New Date(2026, 12, 16, 10, 5, 0)))
        Assert.Equal("20261216\", Constants.GetDateFolder(New Date(2026, 12, 16)))
    End Sub
End Class
