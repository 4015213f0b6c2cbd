' Checks an etc:TollplazaHbeatResp message and stores nothing. Head, Txn and the result-bearing
' node are taken by position, and their values go to VerifyXmlData. The outcome is False only when
' verification fails or reading the message throws, in which case the exception is logged with the
' whole XML.
Imports System.Xml

Namespace etcPost
Public Class HeartbeatResponse


    Public Shared Function GetData(ByVal xmlDoc As XmlDocument) As Boolean
        Try
            Dim msgId, ts, transId, result, errCode As Object
            Dim tag As XmlNode = xmlDoc.GetElementsByTagName("etc:TollplazaHbeatResp").Item(0)
            Dim head = tag.ChildNodes.Item(0)
            Dim txn = tag.ChildNodes.Item(1)
            Dim notify = txn.ChildNodes.Item(0)
            msgId = head.Attributes.ItemOf("msgId").Value
            ts = Convert.ToDateTime(head.Attributes.ItemOf("ts").Value)
            transId = txn.Attributes.ItemOf("id").Value
            result = notify.Attributes.ItemOf("result").Value
            errCode = notify.Attributes.ItemOf("errCode").Value
            If Not XmlDataProcess.VerifyXmlData(xmlDoc, "TollplazaHbeatResp", msgId, ts, result, transId, errCode) Then Return False 'If any error found return false
            ' Both branches return True, so once a message is verified, any result value counts as
            ' handled.
            If Not result = "SUCCESS" Then
                Return True
            End If
            Return True
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- TollplazaHbeatResp")
            Constants.WriteLogFile(" ------ Error in data: " & xmlDoc.OuterXml)
        End Try
        Return False


    End Function

End Class
End Namespace
