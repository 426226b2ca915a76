' Stand-in for the company's enrolment server (a sign-in service that can't be had here): a small
' HTTP server on 127.0.0.1 that answers the secenrol protocol the way SecEnrolClient parses it.
' Usage: EnrolServer <port> <usersfile> [password] [redirecthttps] [proxy]
'   password      the GET reply asks for the user's password
'   redirecthttps every plain-http GET is answered RESULT:REDIRECTHTTPS
'   proxy         requests sent to it as a proxy get 407 until Proxy-Authorization comes
' Users file, one user a line: userid passcode password challenge(yes/no) pin(yes/no) questions(0/2/3)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text

Module EnrolServer
    Class User
        Public Id, Passcode, Password As String
        Public Challenge, Pin As Boolean
        Public Questions As Integer
    End Class

    Class Session
        Public User As User
        Public Key As String
        Public Checked As Boolean
    End Class

    Const QUESTIONS As String = "Name of your first school,Name of your first pet,Town of your birth,Your favourite food,Your childhood hero"

    Dim users As New Dictionary(Of String, User)
    Dim sessions As New Dictionary(Of String, Session)
    Dim rounds As New Dictionary(Of String, User)
    Dim bPassword, bRedirectHttps, bProxy As Boolean
    Dim rng As New RNGCryptoServiceProvider()

    Sub Main(args As String())
        For Each line As String In File.ReadAllLines(args(1))
            Dim f As String() = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If f.Length = 6 AndAlso Not f(0).StartsWith("#") Then
                users(f(0)) = New User With {.Id = f(0), .Passcode = f(1), .Password = f(2), .Challenge = f(3) = "yes", .Pin = f(4) = "yes", .Questions = CInt(f(5))}
            End If
        Next
        bPassword = args.Contains("password")
        bRedirectHttps = args.Contains("redirecthttps")
        bProxy = args.Contains("proxy")
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("EnrolServer: listening on 127.0.0.1:" & args(0) & " with " & users.Count & " users")
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                client.ReceiveTimeout = 5000
                Try
                    Serve(client.GetStream())
                Catch ex As Exception
                    Console.WriteLine("EnrolServer: " & ex.Message)
                End Try
            End Using
        Loop
    End Sub

    Sub Serve(stream As NetworkStream)
        Dim reader As New BinaryReader(stream)
        Dim requestline As String = ReadLine(reader)
        Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Do
            Dim h As String = ReadLine(reader)
            If h.Length = 0 Then Exit Do
            Dim c As Integer = h.IndexOf(":")
            If c > 0 Then headers(h.Substring(0, c).Trim()) = h.Substring(c + 1).Trim()
        Loop
        Dim parts As String() = requestline.Split(" "c)
        Console.WriteLine("EnrolServer: " & parts(0) & " " & parts(1))
        If headers.ContainsKey("Expect") Then Send(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
        Dim body As String = ""
        ' Only a Content-Length body is read; a chunked body, which HTTP/1.1 servers must accept,
        ' is left unread and the form comes out empty.
        If headers.ContainsKey("Content-Length") Then
            body = Encoding.UTF8.GetString(reader.ReadBytes(CInt(headers("Content-Length"))))
        End If

        ' A request line with a whole URL was sent to this server as a proxy.
        If bProxy AndAlso parts(1).StartsWith("http://") AndAlso Not headers.ContainsKey("Proxy-Authorization") Then
            ' Only the presence of Proxy-Authorization is checked, never the user and password in
            ' it, unlike a proxy enforcing Basic authentication.
            Send(stream, "HTTP/1.1 407 Proxy Authentication Required" & vbCrLf & "Proxy-Authenticate: Basic realm=""EnrolServer""" & vbCrLf & "Content-Length: 0" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            Return
        End If

        If headers.ContainsKey("Proxy-Authorization") Then
            Console.WriteLine("EnrolServer: proxy user " & Encoding.UTF8.GetString(Convert.FromBase64String(headers("Proxy-Authorization").Replace("Basic ", ""))).Split(":"c)(0))
        End If
        Dim cookie As String = Nothing
        If headers.ContainsKey("Cookie") Then cookie = headers("Cookie").Replace("ENROLSESSION=", "")
        Dim setcookie As String = ""
        Dim reply As String
        If parts(0) = "GET" Then
            If bRedirectHttps Then
                reply = "RESULT:REDIRECTHTTPS" & vbCrLf
            Else
                reply = "RESULT:OK" & vbCrLf & "VERSION:7200" & vbCrLf & "PASSWORD:" & bPassword.ToString() & vbCrLf
            End If
        ElseIf cookie IsNot Nothing AndAlso sessions.ContainsKey(cookie) Then
            reply = GetInfo(sessions(cookie), ParseForm(body))
        Else
            Dim session As New Session()
            reply = Auth(session, ParseForm(body))
            If session.User IsNot Nothing Then
                Dim id As String = RandomBase32(16)
                sessions(id) = session
                setcookie = "Set-Cookie: ENROLSESSION=" & id & "; path=/" & vbCrLf
            End If
        End If
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(reply)
        Send(stream, "HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/plain" & vbCrLf & setcookie & "Content-Length: " & bytes.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & reply)
    End Sub

    Function Auth(session As Session, form As List(Of KeyValuePair(Of String, String))) As String
        Dim user As User = Nothing
        Dim round As String = Value(form, "CHALLENGEROUND")
        If round.Length > 0 Then
            ' The answer to a challenge is the user's passcode.
            If rounds.TryGetValue(round, user) Then rounds.Remove(round)
            If user Is Nothing OrElse Value(form, "PASSCODE") <> user.Passcode Then Return Denied("Wrong answer")
        Else
            If Not users.TryGetValue(Value(form, "userid"), user) Then Return Denied("Unknown user")
            If bPassword AndAlso Value(form, "PASSWORD") <> user.Password Then Return Denied("Wrong password")
            Dim passcode As String = Value(form, "PASSCODE")
            If passcode.Length > 0 AndAlso passcode <> user.Passcode Then Return Denied("Wrong passcode")
            If user.Challenge Then
                round = RandomBase32(16)
                rounds(round) = user
                Return "RESULT:OK,CHALLENGE" & vbCrLf & "PROMPT:Enter your passcode, Then Press Login" & vbCrLf & "PASSCODE:True" & vbCrLf & "INPUT:CHALLENGEROUND=" & round & vbCrLf
            End If
        End If

        session.User = user
        session.Key = RandomBase32(16)
        Dim reply As String = "RESULT:OK,GETINFO" & vbCrLf & "INPUT:SOFTTOKENURL=otpauth://totp/" & user.Id & "?secret=" & session.Key & "&period=30" & vbCrLf
        If user.Pin Then
            reply &= "INPUT:USERCREATEPIN=True" & vbCrLf & "PINLENGTH:6" & vbCrLf & "UPPERCASE:1" & vbCrLf & "LOWERCASE:1" & vbCrLf
        End If
        If user.Questions > 0 Then
            reply &= "INPUT:ENROL=True" & vbCrLf & "QUESTIONS1:" & QUESTIONS & vbCrLf & "QUESTIONS2:" & QUESTIONS & vbCrLf
            If user.Questions = 3 Then reply &= "QUESTIONS3:" & QUESTIONS & vbCrLf
        End If
        Return reply
    End Function

    Function GetInfo(session As Session, form As List(Of KeyValuePair(Of String, String))) As String
        Dim now As Long = CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds) \ 30
        For Each field As KeyValuePair(Of String, String) In form
            If field.Key = "CHECKCODE" AndAlso (field.Value = Totp(session.Key, now) OrElse field.Value = Totp(session.Key, now - 1)) Then
                session.Checked = True
            End If
        Next
        Dim missing As String = ""
        If Not session.Checked Then missing = "a valid check code"
        If session.User.Pin AndAlso Value(form, "PIN").Length = 0 Then missing = "a PIN"
        For i As Integer = 1 To session.User.Questions
            If Value(form, "question" & i).Length = 0 OrElse Value(form, "answer" & i).Length = 0 Then missing = "an answer to question " & i
        Next
        If missing.Length > 0 Then
            Return "RESULT:OK,GETINFO" & vbCrLf & "MESSAGE:Please supply " & missing & vbCrLf
        End If
        Console.WriteLine("EnrolServer: " & session.User.Id & " enrolled")
        Return "RESULT:OK,COMPLETE" & vbCrLf
    End Function

    Function Denied(message As String) As String
        Return "RESULT:OK,DENIED" & vbCrLf & "MESSAGE:" & message & vbCrLf
    End Function

    ''' <summary>
    ''' The last value of a form field, or "" when it is not there.
    ''' </summary>
    Function Value(form As List(Of KeyValuePair(Of String, String)), name As String) As String
        Dim v As String = ""
        For Each field As KeyValuePair(Of String, String) In form
            If field.Key = name Then v = field.Value
        Next
        Return v
    End Function

    Function ParseForm(body As String) As List(Of KeyValuePair(Of String, String))
        Dim form As New List(Of KeyValuePair(Of String, String))
        For Each pair As String In body.Split("&"c)
            Dim kv As String() = pair.Split(New Char() {"="c}, 2)
            If kv.Length = 2 Then form.Add(New KeyValuePair(Of String, String)(kv(0), Uri.UnescapeDataString(kv(1).Replace("+", " "))))
        Next
        Return form
    End Function

    Function RandomBase32(length As Integer) As String
        Const alphabet As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"
        Dim bytes(length - 1) As Byte
        rng.GetBytes(bytes)
        Dim s As New StringBuilder()
        For Each b As Byte In bytes
            s.Append(alphabet(b Mod 32))
        Next
        Return s.ToString()
    End Function

    ''' <summary>
    ''' RFC 6238 passcode, six digits, of a base32 key at the given 30-second step.
    ''' </summary>
    Function Totp(key As String, counterValue As Long) As String
        Const alphabet As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"
        Dim bits As Long = 0, nbits As Integer = 0
        Dim secret As New List(Of Byte)
        For Each ch As Char In key
            bits = (bits << 5) Or alphabet.IndexOf(ch)
            nbits += 5
            If nbits >= 8 Then
                nbits -= 8
                secret.Add(CByte((bits >> nbits) And 255))
            End If
        Next
        Dim msg As Byte() = BitConverter.GetBytes(counterValue)
        Array.Reverse(msg)
        Dim hash As Byte() = New HMACSHA1(secret.ToArray()).ComputeHash(msg)
        Dim o As Integer = hash(19) And 15
        Dim code As Integer = ((hash(o) And &H7F) << 24 Or CInt(hash(o + 1)) << 16 Or CInt(hash(o + 2)) << 8 Or hash(o + 3)) Mod 1000000
        Return code.ToString("000000")
    End Function

    Function ReadLine(reader As BinaryReader) As String
        Dim s As New StringBuilder()
        Do
            Dim c As Char = ChrW(reader.ReadByte())
            If c = vbLf Then Return s.ToString().TrimEnd(ChrW(13))
            s.Append(c)
        Loop
    End Function

    Sub Send(stream As NetworkStream, text As String)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub
End Module
