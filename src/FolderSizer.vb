Imports System.IO

Public Class FolderSizer

    ''' <summary>
    ''' Adds the sizes and the number of the files under the folder, walking its whole tree, to
    ''' totalBytes and fileCount. A file that cannot be read is skipped, and a folder that cannot be
    ''' listed stops that branch only.
    ''' </summary>
    Public Shared Sub QuickMeasure(path As String, ByRef totalBytes As Long, ByRef fileCount As Long)
        Try
            For Each f As String In Directory.GetFiles(path)
                Try
                    totalBytes += New FileInfo(f).Length
                    fileCount += 1
                Catch
                End Try
            Next
            For Each d As String In Directory.GetDirectories(path)
                QuickMeasure(d, totalBytes, fileCount)
            Next
        Catch
        End Try
    End Sub

End Class
