Friend Class WinFirewallRules

    Friend Shared Sub Add(ByVal name As String, ByVal file As String)
        Dim Ver As Version = Environment.OSVersion.Version

        ' Major 6 and up use the FwPolicy2 rules; 5.1 and later 5.x use the authorized
        ' applications list; older versions throw, which the installer catches.
        If Ver.Major >= 6 Then
            Vista_Add(name, file)
        ElseIf Ver.Major = 5 And Ver.Minor >= 1 Then
            XP_Add(name, file)
        Else
            Throw New Exception("Windows firewall not supported by Windows version")
        End If
    End Sub

    Friend Shared Sub Remove(ByVal name As String, ByVal file As String)
        Dim Ver As Version = Environment.OSVersion.Version

        If Ver.Major >= 6 Then
            Vista_Remove(name)
        ElseIf Ver.Major = 5 And Ver.Minor >= 1 Then
            ' The older list is keyed by image path, not name.
            XP_Remove(file)
        Else
            Throw New Exception("Windows firewall not supported by Windows version")
        End If
    End Sub

    Private Shared Sub XP_Add(ByVal name As String, ByVal file As String)
        Dim App As Object
        ' Late bound: member names resolve only at run time, so a misspelt one fails on first use.
        Dim FwMgr As Object = CreateObject("HNetCfg.FwMgr")
        App = CreateObject("HNetCfg.FwAuthorizedApplication")

        App.ProcessImageFileName = file
        App.Name = name
        App.Scope = 0
        App.IpVersion = 2
        App.Enabled = True

        FwMgr.LocalPolicy.CurrentProfile.AuthorizedApplications.Add(App)
    End Sub

    Private Shared Sub XP_Remove(ByVal file As String)
        Dim FwMgr As Object = CreateObject("HNetCfg.FwMgr")

        FwMgr.LocalPolicy.CurrentProfile.AuthorizedApplications.Remove(file)
    End Sub

    Private Shared Sub Vista_Add(ByVal name As String, ByVal file As String)
        Dim FwPolicy As Object = CreateObject("HNetCfg.FwPolicy2")
        Dim Rule As Object = CreateObject("HNetCfg.FWRule")

        Rule.Name = name
        Rule.Description = "Allow inbound network traffic"
        Rule.Applicationname = file
        Rule.Enabled = True
        ' Integer.MaxValue sets every profile bit, so the rule applies in all profiles.
        Rule.Profiles = Integer.MaxValue
        Rule.Action = 1
        Rule.Direction = 1

        FwPolicy.Rules.Add(Rule)
    End Sub

    Private Shared Sub Vista_Remove(ByVal name As String)
        Dim FwPolicy As Object = CreateObject("HNetCfg.FwPolicy2")

        FwPolicy.Rules.Remove(name)
    End Sub

End Class
