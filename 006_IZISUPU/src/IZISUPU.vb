<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class IZISUPU
    Inherits System.ServiceProcess.ServiceBase

    Private mvTimer As New System.Timers.Timer()
    Private mvTimerCheck As New System.Timers.Timer()
    Private mvJobRunning As Boolean = False
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. Your service will start receiving commands from the Service Control Manager.
        AddHandler mvTimer.Elapsed, AddressOf mvTimer_Elapsed
        AddHandler mvTimerCheck.Elapsed, AddressOf mvTimerCheck_Elapsed
        ' When another copy is running, neither timer starts and the service stays idle.
        If PrevInstance() = False Then

            Pocetak()
            mvTimer.Interval = 1000
            mvTimer.Enabled = True
            mvTimer.Start()

            mvTimerCheck.Interval = g_TimerCheckInterval
            mvTimerCheck.Enabled = True
            mvTimerCheck.Start()
        End If
    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        On Error Resume Next
        WF(g_LogFile, "OnStop")
        RemoveHandler mvTimer.Elapsed, AddressOf mvTimer_Elapsed
        RemoveHandler mvTimerCheck.Elapsed, AddressOf mvTimerCheck_Elapsed
        On Error GoTo 0
    End Sub
    Private Sub mvTimer_Elapsed(ByVal pSender As Object, ByVal pArgs As System.Timers.ElapsedEventArgs)
        ' If a run is still flagged, the timer is stopped and stays stopped until mvTimerCheck
        ' clears bInTimer and restarts it.
        If bInTimer = True Then
            mvTimer.Stop()
            mvTimer.Enabled = False
            Exit Sub
        Else
            mvJobRunning = True
            bInTimer = True
            ' The timer is stopped before the job runs, so it cannot fire again on another thread
            ' while the job is still going.
            mvTimer.Stop()
            mvTimer.Enabled = False

            Try
                ObradamvTimera(pSender, pArgs, mvTimer)
            Finally
                mvJobRunning = False
            End Try
            ' Later runs start 30 seconds after the previous job returns, not on a fixed schedule.
            mvTimer.Interval = 30000
            mvTimer.Enabled = True
            mvTimer.Start()
        End If

    End Sub

    Private Sub mvTimerCheck_Elapsed(ByVal pSender As Object, ByVal pArgs As System.Timers.ElapsedEventArgs)
        ''Podesavam bInTimer na false -da se timer obradi odmah kad padne inTimer na false   
        g_lRadi += 1
        ' With a count of 5, every fifth tick resets the counter to 0 and re-arms the job unless it is still running.
        If g_lRadi >= g_TimerCheckCount Then
            g_lRadi = 0
            ' Errors are ignored only while re-arming the timer; the file cleanup below can still
            ' throw.
            On Error Resume Next
            If Not mvJobRunning Then
                bInTimer = False
                mvTimer.Interval = g_TimerInterval
                mvTimer.Enabled = True
                mvTimer.Start()
            End If
            On Error GoTo 0
            ' Log files use a cutoff of one day back, and the two referral-archive folders use two
            ' days back.
            JsonExtensions.ObrisiBajateFajlove(g_LogFolder, Format(DateAdd(DateInterval.Day, -1, Date.Now), ""))
            JsonExtensions.ObrisiBajateFajlove(g_LogFolderPreuzetiUputi, Format(DateAdd(DateInterval.Day, -2, Date.Now), ""))
            JsonExtensions.ObrisiBajateFajlove(g_LogFolderObrisaniUputi, Format(DateAdd(DateInterval.Day, -2, Date.Now), ""))

        End If
        WF(g_LogFile, Now & " TimerCheck: " & g_lRadi)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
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

    'The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        'More than one NT Service may run within the same process. To add
        'another service to this process, change the following line to
        'create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New IZISUPU}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"
    End Sub

End Class
