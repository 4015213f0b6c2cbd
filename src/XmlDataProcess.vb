' Converts between XDocument, XmlDocument and strings, looks up values in key/value child lists,
' and handles signed responses. VerifyXmlData saves a response through SaveXmlFile and checks its
' XML signature through CheckSigningKey against a certificate named in the database settings. Only
' for a valid signature does it record the outcome through a stored procedure. VerifyXmlData and
' SaveXmlFile log failures instead of throwing.
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Public Class XmlDataProcess
    Public Shared Function ToXmlDoc(ByVal xDoc As XDocument) As XmlDocument
        Dim xmlDoc As New XmlDocument

        Using xmlReader As XmlReader = xDoc.CreateReader
            xmlDoc.Load(xmlReader)
        End Using

        Return xmlDoc
    End Function

    Public Shared Function ToXmlDoc(ByVal xText As String) As XmlDocument
        Dim xmlDoc As New XmlDocument
        ' Without a resolver, DTDs and external entities are not fetched while parsing.
        xmlDoc.XmlResolver = Nothing
        ' Whitespace is kept so the loaded text stays as it was signed, since signature checks
        ' cover it.
        xmlDoc.PreserveWhitespace = True
        ' An empty string gives an empty document with no root element.
        If (xText <> "") Then
            xmlDoc.LoadXml(xText)
        End If

        Return xmlDoc
    End Function

    ''' <summary>
    ''' Returns the "value" attribute of the first child whose memberName attribute equals nodeName.
    ''' For example, memberName "key" and nodeName "Host" on &lt;add key="Host" value="x"/&gt; gives
    ''' "x". A child lacking the memberName attribute makes the lookup throw.
    ''' </summary>
    Public Shared Function GetValueFromSameNodes(ByVal parentNode As XmlNode, ByVal memberName As String, ByVal nodeName As String) As String
        Dim nList As New List(Of XmlNode)(parentNode.Cast(Of XmlNode)())
        Dim node As XmlNode = nList.FirstOrDefault(Function(x) x.Attributes(memberName).Value = nodeName)

        If node Is Nothing Then
            Throw New Exception("'" + nodeName + "' node not found in list")
        End If

        Return node.Attributes("value").Value
    End Function

    Public Shared Sub SaveXmlFile(ByVal xDoc As XDocument, ByVal xmlDoc As XmlDocument, ByVal xFileName As String)
        Try
            ' The folder is the second underscore-separated part of the name, which is the
            ' yyyyMMdd stamp for names VerifyXmlData builds when apiName has no underscore. A name
            ' without an underscore throws here, and the error is logged.
            Dim xPath As String = Constants.LocalBasePath & "XmlFiles\" & xFileName.Split("_")(1) & "\"
            If (Not Directory.Exists(xPath)) Then
                Directory.CreateDirectory(xPath)
            End If

            ' xDoc wins when both documents are given, and every file gets a .txt extension.
            If (xDoc IsNot Nothing) Then
                xDoc.Save(xPath & xFileName & ".txt")
            ElseIf (xmlDoc IsNot Nothing) Then
                xmlDoc.Save(xPath & xFileName & ".txt")
            Else
                Throw New Exception("Invalid xml file:" & xFileName)
            End If

        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- X0SRTTPI0")
        End Try
    End Sub

    ''' <summary>
    ''' The response is saved before the signature is checked, so it is kept even when that fails;
    ''' the result is recorded only for a verified signature. Returns True only then, and any
    ''' exception is logged and returns False.
    ''' </summary>
    Public Shared Function VerifyXmlData(ByVal xmlDoc As XmlDocument, ByVal apiName As String, ByVal msgId As String, ByVal ts As Date, result As String, transId As String, errCode As String)
        Try
            ' For example, apiName "Pay" and msgId "M1" give "Pay_" plus the yyyyMMdd stamp plus
            ' "_M1_Resp".
            Dim xName As String = apiName & "_" & ts.ToString("yyyyMMdd") & "_" & msgId & "_Resp"
            SaveXmlFile(Nothing, xmlDoc, xName)
            Constants.WriteLogFile(" ------------------ " & apiName & ": " & xName & ", " & result)

            If Not CheckSigningKey(xmlDoc) Then
                Constants.WriteLogFile(" ------------------ " & apiName & ":" & xName & ", Invalid Signature Key.")
                Return False
            Else
                Constants.DAL.ExecuteSQL("etc_api_Resp_UpdateMsg", 0,
                               Constants.DAL.GetSqlParam("@msgId", SqlDbType.VarChar, 50, msgId),
                               Constants.DAL.GetSqlParam("@transId", SqlDbType.VarChar, 50, transId),
                               Constants.DAL.GetSqlParam("@result", SqlDbType.VarChar, 50, result),
                               Constants.DAL.GetSqlParam("@errCode", SqlDbType.VarChar, 50, errCode)
                )
                Return True
            End If
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- X0SSET430")
        End Try

        Return False
    End Function

    Public Shared Function CheckSigningKey(ByVal xDoc As XDocument)
        Return CheckSigningKey(ToXmlDoc(xDoc))
    End Function

    Public Shared Function CheckSigningKey(ByVal xmlDoc As XmlDocument)

        Dim strXmlDSigPublicCryptoURI As String = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"
        ' Registers the RSA-SHA256 signature description under its XML-DSig URI so SignedXml can
        ' resolve signatures naming that algorithm. Repeating this on each call re-registers the
        ' same mapping.
        System.Security.Cryptography.CryptoConfig.AddAlgorithm(GetType(System.Deployment.Internal.CodeSigning.RSAPKCS1SHA256SignatureDescription), strXmlDSigPublicCryptoURI)

        ' The certificate file lies in the application base directory, under the name stored in
        ' the settings.
        Dim bankPublicKeyCer As String = Constants.ConfigFile & Constants.GetConfigData("Bank_Signed_Xml_Pbl_Cer_Name_Host")

        Dim cert As New System.Security.Cryptography.X509Certificates.X509Certificate2(bankPublicKeyCer, "4")
        Dim publicKey As Security.Cryptography.RSACryptoServiceProvider = cert.PublicKey.Key

        Dim signedXml As New System.Security.Cryptography.Xml.SignedXml(xmlDoc)
        Dim nodes As XmlNodeList = xmlDoc.GetElementsByTagName("Signature")
        ' Only the first Signature element is checked. With none, nodes(0) is Nothing and LoadXml
        ' throws, which VerifyXmlData turns into False.
        signedXml.LoadXml(nodes(0))

        ' The signature is checked against this public key alone; the certificate itself is not
        ' validated here.
        If (signedXml.CheckSignature(publicKey)) Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
