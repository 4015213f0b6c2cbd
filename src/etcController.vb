' Receives XML messages over HTTP. Each POST action loads the request body into an XmlDocument,
' passes it to the matching etcPost parser's GetData, and turns the Boolean into a status code.
' True gives 202 Accepted, except for Notification and HeartbeatResponse, which give 200 OK.
' False, or any exception while loading or parsing, gives 401 Unauthorized after the exception is
' logged with a suffix distinct to that action. Notification also returns the reply XML its parser
' builds, SyncTime only logs the body, and the single GET returns the plaza name from a stored
' procedure.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web.Http
Imports System.Xml
<Route("etc")>
Public Class etcController
    Inherits System.Web.Http.ApiController
#Region "Post"
    <HttpPost>
    <Route("etc/ResponsePay/10")>
    Public Function Post_ResponsePay(request As HttpRequestMessage) As HttpResponseMessage
        ' ok starts False, so an exception thrown before GetData returns leaves the outcome at
        ' 401.
        Dim ok As Boolean = False
        Dim xmlDoc As New XmlDocument
        Try
            ' The body stream is read synchronously through .Result. An empty or malformed body
            ' makes Load throw an XmlException, which the catch logs, so the caller gets 401.
            xmlDoc.Load(request.Content.ReadAsStreamAsync().Result)
            ok = etcPost.ResponsePay.GetData(xmlDoc)
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- GW8WEG1S1DG1")
        End Try
        If ok = True Then
            Return request.CreateResponse(HttpStatusCode.Accepted)
        Else
            Return request.CreateResponse(HttpStatusCode.Unauthorized)
        End If
    End Function
    <HttpPost>
    <Route("etc/Notification/10")>
    Public Function Post_Notification(request As HttpRequestMessage) As HttpResponseMessage
        Dim ok As Boolean = False
        Dim xml As String = ""
        Dim xmlDoc As New XmlDocument
        Dim objResp As HttpResponseMessage
        Try
            xmlDoc.Load(request.Content.ReadAsStreamAsync().Result)
            ok = etcPost.Notification.GetData(xmlDoc, xml)
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- GW8WEG1S1DG2")
        End Try
        ' For example, a verified Notification whose result is FAILURE returns True with xml still
        ' empty, giving 200 OK with no body, while a parse failure gives 401 with no body.
        If ok = True Then
            objResp = request.CreateResponse(HttpStatusCode.OK)
        Else
            objResp = request.CreateResponse(HttpStatusCode.Unauthorized)
        End If
        ' The reply XML is attached when the parser built one; an empty string leaves the response
        ' without a body.
        If xml.Length > 0 Then
            objResp.Content = New StringContent(xml, System.Text.Encoding.UTF8, "application/xml")
        End If
        Return objResp
    End Function
    <HttpPost>
    <Route("etc/HeartbeatResponse/10")>
    Public Function Post_HeartbeatResponse(request As HttpRequestMessage) As HttpResponseMessage
        Dim ok As Boolean = False
        Dim xmlDoc As New XmlDocument
        Try
            ' LogCallerAddress only logs the caller's address and catches its own errors, so it
            ' cannot make the request fail.
            LogCallerAddress(request.Properties)
            xmlDoc.Load(request.Content.ReadAsStreamAsync().Result)
            ok = etcPost.HeartbeatResponse.GetData(xmlDoc)
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- GW8WEG1S1DG3")
        End Try
        If ok = True Then
            Return request.CreateResponse(HttpStatusCode.OK)
        Else
            Return request.CreateResponse(HttpStatusCode.Unauthorized)
        End If
    End Function
    <HttpPost>
    <Route("etc/QueryExceptionResponse/10")>
    Public Function Post_QueryExceptionResponse(request As HttpRequestMessage) As HttpResponseMessage
        Dim ok As Boolean = False
        Dim xmlDoc As New XmlDocument
        Try
            LogCallerAddress(request.Properties)
            xmlDoc.Load(request.Content.ReadAsStreamAsync().Result)
            ok = etcPost.QueryExceptionResponse.GetData(xmlDoc)
        Catch ex As Exception
            ok = False
            Constants.WriteLogFile(ex.ToString & " -- GW8WEG1S1DG4")
        End Try
        If ok = True Then
            Return request.CreateResponse(HttpStatusCode.Accepted)
        Else
            Return request.CreateResponse(HttpStatusCode.Unauthorized)
        End If
    End Function

    <HttpPost>
    <Route("etc/TollViolationResponse/10")>
    Public Function Post_TollViolationResponse(request As HttpRequestMessage) As HttpResponseMessage
        Dim ok As Boolean = False
        Dim xmlDoc As New XmlDocument
        Try
            xmlDoc.Load(request.Content.ReadAsStreamAsync().Result)
            ok = etcPost.TollViolationResponse.GetData(xmlDoc)
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- GW8WEG1S1DG5")
        End Try
        If ok = True Then
            Return request.CreateResponse(HttpStatusCode.Accepted)
        Else
            Return request.CreateResponse(HttpStatusCode.Unauthorized)
        End If
    End Function
    <HttpPost>
    <Route("etc/GetExceptionResponse/10")>
    Public Function Post_GetExceptionResponse(request As HttpRequestMessage) As HttpResponseMessage
        Dim ok As Boolean = False
        Dim xmlDoc As New XmlDocument
        Try
            LogCallerAddress(request.Properties)
            xmlDoc.Load(request.Content.ReadAsStreamAsync().Result)
            ok = etcPost.GetExceptionResponse.GetData(xmlDoc)
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- GW8WEG1S1DG6")
        End Try
        If ok = True Then
            ' GetExceptionResponse.GetData returns True for a verified message even when its
            ' result is not SUCCESS, so 202 here means the message was taken in, not that the
            ' reported operation succeeded.
            Return request.CreateResponse(HttpStatusCode.Accepted)
        Else
            Return request.CreateResponse(HttpStatusCode.Unauthorized)
        End If
    End Function
    <HttpPost>
    <Route("etc/SyncTime/10")>
    Public Function Post_SyncTimeResponse(request As HttpRequestMessage) As HttpResponseMessage
        Dim ok As Boolean = False
        Dim xmlDoc As New XmlDocument
        Try
            LogCallerAddress(request.Properties)
            xmlDoc.Load(request.Content.ReadAsStreamAsync().Result)
            ' SyncTime has no parser. Any body that parses as XML is logged whole and acknowledged
            ' with 202, and only an unparseable body yields 401.
            Constants.WriteLogFile("----SyncTime: " + xmlDoc.OuterXml())
            ok = True
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- GW8WEG1S1DG7")
        End Try
        If ok = True Then
            Return request.CreateResponse(HttpStatusCode.Accepted)
        Else
            Return request.CreateResponse(HttpStatusCode.Unauthorized)
        End If
    End Function
