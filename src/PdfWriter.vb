' Builds a multi-page A4 PDF in memory and writes it to disk without external libraries. Layout
' calls move a baseline cursor down from the top margin. They append text and rule operators to
' the current page's content buffer and open a new page when a block would cross the bottom
' margin. Text width is only estimated from average character widths, and that estimate drives
' word wrapping and footer alignment. Save comes last: it stamps footers on every page, then
' writes the catalog, page tree, three standard fonts and per-page content streams with a
' byte-exact cross-reference table.
Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Text

''' <summary>
''' Generador de PDF mínimo sin dependencias externas.
''' Escribe un PDF válido (PDF 1.4) con la fuente Helvetica estándar
''' (Base14), texto, líneas horizontales y saltos de página, usando
''' codificación WinAnsi (CP1252) para que los acentos en español se
''' vean correctamente.
''' No soporta imágenes ni fuentes embebidas: es para informes de texto.
''' </summary>
Public Class PdfWriter

    ' Tamaño de página A4 en puntos (595 x 842).
    Private Const PageWidth As Single = 595.0F
    Private Const PageHeight As Single = 842.0F
    ''' <summary>
    ''' Margins bound the text area: usable width is 595 - 48 - 48 = 499 points, and the baseline
    ''' runs from 842 - 56 = 786 down to 56.
    ''' </summary>
    Private Const MarginLeft As Single = 48.0F
    Private Const MarginRight As Single = 48.0F
    Private Const MarginTop As Single = 56.0F
    Private Const MarginBottom As Single = 56.0F

    ''' <summary>
    ''' One content-stream buffer per page, in page order; _current is always the last of them and
    ''' the one drawing calls append to.
    ''' </summary>
    Private ReadOnly _pages As New List(Of StringBuilder)
    Private _current As StringBuilder
    ''' <summary>
    ''' Current baseline in PDF user space, where y grows upward, so layout subtracts from it.
    ''' </summary>
    Private _y As Single
    Private _footerText As String = ""

    ''' <summary>
    ''' Printed at the bottom left of every page when Save runs; an empty value leaves only the page
    ''' counter.
    ''' </summary>
    Public Property FooterText As String
        Get
            Return _footerText
        End Get
        Set(value As String)
            _footerText = value
        End Set
    End Property

    Public Sub New()
        ' Opening the first page here means _current is never Nothing when a drawing call arrives.
        NewPage()
    End Sub

    Public Sub NewPage()
        ' Text already written stays on the earlier page; the baseline returns to the top margin.
        _current = New StringBuilder()
        _pages.Add(_current)
        _y = PageHeight - MarginTop
    End Sub

    Private Sub EnsureSpace(needed As Single)
        ' With _y at 70 and 20 points needed, 50 < 56, so a new page starts.
        If (_y - needed) < MarginBottom Then NewPage()
    End Sub

    ''' <summary>Título grande (negrita, tamaño 20).</summary>
    Public Sub Title(text As String)
        ' Space is checked before drawing so the title never starts below the margin; it then
        ' advances 28 points.
        EnsureSpace(30.0F)
        DrawText(text, MarginLeft, _y, 20.0F, True)
        _y -= 28.0F
    End Sub

    ''' <summary>Encabezado de sección con línea inferior.</summary>
    Public Sub Heading(text As String)
        ' Reserves 34 points and uses 26: 8 above the text, 6 down to the rule under it, and 12
        ' below the rule.
        EnsureSpace(34.0F)
        _y -= 8.0F
        DrawText(text, MarginLeft, _y, 13.0F, True)
        _y -= 6.0F
        HLine(_y)
        _y -= 12.0F
    End Sub

    ''' <summary>Subtítulo en negrita sin línea.</summary>
    Public Sub SubHeading(text As String)
        EnsureSpace(20.0F)
        DrawText(text, MarginLeft, _y, 11.0F, True)
        _y -= 16.0F
    End Sub

    ''' <summary>Párrafo de texto normal con ajuste automático de línea.</summary>
    Public Sub Paragraph(text As String, Optional size As Single = 10.0F, Optional indent As Single = 0.0F)
        ' Explicit breaks (CRLF or LF) are honored first, then each piece is word-wrapped; an
        ' empty piece still yields one blank line, so blank input lines keep their spacing.
        If text Is Nothing Then text = ""
        ' At the default size and no indent this is 499 points, about 95 characters at the
        ' estimated 5.2 points each.
        Dim maxWidth As Single = (PageWidth - MarginRight) - MarginLeft - indent
        Dim rawLines = text.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
        For Each raw In rawLines
            For Each line In WrapText(raw, size, maxWidth, False)
                ' Each wrapped line is checked on its own, so a paragraph can continue on the next
                ' page; line pitch is size + 4.
                EnsureSpace(size + 4.0F)
                DrawText(line, MarginLeft + indent, _y, size, False)
                _y -= (size + 4.0F)
            Next
        Next
    End Sub

    ''' <summary>Línea "clave: valor" (la clave en negrita).</summary>
    Public Sub KeyValue(key As String, value As String, Optional size As Single = 10.0F)
        ' Only the first line is checked before the key is drawn; continuation lines are checked
        ' one by one below.
        EnsureSpace(size + 4.0F)
        Dim keyText As String = key + ":  "
        DrawText(keyText, MarginLeft, _y, size, True)
        ' The value column starts after the measured bold key, so wrapped lines align under the
        ' first value line, not under the key.
        Dim keyW As Single = MeasureText(keyText, size, True)
        Dim maxWidth As Single = (PageWidth - MarginRight) - (MarginLeft + keyW)
        Dim lines = WrapText(If(value, ""), size, maxWidth, False)
        If lines.Count = 0 Then lines.Add("")
        DrawText(lines(0), MarginLeft + keyW, _y, size, False)
        _y -= (size + 4.0F)
        For i As Integer = 1 To lines.Count - 1
            EnsureSpace(size + 4.0F)
            DrawText(lines(i), MarginLeft + keyW, _y, size, False)
            _y -= (size + 4.0F)
        Next
    End Sub

    ''' <summary>Línea en tipografía monoespaciada (rutas, tablas), con ajuste de línea.</summary>
    Public Sub Mono(text As String, Optional size As Single = 9.0F)
        If text Is Nothing Then text = ""
        Dim maxWidth As Single = (PageWidth - MarginRight) - MarginLeft
        Dim rawLines = text.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
        For Each raw In rawLines
            ' Uses the Courier width with a tighter pitch of size + 3; since Courier is
            ' fixed-width the estimate matches the drawn width.
            For Each line In WrapText(raw, size, maxWidth, True)
                EnsureSpace(size + 3.0F)
                DrawTextCourier(line, MarginLeft, _y, size)
                _y -= (size + 3.0F)
            Next
        Next
    End Sub

    ''' <summary>Espacio vertical libre.</summary>
    Public Sub Spacer(Optional h As Single = 8.0F)
        ' No space check first: if the baseline lands below the margin, the leftover gap is
        ' dropped and layout resumes at the top of a new page.
        _y -= h
        If _y < MarginBottom Then NewPage()
    End Sub

    Public Sub HLine(y As Single)
        ' Draws a gray rule across the full text width at y without moving the baseline; the
        ' stroke gray is reset to black afterwards.
        _current.Append("0.6 w 0.4 G ")
        _current.Append(F(MarginLeft)).Append(" ").Append(F(y)).Append(" m ")
        _current.Append(F(PageWidth - MarginRight)).Append(" ").Append(F(y)).Append(" l S").Append(vbLf)
        _current.Append("0 G")
        _current.Append(vbLf)
    End Sub

    Private Sub DrawText(text As String, x As Single, y As Single, size As Single, bold As Boolean)
        ' Each call is its own BT/ET text object, so Td positions from the page origin and x, y
        ' are absolute; F1 and F2 are the names Save binds to regular and bold Helvetica.
        Dim font As String = If(bold, "/F2", "/F1")
        _current.Append("BT ").Append(font).Append(" ").Append(F(size)).Append(" Tf ")
        _current.Append(F(x)).Append(" ").Append(F(y)).Append(" Td (")
        _current.Append(EscapePdf(text)).Append(") Tj ET").Append(vbLf)
    End Sub

    Private Sub DrawTextCourier(text As String, x As Single, y As Single, size As Single)
        _current.Append("BT /F3 ").Append(F(size)).Append(" Tf ")
        _current.Append(F(x)).Append(" ").Append(F(y)).Append(" Td (")
        _current.Append(EscapePdf(text)).Append(") Tj ET").Append(vbLf)
    End Sub

    ' Estimación del ancho de un texto con las fuentes estándar Helvetica,
    ' usando la media de anchos de carácter. Suficientemente preciso para el
    ' ajuste de líneas de informes.
    Private Function MeasureText(text As String, size As Single, bold As Boolean) As Single
        ' Width is length × size × an average factor; for example "Hola" at 10 points regular
        ' estimates 4 × 10 × 0.52 = 20.8 points.
        If String.IsNullOrEmpty(text) Then Return 0.0F
        Dim factor As Single = If(bold, 0.56F, 0.52F)
        Return text.Length * size * factor
    End Function

    Private Function MeasureCourier(text As String, size As Single) As Single
        If String.IsNullOrEmpty(text) Then Return 0.0F
        ' Courier glyphs are all 0.6 em wide, so this matches the font for the characters it
        ' covers.
        Return text.Length * size * 0.6F
    End Function

    ' Ajuste de línea por palabras; las palabras más largas que el ancho
    ' disponible se dividen carácter a carácter.
    Private Function WrapText(text As String, size As Single, maxWidth As Single, mono As Boolean) As List(Of String)
        Dim lines As New List(Of String)
        If text Is Nothing Then text = ""
        If text.Length = 0 Then
            lines.Add("")
            Return lines
        End If
        ' Splitting on single spaces turns runs of spaces into empty words, which survive inside a
        ' line. Trace at size 10, max 50: "uno dos" measures 36.4 and fits; adding "tres" gives
        ' 62.4, so "uno dos" is emitted and "tres" starts the next line.
        Dim words = text.Split(New Char() {" "c})
        Dim current As New StringBuilder()
        For Each w In words
            Dim candidate As String = If(current.Length = 0, w, current.ToString() + " " + w)
            Dim width As Single = If(mono, MeasureCourier(candidate, size), MeasureText(candidate, size, False))
            ' A line that holds something is emitted first, so a line is never emitted empty.
            If width > maxWidth Then
                If current.Length > 0 Then lines.Add(current.ToString())
                current.Clear()
                Dim wWidth As Single = If(mono, MeasureCourier(w, size), MeasureText(w, size, False))
                If wWidth > maxWidth Then
                    ' Only a word wider than a whole line is cut; all pieces but the last become
                    ' lines, and the last stays open so following words can join it.
                    Dim parts = HardSplit(w, size, maxWidth, mono)
                    For i As Integer = 0 To parts.Count - 2
                        lines.Add(parts(i))
                    Next
                    current.Append(parts(parts.Count - 1))
                Else
                    current.Append(w)
                End If
            Else
                If current.Length = 0 Then
                    current.Append(w)
                Else
                    current.Append(" ").Append(w)
                End If
            End If
        Next
        If current.Length > 0 Then lines.Add(current.ToString())
        If lines.Count = 0 Then lines.Add("")
        Return lines
    End Function

    ''' <summary>
    ''' Grows a piece one character at a time and, once it exceeds the width, moves the last
    ''' character into a new piece; each piece keeps at least one character. Example at size 10, max
    ''' 20, 5.2 points per character: "abcdefg" becomes "abc", "def", "g".
    ''' </summary>
    Private Function HardSplit(word As String, size As Single, maxWidth As Single, mono As Boolean) As List(Of String)
        Dim parts As New List(Of String)
        Dim cur As New StringBuilder()
        For Each ch In word
            cur.Append(ch)
            Dim width As Single = If(mono, MeasureCourier(cur.ToString(), size), MeasureText(cur.ToString(), size, False))
            If width > maxWidth AndAlso cur.Length > 1 Then
                Dim last As Char = cur(cur.Length - 1)
                cur.Remove(cur.Length - 1, 1)
                parts.Add(cur.ToString())
                cur.Clear()
                cur.Append(last)
            End If
        Next
        parts.Add(cur.ToString())
        Return parts
    End Function

    Private Function F(v As Single) As String
        ' Invariant culture keeps the decimal separator a dot in Spanish locales, as PDF syntax
        ' requires; at most two decimals, so 786 prints as "786".
        Return v.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function EscapePdf(text As String) As String
        If text Is Nothing Then Return ""
        Dim sb As New StringBuilder(text.Length + 8)
        For Each c In text
            ' Text is written as a parenthesized literal string, so backslash and parentheses need
            ' escaping; breaks are dropped because one Tj draws one line.
            Select Case c
                Case "\"c
                    sb.Append("\\")
                Case "("c
                    sb.Append("\(")
                Case ")"c
                    sb.Append("\)")
                Case ControlChars.Cr
                    ' retorno de carro ignorado
                Case ControlChars.Lf
                    ' salto de línea ignorado
                Case ControlChars.Tab
                    sb.Append("    ")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function

    Private Sub StampFooters()
        ' Runs at save time, when the page count is final. Each page gets a rule at 42 and text at
        ' 30; the counter is right-aligned by estimate, e.g. "Página 1 de 3" at 8 points is 54.08
        ' wide and starts at 492.92.
        Dim totalPages As Integer = _pages.Count
        For i As Integer = 0 To totalPages - 1
            Dim sb As StringBuilder = _pages(i)
            Dim leftText As String = _footerText
            Dim rightText As String = String.Format("Página {0} de {1}", i + 1, totalPages)
            sb.Append("0.5 w 0.6 G ").Append(F(MarginLeft)).Append(" ").Append(F(MarginBottom - 14)).Append(" m ")
            sb.Append(F(PageWidth - MarginRight)).Append(" ").Append(F(MarginBottom - 14)).Append(" l S 0 G").Append(vbLf)
            If Not String.IsNullOrEmpty(leftText) Then
                sb.Append("BT /F1 8 Tf ").Append(F(MarginLeft)).Append(" ").Append(F(MarginBottom - 26))
                sb.Append(" Td (").Append(EscapePdf(leftText)).Append(") Tj ET").Append(vbLf)
            End If
            Dim w As Single = MeasureText(rightText, 8.0F, False)
            sb.Append("BT /F1 8 Tf ").Append(F(PageWidth - MarginRight - w)).Append(" ").Append(F(MarginBottom - 26))
            sb.Append(" Td (").Append(EscapePdf(rightText)).Append(") Tj ET").Append(vbLf)
        Next
    End Sub

    ''' <summary>Escribe el PDF completo en disco.</summary>
    Public Sub Save(path As String)
        ' Footers are appended to the page buffers before they are encoded.
        StampFooters()
        Dim objects As New List(Of Byte())
        ' Índices de objeto (1-based, formato PDF):
        ' 1 Catalog, 2 Pages, 3 Font Helvetica, 4 Font Bold, 5 Font Courier
        ' Por cada página: 1 objeto Page + 1 objeto Contents (stream).
        Dim numPages As Integer = _pages.Count
        Dim idxStartPages As Integer = 6
        Dim pageIds As New List(Of Integer)
        Dim contentIds As New List(Of Integer)
        ' Page p gets Page object 6 + 2p and content stream 7 + 2p, so two pages use objects 6 to
        ' 9 and totalObjs is 9.
        Dim nextId As Integer = idxStartPages
        For p As Integer = 0 To numPages - 1
            pageIds.Add(nextId)
            nextId += 1
            contentIds.Add(nextId)
            nextId += 1
        Next
        Dim totalObjs As Integer = nextId - 1
        Dim kidsSb As New StringBuilder()
        For Each pid In pageIds
            kidsSb.Append(pid).Append(" 0 R ")
        Next
        Dim objDefs As New Dictionary(Of Integer, Byte())
        objDefs(1) = Enc("<< /Type /Catalog /Pages 2 0 R >>")
        ' Kids lists page references in page order, which sets the document's page order.
        objDefs(2) = Enc("<< /Type /Pages /Count " & numPages & " /Kids [ " & kidsSb.ToString().Trim() & " ] >>")
        objDefs(3) = Enc("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
        objDefs(4) = Enc("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica-Bold /Encoding /WinAnsiEncoding >>")
        objDefs(5) = Enc("<< /Type /Font /Subtype /Type1 /BaseFont /Courier /Encoding /WinAnsiEncoding >>")
        For p As Integer = 0 To numPages - 1
            Dim pid As Integer = pageIds(p)
            Dim cid As Integer = contentIds(p)
            Dim pageDict As String = "<< /Type /Page /Parent 2 0 R " &
                "/MediaBox [0 0 " & F(PageWidth) & " " & F(PageHeight) & "] " &
                "/Resources << /Font << /F1 3 0 R /F2 4 0 R /F3 5 0 R >> >> " &
                "/Contents " & cid & " 0 R >>"
            objDefs(pid) = Enc(pageDict)
            ' Encoded as code page 1252 to match the fonts' WinAnsiEncoding; /Length comes from
            ' these bytes, and the newline before endstream is not counted.
            Dim content As Byte() = EncWinAnsi(_pages(p).ToString())
            Dim streamHeader As Byte() = Enc("<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf)
            Dim streamFooter As Byte() = Enc(vbLf & "endstream")
            objDefs(cid) = Concat(streamHeader, content, streamFooter)
        Next
        Using fs As New FileStream(path, FileMode.Create, FileAccess.Write)
            ' Indexed by object number; slot 0 stays unused because object 0 is the free entry of
            ' the xref.
            Dim offsets(totalObjs) As Long
            WriteAscii(fs, "%PDF-1.4" & vbLf)
            ' This second header line, mostly bytes above 127, follows the PDF convention that
            ' marks the file as binary.
            fs.WriteByte(&H25) : fs.WriteByte(&HE2) : fs.WriteByte(&HE3) : fs.WriteByte(&HCF) : fs.WriteByte(&HD3)
            WriteAscii(fs, vbLf)
            For i As Integer = 1 To totalObjs
                ' Objects are written in numeric order and each offset is taken just before its
                ' header, so offsets line up with the xref rows.
                offsets(i) = fs.Position
                WriteAscii(fs, i & " 0 obj" & vbLf)
                Dim d As Byte() = objDefs(i)
                fs.Write(d, 0, d.Length)
                WriteAscii(fs, vbLf & "endobj" & vbLf)
            Next
            Dim xrefPos As Long = fs.Position
            WriteAscii(fs, "xref" & vbLf)
            WriteAscii(fs, "0 " & (totalObjs + 1) & vbLf)
            ' Each xref row is exactly 20 bytes: 10-digit offset, space, 5-digit generation,
            ' space, type, space and LF.
            WriteAscii(fs, "0000000000 65535 f " & vbLf)
            For i As Integer = 1 To totalObjs
                WriteAscii(fs, offsets(i).ToString("0000000000") & " 00000 n " & vbLf)
            Next
            WriteAscii(fs, "trailer" & vbLf)
            ' /Size counts object 0 too, hence totalObjs + 1.
            WriteAscii(fs, "<< /Size " & (totalObjs + 1) & " /Root 1 0 R >>" & vbLf)
            WriteAscii(fs, "startxref" & vbLf)
            ' Byte position of the xref keyword, so readers can locate the table from the end of
            ' the file.
            WriteAscii(fs, xrefPos.ToString() & vbLf)
            WriteAscii(fs, "%%EOF")
        End Using
    End Sub

    Private Shared Function Enc(s As String) As Byte()
        Return Encoding.ASCII.GetBytes(s)
    End Function

    Private Shared Function EncWinAnsi(s As String) As Byte()
        Try
            ' Without code page 1252 the content falls back to ASCII, which turns non-ASCII
            ' characters into '?'.
            Return Encoding.GetEncoding(1252).GetBytes(s)
        Catch
            Return Encoding.ASCII.GetBytes(s)
        End Try
    End Function

    Private Shared Function Concat(ParamArray arrays As Byte()()) As Byte()
        ' Copies the arrays back to back into one buffer sized to their summed lengths.
        Dim total As Integer = 0
        For Each a In arrays
            total += a.Length
        Next
        Dim result(total - 1) As Byte
        Dim offset As Integer = 0
        For Each a In arrays
            Array.Copy(a, 0, result, offset, a.Length)
            offset += a.Length
        Next
        Return result
    End Function

    Private Shared Sub WriteAscii(fs As FileStream, s As String)
        ' Writes straight to the stream, so fs.Position stays an exact byte offset for the xref.
        Dim b As Byte() = Encoding.ASCII.GetBytes(s)
        fs.Write(b, 0, b.Length)
    End Sub

End Class
