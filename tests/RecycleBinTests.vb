Imports System.IO
Imports Xunit

Public Class RecycleBinTests

    <Fact>
    Public Sub CopyAllCopiesFileAndFolderAndWritesIndex()
        ' Pointing XDG_DATA_HOME at data makes the Trash lookup land on data/Trash, with entries
        ' under files/ and metadata under info/. Each metadata file is named after its entry plus
        ' ".trashinfo".
        Using data As New TempDir(), dest As New TempDir()
            Dim trash As String = Path.Combine(data.Path, "Trash")
            Directory.CreateDirectory(Path.Combine(trash, "files", "fotos"))
            Directory.CreateDirectory(Path.Combine(trash, "info"))
            File.WriteAllText(Path.Combine(trash, "files", "fotos", "a.jpg"), "123")
            File.WriteAllText(Path.Combine(trash, "files", "fotos", "b.jpg"), "4567")
            File.WriteAllText(Path.Combine(trash, "info", "fotos.trashinfo"), "[Trash Info]" & vbLf & "Path=/home/ana/fotos" & vbLf & "DeletionDate=2026-11-02T09:15:00")
            File.WriteAllText(Path.Combine(trash, "files", "nota.txt"), "hola")
            ' Path= is percent-encoded; the index is expected to show %20 decoded to a space.
            File.WriteAllText(Path.Combine(trash, "info", "nota.txt.trashinfo"), "[Trash Info]" & vbLf & "Path=/home/ana/mis%20docs/nota.txt" & vbLf & "DeletionDate=2026-11-03T18:00:00")
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", data.Path)
            Dim total As Long
            Try
                total = RecycleBinInventory.CopyAll(dest.Path, Nothing)
            Finally
                Environment.SetEnvironmentVariable("XDG_DATA_HOME", Nothing)
            End Try
            ' 3 + 4 bytes inside the fotos folder plus 4 in nota.txt gives 11. A folder entry
            ' counts the sizes of its files.
            Assert.Equal(11L, total)
            ' Items are numbered from 0001 in ordinal name order ("fotos" before "nota.txt"). The
            ' number prefixes the original name, so two entries with the same name still get
            ' distinct targets.
            Assert.Equal("4567", File.ReadAllText(Path.Combine(dest.Path, "0001_fotos", "b.jpg")))
            Assert.Equal("hola", File.ReadAllText(Path.Combine(dest.Path, "0002_nota.txt")))
            Dim index As String = File.ReadAllText(Path.Combine(dest.Path, "_indice_papelera.txt"))
            ' The folder's size, 3 + 4 = 7, stays below 1024, so FormatBytes prints plain bytes,
            ' as UtilsTests shows for 500.
            Assert.Contains("0001_fotos" & Environment.NewLine & "   Ruta original: /home/ana/fotos" & Environment.NewLine &
                            "   Eliminado:     2026-11-02T09:15:00" & Environment.NewLine & "   Tamaño:        7 B", index)
            Assert.Contains("0002_nota.txt" & Environment.NewLine & "   Ruta original: /home/ana/mis docs/nota.txt", index)
        End Using
    End Sub

    <Fact>
    Public Sub DestinationThatCannotBeMadeCopiesNothing()
        Using tmp As New TempDir()
            ' An uncreatable destination yields 0 and no exception.
            Assert.Equal(0L, RecycleBinInventory.CopyAll(tmp.PathUnderFile("Papelera"), Nothing))
        End Using
    End Sub

End Class
