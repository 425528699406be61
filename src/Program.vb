Imports System.IO

Public Module Program

    ''' <summary>
    ''' Backs the machine up into &lt;destino&gt;/&lt;MachineTag&gt;: the log, the inventory PDF, the
    ''' drivers and the recycle bin. Returns 1 when no destination is given, else 0.
    ''' </summary>
    Function Main(args As String()) As Integer
        ' An empty first argument counts as missing too, and the check comes before the Logger is
        ' made, so nothing is created or written on this path.
        If args.Length = 0 OrElse String.IsNullOrEmpty(args(0)) Then
            Console.WriteLine("Uso: DamBackup.exe <carpeta de destino>")
            Return 1
        End If
        ' Every output goes under a per-machine subfolder of the given folder. StartTests rebuilds
        ' the same path with Utils.GetMachineTag() to find the files, so both must keep agreeing.
        Dim dest As String = Path.Combine(args(0), Utils.GetMachineTag())
        Dim log As New Logger(Path.Combine(dest, "DamBackup.log"))
        ' Each logged line is also echoed to the console. LoggerTests shows the event carries
        ' exactly the line written to the file, timestamp included.
        AddHandler log.LineWritten, AddressOf Console.WriteLine
        log.Write("Copia de seguridad en " & dest)
        ' The previous Write has already made dest, since LoggerTests shows the logger creates a
        ' missing folder. A path whose space cannot be read gives -1, which FormatBytes prints as
        ' N/D.
        log.Write("Espacio libre en destino: " & Utils.FormatBytes(Utils.GetFreeSpace(dest)))
        If Not Utils.IsAdministrator() Then log.Write("AVISO: sin privilegios de administrador, puede faltar información.")

        WriteInventory(SystemInventory.Collect(), Path.Combine(dest, "Inventario.pdf"))
        log.Write("Inventario guardado en Inventario.pdf")
        ' ExportDrivers hands back a message instead of throwing, even when its folder cannot be
        ' made, so the result is logged as is.
        log.Write(DriverExporter.ExportDrivers(Path.Combine(dest, "Drivers")))
        ' Gives back the bytes copied, 0 when the destination cannot be made. RecycleBinTests
        ' passes Nothing here, so a missing logger is accepted.
        Dim copied As Long = RecycleBinInventory.CopyAll(Path.Combine(dest, "Papelera"), log)
        log.Write("Papelera: " & Utils.FormatBytes(copied) & " copiados")
        ' The exit code is 0 whenever a destination was given; driver or recycle bin problems show
        ' up only in the log.
        Return 0
    End Function

    Private Sub WriteInventory(inv As SystemInventory, pdfPath As String)
        Dim pdf As New PdfWriter()
        pdf.Title("Inventario del equipo")
        pdf.KeyValue("Equipo", inv.MachineName)
        pdf.KeyValue("Usuario", inv.UserName)
        pdf.KeyValue("Sistema operativo", inv.OsCaption)
        pdf.KeyValue("Versión", inv.OsVersion)
        pdf.KeyValue("Arquitectura", inv.OsArchitecture)
        pdf.KeyValue("Fecha de instalación", inv.InstallDate)
        pdf.KeyValue("Fabricante", inv.Manufacturer)
        pdf.KeyValue("Modelo", inv.Model)
        pdf.KeyValue("CPU", inv.Cpu)
        pdf.KeyValue("RAM", Utils.BytesToGB(inv.RamBytes) & " GB")
        pdf.Heading("Unidades")
        For Each v As VolumeInfo In inv.Volumes
            ' Letter and label are left-aligned in 16 characters, the file system in 8 and the
            ' total in 11, so the columns line up in the monospaced font. A longer value pushes
            ' the later columns right rather than being cut. PdfWriterTests shows a Mono line over
            ' 92 characters wraps.
            pdf.Mono(String.Format("{0,-16} {1,-16} {2,-8} total {3,-11} libre {4}",
                                   v.Letter, v.Label, v.FileSystem, Utils.FormatBytes(v.TotalBytes), Utils.FormatBytes(v.FreeBytes)))
        Next
        pdf.Heading("Programas instalados")
        For Each p As InstalledProgram In inv.Programs
            ' Version and Publisher may be Nothing. Concatenating Nothing with & yields an empty
            ' string, so such a line just ends in blank separators.
            pdf.Paragraph(p.Name & "  " & p.Version & "  " & p.Publisher)
        Next
        ' The footer text is set before Save, and PdfWriterTests finds it on each page. The
        ' timestamp is local time at the moment of writing.
        pdf.FooterText = "DamBackup - " & inv.MachineName & " - " & Date.Now.ToString("yyyy-MM-dd HH:mm")
        pdf.Save(pdfPath)
    End Sub

End Module
