Imports System.Xml

Namespace etcPost
Public Class TollViolationResponse

    ''' <summary>
    ''' Validates a toll violation response, root etc:RespTollViolation, as ResponsePay does a pay
    ''' response.
    ''' </summary>
    Public Shared Function GetData(ByVal xmlDoc As XmlDocument) As Boolean
        Return ResponsePay.VerifyResponse(xmlDoc, "RespTollViolation")
    End Function

End Class
End Namespace
