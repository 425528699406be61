''' <summary>
''' One ready fixed or removable drive. The sizes are in bytes.
''' </summary>
Public Class VolumeInfo
    Public Property Letter As String
    Public Property Label As String
    Public Property FileSystem As String
    Public Property TotalBytes As Long
    Public Property FreeBytes As Long
End Class
