' Lists the Windows recycle bin's contents through the Shell.Application COM object, reached
' entirely by late-bound reflection calls, and copies them out. GetItems turns each shell item
' into a RecycleItem with display name, storage path, original location, deletion date and size.
' CopyAll creates the destination, copies every item under a numbered name and writes a text index
' whose numbers match those prefixes. Errors never propagate: they are logged, ignored, or turned
' into empty results and zero sizes.
Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Runtime.InteropServices

Public Class RecycleBinInventory

    ''' <summary>
    ''' Shell special-folder value that makes Namespace return the recycle bin.
    ''' </summary>
    Private Const ssfBITBUCKET As Integer = 10

    Public Shared Function GetItems() As List(Of RecycleItem)
        Dim result As New List(Of RecycleItem)
        Dim shellType As Type = Nothing
        Dim shell As Object = Nothing
        Try
            shell = CreateObject("Shell.Application")
            shellType = shell.GetType()
            Dim recFolder As Object = shellType.InvokeMember("Namespace", Reflection.BindingFlags.InvokeMethod, Nothing, shell, New Object() {ssfBITBUCKET})
            ' If the shell can't open the bin, the empty list is returned.
            If recFolder Is Nothing Then Return result
            Dim folderType As Type = recFolder.GetType()
            Dim itemsObj As Object = folderType.InvokeMember("Items", Reflection.BindingFlags.InvokeMethod, Nothing, recFolder, Nothing)
            Dim itemsType As Type = itemsObj.GetType()
            Dim count As Integer = CInt(itemsType.InvokeMember("Count", Reflection.BindingFlags.GetProperty, Nothing, itemsObj, Nothing))
            For i As Integer = 0 To count - 1
                ' A failing item is skipped silently; the rest are still listed.
                Try
                    Dim item As Object = itemsType.InvokeMember("Item", Reflection.BindingFlags.InvokeMethod, Nothing, itemsObj, New Object() {i})
                    Dim itemType As Type = item.GetType()
                    Dim name As String = CStr(itemType.InvokeMember("Name", Reflection.BindingFlags.GetProperty, Nothing, item, Nothing))
                    Dim physPath As String = CStr(itemType.InvokeMember("Path", Reflection.BindingFlags.GetProperty, Nothing, item, Nothing))
                    ' The shell also reports archives such as .zip files as folders; only a real
                    ' directory is copied as one.
                    Dim isFolder As Boolean = CBool(itemType.InvokeMember("IsFolder", Reflection.BindingFlags.GetProperty, Nothing, item, Nothing)) AndAlso Directory.Exists(physPath)
                    ' The shell's name hides known extensions by default; the stored file keeps the
                    ' real one.
                    Dim ext As String = Path.GetExtension(physPath)
                    If Not isFolder AndAlso Not name.EndsWith(ext, StringComparison.OrdinalIgnoreCase) Then name &= ext
                    ' Column 1 is treated as the original folder and column 2 as the deletion
                    ' date; both arrive as display text, empty on failure.
                    Dim originalPath As String = GetDetail(recFolder, folderType, item, 1)
                    Dim deletedDate As String = GetDetail(recFolder, folderType, item, 2)
                    Dim ri As New RecycleItem()
                    ri.Name = name
                    ri.PhysicalPath = physPath
                    ri.IsFolder = isFolder
                    ' For example folder "C:\Docs" and name "a.txt" give "C:\Docs\a.txt"; empty
                    ' when the folder is unknown.
                    ri.OriginalPath = If(String.IsNullOrEmpty(originalPath), "", Path.Combine(originalPath, name))
                    ri.DeletedDate = deletedDate
                    ri.SizeBytes = GetSize(physPath, isFolder)
                    result.Add(ri)
                Catch
                End Try
            Next
        Catch
        Finally
            ' Only the top-level shell object is explicitly released.
            If shell IsNot Nothing AndAlso Marshal.IsComObject(shell) Then
                Try : Marshal.ReleaseComObject(shell) : Catch : End Try
            End If
        End Try
        Return result
    End Function

    Private Shared Function GetDetail(folder As Object, folderType As Type, item As Object, column As Integer) As String
        Try
            Dim v As Object = folderType.InvokeMember("GetDetailsOf", Reflection.BindingFlags.InvokeMethod, Nothing, folder, New Object() {item, column})
            Return If(v Is Nothing, "", v.ToString())
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Folders are sized with FolderSizer.QuickMeasure (its count output is unused) and files by
    ''' their length; any error gives 0.
    ''' </summary>
    Private Shared Function GetSize(physPath As String, isFolder As Boolean) As Long
        Try
            If isFolder Then
                Dim total As Long = 0
                Dim count As Long = 0
                FolderSizer.QuickMeasure(physPath, total, count)
                Return total
            Else
                Return New FileInfo(physPath).Length
            End If
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns total bytes copied, or 0 if the destination folder can't be created.
    ''' </summary>
    Public Shared Function CopyAll(destFolder As String, log As Logger) As Long
        Dim total As Long = 0
        Try
            If Not Directory.Exists(destFolder) Then Directory.CreateDirectory(destFolder)
        Catch
            Return 0
        End Try
        Dim items As List(Of RecycleItem) = GetItems()
        Dim index As Integer = 0
        For Each ri As RecycleItem In items
            index += 1
            Try
                Dim safeName As String = Utils.SanitizeFileName(ri.Name)
                ' The four-digit position prefix, e.g. "0001_foto.jpg", keeps names unique even
                ' when two items share a name.
                Dim dest As String = Path.Combine(destFolder, index.ToString("0000") & "_" & safeName)
                If ri.IsFolder Then
                    total += CopyDirectory(ri.PhysicalPath, dest)
                Else
                    File.Copy(ri.PhysicalPath, dest, True)
                    ' Bytes are counted from the copied file, and the copy overwrites any existing
                    ' target.
                    total += New FileInfo(dest).Length
                End If
                If log IsNot Nothing Then log.Write("Papelera: copiado '" & ri.Name & "'")
            Catch ex As Exception
                ' A failed item is logged and skipped; its number is still used, so later prefixes
                ' still match the index.
                If log IsNot Nothing Then log.WriteError("Papelera '" & ri.Name & "': " & ex.Message)
            End Try
        Next
        ' Generate the recycle bin inventory (index file)
        Try
            Dim idx As New System.Text.StringBuilder()
            idx.AppendLine("Contenido de la papelera de reciclaje")
            idx.AppendLine("=====================================")
            Dim n As Integer = 0
            For Each ri As RecycleItem In items
                n += 1
                ' The index lists the unsanitized name with the same numbering as the copies; it
                ' is written even if some copies failed, and write errors are ignored.
                idx.AppendLine(n.ToString("0000") & "_" & ri.Name)
                idx.AppendLine("   Ruta original: " & ri.OriginalPath)
                idx.AppendLine("   Eliminado:     " & ri.DeletedDate)
                idx.AppendLine("   Tamaño:        " & Utils.FormatBytes(ri.SizeBytes))
                idx.AppendLine()
            Next
            File.WriteAllText(Path.Combine(destFolder, "_indice_papelera.txt"), idx.ToString(), System.Text.Encoding.UTF8)
        Catch
        End Try
        Return total
    End Function

    ''' <summary>
    ''' Recursive copy returning bytes copied; failed files are skipped, and a failure listing a
    ''' directory stops that level but keeps the partial total.
    ''' </summary>
    Private Shared Function CopyDirectory(source As String, dest As String) As Long
        Dim total As Long = 0
        Try
            Directory.CreateDirectory(dest)
            For Each f As String In Directory.GetFiles(source)
                Try
                    Dim target As String = Path.Combine(dest, Path.GetFileName(f))
                    File.Copy(f, target, True)
                    total += New FileInfo(target).Length
                Catch
                End Try
            Next
            For Each d As String In Directory.GetDirectories(source)
                total += CopyDirectory(d, Path.Combine(dest, Path.GetFileName(d)))
            Next
        Catch
        End Try
        Return total
    End Function

End Class
