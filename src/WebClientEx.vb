''' <summary>
''' Extends WebClient so each HttpWebRequest it builds shares one CookieContainer, carrying cookies
''' from earlier responses into later requests for this instance's lifetime; other request types
''' pass through unchanged.
''' </summary>
Public Class WebClientEx
    Inherits System.Net.WebClient

    Private ReadOnly cc As New System.Net.CookieContainer()

    Protected Overrides Function GetWebRequest(address As System.Uri) As System.Net.WebRequest
        Dim req As System.Net.WebRequest = MyBase.GetWebRequest(address)
        Dim httpReq As System.Net.HttpWebRequest = TryCast(req, System.Net.HttpWebRequest)
        If httpReq IsNot Nothing Then
            httpReq.CookieContainer = cc
        End If
        Return req
    End Function

End Class
