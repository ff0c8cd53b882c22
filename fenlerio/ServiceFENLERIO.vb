<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class ServiceFENLERIO
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    'Service overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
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

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"
    End Sub

#End Region

    Friend Sub New()
        MyBase.New()

        ' Must equal the ServiceName given in Installer1, since the SCM starts the service under
        ' that name.
        Me.ServiceName = "fenlerio"
        Me.CanPauseAndContinue = False
        ' Needed for OnShutdown to be called when the system shuts down.
        Me.CanShutdown = True
        Me.CanStop = True

    End Sub


    ''' <summary>
    ''' No lock here because Startup takes GlobalLockObj itself.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. 
        ' This method should set things in motion so your service can do its work.

        Startup()

    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service. 
        ' This method is called when a service stop command is sent to the service by the Service Control Manager (SCM).

        SyncLock (GlobalLockObj)
            ' Lock keeps Shutdown from running while the timer callback is changing ClientConns.
            Shutdown()
        End SyncLock

    End Sub

    Protected Overrides Sub OnShutdown()
        SyncLock (GlobalLockObj)
            Shutdown()
        End SyncLock
    End Sub

End Class
