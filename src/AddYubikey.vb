Imports System.Management
''' <summary>
''' Declares an empty body, so this declaration contributes no members.
''' </summary>
Public Class Addyubikey

End Class
