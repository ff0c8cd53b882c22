Imports Microsoft.Win32
Imports Xunit

Public Class InstallerTests

    Private Const RulesKey As String = "SYSTEM\CurrentControlSet\Services\SharedAccess\Parameters\FirewallPolicy\FirewallRules"
    Private Const RuleName As String = "Simple Failover - Microsoft DNS update agent"

    <Fact>
    Public Sub InstallAddsTheFirewallRuleAndUninstallRemovesIt()
        ClearSettings()
        Dim installer As New fenlerio.Installer1
        installer.Install(New Hashtable)
        ' The rule is stored by name under the rules key, and its data names fenlerio.exe as the
        ' program.
        Assert.Contains("fenlerio.exe", CStr(Registry.LocalMachine.OpenSubKey(RulesKey).GetValue(RuleName)))

        installer.Uninstall(New Hashtable)
        ' The rules key outlives the rule, so OpenSubKey still succeeds and only the value is
        ' expected gone.
        Assert.Null(Registry.LocalMachine.OpenSubKey(RulesKey).GetValue(RuleName))
    End Sub

End Class
