Imports System.IO
Imports Xunit

''' <summary>
''' The expected texts match what the pnputil program in this document prints and copies for a store
''' named by PNPUTIL_DRIVER_STORE.
''' </summary>
Public Class DriverExporterTests

    <Fact>
    Public Sub ExportCopiesEachPackageAndWritesTheListing()
        Using store As New TempDir(), dest As New TempDir()
            ' Each package is its own folder holding one .inf. The store is read folder by folder,
            ' so two folders give two distinct packages.
            For Each package In {"audio", "red"}
                Directory.CreateDirectory(Path.Combine(store.Path, package))
                File.WriteAllText(Path.Combine(store.Path, package, package & ".inf"), "[Version]")
            Next
            ' The variable is cleared in Finally so later tests, which run one at a time, see no
            ' store.
            Environment.SetEnvironmentVariable("PNPUTIL_DRIVER_STORE", store.Path)
            Dim result As String
            Try
                result = DriverExporter.ExportDrivers(dest.Path)
            Finally
                Environment.SetEnvironmentVariable("PNPUTIL_DRIVER_STORE", Nothing)
            End Try
            ' Two .inf files in two distinct folders give packages.Count = 2, so the final count
            ' line ends in "exportados: 2".
            Assert.Contains("exportados: 2", result)
            Assert.True(File.Exists(Path.Combine(dest.Path, "audio", "audio.inf")))
            Assert.True(File.Exists(Path.Combine(dest.Path, "red", "red.inf")))
            Dim listing As String = File.ReadAllText(Path.Combine(dest.Path, "drivers_listado.txt"))
            Assert.Contains("audio.inf", listing)
            Assert.Contains("red.inf", listing)
        End Using
    End Sub

    <Fact>
    Public Sub FolderThatCannotBeMadeGivesMessage()
        Using tmp As New TempDir()
            ' PathUnderFile puts Drivers under a plain file, where no folder can be made; a
            ' message is expected, not an exception.
            Assert.StartsWith("No se pudo crear la carpeta de drivers: ", DriverExporter.ExportDrivers(tmp.PathUnderFile("Drivers")))
        End Using
    End Sub

End Class