#End Region
#Region "Get"
    <HttpGet>
    <Route("etc/PlazaName/10")>
    Public Function Get_PlazaNameResponse(request As HttpRequestMessage) As System.Web.Http.IHttpActionResult
        Try
            LogCallerAddress(request.Properties)
            Constants.WriteLogFile(" ------------------ Plaza Name Requested.")
            ' prc_getPlazaName is run with no parameters, and its scalar is converted with CStr to
            ' become the 200 OK body.
            Dim plazaName As String = CStr(Constants.DAL.QueryScalarSQL("prc_getPlazaName", 0, Nothing))
            Return Ok(plazaName)
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- X041S1214")
            ' Any failure, including the database call, is logged and returned as 500, with the
            ' original exception wrapped as the inner exception.
            Return InternalServerError(New Exception("-- Synolio Service", ex))

        End Try
    End Function
    ''' <summary>
    ''' Logs the client's address from the HttpContextWrapper that the ASP.NET host stores under the
    ''' MS_HttpContext request property, and logs Not found when that entry is absent.
    ''' </summary>
    Private Sub LogCallerAddress(ByVal properties As IDictionary(Of String, Object))
        Try
            If properties.ContainsKey("MS_HttpContext") Then
                Constants.WriteLogFile(" -- Server Ip:" + (TryCast(properties("MS_HttpContext"), System.Web.HttpContextWrapper)).Request.UserHostAddress)
            Else
                Constants.WriteLogFile(" -- Server Ip:Not found")
            End If
        Catch ex As Exception
            Constants.WriteLogFile(ex.ToString & " -- X041S1ADRR14")
        End Try
    End Sub
#End Region

End Class
