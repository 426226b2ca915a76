Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc
Imports System.Threading

''' <summary>
''' The program's start. The first instance serves an IpcObject; a second launch asks it to open
''' its token view and ends.
''' </summary>
Public Class SoftToken
    Const IPC_PORT As String = "LorviLinSoftToken"
    Const IPC_OBJECT As String = "IpcObject"

    ''' <summary>
    ''' Set when an open request arrives before the tray exists; SoftTokenTray.New reads it.
    ''' </summary>
    Public Shared ipc_tv_open As Boolean = False
    Shared ui As SynchronizationContext = Nothing

    Public Class IpcObject
        Inherits MarshalByRefObject

        Public Sub Open()
            SoftTokenCommon.Log("IPC: Open")
            Dim app As SoftTokenTray = SoftTokenTray.GetInstance()
            If app Is Nothing OrElse ui Is Nothing Then
                ipc_tv_open = True
            Else
                ui.Post(Sub(state) app.OPEN(Me, EventArgs.Empty), Nothing)
            End If
        End Sub

        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function
    End Class

    Public Shared Sub Main()
        Ini.Read()

        Try
            Dim running As IpcObject = Activator.GetObject(GetType(IpcObject), "ipc://" & IPC_PORT & "/" & IPC_OBJECT)
            running.Open()
            Return
        Catch ex As Exception
            ' No running instance: this one serves.
        End Try
        ChannelServices.RegisterChannel(New IpcChannel(IPC_PORT), False)
        RemotingServices.Marshal(New IpcObject(), IPC_OBJECT)

        Dim env As New SoftTokenCommon(New SoftTokenCommonInterfaceWindows())
        Dim app As New SoftTokenTray(env)
        ui = SynchronizationContext.Current
        Application.Run(app)
        app.Tray.Dispose()
    End Sub
End Class
