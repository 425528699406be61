' Gathers a one-shot snapshot of the machine. Collect fills a new SystemInventory from the
' Environment names, from the first instance of three WMI classes, from the ready fixed and
' removable drives, and from GetInstalledPrograms. Each section runs in its own Try that swallows
' errors. A failing source therefore leaves its fields at their defaults (Nothing strings, zero
' RAM, empty lists), while the other sections still fill in. The private helpers turn null values
' into empty strings, shield the environment calls, and reduce WMI timestamps to a date.
Imports System.IO
Imports System.Management
Imports Microsoft.Win32

Public Class SystemInventory
    Public Property MachineName As String
    Public Property UserName As String
    Public Property OsCaption As String
    Public Property OsVersion As String
    Public Property OsArchitecture As String
    ''' <summary>
    ''' Stays Nothing if the WMI query fails; becomes empty when WMI reports no value.
    ''' </summary>
    Public Property InstallDate As String      ' formato dd/MM/yyyy si se puede parsear
    Public Property Manufacturer As String
    Public Property Model As String
    Public Property Cpu As String
    ''' <summary>
    ''' Left at 0 when the query fails or the value does not parse into a Long.
    ''' </summary>
    Public Property RamBytes As Long
    ''' <summary>
    ''' Pre-created so Collect can Add volumes directly without a null check.
    ''' </summary>
    Public Property Volumes As New List(Of VolumeInfo)
    Public Property Programs As New List(Of InstalledProgram)

    Public Shared Function Collect() As SystemInventory
        Dim sysinv As New SystemInventory()

        ' --- Nombre de máquina y usuario (con defensa) ---
        sysinv.MachineName = SafeEnv(Function() Environment.MachineName)
        ' SafeEnv yields an empty string instead of propagating an exception from Environment.
        sysinv.UserName = SafeEnv(Function() Environment.UserName)

        ' --- SO ---
        Try
            Using searcher As New ManagementObjectSearcher("SELECT * FROM Win32_OperatingSystem")
                For Each mo As ManagementObject In searcher.Get()
                    sysinv.OsCaption = Str(mo("Caption"))
                    sysinv.OsVersion = Str(mo("Version"))
                    sysinv.OsArchitecture = Str(mo("OSArchitecture"))
                    sysinv.InstallDate = ParseWmiDate(Str(mo("InstallDate")))
                    ' Only the first returned instance is used; any further instances are ignored.
                    Exit For
                Next
            End Using
        Catch
        End Try

        ' --- Sistema (fabricante/modelo/RAM) ---
        Try
            Using searcher As New ManagementObjectSearcher("SELECT * FROM Win32_ComputerSystem")
                For Each mo As ManagementObject In searcher.Get()
                    sysinv.Manufacturer = Str(mo("Manufacturer"))
                    sysinv.Model = Str(mo("Model"))
                    Dim ram As Long
                    ' The value goes through its string form, so anything non-numeric or beyond
                    ' Long's range leaves RamBytes at 0.
                    If Long.TryParse(Str(mo("TotalPhysicalMemory")), ram) Then sysinv.RamBytes = ram
                    Exit For
                Next
            End Using
        Catch
        End Try

        ' --- CPU ---
        Try
            Using searcher As New ManagementObjectSearcher("SELECT Name FROM Win32_Processor")
                For Each mo As ManagementObject In searcher.Get()
                    sysinv.Cpu = Str(mo("Name")).Trim()
                    Exit For
                Next
            End Using
        Catch
        End Try

        ' --- Discos ---
        Try
            ' The whole drive loop shares one Try, so an exception on one drive ends the
            ' enumeration but keeps the drives already added.
            For Each d As DriveInfo In DriveInfo.GetDrives()
                ' Network, optical, RAM-disk and unknown drive types are skipped.
                If d.DriveType = DriveType.Fixed OrElse d.DriveType = DriveType.Removable Then
                    ' Reading size or format on a drive that is not ready throws, so such drives
                    ' are skipped first.
                    If d.IsReady Then
                        sysinv.Volumes.Add(New VolumeInfo() With {
                            .Letter = d.Name,
                            .Label = d.VolumeLabel,
                            .FileSystem = d.DriveFormat,
                            .TotalBytes = d.TotalSize,
                            .FreeBytes = d.AvailableFreeSpace
                        })
                    End If
                End If
            Next
        Catch
        End Try

        ' --- Programas instalados (HKLM 64/32 + HKCU) ---
        sysinv.Programs = GetInstalledPrograms()

        Return sysinv
    End Function

    ' ─────────────────────────────────────────────────────────
    '   Enumera Uninstall keys (64-bit, 32-bit y current user).
    '   Deduplicado por DisplayName, filtra SystemComponent=1 y
    '   entradas sin DisplayName. Lista ordenada alfabéticamente.
    ' ─────────────────────────────────────────────────────────
    Public Shared Function GetInstalledPrograms() As List(Of InstalledProgram)
        Dim progs As New List(Of InstalledProgram)()
        ' Case-insensitive, so names differing only in letter case count as one program.
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' Order matters: with the dedupe, the first source to list a name supplies its version and
        ' publisher, so 64-bit machine entries win over 32-bit and per-user ones.
        Dim sources As Tuple(Of RegistryHive, RegistryView, String)() = {
            Tuple.Create(RegistryHive.LocalMachine, RegistryView.Registry64, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"),
            Tuple.Create(RegistryHive.LocalMachine, RegistryView.Registry32, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"),
            Tuple.Create(RegistryHive.CurrentUser, RegistryView.Registry64, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall")
        }

        For Each src As Tuple(Of RegistryHive, RegistryView, String) In sources
            Try
                Using baseKey = RegistryKey.OpenBaseKey(src.Item1, src.Item2)
                    Using uninst = baseKey.OpenSubKey(src.Item3)
                        ' This Continue For moves on to the next source, and the Using blocks
                        ' still dispose the keys.
                        If uninst Is Nothing Then Continue For
                        For Each subKeyName As String In uninst.GetSubKeyNames()
                            Try
                                Using k = uninst.OpenSubKey(subKeyName)
                                    ' Here Continue For advances to the next subkey of the same
                                    ' source.
                                    If k Is Nothing Then Continue For
                                    ' TryCast treats a non-string DisplayName the same as a
                                    ' missing one.
                                    Dim dispName As String = TryCast(k.GetValue("DisplayName"), String)
                                    If String.IsNullOrWhiteSpace(dispName) Then Continue For
                                    Dim systemComponent = k.GetValue("SystemComponent")
                                    ' Comparing the text "1" also matches a DWORD value of 1;
                                    ' other values are kept.
                                    If systemComponent IsNot Nothing AndAlso systemComponent.ToString() = "1" Then Continue For
                                    ' The dedupe runs after the filters, so a hidden entry cannot
                                    ' block a visible one with the same name.
                                    If seen.Contains(dispName) Then Continue For
                                    seen.Add(dispName)
                                    ' Version and Publisher may be Nothing when the values are
                                    ' absent or not strings.
                                    progs.Add(New InstalledProgram() With {
                                        .Name = dispName,
                                        .Version = TryCast(k.GetValue("DisplayVersion"), String),
                                        .Publisher = TryCast(k.GetValue("Publisher"), String)
                                    })
                                End Using
                            Catch
                            End Try
                        Next
                    End Using
                End Using
            Catch
            End Try
        Next

        ' Ordinal case-insensitive comparison orders by character code, not by culture rules.
        progs.Sort(Function(a, b) String.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase))

        Return progs
    End Function

    ' ─────────────────────────────────────────────────────────
    '   Helpers
    ' ─────────────────────────────────────────────────────────
    Private Shared Function Str(o As Object) As String
        If o Is Nothing Then Return ""
        Return o.ToString()
    End Function

    Private Shared Function SafeEnv(f As Func(Of String)) As String
        Try
            Return f.Invoke()
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function ParseWmiDate(wmi As String) As String
        ' Empty or too-short input is returned unchanged.
        If String.IsNullOrEmpty(wmi) OrElse wmi.Length < 8 Then Return wmi
        Try
            ' Formato WMI YYYYMMDDHHMMSS.mmmmmm±UUU
            Dim y As Integer = Integer.Parse(wmi.Substring(0, 4))
            Dim m As Integer = Integer.Parse(wmi.Substring(4, 2))
            Dim d As Integer = Integer.Parse(wmi.Substring(6, 2))
            ' Characters 0–3 are the year, 4–5 the month and 6–7 the day, and the time and offset
            ' are dropped. In the format, "/" becomes the current culture's date separator.
            Return New Date(y, m, d).ToString("dd/MM/yyyy")
        Catch
            ' Non-digit characters or an impossible month or day throw, and the raw WMI text comes
            ' back.
            Return wmi
        End Try
    End Function
End Class
