' Stand-in for the Windows Firewall's COM classes (HNetCfg.*), which this machine lacks; CreateObject
' finds them by ProgId in this library beside the program. Only what WinFirewallRules calls. The
' rules are kept where Windows keeps them, in the registry under HKLM (Mono's, under MONO_REGISTRY_PATH).
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

<ProgId("HNetCfg.FWRule")> Public Class FWRule
    Public Name As String
    Public Description As String
    Public ApplicationName As String
    Public Enabled As Boolean
    Public Profiles As Integer
    Public Action As Integer
    Public Direction As Integer
End Class

<ProgId("HNetCfg.FwPolicy2")> Public Class FwPolicy2
    Public ReadOnly Rules As New FwRules
End Class

<ProgId("HNetCfg.FwAuthorizedApplication")> Public Class FwAuthorizedApplication
    Public ProcessImageFileName As String
    Public Name As String
    Public Scope As Integer
    Public IpVersion As Integer
    Public Enabled As Boolean
End Class

<ProgId("HNetCfg.FwMgr")> Public Class FwMgr
    Public ReadOnly LocalPolicy As New FwPolicy
End Class

Public Class FwPolicy
    Public ReadOnly CurrentProfile As New FwProfile
End Class

Public Class FwProfile
    Public ReadOnly AuthorizedApplications As New FwAuthorizedApplications
End Class

''' <summary>The values of one firewall key, one value a rule or program.</summary>
Public MustInherit Class FirewallList
    Private Const Policy As String = "SYSTEM\CurrentControlSet\Services\SharedAccess\Parameters\FirewallPolicy\"
    Private ReadOnly Key As String

    Protected Sub New(ByVal key As String)
        Me.Key = Policy & key
    End Sub

    Protected Sub Store(ByVal name As String, ByVal data As String)
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey(Key)
            k.SetValue(name, data)
        End Using
    End Sub

    Public Sub Remove(ByVal name As String)
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey(Key)
            k.DeleteValue(name, False)
        End Using
    End Sub
End Class

''' <summary>Rules by name.</summary>
Public Class FwRules
    Inherits FirewallList

    Public Sub New()
        MyBase.New("FirewallRules")
    End Sub

    Public Sub Add(ByVal rule As FWRule)
        Store(rule.Name, "v2.10|Action=" & If(rule.Action = 1, "Allow", "Block") & "|Active=" & rule.Enabled.ToString().ToUpper() &
              "|Dir=" & If(rule.Direction = 1, "In", "Out") & "|Profiles=" & rule.Profiles & "|App=" & rule.ApplicationName &
              "|Name=" & rule.Name & "|Desc=" & rule.Description & "|")
    End Sub
End Class

''' <summary>Authorized programs by path, as "path:scope:Enabled:name".</summary>
Public Class FwAuthorizedApplications
    Inherits FirewallList

    Public Sub New()
        MyBase.New("StandardProfile\AuthorizedApplications\List")
    End Sub

    Public Sub Add(ByVal app As FwAuthorizedApplication)
        Store(app.ProcessImageFileName, app.ProcessImageFileName & ":" & If(app.Scope = 0, "*", "LocalSubNet") & ":" &
              If(app.Enabled, "Enabled", "Disabled") & ":" & app.Name)
    End Sub
End Class
