''' <summary>
''' One entry of the Uninstall keys. Version and Publisher are Nothing when the key has no such value.
''' </summary>
Public Class InstalledProgram
    Public Property Name As String
    Public Property Version As String
    Public Property Publisher As String
End Class
