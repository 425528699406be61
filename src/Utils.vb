' Collects independent helpers: readable byte sizes, an administrator check, running a console
' program and capturing its output, folder lookup, file-name cleanup, a machine-plus-user tag and
' free disk space. Several helpers catch exceptions and return a fallback instead of throwing,
' such as False, an empty string, -1 or an error text. GetMachineTag builds on SanitizeFileName.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Principal

Public Module Utils

    ' ----------------------------------------------------------------
    ' Formatea bytes en KB / MB / GB / TB
    ' ----------------------------------------------------------------
    Public Function FormatBytes(bytes As Long) As String
        ' Negative input, such as the -1 that GetFreeSpace returns on failure, gives "N/D" instead
        ' of a size.
        If bytes < 0 Then Return "N/D"
        Dim sizes() As String = {"B", "KB", "MB", "GB", "TB", "PB"}
        Dim dValue As Double = CDbl(bytes)
        Dim idx As Integer = 0
        ' Divides by 1024 until the value is under 1024 or the last unit, PB, is reached. For
        ' example, 1536 becomes 1.5 at index 1 and prints "1.50 KB", while 1000 stays at index 0
        ' and prints "1000 B" with no decimals.
        Do While dValue >= 1024 AndAlso idx < sizes.Length - 1
            dValue /= 1024.0
            idx += 1
        Loop
        Return If(idx = 0, $"{dValue:0} {sizes(idx)}", $"{dValue:0.00} {sizes(idx)}")
    End Function

    Public Function BytesToGB(bytes As Long) As Double
        ' 1073741824 is 1024³, so 2147483648 bytes gives 2.0 and the result is rounded to two
        ' decimals.
        Return Math.Round(bytes / 1073741824.0, 2)
    End Function

    ' ----------------------------------------------------------------
    ' Verifica si se ejecuta con privilegios de administrador
    ' ----------------------------------------------------------------
    Public Function IsAdministrator() As Boolean
        Try
            Dim id = WindowsIdentity.GetCurrent()
            Dim prin = New WindowsPrincipal(id)
            Return prin.IsInRole(WindowsBuiltInRole.Administrator)
        Catch
            Return False
        End Try
    End Function

    ' ----------------------------------------------------------------
    ' Ejecuta un proceso de consola y devuelve stdout+stderr
    ' ----------------------------------------------------------------
    Public Function RunConsole(fileName As String, arguments As String,
                                Optional timeoutMs As Integer = 120000) As String
        Dim output = New Text.StringBuilder()
        Try
            Dim psi = New ProcessStartInfo() With {
                .FileName = fileName,
                .Arguments = arguments,
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True
            }
            ' Usar la codificación de la consola para leer la salida
            Try
                ' Redirected output is decoded with the console's code page. If that lookup fails,
                ' the encodings of ProcessStartInfo stay unchanged.
                psi.StandardOutputEncoding = Text.Encoding.GetEncoding(Console.OutputEncoding.CodePage)
                psi.StandardErrorEncoding = Text.Encoding.GetEncoding(Console.OutputEncoding.CodePage)
            Catch
            End Try

            Using p = New Process()
                p.StartInfo = psi
                p.Start()
                ' Both streams start reading before the wait, so a child that fills one pipe can't
                ' stall WaitForExit while the other pipe goes unread.
                Dim stdout = p.StandardOutput.ReadToEndAsync()
                Dim stderr = p.StandardError.ReadToEndAsync()
                ' On timeout the process is killed and any kill failure is ignored. The Result
                ' calls below then wait for both streams to close.
                If Not p.WaitForExit(timeoutMs) Then
                    Try : p.Kill() : Catch : End Try
                End If
                ' Stderr goes after all of stdout, on a new line and only when it isn't blank, so
                ' the two are not interleaved as produced.
                output.Append(stdout.Result)
                Dim err = stderr.Result
                If Not String.IsNullOrWhiteSpace(err) Then
                    output.AppendLine()
                    output.Append(err)
                End If
            End Using
        Catch ex As Exception
            ' A failure such as a missing executable is returned as bracketed text, so callers get
            ' it as an ordinary string.
            output.AppendLine("[Error al ejecutar " & fileName & " " & arguments & "]: " & ex.Message)
        End Try
        Return output.ToString()
    End Function

    ' ----------------------------------------------------------------
    ' Rutas útiles
    ' ----------------------------------------------------------------
    Public Function GetSpecialFolder(folder As Environment.SpecialFolder) As String
        Try
            Return Environment.GetFolderPath(folder)
        Catch
            Return String.Empty
        End Try
    End Function

    ' ----------------------------------------------------------------
    ' Sanitizar un nombre para carpeta (retirar caracteres inválidos)
    ' ----------------------------------------------------------------
    Public Function SanitizeFileName(name As String) As String
        If String.IsNullOrEmpty(name) Then Return "sin_nombre"
        Dim invalid = Path.GetInvalidFileNameChars()
        ' Each invalid character becomes an underscore, so "a/b" gives "a_b".
        For Each c As Char In invalid
            name = name.Replace(c, "_"c)
        Next
        Return name
    End Function

    ' ----------------------------------------------------------------
    ' Obtener nombre de la máquina + usuario para organizar destinos
    ' ----------------------------------------------------------------
    Public Function GetMachineTag() As String
        Dim compName As String = ""
        Dim userName As String = ""
        ' Each part falls back to empty on failure, so the worst case is the tag "_".
        Try : compName = Environment.MachineName : Catch : End Try
        Try : userName = Environment.UserName : Catch : End Try
        Return SanitizeFileName(compName & "_" & userName)
    End Function

    ' ----------------------------------------------------------------
    ' Espacio libre de la unidad (bytes) asociada a la ruta indicada.
    ' Devuelve -1 si no puede determinarse.
    ' ----------------------------------------------------------------
    Public Function GetFreeSpace(anyPath As String) As Long
        Try
            ' GetFullPath resolves relative paths against the current directory before the root is
            ' taken. Any failure, such as an invalid path or an unready drive, returns -1.
            Dim root = Path.GetPathRoot(Path.GetFullPath(anyPath))
            Dim di = New DriveInfo(root)
            Return di.AvailableFreeSpace
        Catch
            Return -1L
        End Try
    End Function

End Module
