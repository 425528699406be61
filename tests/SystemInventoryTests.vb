Imports Microsoft.Win32
Imports Xunit

Public Class SystemInventoryTests

    ''' <summary>
    ''' The keys are written under CurrentUser, so GetInstalledPrograms is expected to read this key
    ''' from CurrentUser too.
    ''' </summary>
    Private Const Uninstall As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"

    <Fact>
    Public Sub CollectReadsThisMachine()
        Dim inv = SystemInventory.Collect()
        Assert.False(String.IsNullOrEmpty(inv.OsCaption))
        Assert.False(String.IsNullOrEmpty(inv.Cpu))
        Assert.True(inv.RamBytes > 0)
        ' The management data gives InstallDate as yyyyMMddHHmmss.ffffff+000. Collect is expected
        ' to turn it into two digits, two digits and four digits separated by slashes.
        Assert.Matches("^\d\d/\d\d/\d{4}$", inv.InstallDate)
        Assert.NotEmpty(inv.Volumes)
    End Sub

    <Fact>
    Public Sub ProgramsAreSortedDedupedAndFiltered()
        ' Five keys are created: two distinct names, a case-only duplicate of one, one marked
        ' SystemComponent = 1 and one whose name is only spaces. Only the two distinct names
        ' should come back.
        Dim keys As New Dictionary(Of String, Object()) From {
            {"damtest1", {"DamTest Zeta", Nothing}},
            {"damtest2", {"DamTest Alfa", Nothing}},
            {"damtest3", {"damtest zeta", Nothing}},
            {"damtest4", {"DamTest Sistema", 1}},
            {"damtest5", {"   ", Nothing}}
        }
        Try
            For Each k In keys
                Using key = Registry.CurrentUser.CreateSubKey(Uninstall & "\" & k.Key)
                    key.SetValue("DisplayName", k.Value(0))
                    key.SetValue("DisplayVersion", "1.0")
                    If k.Value(1) IsNot Nothing Then key.SetValue("SystemComponent", k.Value(1), RegistryValueKind.DWord)
                End Using
            Next
            Dim names = SystemInventory.GetInstalledPrograms().
                Where(Function(p) p.Name.StartsWith("DamTest", StringComparison.OrdinalIgnoreCase)).
                Select(Function(p) p.Name.ToLowerInvariant()).ToList()
            ' Lowercasing first checks order and de-duplication without depending on which
            ' spelling of the duplicate is kept.
            Assert.Equal({"damtest alfa", "damtest zeta"}, names)
        Finally
            For Each k In keys.Keys
                ' Passing False makes a missing key no error, so cleanup also works after a
                ' partial setup.
                Registry.CurrentUser.DeleteSubKeyTree(Uninstall & "\" & k, False)
            Next
        End Try
    End Sub

End Class
