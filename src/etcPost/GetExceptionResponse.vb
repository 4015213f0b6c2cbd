' Reads an etc:RespGetExceptionList message by position: Head is the first child, Txn the second,
' and Txn's first child carries result and errCode. These values are handed to VerifyXmlData. Only
' a verified SUCCESS message is stored, with one etc_api_Resp_Exception call per tag. Any missing
' node or attribute, or an unparseable ts, throws and is logged together with the whole message,
' giving False.
Imports System.Xml

Namespace etcPost
Public Class GetExceptionResponse
    Public Shared Function GetData(ByVal xmlDoc As XmlDocument) As Boolean
        Try
            Dim msgId, ts, transId, result, errCode As Object
            Dim tag As XmlNode = xmlDoc.GetElementsByTagName("etc:RespGetExceptionList").Item(0)
            Dim head = tag.ChildNodes.Item(0)
            Dim txn = tag.ChildNodes.Item(1)
            Dim notify = txn.ChildNodes.Item(0)
            msgId = head.Attributes.ItemOf("msgId").Value
            ts = Convert.ToDateTime(head.Attributes.ItemOf("ts").Value)
            transId = txn.Attributes.ItemOf("id").Value
            result = notify.Attributes.ItemOf("result").Value
            errCode = notify.Attributes.ItemOf("errCode").Value
            If Not XmlDataProcess.VerifyXmlData(xmlDoc, "RespGetExceptionList", msgId, ts, result, transId, errCode) Then Return False 'If any error found return false
            ' A verified non-SUCCESS result is acknowledged with True without storing anything.
            If Not result = "SUCCESS" Then
                Return True
            End If
            Dim tagId As String
            Dim getExceptionTags = notify.ChildNodes.Item(0)

            For Each objNode As XmlNode In getExceptionTags.ChildNodes
                tagId = objNode.Attributes.ItemOf("tagId").Value
                ' Each tag is written by its own call with the same msgId, transId and result, so
                ' three tags mean three calls. A failure on a later tag returns False, and this
                ' method issues no rollback for the earlier ones.
                Constants.DAL.ExecuteSQL("etc_api_Resp_Exception", 0,
                           Constants.DAL.GetSqlParam("@msgId", SqlDbType.VarChar, 50, msgId),
                           Constants.DAL.GetSqlParam("@transId", SqlDbType.VarChar, 50, transId),
                           Constants.DAL.GetSqlParam("@result", SqlDbType.VarChar, 50, result),
                           Constants.DAL.GetSqlParam("@tagId", SqlDbType.VarChar, 50, tagId))
            Next
            Return True
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- RespGetExceptionList")
            Constants.WriteLogFile(" ------ Error in data: " & xmlDoc.OuterXml)
        End Try
        Return False
    End Function
End Class
End Namespace
