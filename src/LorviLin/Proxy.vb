' Configures the proxy of a WebClient or HttpWebRequest from a comma-separated setting string and
' reports how it did so. Each public wrapper passes Nothing for the other target and delegates to
' SetProxy. SetProxy reads the first field as the mode; for modes that build their own WebProxy it
' then reads a credential option and a bypass-local flag, and any credentials passed in are
' applied last. It returns "OK" or "ERR Exception: " plus the message, and fills debug with a
' line-by-line trace of each decision.
Imports System
Imports System.Net
Imports System.Windows.Forms

Namespace LorviLin

Public Class Proxy

    ''' <summary>
    ''' The setting layout is mode[,address,port][,credentialOption[,user,password]],bypassLocal,
    ''' matched case-insensitively, and i tracks the next field to read. For example,
    ''' "Manual,host,8080,Credentials,u,p,True" reads host and port, which moves i to 3 for
    ''' Credentials; user and password come from fields 4 and 5, and field 6 sets
    ''' BypassProxyOnLocal.
    ''' </summary>
    Private Shared Function SetProxy(ByRef wc As WebClient, ByRef wr As HttpWebRequest, ProxySetting As String, url As String, ByRef credentials As System.Net.NetworkCredential, ByRef debug As String) As String
        Dim SetProxystatus As String = "ERR Unknown"
        debug = ""
        Try
            ' An empty setting becomes Leave, so the target keeps its current proxy; a Nothing
            ' setting throws here and ends in the ERR result.
            If ProxySetting.Length = 0 Then
                ProxySetting = "Leave"
                debug += "Proxy: Not set" + vbNewLine
            End If
            ' "auto" expands to resolving the default proxy for url, with default credentials and
            ' no local bypass.
            If ProxySetting.ToLower().Equals("auto") Then
                ProxySetting = "DefaultGetProxy,Default,False"
            End If
            debug += "Proxy: " + ProxySetting + vbNewLine
            Dim parts As String() = ProxySetting.Split(New [Char]() {","c})
            Dim p As WebProxy = Nothing
            Dim i As Integer = 1
            Select Case parts(0).ToLower()
                Case "leave"
                    debug += "Proxy: Left wc/wr object untouched" + vbNewLine
                Case "off", "false"
                    If wc IsNot Nothing Then
                        wc.Proxy = Nothing
                    End If
                    If wr IsNot Nothing Then
                        wr.Proxy = Nothing
                    End If
                    debug += "Proxy: Nothing" + vbNewLine
                Case "true", "default"
                    debug += "Proxy: DefaultProxy" + vbNewLine
                    If wc IsNot Nothing Then
                        wc.Proxy = System.Net.WebRequest.DefaultWebProxy
                    End If
                    If wr IsNot Nothing Then
                        wr.Proxy = System.Net.WebRequest.DefaultWebProxy
                    End If
                Case "defaultgetproxy"
                    debug += "Proxy: DefaultProxy.GetProxy" + vbNewLine
                    ' Resolves the proxy URI that the default proxy would use for url and wraps it
                    ' in a fixed WebProxy; an invalid url throws and yields the ERR result.
                    p = New WebProxy(System.Net.WebRequest.DefaultWebProxy.GetProxy(New Uri(url)))
                Case "system"
                    debug += "Proxy: SystemProxy" + vbNewLine
                    If wc IsNot Nothing Then
                        wc.Proxy = System.Net.WebRequest.GetSystemWebProxy()
                    End If
                    If wr IsNot Nothing Then
                        wr.Proxy = System.Net.WebRequest.GetSystemWebProxy()
                    End If
                Case "systemgetproxy"
                    debug += "Proxy: SystemProxy.GetProxy" + vbNewLine
                    p = New WebProxy(System.Net.WebRequest.GetSystemWebProxy().GetProxy(New Uri(url)))
                Case "manual"
                    debug += "Proxy: Manual" + vbNewLine
                    Dim address As String = parts(1)
                    ' A missing field or a non-numeric port raises an exception, which the Catch
                    ' turns into the ERR result.
                    Dim port As Integer = Int32.Parse(parts(2))
                    debug += "Proxy: Manual: address:" + address + " port:" + port.ToString() + vbNewLine
                    p = New System.Net.WebProxy(address, port)
                    ' Address and port take two fields, which moves the credential option from
                    ' field 1 to field 3.
                    i += 2
                Case Else
                    debug += "Proxy: Unknown value:" + parts(0) + vbNewLine
            End Select
            ' Credentials
            If p IsNot Nothing Then
                ' Reached only for the GetProxy and Manual modes, because only they set p; other
                ' modes ignore any fields after the mode.
                debug += "Proxy: Option: Credential option: " + parts(i) + vbNewLine
                Select Case parts(i).ToLower()
                    Case "default"
                        debug += "Proxy: Option: UseDefaultCredentials" + vbNewLine
                        p.UseDefaultCredentials = True
                    Case "cacheddefault"
                        debug += "Proxy: Option: CachedCredentials.Default" + vbNewLine
                        p.Credentials = System.Net.CredentialCache.DefaultCredentials
                    Case "cachednetwork"
                        debug += "Proxy: Option: CachedCredentials.DefaultNetwork" + vbNewLine
                        p.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials
                    Case "credentials"
                        debug += "Proxy Option: Credentials" + vbNewLine
                        ' The user name and password follow the option word, so two more fields
                        ' are consumed.
                        p.Credentials = New System.Net.NetworkCredential(parts(i + 1), parts(i + 2))
                        i = i + 2
                    Case Else
                        debug += "Proxy: Option: Credentials: ignored" + vbNewLine
                End Select
                ' LocalBypass
                i = i + 1
                debug += "Proxy: Option: BypassProxyOnLocal option: " + parts(i) + vbNewLine
                Dim bypassproxyonlocal As String = parts(i).ToLower()
                ' Only "true", in any case, enables bypass; every other value, "false" included,
                ' disables it.
                If bypassproxyonlocal = "true" Then
                    p.BypassProxyOnLocal = True
                Else
                    p.BypassProxyOnLocal = False
                End If
                debug += "Proxy: ByPassLocal" + p.BypassProxyOnLocal.ToString() + vbNewLine
                If wc IsNot Nothing Then
                    wc.Proxy = p
                End If
                If wr IsNot Nothing Then
                    wr.Proxy = p
                End If
            End If
            ' Passed credentials go to whatever proxy the target now holds, including one left
            ' untouched or set to the default or system proxy; a target with no proxy gets none.
            If credentials IsNot Nothing Then
                debug += "Proxy: Option: Using passed credentials" + vbNewLine
                If wc IsNot Nothing AndAlso wc.Proxy IsNot Nothing Then wc.Proxy.Credentials = credentials ' overrides cached and SetProxy
                If wr IsNot Nothing AndAlso wr.Proxy IsNot Nothing Then wr.Proxy.Credentials = credentials
            End If

            SetProxystatus = "OK"
            debug += "Proxy: OK" + vbNewLine
        Catch ex As Exception
            SetProxystatus = "ERR Exception: " + ex.Message
            debug += SetProxystatus + vbNewLine
        End Try
        Return SetProxystatus
    End Function

    Public Shared Function SetWebClientProxy(ByRef wc As WebClient, ProxySetting As String, url As String, ByRef credentials As System.Net.NetworkCredential, ByRef debug As String) As String
        ' hwr is a local Nothing, so only the WebClient gets configured; the wrapper below mirrors
        ' this for HttpWebRequest.
        Dim hwr As HttpWebRequest = Nothing
        Return SetProxy(wc, hwr, ProxySetting, url, credentials, debug)
    End Function

    Public Shared Function SetHttpWebRequestProxy(ByRef wr As HttpWebRequest, ProxySetting As String, url As String, ByRef credentials As System.Net.NetworkCredential, ByRef debug As String) As String
        Dim wc As WebClient = Nothing
        Return SetProxy(wc, wr, ProxySetting, url, credentials, debug)
    End Function
End Class
End Namespace
