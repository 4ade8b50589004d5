Imports System.ServiceProcess
Imports System.Timers
Imports System.ComponentModel
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class MEDICUPU

    Inherits System.ServiceProcess.ServiceBase


    Private mvTimer As New System.Timers.Timer
    Private mvTimerCheck As New System.Timers.Timer
    Private mvJobRunning As Boolean = False
Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call

    End Sub
    ' The main entry point for the process
    <MTAThread()> _
    <DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New MEDICUPU}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Me.ServiceName = "Service1"
    End Sub

 
    
    ' Clean up any resources being used.
    <DebuggerNonUserCode()> _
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
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. Once started, the
        ' mvTimer will periodically fire and Do something...

        AddHandler mvTimer.Elapsed, AddressOf mvTimer_Elapsed

        AddHandler mvTimerCheck.Elapsed, AddressOf mvTimerCheck_Elapsed

        ' When another copy is already running, this service stays up but idle, because neither
        ' timer is started.
        If Not PrevInstance() Then
            Pocetak()
            mvTimer.Interval = g_TimerInterval
            mvTimer.Enabled = True
            mvTimer.Start()
            WF(g_LogFile, "Startovan mvTimer sa intervalom " & g_TimerInterval)

            mvTimerCheck.Interval = g_TimerCheckInterval
            mvTimerCheck.Enabled = True
            mvTimerCheck.Start()
        End If

    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.

        On Error Resume Next
        ' On Error Resume Next lets the rest of the shutdown run even if logging or a timer step
        ' fails.
        WF(g_LogFile, "OnStop")

        RemoveHandler mvTimer.Elapsed, AddressOf mvTimer_Elapsed
        mvTimer.Interval = 0
        mvTimer.Enabled = False

        RemoveHandler mvTimerCheck.Elapsed, AddressOf mvTimerCheck_Elapsed
        mvTimerCheck.Interval = 0
        mvTimerCheck.Enabled = False

        On Error GoTo 0

    End Sub


    Private Sub mvTimer_Elapsed(ByVal pSender As Object, ByVal pArgs As System.Timers.ElapsedEventArgs)
        WF(g_LogFile, Now & " mvTimerElapsed  bInTimer=" & bInTimer & " mvTimer.Enabled=" & mvTimer.Enabled & " mvTimer.Interval=" & g_TimerInterval)
        ' When bInTimer is already True, the job timer is switched off and left off; only
        ' mvTimerCheck_Elapsed turns it back on.
        If bInTimer Then
            ' u zadnjih min sec se nista nije desilo, obrada nije zavrsena.
            ' Iskljucujem mvTimer
            mvTimer.Stop()
            mvTimer.Interval = g_TimerInterval
            mvTimer.Enabled = False
            WF(g_LogFile, "Stopiran mvTimer jer je u bInTimer=True")

        Else

            ' Stopping the timer before the job means a long job cannot overlap a second Elapsed
            ' event; the timer is restarted only after the job returns.
            mvTimer.Stop()
            mvTimer.Enabled = False

            WF(g_LogFile, "Pred odlazak u ObradumvTimera")

            mvJobRunning = True
            Try
                ObradamvTimera(pSender, pArgs, mvTimer)
            Finally
                mvJobRunning = False
            End Try

            WF(g_LogFile, "Po zavrsetku ObrademvTimera")
            ' If ObradamvTimera throws, these lines are skipped and the job timer stays stopped
            ' until the watchdog restarts it.
            mvTimer.Interval = g_TimerInterval
            mvTimer.Enabled = True
            mvTimer.Start()
        End If

    End Sub

    Private Sub mvTimerCheck_Elapsed(ByVal pSender As Object, ByVal pArgs As System.Timers.ElapsedEventArgs)

        ' This counts watchdog ticks. For example, with an interval of 60000 ms and a count of 10,
        ' the job timer is force-restarted about every 10 minutes unless the job is still running.
        g_lRadi += 1
        If g_lRadi >= g_TimerCheckCount Then

            ' The count is reset first, so the next forced restart is a full count of ticks away.
            g_lRadi = 0

            On Error Resume Next

            If Not mvJobRunning Then
                bInTimer = False

                mvTimer.Interval = 0
                mvTimer.Enabled = False

                mvTimer.Interval = g_TimerInterval
                mvTimer.Enabled = True
                mvTimer.Start()
            End If

            On Error GoTo 0
        End If

        WF(g_LogFile, Now & " TimerCheck: " & g_lRadi & " bInTimer=" & bInTimer & " mvTimer.Enabled=" & mvTimer.Enabled & " mvTimer.Interval=" & g_TimerInterval)
    End Sub

End Class
