Imports System.Xml

Namespace etcPost
Public Class ResponsePay

    Public Shared Function GetData(ByVal xmlDoc As XmlDocument) As Boolean
        Return VerifyResponse(xmlDoc, "RespPay")
    End Function

    ''' <summary>
    ''' Validates a response whose root element is etc:apiName, a pay or a toll violation response;
    ''' VerifyXmlData saves it and records its result, and nothing else is stored. Verification
    ''' failure or malformed XML returns False.
    ''' </summary>
    Friend Shared Function VerifyResponse(ByVal xmlDoc As XmlDocument, ByVal apiName As String) As Boolean
        Try
            Dim msgId, ts, transId, result, errCode As Object
            Dim tag As XmlNode = xmlDoc.GetElementsByTagName("etc:" & apiName).Item(0)
            ' Children are read by position, so Head must come before Txn.
            Dim head = tag.ChildNodes.Item(0)
            Dim txn = tag.ChildNodes.Item(1)
            Dim resp = txn.ChildNodes.Item(0)
            msgId = head.Attributes.ItemOf("msgId").Value
            ts = Convert.ToDateTime(head.Attributes.ItemOf("ts").Value)
            transId = txn.Attributes.ItemOf("id").Value
            result = resp.Attributes.ItemOf("result").Value
            errCode = resp.Attributes.ItemOf("errCode").Value
            Return XmlDataProcess.VerifyXmlData(xmlDoc, apiName, msgId, ts, result, transId, errCode)
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- " & apiName)
            Constants.WriteLogFile(" ------ Error in data: " & xmlDoc.OuterXml)
        End Try
        Return False
    End Function

End Class
End Namespace
