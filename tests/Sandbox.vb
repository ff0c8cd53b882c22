Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms
Imports Xunit

' The tests share one registry and one service name, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a registry of their own (Mono keeps HKLM under MONO_REGISTRY_PATH), the
''' programs' folder, the configuration window driven as a user drives it, and a client of the service.
''' </summary>
Friend Module Sandbox
    Friend Const Regkey As String = "SOFTWARE\ZALRERIX Software\Simple Failover\Microsoft DNS update agent"
    Friend ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory

    Sub New()
        Dim registryPath As String = Path.Combine(Folder, "registry")
        If Directory.Exists(registryPath) Then Directory.Delete(registryPath, True)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", registryPath)
    End Sub

    ''' <summary>Removes the stored settings.</summary>
    Friend Sub ClearSettings()
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(Regkey, False)
    End Sub

    Friend Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>The configuration window, opened as the program opens it.</summary>
    Friend Function OpenForm() As fenleriocfg.Form1
        Dim form As New fenleriocfg.Form1
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Friend Function Field(Of T As Control)(ByVal form As Form, ByVal name As String) As T
        Return DirectCast(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Clicks Apply and answers the message boxes it shows with the given answers in turn (OK past
    ''' them); returns their texts.
    ''' </summary>
    Friend Function ClickApply(ByVal form As Form, ParamArray answers() As DialogResult) As List(Of String)
        Dim texts As New List(Of String)
        Dim answered As New List(Of Form)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                    Dim text As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    If text Is Nothing OrElse answered.Contains(box) Then Continue For
                    answered.Add(box)
                    texts.Add(CStr(text.GetValue(box)))
                    box.DialogResult = If(texts.Count <= answers.Length, answers(texts.Count - 1), DialogResult.OK)
                Next
            End Sub
        timer.Start()
        Field(Of Button)(form, "btnOK").PerformClick()
        timer.Dispose()
        Return texts
    End Function

    ''' <summary>Stores settings through the window's Apply, leaving the service stopped.</summary>
    Friend Sub Apply(ByVal ip As String, ByVal port As Integer, ByVal password As String)
        Using form As fenleriocfg.Form1 = OpenForm()
            Field(Of ComboBox)(form, "ddIP").SelectedItem = ip
            Field(Of TextBox)(form, "txtPort").Text = port.ToString()
            Field(Of TextBox)(form, "txtPW").Text = password
            ClickApply(form, DialogResult.No)
        End Using
    End Sub

    ''' <summary>
    ''' Starts "mono fenlerio.exe -c" in the programs' folder and reads its output until a line
    ''' holds the given text; the caller kills it by its process id.
    ''' </summary>
    Friend Function StartConsoleService(ByVal waitFor As String, ByRef output As String) As Process
        Dim info As New ProcessStartInfo("mono", "fenlerio.exe -c")
        info.UseShellExecute = False
        info.WorkingDirectory = Folder
        info.RedirectStandardOutput = True
        Dim service As Process = Process.Start(info)
        output = ""
        Dim line As String
        Do
            line = service.StandardOutput.ReadLine()
            output &= line & vbLf
        Loop Until line Is Nothing OrElse line.Contains(waitFor)
        Return service
    End Function

    ''' <summary>The body of an update: zone, host, TTL and the host's addresses.</summary>
    Friend Function UpdateBody(ByVal zone As String, ByVal host As String, ByVal ttl As Integer, ParamArray addresses() As String) As Byte()
        Dim ips As List(Of Byte()) = addresses.Select(Function(a) IPAddress.Parse(a).GetAddressBytes()).ToList()
        Dim body As New List(Of Byte)
        body.Add(CByte(zone.Length))
        body.AddRange(Encoding.ASCII.GetBytes(zone))
        body.Add(CByte(host.Length))
        body.AddRange(Encoding.ASCII.GetBytes(host))
        body.AddRange(BitConverter.GetBytes(IPAddress.HostToNetworkOrder(ttl)))
        body.Add(CByte(ips(0).Length))
        body.Add(CByte(ips.Count))
        ips.ForEach(AddressOf body.AddRange)
        Return body.ToArray()
    End Function

    ''' <summary>
    ''' Sends an update as a client does: reads the 24-byte challenge, signs the body with SHA-1
    ''' over body, password and challenge, and returns the service's result code and message.
    ''' </summary>
    Friend Function SendUpdate(ByVal port As Integer, ByVal body() As Byte, ByVal password As String) As (Result As Byte, Message As String)
        Using client As New TcpClient("127.0.0.1", port), stream As NetworkStream = client.GetStream()
            Dim challenge(23) As Byte
            Dim got As Integer = 0
            While got < 24
                got += stream.Read(challenge, got, 24 - got)
            End While
            Dim signed() As Byte = body.Concat(Encoding.UTF8.GetBytes(password)).Concat(challenge.Skip(8)).ToArray()
            Dim total As Integer = body.Length + 22
            Dim packet() As Byte = {CByte(total >> 8), CByte(total And 255)}.Concat(body).Concat(SHA1.Create().ComputeHash(signed)).ToArray()
            stream.Write(packet, 0, packet.Length)

            Dim answer As New MemoryStream
            stream.CopyTo(answer)
            Dim bytes() As Byte = answer.ToArray()
            Return (bytes(2), Encoding.UTF8.GetString(bytes, 3, bytes.Length - 3))
        End Using
    End Function
End Module
