Imports System.IO
Imports Xunit

Public Class ServiceStartTests

    <Fact>
    Public Sub StartWithoutSettingsAsksForConfiguration()
        ClearSettings()
        Dim output As String = Nothing
        Using service As Process = StartConsoleService("No configuration found", output)
            Assert.True(service.WaitForExit(10000))
        End Using
        Assert.Contains("Cannot start - No configuration found in registry - run ""fenlerio-cfg.exe"" to configure", output)
    End Sub

End Class
