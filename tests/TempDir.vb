Imports System.IO
Imports Xunit

' The tests change environment variables and the registry, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A new folder under the system's temporary folder, deleted on Dispose.</summary>
Public Class TempDir
    Implements IDisposable

    Public ReadOnly Property Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "damtest_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Path)
    End Sub

    ''' <summary>A path under a plain file, where no folder can be made.</summary>
    Public Function PathUnderFile(name As String) As String
        Dim blocker As String = IO.Path.Combine(Path, "archivo")
        File.WriteAllText(blocker, "x")
        Return IO.Path.Combine(blocker, name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try : Directory.Delete(Path, True) : Catch : End Try
    End Sub
End Class
