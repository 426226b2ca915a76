Imports System
Imports System.Web

Partial Public Class HTTP
    Const KEY_COMPANY = "LorviLin"
    Const KEY_PRODUCT = "SoftToken"

    ''' <summary>
    ''' One client is shared by every caller; EndSession disposes it and clears the field.
    ''' </summary>
    Dim Shared client As WebClientEx = Nothing

    Public Shared Function HTTPGet(url As String, bNewSession As Boolean) As String
        SoftTokenCommon.Log("HTTP: Get: begin: URL:" + url)
        ' The only difference from HTTPPost is this Nothing body; both delegate to HTTPRequest
        ' with the same session flag.
        Dim s As String = HTTPRequest(url, Nothing, bNewSession)
        SoftTokenCommon.Log("HTTP: Get: end")
        Return s
    End Function

    Public Shared Function HTTPPost(url As String, post As String, bNewSession As Boolean) As String
        SoftTokenCommon.Log("HTTP: Post: URL:" + url)
        Dim s As String = HTTPRequest(url, post, bNewSession)
        SoftTokenCommon.Log("HTTP: Post: end")
        Return s
    End Function

    Public Shared Sub EndSession()
        If Not client Is Nothing Then
            SoftTokenCommon.Log("HTTP: EndSession: disposing...")
            client.Dispose()
            ' Clearing the field sends a repeated EndSession to the else branch instead of
            ' disposing the same object twice.
            client = Nothing
        Else
            SoftTokenCommon.Log("HTTP: EndSession: no existing client object")
        End If
    End Sub


End Class
