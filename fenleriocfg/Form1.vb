' Lets the user pick the listen IP address, TCP port and password for a Windows service, keeping
' them in a registry key under HKEY_LOCAL_MACHINE. The constructor fills the address drop-down
' with two wildcard entries and the machine's usable addresses. Form1_Load then selects the saved
' values, or defaults when the key is absent. btnOK_Click checks the input, writes the key with
' the password scrambled, and restarts or starts the service so it uses the new settings.
' ScramblePassword and DeScramblePassword must stay exact inverses, because one writes the stored
' value and the other reads it.
Imports Microsoft.Win32

Public Class Form1
    ''' <summary>
    ''' These display strings stand for the wildcard addresses in the list; they are mapped to and
    ''' from IPAddress.Any / IPv6Any text when the registry is read or written.
    ''' </summary>
    Private Const AnyIPv4 As String = "<Any local IPv4 address>"
    Private Const AnyIPv6 As String = "<Any local IPv6 address>"
    Private Const Regkey As String = "SOFTWARE\ZALRERIX Software\Simple Failover\Microsoft DNS update agent"

    ''' <summary>
    ''' Item order matters: Form1_Load falls back to index 0, so AnyIPv4 must be added first;
    ''' AnyIPv6 appears only when the OS supports IPv6.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ddIP.Items.Add(AnyIPv4)
        If Net.Sockets.Socket.OSSupportsIPv6 Then ddIP.Items.Add(AnyIPv6)
        Dim localAddrs As List(Of Net.IPAddress) = GetLocalIps(True)
        Dim x As Net.IPAddress
        For Each x In localAddrs
            ddIP.Items.Add(x.ToString)
        Next
    End Sub

    ''' <summary>
    ''' Collects unicast addresses from every interface, skipping ones a listener would not usefully
    ''' bind to; with OnlyUps, interfaces that are not Up are skipped too.
    ''' </summary>
    Friend Function GetLocalIps(ByVal OnlyUps As Boolean) As List(Of Net.IPAddress)
        Dim interfaces() As Net.NetworkInformation.NetworkInterface
        Try
            interfaces = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
        Catch ex As Exception
            ' If the interfaces cannot be listed, an empty array gives an empty result instead of
            ' an exception.
            interfaces = New Net.NetworkInformation.NetworkInterface() {}
        End Try

        Dim addrs As New List(Of Net.IPAddress)
        Dim nif As Net.NetworkInformation.NetworkInterface
        Dim i As Net.NetworkInformation.UnicastIPAddressInformation
        For Each nif In interfaces
            Dim bytes() As Byte
            For Each i In nif.GetIPProperties.UnicastAddresses
                If Net.IPAddress.IsLoopback(i.Address) Then Continue For
                If OnlyUps AndAlso nif.OperationalStatus <> Net.NetworkInformation.OperationalStatus.Up Then Continue For

                bytes = i.Address.GetAddressBytes
                If i.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                    If bytes(0) = 0 AndAlso bytes(1) = 0 AndAlso bytes(2) = 0 AndAlso bytes(3) = 0 Then Continue For
                    If bytes(0) = 169 And bytes(1) = 254 Then Continue For

                Else
                    If i.Address.IsIPv6LinkLocal Then Continue For
                    ' Skips IPv6 addresses whose first four bytes are 32, 1, 0, 0, i.e. those
                    ' starting 2001:0000.
                    If bytes(0) = 32 And bytes(1) = 1 And bytes(2) = 0 And bytes(3) = 0 Then Continue For
                End If

                addrs.Add(i.Address)
            Next
        Next
        Return addrs
    End Function

    ''' <summary>
    ''' Loads saved settings into the form; with no key, selects the first entry (any IPv4) and port
    ''' 7753 and leaves the password empty.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim k As Microsoft.Win32.RegistryKey
        k = My.Computer.Registry.LocalMachine.OpenSubKey(Regkey, True)

        If k Is Nothing Then
            ddIP.SelectedIndex = 0
            txtPort.Text = "7753"
            Exit Sub
        End If

        Dim ip As String = DirectCast(k.GetValue("IP", ""), String)
        ' Port is written as a DWord, so it reads back as a boxed Integer; a missing value gives
        ' 0.
        Dim port As Integer = DirectCast(k.GetValue("Port", 0), Integer)
        ' A missing Password gives "", which decodes to an empty byte array and so an empty
        ' string.
        Dim password As String = DeScramblePassword(DirectCast(k.GetValue("Password", ""), String))

        k.Close()

        If ip = System.Net.IPAddress.Any.ToString Then
            ip = AnyIPv4
        ElseIf ip = System.Net.IPAddress.IPv6Any.ToString Then
            ip = AnyIPv6
        End If

        Dim i As Integer
        ' If the saved address is no longer in the list, nothing is selected and SelectedIndex
        ' stays -1, which btnOK_Click then rejects.
        For i = 0 To ddIP.Items.Count - 1
            If DirectCast(ddIP.Items(i), String) = ip Then
                ddIP.SelectedIndex = i
                Exit For
            End If
        Next

        txtPort.Text = port.ToString
        txtPW.Text = password
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Checks the input, saves it, and then restarts a running service or offers to start a stopped
    ''' one.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If ddIP.SelectedIndex < 0 Then
            MessageBox.Show("Please select a value for 'Listen on IP address'", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim port As Integer
        If Integer.TryParse(txtPort.Text.Trim, port) = False OrElse port < 1 OrElse port > 65535 Then
            MessageBox.Show("Please enter a numeric value from 1 to 65535 in 'Listen on TCP port'", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        If txtPW.Text.Trim.Length <= 0 Then
            MessageBox.Show("Please enter a value in 'Password'", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim ip As String
        ' Reverse of the mapping in Form1_Load: display strings become wildcard address text
        ' before saving.
        If CStr(ddIP.SelectedItem) = AnyIPv4 Then
            ip = System.Net.IPAddress.Any.ToString

        ElseIf CStr(ddIP.SelectedItem) = AnyIPv6 Then
            ip = System.Net.IPAddress.IPv6Any.ToString

        Else
            ip = CStr(ddIP.SelectedItem)

        End If

        Dim pwd As String = txtPW.Text.Trim

        Dim k As Microsoft.Win32.RegistryKey
        k = My.Computer.Registry.LocalMachine.OpenSubKey(Regkey, True)

        ' Creates the key on first save, so later loads find it.
        If k Is Nothing Then
            k = My.Computer.Registry.LocalMachine.CreateSubKey(Regkey)
        End If

        k.SetValue("IP", ip.ToString, RegistryValueKind.String)
        k.SetValue("Port", port, RegistryValueKind.DWord)
        k.SetValue("Password", Me.ScramblePassword(pwd), RegistryValueKind.String)
        k.Close()

        Dim r As DialogResult

        Dim svcName As String = "fenlerio"
        Dim sc As ServiceProcess.ServiceController = Nothing
        Dim st As ServiceProcess.ServiceControllerStatus

        ' The outer Finally disposes the controller on every path, including each early Exit Sub
        ' below.
        Try
            Try
                sc = New ServiceProcess.ServiceController(svcName)
                st = sc.Status
            Catch ex As Exception
                MessageBox.Show("Error connecting to the service:" & vbCrLf & vbCrLf & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try

            ' Stop and Start are asynchronous, so each is followed by WaitForStatus with a
            ' one-minute limit; starting before the stop completes could fail.
            If st = ServiceProcess.ServiceControllerStatus.Running Then
                Try
                    sc.Stop()
                Catch ex As Exception
                    MessageBox.Show("Could not stop service:" & vbCrLf & vbCrLf & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try

                Try
                    sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped, New TimeSpan(0, 1, 0))
                Catch ex As Exception
                    MessageBox.Show("Timeout waiting for service to stop", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try

                Try
                    sc.Start()
                Catch ex As Exception
                    MessageBox.Show("Could not start service:" & vbCrLf & vbCrLf & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try

                Try
                    sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, New TimeSpan(0, 1, 0))
                Catch ex As Exception
                    MessageBox.Show("Timeout waiting for service to start", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try

                MessageBox.Show("The service has been restarted with the new configuration", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

            Else
                ' Any status other than Running, including pending states, lands here and only
                ' offers to start.
                r = MessageBox.Show("The configuration has been saved." & vbCrLf & vbCrLf & "The service is not currently running - start it now?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If r = Windows.Forms.DialogResult.No Then
                    Exit Sub
                End If

                Try
                    sc.Start()
                Catch ex As Exception
                    MessageBox.Show("Could not start service:" & vbCrLf & vbCrLf & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try

                Try
                    sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, New TimeSpan(0, 1, 0))
                Catch ex As Exception
                    MessageBox.Show("Timeout waiting for service to start", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try

                MessageBox.Show("The service has been started with the new configuration", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Finally
            If sc IsNot Nothing Then sc.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Uses UTF-8 bytes of Regkey as the key stream; i And 31 cycles through its first 32 bytes,
    ''' e.g. password byte 33 uses key byte 1. The Base64 output keeps the result a printable
    ''' registry string.
    ''' </summary>
    Function ScramblePassword(ByVal x As String) As String
        ' Do an XOR join of the password using the registry path as the key text
        Dim b1() As Byte
        Dim bk() As Byte
        b1 = System.Text.Encoding.UTF8.GetBytes(x)
        bk = System.Text.Encoding.UTF8.GetBytes(Regkey)

        Dim i As Integer
        For i = 0 To b1.Length - 1
            b1(i) = b1(i) Xor bk(i And 31)
        Next
        Return System.Convert.ToBase64String(b1)
    End Function

    ''' <summary>
    ''' XOR is its own inverse, so using the same key bytes and index rule restores the original
    ''' UTF-8 bytes; any change to ScramblePassword must be mirrored here.
    ''' </summary>
    Function DeScramblePassword(ByVal x As String) As String
        ' Just invert the scrambling
        Dim b1() As Byte
        Dim bk() As Byte
        b1 = System.Convert.FromBase64String(x)
        bk = System.Text.Encoding.UTF8.GetBytes(Regkey)

        Dim i As Integer
        For i = 0 To b1.Length - 1
            b1(i) = b1(i) Xor bk(i And 31)
        Next
        Return System.Text.Encoding.UTF8.GetString(b1)
    End Function

End Class
