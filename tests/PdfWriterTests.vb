Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

Public Class PdfWriterTests

    <Fact>
    Public Sub LongTextBreaksPagesWithFootersAndValidXref()
        Using tmp As New TempDir()
            Dim pdf As New PdfWriter()
            pdf.FooterText = "Pie"
            pdf.Title("Título")
            ' The asserts below expect this 100-character line split into 92 and 8 characters, so
            ' one Mono line holds 92 here.
            pdf.Mono(New String("x"c, 100))
            ' Together with the title and the long line, these 60 paragraphs overflow one page.
            ' "/Count 2" expects exactly two pages, each with a "Página n de 2" footer.
            For i As Integer = 1 To 60
                pdf.Paragraph("Línea " & i)
            Next
            Dim file As String = Path.Combine(tmp.Path, "a.pdf")
            pdf.Save(file)
            Dim bytes As Byte() = IO.File.ReadAllBytes(file)
            Dim text As String = Encoding.GetEncoding(28591).GetString(bytes)
            Assert.Contains("/Count 2", text)
            Assert.Contains("(Página 1 de 2) Tj", text)
            Assert.Contains("(Página 2 de 2) Tj", text)
            Assert.Contains("(Pie) Tj", text)
            Assert.Contains("(" & New String("x"c, 92) & ") Tj", text)
            Assert.Contains("(" & New String("x"c, 8) & ") Tj", text)
            ' startxref must hold the offset of the xref keyword, read here as an index into text.
            Dim startxref As Integer = Integer.Parse(Regex.Match(text, "startxref\n(\d+)").Groups(1).Value)
            Assert.Equal("xref", text.Substring(startxref, 4))
            Dim entries = Regex.Matches(text.Substring(startxref), "(\d{10}) 00000 n \n")
            ' Nine in-use entries are expected. Entry n's offset must land exactly on "n 0 obj",
            ' so the objects are numbered 1 to 9 in table order.
            Assert.Equal(9, entries.Count)
            For n As Integer = 1 To entries.Count
                Dim offset As Integer = Integer.Parse(entries(n - 1).Groups(1).Value)
                Assert.Equal(n & " 0 obj", text.Substring(offset, (n & " 0 obj").Length))
            Next
        End Using
    End Sub

End Class
