Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO

<RunInstaller(True)> <Reflection.Obfuscation(Exclude:=True)> Public Class Installer1
    Inherits System.Configuration.Install.Installer

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer


    Dim serviceInstaller1 As ServiceInstaller
    Dim processInstaller As ServiceProcessInstaller


    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Private AppName As String = "Simple Failover - Microsoft DNS update agent"
    Private AppPath As String = ""

    Sub New()
        MyBase.New()

        Dim MyAsmName As New System.Uri(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase)
        AppPath = Path.GetDirectoryName(MyAsmName.LocalPath)

        processInstaller = New ServiceProcessInstaller()

        processInstaller.Account = ServiceAccount.LocalSystem

        serviceInstaller1 = New ServiceInstaller()
        With serviceInstaller1
            .ServiceName = "fenlerio"
            .DisplayName = AppName
            .ServicesDependedOn = {"TCPIP"}
            .StartType = ServiceStartMode.Automatic
            .Description = "Allows Simple Failover to remotely update DNS host records in a Microsoft DNS server"

        End With

        Installers.Add(serviceInstaller1)
        Installers.Add(processInstaller)

    End Sub


    Public Overrides Sub Install(stateSaver As IDictionary)
        MyBase.Install(stateSaver)

        Console.WriteLine("Creating Windows Firewall Rule """ & AppName & """")

        Try
            WinFirewallRules.Add(AppName, AppPath & "\fenlerio.exe")
        Catch ex As Exception
            Console.WriteLine("Failed to create Windows Firewall Rule """ & AppName & """. Error: " & ex.Message)
        End Try

    End Sub

    Public Overrides Sub Uninstall(savedState As IDictionary)
        MyBase.Uninstall(savedState)
        RemoveMyStuff()
    End Sub

    Public Overrides Sub Rollback(savedState As IDictionary)
        MyBase.Rollback(savedState)
        RemoveMyStuff()
    End Sub

    Private Sub RemoveMyStuff()
        Console.WriteLine("Removing Application Event log source ""fenlerio""...")

        Try
            EventLog.DeleteEventSource("fenlerio")
        Catch ex As Exception
            Console.WriteLine("Failed to remove Application Event log source ""fenlerio"". Error: " & ex.Message)
        End Try


        Console.WriteLine("Removing Windows Firewall Rule """ & AppName & """...")

        Try
            WinFirewallRules.Remove(AppName, AppPath & "\fenlerio.exe")
        Catch ex As Exception
            Console.WriteLine("Failed to remove Windows Firewall Rule """ & AppName & """. Error: " & ex.Message)
        End Try

    End Sub

End Class
