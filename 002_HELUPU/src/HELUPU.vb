Imports System.ServiceProcess
Imports System.Timers

Public Class HELUPU
    Inherits System.ServiceProcess.ServiceBase

    Private mvTimer As Timers.Timer = New System.Timers.Timer

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Set things in motion so your service can do its work.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        AddHandler mvTimer.Elapsed, AddressOf mvTimer_Elapsed

        If PrevInstance() Then Return
        'Looking for previous instance of service running

        Pocetak()

        ' Without protocol or port the timer never starts; the service stays running idle.
        If g_Protocol = "" Then Return

        If g_RemotePort = "" Then Return

        mvTimer.Interval = 1000
        mvTimer.Enabled = True
        mvTimer.Start()


    End Sub

    ''' <summary>
    ''' Stop this service.
    ''' </summary>
    Protected Overrides Sub OnStop()
        WF(g_LogFile, "OnStop")
    End Sub

    Private Sub mvTimer_Elapsed(ByVal pSender As Object, ByVal pArgs As ElapsedEventArgs)
        If bInTimer Then
            mvTimer.Stop()
            mvTimer.Enabled = False
            Return
        End If
        bInTimer = True

        ' Elapsed fires on pool threads; stopping here keeps ticks from overlapping.
        mvTimer.Stop()
        mvTimer.Enabled = False

        ObradamvTimera(pSender, pArgs, mvTimer)

        ' Later ticks come 100 ms after processing ends, not the initial 1000 ms.
        mvTimer.Interval = 100
        mvTimer.Enabled = True
    End Sub
End Class
