' Stand-in for the Windows Shell's recycle bin (the Shell.Application COM object) where Windows is
' absent: folder 10 is the freedesktop Trash ($XDG_DATA_HOME/Trash, else ~/.local/share/Trash).
' Only the members that RecycleBinInventory.GetItems calls through reflection.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("Shell.Application")>
Public Class ShellApplication

    ''' <summary>The Trash for 10 (the recycle bin), Nothing for any other folder number.</summary>
    Public Function [Namespace](folder As Object) As Object
        If CInt(folder) <> 10 Then Return Nothing
        Dim dataHome As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
        If String.IsNullOrEmpty(dataHome) Then
            dataHome = Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".local", "share")
        End If
        Return New TrashFolder(Path.Combine(dataHome, "Trash"))
    End Function

End Class

Public Class TrashFolder
    Private ReadOnly _trash As String

    Public Sub New(trash As String)
        _trash = trash
    End Sub

    ''' <summary>The entries under files/, in name order.</summary>
    Public Function Items() As TrashItems
        Dim result As New TrashItems()
        Dim files As String = Path.Combine(_trash, "files")
        If Directory.Exists(files) Then
            Dim entries = Directory.GetFileSystemEntries(files)
            Array.Sort(entries, StringComparer.Ordinal)
            For Each entry In entries
                result.List.Add(New TrashItem(entry, Path.Combine(_trash, "info", Path.GetFileName(entry) & ".trashinfo")))
            Next
        End If
        Return result
    End Function

    ''' <summary>Column 1 is the original folder and column 2 the deletion date; others are "".</summary>
    Public Function GetDetailsOf(item As Object, column As Integer) As String
        Dim ti As TrashItem = CType(item, TrashItem)
        Select Case column
            Case 1
                Return If(ti.OriginalPath Is Nothing, "", Path.GetDirectoryName(ti.OriginalPath))
            Case 2
                Return If(ti.Info("DeletionDate"), "")
            Case Else
                Return ""
        End Select
    End Function
End Class

Public Class TrashItems
    Friend ReadOnly List As New List(Of TrashItem)

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Public Function Item(index As Integer) As TrashItem
        Return List(index)
    End Function
End Class

Public Class TrashItem
    Private ReadOnly _path As String
    Private ReadOnly _info As New Dictionary(Of String, String)

    ''' <summary>Reads the key=value lines of the item's .trashinfo, when there is one.</summary>
    Public Sub New(physicalPath As String, infoPath As String)
        _path = physicalPath
        If File.Exists(infoPath) Then
            For Each line In File.ReadAllLines(infoPath)
                Dim eq As Integer = line.IndexOf("="c)
                If eq > 0 Then _info(line.Substring(0, eq).Trim()) = line.Substring(eq + 1).Trim()
            Next
        End If
    End Sub

    Friend Function Info(key As String) As String
        Dim v As String = Nothing
        _info.TryGetValue(key, v)
        Return v
    End Function

    ''' <summary>The full path the item was deleted from (Path= is percent-encoded), or Nothing.</summary>
    Friend ReadOnly Property OriginalPath As String
        Get
            Dim p As String = Info("Path")
            Return If(p Is Nothing, Nothing, Uri.UnescapeDataString(p))
        End Get
    End Property

    ''' <summary>The name it was deleted under, else the name under files/.</summary>
    Public ReadOnly Property Name As String
        Get
            Return IO.Path.GetFileName(If(OriginalPath, _path))
        End Get
    End Property

    Public ReadOnly Property Path As String
        Get
            Return _path
        End Get
    End Property

    Public ReadOnly Property IsFolder As Boolean
        Get
            Return Directory.Exists(_path)
        End Get
    End Property
End Class
