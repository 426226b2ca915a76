Imports System.Management
Public Class SoftTokenForm

    ''' <summary>
    ''' Does nothing beyond the implicit MyBase.New() call VB inserts.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
