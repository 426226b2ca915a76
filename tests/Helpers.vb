Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Helpers
    ''' <summary>
    ''' Actions queued here run one at a time, in order, on uiThread.
    ''' </summary>
    ReadOnly uiQueue As New System.Collections.Concurrent.BlockingCollection(Of Action)
    ''' <summary>
    ''' A single background STA thread owns every form the tests create; being a background thread,
    ''' it does not keep the test process alive.
    ''' </summary>
    ReadOnly uiThread As New Thread(Sub()
                                        For Each a As Action In uiQueue.GetConsumingEnumerable()
                                            a()
                                        Next
                                    End Sub) With {.IsBackground = True}

    ''' <summary>
    ''' Queues work on the one thread that owns every window, as the program's main thread does, and
    ''' returns a wait for its end that gives what it threw.
    ''' </summary>
    Function QueueOnUi(body As Action) As Func(Of Exception)
        ' The lock lets only the first caller start the thread, and the apartment state must be
        ' set before Start.
        SyncLock uiQueue
            If (uiThread.ThreadState And ThreadState.Unstarted) <> 0 Then
                uiThread.SetApartmentState(ApartmentState.STA)
                uiThread.Start()
            End If
        End SyncLock
        Dim err As Exception = Nothing
        Dim done As New ManualResetEventSlim()
        uiQueue.Add(Sub()
                        Try
                            body()
                        Catch ex As Exception
                            err = ex
                        Finally
                            ' Set in Finally so the waiter wakes whether body returns or throws.
                            done.Set()
                        End Try
                    End Sub)
        Return Function()
                   ' Fails the test after 60 seconds instead of blocking forever; returns Nothing
                   ' when body completed.
                   Assert.True(done.Wait(60000), "the UI thread did not finish")
                   Return err
               End Function
    End Function

    Sub OnUi(body As Action)
        Dim err As Exception = QueueOnUi(body)()
        ' Rethrowing through ExceptionDispatchInfo keeps the UI thread's stack trace in the test
        ' failure.
        If err IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(err).Throw()
    End Sub

    ''' <summary>
    ''' Named with the process id, so separate test runs don't share settings or user files.
    ''' </summary>
    Public ReadOnly SettingsDir As String = Path.Combine(Path.GetTempPath(), "softtoken-tests-" & Process.GetCurrentProcess().Id)
    ''' <summary>
    ''' The App built by the last StartTray, torn down by the next call.
    ''' </summary>
    Dim current As App = Nothing

    ''' <summary>
    ''' Writes the settings file that Ini.Read reads from %windir%.
    ''' </summary>
    Sub WriteSettings(ParamArray settings As String())
        Directory.CreateDirectory(SettingsDir)
        ' Pointing windir at the temp folder sends Ini.Read there for the whole process.
        Environment.SetEnvironmentVariable("windir", SettingsDir)
        File.WriteAllText(Path.Combine(SettingsDir, "sesofttoken.ini"), String.Join(vbCrLf, settings))
    End Sub

    ''' <summary>
    ''' Starts the tray as SoftToken.Main does, over an empty token store, after the given settings.
    ''' </summary>
    Function StartTray(ParamArray settings As String()) As App
        ' Clears any open view and disposes the previous tray so only one App is live.
        If current IsNot Nothing Then
            App.SwitchView(Nothing, 0, 0, False)
            current.Tray.Dispose()
        End If
        ' Gives the UI thread a WinForms context so work the App posts back runs on this thread
        ' during Pump.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        ' Caller settings follow the defaults; Enrol relies on its later AllowManual line taking
        ' effect over the default one.
        WriteSettings({"Fingerprint=user", "RollupSteps=0", "AllowManual=True", "AllowHTTP=True"}.Concat(settings).ToArray())
        Ini.Read()
        ' Proxy credentials and the client version are shared state that an earlier test may have
        ' changed.
        Ini.proxycredentials = Nothing
        SecEnrolClient.VERSION = 0
        Dim env As New SoftTokenCommon(New SoftTokenCommonInterfaceWindows())
        For i As Integer = 0 To SoftTokenCommon.SE_NUM_TOKENS - 1
            ' Empties every slot so each test starts with no stored tokens.
            env.DeleteToken(i)
        Next
        current = New App(env)
        Return current
    End Function

    Function AddToken(desc As String, seed As String) As Integer
        Dim t As New SoftTokenCommon.SoftTokenInfo()
        t.UpdateDesc(desc)
        t.UpdateSeed(seed)
        Dim response As String = ""
        ' "OK1" is the only result accepted here; newtokenindex then names the slot the token went
        ' into.
        Assert.Equal("OK1", App.Env.NewToken(t, response))
        Return App.Env.newtokenindex
    End Function

    Function View() As Form
        ' Nothing unless exactly one form is open, so a test sees either the single current view
        ' or none.
        Return If(App.Forms.Count = 1, CType(App.Forms(1), Form), Nothing)
    End Function

    Sub Pump(Optional ms As Integer = 100)
        Dim until As DateTime = DateTime.Now.AddMilliseconds(ms)
        Do
            ' DoEvents only runs on the UI thread; other threads just sleep, and at least one 10
            ' ms slice passes even when ms is zero.
            If Thread.CurrentThread Is uiThread Then Application.DoEvents()
            Thread.Sleep(10)
        Loop While DateTime.Now < until
    End Sub

    Function WaitFor(condition As Func(Of Boolean), Optional ms As Integer = 15000) As Boolean
        Dim until As DateTime = DateTime.Now.AddMilliseconds(ms)
        ' The condition is checked before any pumping, so one already true returns at once; on
        ' timeout it returns False for the caller to assert.
        Do Until condition()
            If DateTime.Now > until Then Return False
            Pump(20)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' A left click as the mouse makes it.
    ''' </summary>
    Sub Click(c As Control)
        ' Calls the protected OnMouseClick directly, so the handlers run on the calling thread
        ' before Pump gives posted work 100 ms.
        Raise(c, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
    End Sub

    Sub Raise(c As Control, method As String, e As EventArgs)
        ' Reflection reaches protected instance methods; a name the type does not declare makes
        ' GetMethod return Nothing and Invoke throw.
        c.GetType().GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {e})
        Pump()
    End Sub

    Sub PressKey(f As Form, key As Keys)
        ' &H100 is WM_KEYDOWN; passing it through ProcessCmdKey reaches the form's shortcut
        ' handling, which Escape in the edit view needs.
        Dim msg As Message = Message.Create(f.Handle, &H100, New IntPtr(key), IntPtr.Zero)
        f.GetType().GetMethod("ProcessCmdKey", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, {msg, key})
        Pump()
    End Sub

    ''' <summary>
    ''' Runs action, answers the message box it shows with answer, and returns the box's text.
    ''' </summary>
    Function AnswerMessageBox(action As Action, answer As DialogResult) As String
        Dim text As String = Nothing
        ' A WinForms timer ticks on the same thread inside the message box's modal loop, so it can
        ' find and answer the box while action is blocked.
        Dim t As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   ' The box is found by its type name and its text read from a
                                   ' private field; setting DialogResult closes it and lets action
                                   ' return.
                                   If f.GetType().Name = "MessageBoxForm" Then
                                       text = CStr(f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f))
                                       t.Stop()
                                       f.DialogResult = answer
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        action()
        ' Stops the timer even when no box appeared, in which case text stays Nothing.
        t.Stop()
        Return text
    End Function

    ''' <summary>
    ''' RFC 6238: six digits of HMAC-SHA1 over the 30-second step, from a base32 key.
    ''' </summary>
    Function Totp(key As String, Optional stepsBack As Integer = 0) As String
        Const alphabet As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"
        Dim secret As New List(Of Byte)
        Dim bits As Integer = 0, n As Integer = 0
        For Each ch As Char In key.ToUpper()
            ' Each character adds five bits, and once eight or more are pending the top eight
            ' become a byte. The 16-bit mask never cuts pending bits, which stay below 13. A
            ' 16-character key gives 80 bits, so 10 bytes.
            bits = ((bits << 5) Or alphabet.IndexOf(ch)) And &HFFFF
            n += 5
            If n >= 8 Then
                n -= 8
                secret.Add(CByte((bits >> n) And 255))
            End If
        Next
        ' Unix time in 30-second steps: at 95 seconds past the epoch that is 3, and stepsBack = -1
        ' gives 4, the next step.
        Dim counter As Long = CLng(Math.Floor((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds / 30)) - stepsBack
        Dim msg As Byte() = BitConverter.GetBytes(counter)
        ' BitConverter uses the machine's byte order, so reversing gives the big-endian counter on
        ' little-endian machines.
        Array.Reverse(msg)
        Dim h As Byte() = New HMACSHA1(secret.ToArray()).ComputeHash(msg)
        ' The low four bits of the last of the 20 hash bytes pick an offset from 0 to 15, so o + 3
        ' stays inside the hash. Clearing the top bit keeps the 31-bit value positive before Mod
        ' 1000000 and zero padding to six digits.
        Dim o As Integer = h(19) And 15
        Return ((CInt(h(o) And &H7F) << 24 Or CInt(h(o + 1)) << 16 Or CInt(h(o + 2)) << 8 Or h(o + 3)) Mod 1000000).ToString("000000")
    End Function

    ''' <summary>
    ''' The passcode the token view shows is the RFC value now, a step ago when the step turned, or
    ''' the next step's in the half second before it turns, as the program rounds the seconds.
    ''' </summary>
    Sub AssertPasscode(key As String, shown As String)
        Assert.Contains(shown, {Totp(key), Totp(key, 1), Totp(key, -1)})
    End Sub

    Function FreePort() As Integer
        ' Port 0 lets the system choose a free loopback port, which is read and then released for
        ' the server to bind.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>
    ''' Starts the stand-in enrolment server on a free loopback port with the given users and options.
    ''' </summary>
    Function StartServer(users As String, ParamArray options As String()) As EnrolServerProcess
        Return New EnrolServerProcess(users, options)
    End Function

    Class EnrolServerProcess
        Implements IDisposable
        Public Port As Integer
        Public Output As New Text.StringBuilder()
        Dim p As Process

        Sub New(users As String, options As String())
            Port = FreePort()
            Directory.CreateDirectory(SettingsDir)
            Dim usersfile As String = Path.Combine(SettingsDir, "users.txt")
            ' Each server gets its own port, but successive servers reuse this users file path in
            ' SettingsDir.
            File.WriteAllText(usersfile, users)
            Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EnrolServer.exe")
            p = New Process()
            ' Runs EnrolServer.exe under mono with the port, the users file path and the options
            ' as arguments, reading its standard output.
            p.StartInfo = New ProcessStartInfo("mono", """" & exe & """ " & Port & " """ & usersfile & """ " & String.Join(" ", options)) With {.UseShellExecute = False, .RedirectStandardOutput = True}
            AddHandler p.OutputDataReceived, Sub(s, e)
                                                  ' Lines arrive on another thread, so appends are
                                                  ' serialised under this lock.
                                                  SyncLock Output
                                                      Output.AppendLine(e.Data)
                                                  End SyncLock
                                              End Sub
            p.Start()
            p.BeginOutputReadLine()
            ' Waits up to WaitFor's 15 seconds for the "listening" line before any test talks to
            ' the server.
            Assert.True(WaitFor(Function() Output.ToString().Contains("listening")), "the stand-in did not start")
        End Sub

        Public ReadOnly Property URL As String
            Get
                Return "http://127.0.0.1:" & Port & "/"
            End Get
        End Property

        Sub Dispose() Implements IDisposable.Dispose
            ' Waits for exit after the kill so the process is gone before the next test starts its
            ' own.
            p.Kill()
            p.WaitForExit()
        End Sub
    End Class
End Module
