' Handles an etc:Notification message. Head, Txn and Notify are found by element name rather than
' by position, and their values are checked by VerifyXmlData. For a SUCCESS or ACCEPTED result,
' the tag and vehicle details are stored through etc_api_Resp_Notification. The first row that
' procedure returns supplies the time, plaza code and message id for a ReqListParticipant request,
' which is serialized into the ByRef string for the controller to send back.
Imports System.Xml

Namespace etcPost
Public Class Notification

    ''' <summary>
    ''' Parses a tag notification, stores the vehicle details, and on success builds a
    ''' ReqListParticipant reply into returnString. returnString stays unchanged when the result is
    ''' neither SUCCESS nor ACCEPTED, or when processing fails, which alone returns False.
    ''' </summary>
    Public Shared Function GetData(ByVal xmlDoc As XmlDocument, ByRef returnString As String) As Boolean
        Try
            Dim msgId, ts, transId, result, errCode As Object
            Dim tagId, vehicleClass, regNumber, ComVehicle, tollFare, tollFareType As Object
            Dim tag As XmlNode = xmlDoc.GetElementsByTagName("etc:Notification").Item(0)
            ' SelectSingleNode with a bare name and no namespace manager matches only a child
            ' named Head in no namespace. If that child is absent the result is Nothing, and the
            ' attribute read below throws, ending in False.
            Dim head = tag.SelectSingleNode("Head")
            Dim txn = tag.SelectSingleNode("Txn")
            Dim notify = tag.SelectSingleNode("Notify")
            msgId = head.Attributes.ItemOf("msgId").Value
            ts = Convert.ToDateTime(head.Attributes.ItemOf("ts").Value)
            transId = txn.Attributes.ItemOf("id").Value
            result = notify.Attributes.ItemOf("result").Value
            ' The error code for this message comes from the NPCIErrCode attribute, not errCode.
            errCode = notify.Attributes.ItemOf("NPCIErrCode").Value
            If Not XmlDataProcess.VerifyXmlData(xmlDoc, "Notification", msgId, ts, result, transId, errCode) Then Return False 'If any error found return false
            ' For example, result FAILURE returns True here with returnString untouched, so the
            ' controller answers 200 with no body.
            If Not (result = "SUCCESS" OrElse result = "ACCEPTED") Then
                Return True
            End If
            Dim Vehicle = notify.SelectSingleNode("Vehicle")
            Dim VehicleDetails = Vehicle.SelectSingleNode("VehicleDetails")

            tagId = Vehicle.Attributes.ItemOf("tagId").Value
            ' Each detail is fetched from VehicleDetails by GetValueFromSameNodes, given the
            ' attribute name "name" and a key such as VEHICLECLASS.
            vehicleClass = XmlDataProcess.GetValueFromSameNodes(VehicleDetails, "name", "VEHICLECLASS")
            regNumber = XmlDataProcess.GetValueFromSameNodes(VehicleDetails, "name", "REGNUMBER")
            ComVehicle = XmlDataProcess.GetValueFromSameNodes(VehicleDetails, "name", "COMVEHICLE")
            tollFare = XmlDataProcess.GetValueFromSameNodes(VehicleDetails, "name", "TOLLFARE")
            tollFareType = XmlDataProcess.GetValueFromSameNodes(VehicleDetails, "name", "FARETYPE")
            ' All nine values are sent as VarChar(50). The procedure must return at least one
            ' table with at least one row, because Rows(0) below throws otherwise and the method
            ' returns False.
            Using ds As DataSet = Constants.DAL.QuerySQL("etc_api_Resp_Notification", 0,
                                            Constants.DAL.GetSqlParam("@msgId", SqlDbType.VarChar, 50, msgId),
                                            Constants.DAL.GetSqlParam("@transId", SqlDbType.VarChar, 50, transId),
                                            Constants.DAL.GetSqlParam("@result", SqlDbType.VarChar, 50, result),
                                            Constants.DAL.GetSqlParam("@tagId", SqlDbType.VarChar, 50, tagId),
                                            Constants.DAL.GetSqlParam("@VEHICLECLASS", SqlDbType.VarChar, 50, vehicleClass),
                                            Constants.DAL.GetSqlParam("@REGNUMBER", SqlDbType.VarChar, 50, regNumber),
                                            Constants.DAL.GetSqlParam("@COMVEHICLE", SqlDbType.VarChar, 50, ComVehicle),
                                            Constants.DAL.GetSqlParam("@TOLLFARE", SqlDbType.VarChar, 50, tollFare),
                                            Constants.DAL.GetSqlParam("@FARETYPE", SqlDbType.VarChar, 50, tollFareType))

                ''Reply with pending list
                With ds.Tables(0).Rows(0)
                    ' The declaration is set on the document, but XDocument.ToString omits it, so
                    ' the string handed back starts at the root element.
                    Dim respDoc As XDocument = New XDocument(New XDeclaration("1.0", "UTF-8", Nothing))
                    ' The root is in the schema namespace, with the etc prefix declared through an
                    ' xmlns attribute, while Head and Txn are created in no namespace and
                    ' serialize unprefixed. api_MsgId serves as both the Head msgId and the Txn
                    ' id, and both ts values come from api_Time.
                    respDoc.Add(New XElement(XName.Get("ReqListParticipant", "http://npci.org/etc/schema/"),
                       New XAttribute(XName.Get("etc", "http://www.w3.org/2000/xmlns/"), "http://npci.org/etc/schema/"),
                       New XElement("Head",
                                    New XAttribute("ver", "1.0"),
                                    New XAttribute("ts", Constants.ToDatetime(.Item("api_Time"))),
                                    New XAttribute("orgId", .Item("CCHPlazaCode").ToString),
                                    New XAttribute("msgId", .Item("api_MsgId").ToString)
                                ),
                       New XElement("Txn",
                                    New XAttribute("id", .Item("api_MsgId").ToString),
                                    New XAttribute("note", ""),
                                    New XAttribute("refId", ""),
                                    New XAttribute("refUrl", ""),
                                    New XAttribute("ts", Constants.ToDatetime(.Item("api_Time"))),
                                    New XAttribute("type", "ListParticipant"),
                                    New XAttribute("orgTxnId", ""),
                                    New XElement("ParticipantList",
                                    New XElement("Participant", New XAttribute("BankCode", "ALL")))
                                )
                            ))
                    ' This is the only assignment to returnString, so every earlier exit leaves it
                    ' unchanged.
                    returnString = respDoc.ToString
                End With
            End Using
            Return True
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- Notification")
            Constants.WriteLogFile(" ------ Error in data: " & xmlDoc.OuterXml)
        End Try
        Return False


    End Function

End Class
End Namespace
