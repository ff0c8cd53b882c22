Imports System.IO
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

Public Class ConfigurationWindowTests

    Public Sub New()
        ClearSettings()
    End Sub

    <Fact>
    Public Sub LoadShowsDefaultsOrStoredSettings()
        Using form As fenleriocfg.Form1 = OpenForm()
            Dim ddIP As ComboBox = Field(Of ComboBox)(form, "ddIP")
            ' With no settings key, the window shows its defaults: the any-address entry selected,
            ' no loopback entry in the list, and port 7753.
            Assert.Equal("<Any local IPv4 address>", ddIP.SelectedItem)
            Assert.DoesNotContain("127.0.0.1", ddIP.Items.Cast(Of String))
            Assert.Equal("7753", Field(Of TextBox)(form, "txtPort").Text)
        End Using

        ' These are the settings as Apply stores them: the IP as a string, the port as a DWord and
        ' the password scrambled.
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey(Regkey)
            k.SetValue("IP", "0.0.0.0", RegistryValueKind.String)
            k.SetValue("Port", 8000, RegistryValueKind.DWord)
            k.SetValue("Password", "IColJjI1", RegistryValueKind.String) ' "secret", scrambled
        End Using
        Using form As fenleriocfg.Form1 = OpenForm()
            Assert.Equal("<Any local IPv4 address>", Field(Of ComboBox)(form, "ddIP").SelectedItem)
            Assert.Equal("8000", Field(Of TextBox)(form, "txtPort").Text)
            Assert.Equal("secret", Field(Of TextBox)(form, "txtPW").Text)

            ' Cancel leaves the window hidden, and the test then disposes it.
            Field(Of Button)(form, "btnCancel").PerformClick()
            Assert.False(form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ApplyRefusesBadValuesWithTheirMessages()
        Using form As fenleriocfg.Form1 = OpenForm()
            Dim ddIP As ComboBox = Field(Of ComboBox)(form, "ddIP")
            Dim txtPort As TextBox = Field(Of TextBox)(form, "txtPort")
            ' ClickApply returns every message box it answered, so each check below shows exactly
            ' one message and stops Apply there.
            ddIP.SelectedIndex = -1
            Assert.Equal({"Please select a value for 'Listen on IP address'"}, ClickApply(form))
            ddIP.SelectedIndex = 0
            ' A non-number and 0 both fall outside 1 to 65535, so they get the same message.
            For Each badPort As String In {"abc", "0"}
                txtPort.Text = badPort
                Assert.Equal({"Please enter a numeric value from 1 to 65535 in 'Listen on TCP port'"}, ClickApply(form))
            Next
            txtPort.Text = "7753"
            ' A password of only spaces counts as empty.
            Field(Of TextBox)(form, "txtPW").Text = "  "
            Assert.Equal({"Please enter a value in 'Password'"}, ClickApply(form))
        End Using
        ' The constructor removed the key, so a key here could only come from one of the refused
        ' Applies.
        Assert.Null(Registry.LocalMachine.OpenSubKey(Regkey))
    End Sub

    <Fact>
    Public Sub ApplyStoresWhatTheServiceReads()
        ' FreePort gives a port that was free a moment ago, so the service's listener won't clash
        ' with one left by another test.
        Dim port As Integer = FreePort()
        ' Apply answers No when asked to start the service, so the service is started below in a
        ' console instead.
        Apply("<Any local IPv4 address>", port, "pass word")
        Using k As RegistryKey = Registry.LocalMachine.OpenSubKey(Regkey)
            Assert.Equal("0.0.0.0", k.GetValue("IP"))
            Assert.Equal(RegistryValueKind.DWord, k.GetValueKind("Port"))
            Assert.NotEqual("pass word", k.GetValue("Password"))
        End Using

        Dim output As String = Nothing
        ' StartConsoleService returns once the listening line is printed, so the port is open
        ' before the update is sent.
        Using service As Process = StartConsoleService("Listening for connections", output)
            Try
                Assert.Contains("Listening for connections on 0.0.0.0 port " & port, output)
                ' Result 2, not 1: the signature made with the password checks out.
                Assert.Equal(2, SendUpdate(port, New Byte(15) {}, "pass word").Result)
            Finally
                ' Killed in Finally so that a failed assertion doesn't leave the service holding
                ' the port.
                service.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ApplyStartsTheStoppedServiceAndRestartsTheRunningOne()
        Dim port As Integer = FreePort()
        Using form As fenleriocfg.Form1 = OpenForm()
            Field(Of TextBox)(form, "txtPort").Text = port.ToString()
            Field(Of TextBox)(form, "txtPW").Text = "secret"
            ' The first box is answered Yes to start the service. The second box is answered OK,
            ' since the answers run out.
            Assert.Equal({"The configuration has been saved." & vbCrLf & vbCrLf & "The service is not currently running - start it now?",
                          "The service has been started with the new configuration"}, ClickApply(form, DialogResult.Yes))
            Try
                ' "FENLERI" at the start of the challenge shows the service is listening on the
                ' port just saved.
                Assert.Equal("FENLERI", Challenge(port))
                ' A new port lets the second Challenge tell the restarted service from the old
                ' listener.
                port = FreePort()
                Field(Of TextBox)(form, "txtPort").Text = port.ToString()
                ' The service is running now, so Apply restarts it without asking and shows only
                ' one message.
                Assert.Equal({"The service has been restarted with the new configuration"}, ClickApply(form))
                Assert.Equal("FENLERI", Challenge(port))
            Finally
                ' Stopped by its process id as mono-service is stopped, so that it removes its lock file.
                Dim service As Process = Process.GetProcessById(CInt(File.ReadAllText("/tmp/fenlerio.exe.lock")))
                Process.Start("kill", "-TERM " & service.Id).WaitForExit()
                ' Waits up to 10 seconds for the exit, so later tests don't find the service still
                ' running.
                service.WaitForExit(10000)
            End Try
        End Using
    End Sub

    ''' <summary>The tag of the challenge that the service sends on the port, once it listens there.</summary>
    Private Function Challenge(ByVal port As Integer) As String
        Dim packet(23) As Byte
        ' Up to 40 tries, 250 ms apart (about 10 seconds), while the service opens its port;
        ' refused connections throw SocketException and are retried.
        For tries As Integer = 1 To 40
            Try
                Using client As New TcpClient("127.0.0.1", port)
                    client.GetStream().Read(packet, 0, 24)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(250)
            End Try
        Next
        ' If every try fails, the buffer stays zero and seven NUL characters come back, so the
        ' caller's Assert fails rather than throwing here.
        Return Text.Encoding.ASCII.GetString(packet, 0, 7)
    End Function

    <Fact>
    Public Sub WindowOpensWhenTheProgramStarts()
        Using window As Process = Process.Start(New ProcessStartInfo("mono", "fenlerio-cfg.exe") With {.WorkingDirectory = Folder, .UseShellExecute = False})
            ' Still running after 3 seconds means the window opened and is waiting, not exiting;
            ' Kill then closes it.
            Assert.False(window.WaitForExit(3000))
            window.Kill()
        End Using
    End Sub

End Class
