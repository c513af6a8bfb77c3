<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Class APIService
    Inherits System.ServiceProcess.ServiceBase

    Public Sub New()
        MyBase.New()
        'This call is required by the designer.
        InitializeComponent()

    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ApplicationManager.StartService()
    End Sub

    Protected Overrides Sub OnStop()
        ApplicationManager.StopService()
    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso Not (components Is Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New APIService}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure Is required by the Component Designer
    ' It can be modified using the Component Designer.  Do Not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"
    End Sub

End Class
