Imports System.IO
Imports Xunit

Public Class LoggerTests

    <Fact>
    Public Sub LinesGoToFileAndEvent()
        Using tmp As New TempDir()
            ' The "sub" folder does not exist yet, so this also covers the logger creating it on
            ' first write.
            Dim log As New Logger(Path.Combine(tmp.Path, "sub", "DamBackup.log"))
            Dim raised As New List(Of String)
            AddHandler log.LineWritten, Sub(line) raised.Add(line)
            log.Write("hola")
            log.WriteError("fallo")
            Dim lines = File.ReadAllLines(log.FilePath)
            ' Comparing the raised lines with the file lines shows each event line equals the file
            ' line, in the same order.
            Assert.Equal(raised, lines)
            Assert.Matches("^\[\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\] hola$", lines(0))
            ' WriteError uses the same "[timestamp] " prefix and puts "ERROR: " before the text.
            Assert.EndsWith("] ERROR: fallo", lines(1))
        End Using
    End Sub

End Class
