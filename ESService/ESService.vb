Imports System.ServiceProcess.ServiceBase
Imports System.Configuration.Install
Imports System.ComponentModel

Imports ESSa
Imports System.Timers.Timer
Imports Microsoft.Win32

''' <summary>
''' Windows service that registers with ESSa.SecMgr at start, renews that registration on every
''' Timer1 tick, and signs off at stop. Status and errors go to the event log under the source
''' "ESService".
''' </summary>
Public Class ESService


    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' Interval is 60000 ms, so Elapsed fires once a minute on a thread-pool thread.
    ''' </summary>
    Friend WithEvents Timer1 As System.Timers.Timer

#Region ""

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows.Forms Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub 'New

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New ESService()}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub


#End Region

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
#Region " Component Designer generated code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer1
        '
        Me.Timer1.Interval = 60000
        '
        'ESService
        '
        Me.AutoLog = False
        Me.CanShutdown = True
        Me.ServiceName = "ESService"
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

#End Region


    ''' <summary>
    ''' Returns 1 once OnStart has run and 0 after OnStop. Before the first start it is 0, the Int16
    ''' default.
    ''' </summary>
    Public Function GetState() As Int16
        GetState = mlState
    End Function


#Region "Service Events"


    Private mlShift As Long 'Time shift between local and server time
    Private moSm As New ESSa.SecMgr
    Private msServer As String
    Private mlState As Int16
    Private mdCurrTime As DateTime

    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim mRegKey As RegistryKey

        Try
            mRegKey = Registry.LocalMachine.OpenSubKey("Software\Cynoren\Excel Server")
            ' A missing key or value throws here. The catch leaves msServer empty and startup goes
            ' on with it.
            msServer = CStr(mRegKey.GetValue("DBServer"))
            mRegKey.Close()
        Catch ex As Exception
            msServer = ""
            EventLog.WriteEntry("ESService", "No register entry")
        End Try


        ' A failed state check is only logged. Registration below is still attempted.
        If Not moSm.svrState(msServer, False, mlShift) Then
            EventLog.WriteEntry("ESService", moSm.ErrDescription)
        End If

        ' f1 is called with 1 to register or renew, and with 2 in OnStop to sign off.
        If Not moSm.f1(msServer, 1, mlShift) Then

            EventLog.WriteEntry("ESService", moSm.ErrDescription)

        Else
            EventLog.WriteEntry("ESService", "Service started")
        End If

        ' Enabled even if registration failed, so each tick tries again.
        Timer1.Enabled = True
        mlState = 1
    End Sub

    Protected Overrides Sub OnStop()
        moSm.f1(msServer, 2, mlShift)

        Timer1.Enabled = False
        EventLog.WriteEntry("ESService", "Service stopped")
        mlState = 0
    End Sub

#End Region

    Private Sub Timer1_Elapsed(ByVal Sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        ' Grows by one per tick, so ten minutes after start it is ten above its start value.
        mlShift = mlShift + 1
        If Not moSm.f1(msServer, 1, mlShift) Then
            EventLog.WriteEntry("ESService", "Unknown error, the service not running")

        End If
    End Sub

End Class
