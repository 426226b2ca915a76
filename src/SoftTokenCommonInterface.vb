''' <summary>
''' What SoftTokenCommon needs from the platform: token storage, the device id that keys the
''' sealing, the log, and the colour tables of the token view.
''' </summary>
Public Interface SoftTokenCommonInterface
    Function ReadToken(index As Integer, ByRef desc As String, ByRef seed As String, ByRef period As Integer) As Boolean
    Function WriteToken(index As Integer, wdesc As String, wseed32 As String, period As Integer) As Boolean
    Function DeleteToken(index As Integer) As Boolean
    Function GetDeviceId() As UInteger
    Sub log(message As String)
    Sub initCountdownColor(index As Integer, r As Double, g As Double, b As Double)
    Sub initPasscodeColor(index As Integer, r As Double, g As Double, b As Double)
End Interface
