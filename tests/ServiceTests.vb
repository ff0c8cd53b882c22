Imports System.IO
Imports Xunit

Public Class ServiceStartTests

    <Fact>
    Public Sub StartWithoutSettingsAsksForConfiguration()
        ' With no settings key, the service must refuse to start.
        ClearSettings()
        Dim output As String = Nothing
        Using service As Process = StartConsoleService("No configuration found", output)
            ' The service must exit on its own within 10 seconds instead of waiting for
            ' connections.
            Assert.True(service.WaitForExit(10000))
        End Using
        Assert.Contains("Cannot start - No configuration found in registry - run ""fenlerio-cfg.exe"" to configure", output)
    End Sub

End Class

''' <summary>
''' Settings stored through the configuration window, the zone example.com, and the service started
''' on them in a console.
''' </summary>
Public Class RunningService
    Implements IDisposable

    Friend Const Password As String = "secret"
    ''' <summary>
    ''' The port is picked once per fixture, and every UpdateTests test talks to this one service.
    ''' </summary>
    Friend ReadOnly Port As Integer = FreePort()
    Friend ReadOnly Zone As String = Path.Combine(Folder, "dns", "example.com.dns")
    Private ReadOnly Service As Process

    Public Sub New()
        Apply("<Any local IPv4 address>", Port, Password)
        ' The dns folder beside the programs holds the zone files that dnscmd reads; each test
        ' writes example.com.dns before its update.
        Directory.CreateDirectory(Path.GetDirectoryName(Zone))
        Service = StartConsoleService("Listening for connections", Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The console service runs until it is killed.
        Service.Kill()
        Service.Dispose()
    End Sub

End Class

Public Class UpdateTests
    Implements IClassFixture(Of RunningService)

    Private ReadOnly Svc As RunningService

    ''' <summary>
    ''' xUnit passes in the one RunningService shared by all tests in this class.
    ''' </summary>
    Public Sub New(ByVal svc As RunningService)
        Me.Svc = svc
    End Sub

    <Fact>
    Public Sub UpdateReplacesTheHostsRecords()
        File.WriteAllLines(Svc.Zone, {"www 60 A 9.9.9.9", "www 60 CNAME other.example.com.", "mail 60 A 1.1.1.1"})
        Dim answer = SendUpdate(Svc.Port, UpdateBody("example.com", "www", 300, "1.2.3.4", "5.6.7.8"), RunningService.Password)
        Assert.Equal(0, answer.Result)
        Assert.Equal({"mail 60 A 1.1.1.1", "www 300 A 1.2.3.4", "www 300 A 5.6.7.8"}, File.ReadAllLines(Svc.Zone))
    End Sub

    <Fact>
    Public Sub Ipv6AddressesGiveAaaaRecords()
        ' An IPv6 address removes www's AAAA record but keeps its A record, and adds an AAAA
        ' record with TTL 300.
        File.WriteAllLines(Svc.Zone, {"www 60 AAAA 2001:db8::9", "www 60 A 9.9.9.9"})
        Dim answer = SendUpdate(Svc.Port, UpdateBody("example.com", "www", 300, "2001:db8::1"), RunningService.Password)
        Assert.Equal(0, answer.Result)
        Assert.Equal({"www 60 A 9.9.9.9", "www 300 AAAA 2001:db8::1"}, File.ReadAllLines(Svc.Zone))
    End Sub

    <Fact>
    Public Sub WrongPasswordAnswers1()
        ' The signature made with the wrong password fails the check, giving result 1.
        Assert.Equal(1, SendUpdate(Svc.Port, UpdateBody("example.com", "www", 300, "1.2.3.4"), "wrong").Result)
    End Sub

    ''' <summary>
    ''' The signature is valid here, so result 2 marks a body that fails parsing, not a failed
    ''' check.
    ''' </summary>
    <Fact>
    Public Sub UnparsableBodyAnswers2()
        ' A zone name of length 0.
        Assert.Equal(2, SendUpdate(Svc.Port, New Byte(15) {}, RunningService.Password).Result)
    End Sub

    <Fact>
    Public Sub UnknownZoneAnswers3WithTheToolsMessage()
        ' nozone.example has no zone file, so dnscmd's first call fails, and the answer joins the
        ' service's text and dnscmd's output with " / ".
        Dim answer = SendUpdate(Svc.Port, UpdateBody("nozone.example", "www", 300, "1.2.3.4"), RunningService.Password)
        Assert.Equal(3, answer.Result)
        Assert.Equal("Failed to remove existing CNAME-records: dnscmd.exe returned exit code 1 / " &
                     "Command failed: DNS_ERROR_ZONE_DOES_NOT_EXIST 9601 0x2581", answer.Message)
    End Sub

End Class
