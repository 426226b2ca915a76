Partial Public Class HTTP

    ''' <summary>
    ''' Sends a GET when post is Nothing, else a form POST, through the shared client (a new one
    ''' for a new session). A failure comes back in the server's own form, "RESULT:ERR ...".
    ''' </summary>
    Private Shared Function HTTPRequest(url As String, post As String, bNewSession As Boolean) As String
        Try
            If bNewSession OrElse client Is Nothing Then
                EndSession()
                client = New WebClientEx()
            End If
            Dim wc As System.Net.WebClient = client
            Dim debug As String = ""
            LorviLin.Proxy.SetWebClientProxy(wc, Ini.Proxy, url, Ini.proxycredentials, debug)
            SoftTokenCommon.Log("HTTP: Request: " & debug)
            If post Is Nothing Then
                Return client.DownloadString(url)
            End If
            client.Headers(System.Net.HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Return client.UploadString(url, post)
        Catch ex As Exception
            SoftTokenCommon.Log("HTTP: Request: ex: " & ex.Message)
            Return "RESULT:ERR " & ex.Message & vbCrLf
        End Try
    End Function

End Class
