Imports System.Threading, System.Security.Cryptography, System.Net, System.Net.Sockets, System.Text
Imports System.ServiceProcess

Module Module1

    Private Const Regkey As String = "SOFTWARE\ZALRERIX Software\Simple Failover\Microsoft DNS update agent"
    Friend CfgListenIP As IPAddress '! IP address the server will listen one
    Friend CfgListenPort As Integer '! Port number the server will listen on
    Friend CfgPassword As String '! The password required for all clients connecting to this server
    Friend CfgPWBA() As Byte '! The password in byte array format

    Friend ConsoleMode As Boolean = False  '! Indicates whether or not we are running as a console application or service

    Friend MyListener As ConnListener '! Object containing the class that monitors the network connection and processes commands
    Private MyTimer As Timer '! Timer which is used to clean up and generally take care of the housekeeping. We have a 5 second interval to clean up. Keeps things nice and responsive.
    Friend MyRandom As New RNGCryptoServiceProvider '! Secure random number generator object to be used for generating secure random numbers in other places.
    Private TheService As ServiceFENLERIO
    Friend ClientConns As New List(Of ClientConn)
    Friend GlobalLockObj As New Object
    Private ShuttingDown As Boolean = False

    Sub Main()

        If My.Application.CommandLineArgs.Count = 1 AndAlso My.Application.CommandLineArgs(0) = "-c" Then
            Console.WriteLine("Simple Failover - Microsoft DNS update agent")

            ConsoleMode = True

            AddHandler Console.CancelKeyPress, AddressOf CtrlC

            Startup()

            ' Console mode ends only through End in Shutdown.
            Thread.Sleep(System.Threading.Timeout.Infinite)
        Else
            TheService = New ServiceFENLERIO
            ServiceBase.Run(TheService)
        End If


    End Sub

    Private Sub CtrlC(ByVal sender As Object, ByVal e As System.ConsoleCancelEventArgs)
        SyncLock (GlobalLockObj)
            Shutdown()
        End SyncLock
    End Sub

    Sub Startup()
        SyncLock (GlobalLockObj)
            If EventLog.SourceExists("fenlerio") = False Then
                EventLog.CreateEventSource("fenlerio", Nothing)
            End If

            Dim MyRegKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey(Regkey, True)

            If MyRegKey Is Nothing Then
                If ConsoleMode Then
                    Console.WriteLine("Cannot start - No configuration found in registry - run ""fenlerio-cfg.exe"" to configure")
                Else
                    EventLog.WriteEntry("fenlerio", "Could not start fenlerio service - No configuration found in registry - run ""fenlerio-cfg.exe"" to configure", EventLogEntryType.Error)
                End If

                Shutdown()
                Return
            End If

            ' IP must hold a parseable address; if the value is missing, Parse throws.
            CfgListenIP = IPAddress.Parse(DirectCast(MyRegKey.GetValue("IP", ""), String))
            ' Port must be a DWORD value; any other registry type fails the cast.
            CfgListenPort = DirectCast(MyRegKey.GetValue("Port", 0), Integer)
            CfgPassword = DeScramblePassword(DirectCast(MyRegKey.GetValue("Password", ""), String))

            CfgPWBA = Encoding.UTF8.GetBytes(CfgPassword)

            MyRegKey.Close()
            MyListener = New ConnListener
            MyListener.Start()

            MyTimer = New Timer(AddressOf MyTimer_Callback, Nothing, 5000, 5000)
        End SyncLock
    End Sub

    Friend Sub Shutdown()
        ' Guard makes repeat calls harmless: in service mode Stop leads the SCM to call OnStop,
        ' which calls Shutdown again.
        If ShuttingDown Then Return
        ShuttingDown = True
        If MyTimer IsNot Nothing Then
            MyTimer.Dispose()
            MyTimer = Nothing
        End If

        If MyListener IsNot Nothing Then
            MyListener.Shutdown()
        End If

        For z As Integer = 0 To ClientConns.Count - 1
            ClientConns(z).Shutdown()
        Next

        If ConsoleMode Then End Else TheService.Stop()
    End Sub

    Private Sub MyTimer_Callback(ByVal state As Object)
        SyncLock (GlobalLockObj)
            ' Connections idle over one minute are dropped; with 5 second ticks that happens 60 to
            ' 65 seconds after their last activity.
            Dim Tm As Date = Date.UtcNow.AddMinutes(-1)

            ' Walks backwards so RemoveAt does not shift entries still to be checked.
            For z As Integer = ClientConns.Count - 1 To 0 Step -1
                If ClientConns(z).ShuttingDown OrElse ClientConns(z).LastActivity < Tm Then
                    ClientConns(z).Shutdown()
                    ClientConns.RemoveAt(z)
                End If
            Next

            If MyListener Is Nothing Then
                MyListener = New ConnListener
                MyListener.Start()
            End If
        End SyncLock
    End Sub

    Private Function DeScramblePassword(ByVal x As String) As String
        ' Password must be valid Base64 or this throws.
        Dim Descr() As Byte = Convert.FromBase64String(x)

        Dim Encryption() As Byte = Encoding.UTF8.GetBytes(Regkey)

        For z As Integer = 0 To Descr.Length - 1
            ' Key bytes are the UTF-8 bytes of Regkey, reused every 32 bytes through z And 31; for
            ' example byte 33 (z = 32) takes key byte 0. Regkey must stay at least 32 bytes long,
            ' and editing it changes the key so stored passwords no longer decode.
            Descr(z) = Descr(z) Xor Encryption(z And 31)
        Next

        Return Encoding.UTF8.GetString(Descr)
    End Function

End Module
