''' <summary>
''' Plain data record: original and physical path, name, byte size, deletion-date text, folder flag.
''' </summary>
Public Class RecycleItem
    Public Property OriginalPath As String
    Public Property Name As String
    Public Property SizeBytes As Long
    Public Property DeletedDate As String
    Public Property PhysicalPath As String
    Public Property IsFolder As Boolean
End Class
