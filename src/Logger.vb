' Records timestamped messages by appending each line to an in-memory buffer and to a UTF-8 file,
' then raising an event with the line. The constructor stores the path and tries to create its
' folder, Write does the work under a lock, and WriteError reuses Write with a prefix.
Imports System.IO
Imports System.Text

Public Class Logger

    Private ReadOnly _path As String
    Private ReadOnly _lock As New Object()
    Private ReadOnly _sb As New StringBuilder()

    ' Evento que se dispara con cada línea escrita
    Public Event LineWritten(line As String)

    Public Sub New(logPath As String)
        _path = logPath
        Try
            Dim dir = Path.GetDirectoryName(logPath)
            If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then
                Directory.CreateDirectory(dir)
            End If
        Catch
        End Try
    End Sub

    Public Sub Write(message As String)
        Dim line = $"[{Date.Now:yyyy-MM-dd HH:mm:ss}] {message}"
        SyncLock _lock
            _sb.AppendLine(line)
            Try
                File.AppendAllText(_path, line & Environment.NewLine, Encoding.UTF8)
            Catch
            End Try
        End SyncLock
        ' Raised after the lock is released, so event handlers run without blocking other threads
        ' that are writing.
        RaiseEvent LineWritten(line)
    End Sub

    Public Sub WriteError(message As String)
        Write("ERROR: " & message)
    End Sub

    Public ReadOnly Property FilePath As String
        Get
            Return _path
        End Get
    End Property

End Class
