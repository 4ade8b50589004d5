' Runs as a Windows service driven by two timers that share module-level state. Unless
' PrevInstance reports another instance, Pocetak prepares the main timer, whose ticks hand work to
' ObradamvTimera. A watchdog timer counts its ticks in g_lRadi and periodically restarts the main
' timer, reviving it after the bInTimer guard stops it.
Imports System.ServiceProcess

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class TorneVo
    Inherits System.ServiceProcess.ServiceBase

    Private mvTimer As New System.Timers.Timer
    Private mvTimerCheck As New System.Timers.Timer
#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New TorneVo}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    Private components As System.ComponentModel.IContainer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "TorneVo"
    End Sub

#End Region


    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Handlers are attached before the instance check, so they stay attached even when no
        ' timer is started.
        AddHandler mvTimer.Elapsed, AddressOf mvTimer_Elapsed
        AddHandler mvTimerCheck.Elapsed, AddressOf mvTimerCheck_Elapsed

            If Not PrevInstance() Then
                ' The timer stays disabled while Pocetak runs, so no tick fires before setup
                ' finishes.
                mvTimer.Enabled = False
                Pocetak(mvTimer)

                ' Only the first tick waits one second; the handler switches to g_TimerInterval
                ' afterwards.
                mvTimer.Interval = 1000
                mvTimer.Enabled = True
                mvTimer.Start()

                mvTimerCheck.Interval = g_TimerCheckInterval
                mvTimerCheck.Enabled = True
                mvTimerCheck.Start()
            End If
    End Sub

    Protected Overrides Sub OnStop()
        WF(g_LogFile, "OnStop")
        ' The watchdog is stopped first so it cannot restart the main timer while that timer is
        ' torn down.
        mvTimerCheck.Stop()

        On Error Resume Next
            
            RemoveHandler mvTimer.Elapsed, AddressOf mvTimer_Elapsed
            RemoveHandler mvTimerCheck.Elapsed, AddressOf mvTimerCheck_Elapsed
        On Error GoTo 0

        mvTimer.Stop()
        mvTimer.Enabled = False
        mvTimer = Nothing
    End Sub

    Private Sub mvTimer_Elapsed(ByVal pSender As Object, ByVal pArgs As System.Timers.ElapsedEventArgs)
        'Prekini ako vekje raboti.
        If bInTimer Then 'Dokolku bidat istrkani poveke od eden elapsed timer. 
            ' The main timer then stays idle until the watchdog restarts it.
            mvTimer.Stop()
            mvTimer.Enabled = False
            Return
        End If

        ObradamvTimera(pSender, pArgs, mvTimer)

        ' Setting Interval restarts the countdown, so the next tick is timed from the end of
        ' processing.
        mvTimer.Interval = g_TimerInterval
        mvTimer.Enabled = True
        mvTimer.Start()
    End Sub

    Private Sub mvTimerCheck_Elapsed(ByVal pSender As Object, ByVal pArgs As System.Timers.ElapsedEventArgs)
        g_lRadi = g_lRadi + 1 'Broj na radna iteracija.

        ' For example, with g_TimerCheckCount of 3, the third watchdog tick resets the counter to
        ' 0 and restarts the main timer.
        If g_lRadi >= g_TimerCheckCount Then
            g_lRadi = 0

            ' Errors while restarting are ignored, such as when OnStop has already set mvTimer to
            ' Nothing.
            On Error Resume Next
                mvTimer.Interval = g_TimerInterval
                mvTimer.Enabled = True
                mvTimer.Start()
            On Error GoTo 0
        End If
    End Sub
End Class
