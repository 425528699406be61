Imports System.IO
Imports Xunit

Public Class StartTests

    <Fact>
    Public Sub NoDestinationGivesUsageAndExitOne()
        Assert.Equal(1, Program.Main(New String() {}))
    End Sub

    <Fact>
    Public Sub RunIntoFolderWritesLogPdfDriversAndRecycleBin()
        Using dest As New TempDir(), trash As New TempDir()
            ' The Trash lookup is pointed at an empty temporary folder, so the run does not copy
            ' the user's real Trash. An index file is still expected.
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", trash.Path)
            Try
                Assert.Equal(0, Program.Main(New String() {dest.Path}))
            Finally
                Environment.SetEnvironmentVariable("XDG_DATA_HOME", Nothing)
            End Try
            Dim root As String = Path.Combine(dest.Path, Utils.GetMachineTag())
            Assert.Contains("Espacio libre en destino", File.ReadAllText(Path.Combine(root, "DamBackup.log")))
            Assert.StartsWith("%PDF-1.4", File.ReadAllText(Path.Combine(root, "Inventario.pdf")))
            ' The drivers listing is expected even though this test sets no driver store.
            Assert.True(File.Exists(Path.Combine(root, "Drivers", "drivers_listado.txt")))
            Assert.True(File.Exists(Path.Combine(root, "Papelera", "_indice_papelera.txt")))
        End Using
    End Sub

End Class
