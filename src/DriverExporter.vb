Imports System.IO

Public Class DriverExporter
    ''' <summary>
    ''' Returns pnputil's output with any notes added. If the folder cannot be created, it returns a
    ''' message instead of throwing.
    ''' </summary>
    Public Shared Function ExportDrivers(destFolder As String) As String
        Try
            If Not Directory.Exists(destFolder) Then Directory.CreateDirectory(destFolder)
        Catch ex As Exception
            Return "No se pudo crear la carpeta de drivers: " & ex.Message
        End Try
        ' Usamos 'Utils.RunConsole' para capturar la salida de pnputil.
        Dim outText As String = Utils.RunConsole("pnputil.exe", $"/export-driver * ""{destFolder}""", 600000)
        ' Si no es reconocido, guardamos el listado con /enum-drivers.
        If outText.IndexOf("export-driver", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso outText.IndexOf("no es reconocido", StringComparison.OrdinalIgnoreCase) >= 0 Then
            ' Algunas versiones solo soportan /enum-drivers.
            Dim enumOut As String = Utils.RunConsole("pnputil.exe", "/enum-drivers", 120000)
            File.WriteAllText(Path.Combine(destFolder, "drivers_listado.txt"), enumOut)
            outText &= Environment.NewLine & "Esta versión de pnputil no soporta /export-driver. Se guardó el listado de drivers en 'drivers_listado.txt'."
        End If
        ' Siempre guardamos un listado de drivers instalados como complemento.
        Try
            ' This runs in every case and overwrites any listing written above.
            Dim enumAlways As String = Utils.RunConsole("pnputil.exe", "/enum-drivers", 120000)
            File.WriteAllText(Path.Combine(destFolder, "drivers_listado.txt"), enumAlways)
        Catch
        End Try
        Return outText
    End Function
End Class
