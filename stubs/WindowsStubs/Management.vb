' Stand-in for WMI (System.Management) where Windows is absent. It answers the three queries that
' SystemInventory makes (Win32_OperatingSystem, Win32_ComputerSystem, Win32_Processor) from this
' machine's own files; a value whose source is missing is Nothing.
Imports System.IO

Namespace System.Management

    Public Class ManagementObjectSearcher
        Implements IDisposable

        Private ReadOnly _className As String

        ''' <summary>Only the class after FROM is read; the selected columns are ignored.</summary>
        Public Sub New(query As String)
            Dim words = query.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim i As Integer = Array.FindIndex(words, Function(w) w.Equals("FROM", StringComparison.OrdinalIgnoreCase))
            If i >= 0 AndAlso i + 1 < words.Length Then _className = words(i + 1)
        End Sub

        ''' <summary>One instance for a known class, none for any other.</summary>
        Public Function [Get]() As List(Of ManagementObject)
            Dim result As New List(Of ManagementObject)
            Dim mo As New ManagementObject()
            Select Case If(_className, "").ToLowerInvariant()
                Case "win32_operatingsystem"
                    mo.Values("Caption") = FieldOf("/etc/os-release", "PRETTY_NAME", "="c)?.Trim(""""c)
                    mo.Values("Version") = ReadTrimmed("/proc/sys/kernel/osrelease")
                    mo.Values("OSArchitecture") = If(Environment.Is64BitOperatingSystem, "64-bit", "32-bit")
                    mo.Values("InstallDate") = InstallDate()
                Case "win32_computersystem"
                    mo.Values("Manufacturer") = ReadTrimmed("/sys/class/dmi/id/sys_vendor")
                    mo.Values("Model") = ReadTrimmed("/sys/class/dmi/id/product_name")
                    Dim kb As String = FieldOf("/proc/meminfo", "MemTotal", ":"c)
                    If kb IsNot Nothing Then mo.Values("TotalPhysicalMemory") = CULng(kb.Split(" "c)(0)) * 1024UL
                Case "win32_processor"
                    mo.Values("Name") = FieldOf("/proc/cpuinfo", "model name", ":"c)
                Case Else
                    Return result
            End Select
            result.Add(mo)
            Return result
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Shared Function ReadTrimmed(path As String) As String
            If Not File.Exists(path) Then Return Nothing
            Return File.ReadAllText(path).Trim()
        End Function

        ''' <summary>The value of the first "key: value" (or "key=value") line whose key is the one given.</summary>
        Private Shared Function FieldOf(path As String, key As String, separator As Char) As String
            If Not File.Exists(path) Then Return Nothing
            For Each line In File.ReadAllLines(path)
                Dim sep As Integer = line.IndexOf(separator)
                If sep > 0 AndAlso line.Substring(0, sep).Trim() = key Then Return line.Substring(sep + 1).Trim()
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The date /etc/machine-id was written, which is made when the system is installed, in
        ''' WMI's yyyyMMddHHmmss.ffffff+000 form.
        ''' </summary>
        Private Shared Function InstallDate() As String
            If Not File.Exists("/etc/machine-id") Then Return Nothing
            Return File.GetLastWriteTimeUtc("/etc/machine-id").ToString("yyyyMMddHHmmss.ffffff") & "+000"
        End Function
    End Class

    Public Class ManagementObject
        Friend ReadOnly Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>A property that this machine cannot give is Nothing.</summary>
        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Dim v As Object = Nothing
                Values.TryGetValue(name, v)
                Return v
            End Get
        End Property
    End Class

End Namespace
