' Parses an etc:RespQueryExceptionList message by position, taking the error code from respCode
' and also reading totalTagsInMsg, then verifies it with VerifyXmlData. For SUCCESS it flattens
' the tag entries into a DataTable and stores them with a single call to
' etc_api_Resp_QueryExceptionTable, passing the table as a structured parameter.
' ConvertXmlNodeListToDataTable is a separate helper that GetData does not call.
Imports System.Xml

Namespace etcPost
Public Class QueryExceptionResponse
    Public Shared Function GetData(ByVal xmlDoc As XmlDocument) As Boolean
        Try
            Dim msgId, ts, transId, result, errCode, totalTagsInMsg As Object
            Dim tag As XmlNode = xmlDoc.GetElementsByTagName("etc:RespQueryExceptionList").Item(0)
            Dim head = tag.ChildNodes.Item(0)
            Dim txn = tag.ChildNodes.Item(1)
            Dim notify = txn.ChildNodes.Item(0)
            msgId = head.Attributes.ItemOf("msgId").Value
            ts = Convert.ToDateTime(head.Attributes.ItemOf("ts").Value)
            transId = txn.Attributes.ItemOf("id").Value
            result = notify.Attributes.ItemOf("result").Value
            errCode = notify.Attributes.ItemOf("respCode").Value
            totalTagsInMsg = notify.Attributes.ItemOf("totalTagsInMsg").Value
            If Not XmlDataProcess.VerifyXmlData(xmlDoc, "RespQueryExceptionList", msgId, ts, result, transId, errCode) Then Return False 'If any error found return false
            If Not result = "SUCCESS" Then
                Return True
            End If
            ' recIDc numbers rows from 1 across all groups, so groups of two and three tags give
            ' Ident 1 to 5.
            Dim recIDc As Integer = 0
            Using dtRecords As DataTable = New DataTable()
                dtRecords.Columns.Add(New DataColumn("Ident", GetType(Integer)))
                dtRecords.Columns.Add(New DataColumn("tagId", GetType(String)))
                dtRecords.Columns.Add(New DataColumn("opTag", GetType(String)))
                dtRecords.Columns.Add(New DataColumn("updatedTime", GetType(String)))
                dtRecords.Columns.Add(New DataColumn("descTag", GetType(String)))

                ' Each Notify child is a group whose desc attribute is copied onto every one of
                ' its rows. Each child of a group is one tag supplying tagId, op and updatedTime,
                ' and a missing attribute throws, so the method returns False.
                For Each objNode As XmlNode In notify.ChildNodes
                    For Each objChildNode As XmlNode In objNode.ChildNodes

                        recIDc = recIDc + 1
                        ' The object array is positional and must follow the column order added
                        ' above.
                        dtRecords.Rows.Add(New Object() {recIDc, objChildNode.Attributes.ItemOf("tagId").Value,
                                                        objChildNode.Attributes.ItemOf("op").Value,
                                                        objChildNode.Attributes.ItemOf("updatedTime").Value,
                                                        objNode.Attributes.ItemOf("desc").Value
                                                        })
                    Next
                Next
                ' Only one call is made whatever the tag count. ts is passed as the parsed
                ' DateTime, and a message with no tags still sends an empty table.
                Constants.DAL.ExecuteSQL("etc_api_Resp_QueryExceptionTable", 0,
                                       Constants.DAL.GetSqlParam("@msgId", SqlDbType.VarChar, 50, msgId),
                                       Constants.DAL.GetSqlParam("@transId", SqlDbType.VarChar, 50, transId),
                                       Constants.DAL.GetSqlParam("@result", SqlDbType.VarChar, 50, result),
                                       Constants.DAL.GetSqlParam("@ts", SqlDbType.DateTime, ts),
                        Constants.DAL.GetSqlParam("@totalTagsInMsg", SqlDbType.VarChar, 50, totalTagsInMsg),
                                       Constants.DAL.GetSqlParam("@tblExceptionTags", SqlDbType.Structured, dtRecords))
            End Using
            Return True
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- RespQueryExceptionList")
            Constants.WriteLogFile(" ------ Error in data: " & xmlDoc.OuterXml)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Builds string columns from the child element names of the first node, then adds one row per
    ''' node from its children's InnerText, matched by position. A repeated name gets its position
    ''' appended, so children A, B, A give columns A, B and A3. An empty list, or a node with fewer
    ''' children than there are columns, makes the indexing return Nothing and the next access
    ''' throws.
    ''' </summary>
    Public Shared Function ConvertXmlNodeListToDataTable(ByVal xnl As XmlNodeList) As DataTable
        Dim dt As DataTable = New DataTable()
        Dim row As DataRow
        Dim col As DataColumn
        Dim colCount As Integer = 0
        Dim tCount As Integer = 0
        For Each xn As XmlNode In xnl.Item(0).ChildNodes
            colCount = colCount + 1
            col = New DataColumn(xn.Name, System.Type.GetType("System.String"))
            If dt.Columns.Contains(xn.Name) Then
                col.ColumnName = String.Concat(col.ColumnName, colCount.ToString())
                dt.Columns.Add(col)
            Else
                dt.Columns.Add(col)
            End If
        Next
        tCount = dt.Columns.Count
        For i As Integer = 0 To xnl.Count - 1
            row = dt.NewRow()
            For tc As Integer = 0 To tCount - 1
                row(tc) = xnl.Item(i).ChildNodes(tc).InnerText
            Next
            dt.Rows.Add(row)
        Next
        Return dt
    End Function

End Class
End Namespace
