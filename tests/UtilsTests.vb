Imports Xunit

Public Class UtilsTests

    <Fact>
    Public Sub FormatBytesUnits()
        Assert.Equal("N/D", Utils.FormatBytes(-1))
        Assert.Equal("500 B", Utils.FormatBytes(500))
        ' 1536 / 1024 = 1.5, shown with two decimals as "1.50 KB"; 500 stays below 1024 and is
        ' printed as bytes.
        Assert.Equal("1.50 KB", Utils.FormatBytes(1536))
    End Sub

    <Fact>
    Public Sub SanitizeFileNameReplacesInvalidCharacters()
        ' An empty name gets the default "sin_nombre", and "/" becomes "_".
        Assert.Equal("sin_nombre", Utils.SanitizeFileName(""))
        Assert.Equal("a_b", Utils.SanitizeFileName("a/b"))
    End Sub

    <Fact>
    Public Sub GetFreeSpaceOfBadPathIsMinusOne()
        Assert.Equal(-1L, Utils.GetFreeSpace(""))
    End Sub

    <Fact>
    Public Sub RunConsoleOnMissingProgramReturnsError()
        ' A program that cannot be started gives a string starting with "[Error al ejecutar
        ' <program> <args>]: " rather than an exception.
        Assert.StartsWith("[Error al ejecutar no_existe_damtest.exe /x]: ", Utils.RunConsole("no_existe_damtest.exe", "/x"))
    End Sub

End Class
