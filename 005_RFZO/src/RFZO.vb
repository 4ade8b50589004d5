' Runs as a Windows service that repeatedly performs one unit of work on a self-rearming timer. A
' second timer acts as a watchdog that restarts the work timer when the shared flag bInTimer has
' left it halted. OnStart wires both Elapsed handlers, calls Pocetak while the work timer is
' disabled, and then enables both timers; OnStop closes the shared ADODB connection g_Conn and
' detaches the handlers. The handlers coordinate through mvJobRunning and the module-level values
' bInTimer, g_lRadi and dSleepInterval, and since System.Timers.Timer raises Elapsed on
' thread-pool threads they can run at the same time. The RFZOService namespace holds
' XML-serializable request and response classes whose string properties raise PropertyChanged on
' every assignment.
Imports System

Imports System.Timers
Imports System.ServiceProcess

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class RFZOServis
    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' Work timer, created with a 200 ms interval; after each completed cycle its interval is reset
    ''' to the clamped dSleepInterval. It keeps the default AutoReset of True, so it keeps raising
    ''' Elapsed until it is stopped or disabled.
    ''' </summary>
    Private mvTimer As Timers.Timer = New Timers.Timer(200)
    ''' <summary>
    ''' Watchdog timer, created without an interval, so it keeps the library default until OnStart
    ''' assigns g_TimerCheckInterval.
    ''' </summary>
    Private mvTimerCheck As Timers.Timer = New Timers.Timer
    ''' <summary>
    ''' True only while ObradamvTimeraHTTP is executing inside mvTimer_Elapsed; the watchdog reads
    ''' it so it does not restart the work timer in the middle of a job.
    ''' </summary>
    Private mvJobRunning As Boolean = False
    ''' <summary>
    ''' Handlers are attached before any timer is enabled, and the work timer stays disabled while
    ''' Pocetak runs, so no tick can fire before initialisation has finished.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        AddHandler mvTimer.Elapsed, AddressOf mvTimer_Elapsed
        AddHandler mvTimerCheck.Elapsed, AddressOf mvTimerCheck_Elapsed

        mvTimer.Enabled = False


        ' Pocetak runs synchronously before either timer starts, and g_TimerCheckInterval is read
        ' only after it returns, so a value Pocetak assigns there takes effect.
        Call Pocetak()
        mvTimer.Interval = 200

        mvTimer.Enabled = True

        WF(g_LogFile, "Startovo timer")
        mvTimerCheck.Interval = g_TimerCheckInterval
        ' Setting Enabled to True already starts a System.Timers.Timer; the Start call that
        ' follows leaves it running.
        mvTimerCheck.Enabled = True
        mvTimerCheck.Start()
    End Sub

    ''' <summary>
    ''' Shuts down in this order: the database connection first, then the work timer, then the
    ''' handlers.
    ''' </summary>
    Protected Overrides Sub OnStop()
        If g_Conn IsNot Nothing Then
            ' Close is called only when the connection is not already closed, because ADO raises
            ' an error when asked to close an object that is already closed.
            If g_Conn.State <> ADODB.ObjectStateEnum.adStateClosed Then
                g_Conn.Close()
            End If
        End If
        ' g_Conn is cleared even when it was already closed, so later code sees Nothing rather
        ' than a stale connection object.
        g_Conn = Nothing
        mvTimer.Stop()
        mvTimer.Enabled = False
        ' While resume-next is active, errors from detaching the handlers are ignored; On Error
        ' GoTo 0 then restores normal error raising for the rest of the method.
        On Error Resume Next

        RemoveHandler mvTimer.Elapsed, AddressOf mvTimer_Elapsed
        RemoveHandler mvTimerCheck.Elapsed, AddressOf mvTimerCheck_Elapsed
        On Error GoTo 0
        mvTimer = Nothing
    End Sub
    ''' <summary>
    ''' One work cycle: it skips the work while bInTimer is set, otherwise runs ObradamvTimeraHTTP,
    ''' and then re-arms the timer with an interval taken from dSleepInterval.
    ''' </summary>
    Private Sub mvTimer_Elapsed(ByVal pSender As Object, ByVal pArgs As System.Timers.ElapsedEventArgs)
        ' When bInTimer is set, the timer is halted and not re-armed, so work stays stopped until
        ' mvTimerCheck_Elapsed clears the flag and restarts it.
        If bInTimer Then
            mvTimer.Stop()
            mvTimer.Enabled = False

            Exit Sub
        End If

        ' mvJobRunning brackets only the call. The Finally clears it even when the call throws, so
        ' the watchdog can still restart the timer later. After an exception, the clamp and re-arm
        ' lines after End Try do not run.
        mvJobRunning = True
        Try
            ' The timer itself is passed along with the event arguments, so the callee can act on
            ' it directly.
            Call ObradamvTimeraHTTP(pSender, pArgs, mvTimer)
        Finally
            mvJobRunning = False
        End Try
        ' dSleepInterval is clamped into 200..1000 ms and written back to the shared variable: 50
        ' becomes 200, 5000 becomes 1000, and 600 stays 600. Because the clamped value is stored,
        ' the watchdog restart also gets an in-range value once a cycle has completed.
        If dSleepInterval < 200 Then
            dSleepInterval = 200
        ElseIf dSleepInterval > 1000 Then
            dSleepInterval = 1000
        End If
        ' Enabling and then starting the timer makes sure it runs with the new interval, even if
        ' the callee stopped or disabled it.
        mvTimer.Interval = dSleepInterval
        mvTimer.Enabled = True
        mvTimer.Start()

    End Sub
    ''' <summary>
    ''' Watchdog tick: it counts ticks in g_lRadi and, once the counter reaches g_TimerCheckCount,
    ''' logs a failure and tries to restart the work timer.
    ''' </summary>
    Private Sub mvTimerCheck_Elapsed(ByVal pSender As Object, ByVal pArgs As System.Timers.ElapsedEventArgs)
        g_lRadi = g_lRadi + 1

        ' Worked example with g_TimerCheckCount = 3 and g_lRadi starting at 0: the first two ticks
        ' raise the counter to 1 and 2. The third tick reaches 3, logs TimerCheckFailed and resets
        ' the counter to 0, so the next check happens three ticks later unless g_lRadi changes in
        ' between.
        If g_lRadi >= g_TimerCheckCount Then
            WF(g_LogFile, Now & " TimerCheckFailed ")
            g_lRadi = 0
            ' Errors from the restart are swallowed until On Error GoTo 0, so a failed restart
            ' only leaves the counter reset and the timer in whatever state it reached.
            On Error Resume Next

            ' Clearing the flag lets the next mvTimer tick process again; while a call to
            ' ObradamvTimeraHTTP is still running, nothing is restarted.
            If Not mvJobRunning Then
                bInTimer = False

                ' Stopping the timer, setting Interval and starting again restarts the countdown
                ' from zero, so the next work tick comes a full dSleepInterval later.
                mvTimer.Enabled = False
                mvTimer.Stop()

                mvTimer.Interval = dSleepInterval
                mvTimer.Enabled = True
                mvTimer.Start()
            End If


            On Error GoTo 0
        End If
    End Sub


    ''' <summary>
    ''' Releases the components container only on an explicit dispose and only when the container
    ''' exists; the Finally makes sure ServiceBase.Dispose runs even if that call throws.
    ''' </summary>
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

    ''' <summary>
    ''' Container for designer components; nothing in this class assigns it, so Dispose skips it
    ''' while it stays Nothing.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Shared Sub Main()
        ' ServiceBase.Run hands this single service instance to the Service Control Manager and
        ' blocks until the service stops; OnStart and OnStop are invoked from there.
        System.ServiceProcess.ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New RFZOServis})
    End Sub


    <System.Diagnostics.DebuggerStepThrough()> _
       Private Sub InitializeComponent()
        Me.ServiceName = "Service1"
    End Sub
End Class

Namespace RFZOService
    ''' <summary>
    ''' Request message with two elements, lbo and then zk, in the type's XML namespace. The Order
    ''' values fix that element sequence for XmlSerializer, so reordering the properties in source
    ''' does not change the XML.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://service.rzzo.rs/")>  _
    Public Class request
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Within the class, only the property setters raise PropertyChanged, so code that assigns
        ''' a backing field directly notifies no one.
        ''' </summary>
        Private lboField As String

        Private zkField As String

        ''' <summary>
        ''' Raised by each setter with the property's name. Setters do not compare old and new
        ''' values, so the event fires even when the same value is assigned again.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Form Unqualified writes lbo without a namespace even though the type itself has one; an
        ''' incoming lbo element that carries the namespace would not bind to this property.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property lbo() As String
            Get
                Return Me.lboField
            End Get
            Set(ByVal value As String)
                Me.lboField = value
                ' The event is raised after the field is stored, so a handler that reads lbo sees
                ' the new value.
                Me.RaisePropertyChanged("lbo")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property zk() As String
            Get
                Return Me.zkField
            End Get
            Set(ByVal value As String)
                Me.zkField = value
                Me.RaisePropertyChanged("zk")
            End Set
        End Property

        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached, so setters cost little when nobody
        ''' listens; the sender is always this instance.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Response with 18 string elements, Order 0 to 17 in declaration order. Every value is kept as
    ''' text with no parsing or validation, so any conversion is up to the code that reads it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://service.rzzo.rs/")>  _
    Public Class responseObv
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        Private lboField As String

        Private jmbgField As String

        Private imeField As String

        Private prezimeField As String

        Private ooField As String

        Private pooField As String

        Private broj_zkField As String

        Private overena_doField As String

        Private trajnoField As String

        Private datum_ponistavanjaField As String

        Private filijalaField As String

        Private ispostavaField As String

        Private upField As String

        Private drzava_oznakaField As String

        Private drzava_nazivField As String

        Private obveznik_pib_jmbgField As String

        Private obveznik_nazivField As String

        Private obveznik_sedisteField As String

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Order 0 puts lbo first. Once any element of a type has an explicit Order, XmlSerializer
        ''' requires one on every element, so each property here carries its own.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property lbo() As String
            Get
                Return Me.lboField
            End Get
            Set(ByVal value As String)
                Me.lboField = value
                Me.RaisePropertyChanged("lbo")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property jmbg() As String
            Get
                Return Me.jmbgField
            End Get
            Set(ByVal value As String)
                Me.jmbgField = value
                Me.RaisePropertyChanged("jmbg")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
        Public Property ime() As String
            Get
                Return Me.imeField
            End Get
            Set(ByVal value As String)
                Me.imeField = value
                Me.RaisePropertyChanged("ime")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property prezime() As String
            Get
                Return Me.prezimeField
            End Get
            Set(ByVal value As String)
                Me.prezimeField = value
                Me.RaisePropertyChanged("prezime")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4)>  _
        Public Property oo() As String
            Get
                Return Me.ooField
            End Get
            Set(ByVal value As String)
                Me.ooField = value
                Me.RaisePropertyChanged("oo")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=5)>  _
        Public Property poo() As String
            Get
                Return Me.pooField
            End Get
            Set(ByVal value As String)
                Me.pooField = value
                Me.RaisePropertyChanged("poo")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=6)>  _
        Public Property broj_zk() As String
            Get
                Return Me.broj_zkField
            End Get
            Set(ByVal value As String)
                Me.broj_zkField = value
                Me.RaisePropertyChanged("broj_zk")
            End Set
        End Property

        ''' <summary>
        ''' overena_do is a String, so whatever text arrives in the element passes through
        ''' unchanged, including an empty string.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=7)>  _
        Public Property overena_do() As String
            Get
                Return Me.overena_doField
            End Get
            Set(ByVal value As String)
                Me.overena_doField = value
                Me.RaisePropertyChanged("overena_do")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=8)>  _
        Public Property trajno() As String
            Get
                Return Me.trajnoField
            End Get
            Set(ByVal value As String)
                Me.trajnoField = value
                Me.RaisePropertyChanged("trajno")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=9)>  _
        Public Property datum_ponistavanja() As String
            Get
                Return Me.datum_ponistavanjaField
            End Get
            Set(ByVal value As String)
                Me.datum_ponistavanjaField = value
                Me.RaisePropertyChanged("datum_ponistavanja")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=10)>  _
        Public Property filijala() As String
            Get
                Return Me.filijalaField
            End Get
            Set(ByVal value As String)
                Me.filijalaField = value
                Me.RaisePropertyChanged("filijala")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=11)>  _
        Public Property ispostava() As String
            Get
                Return Me.ispostavaField
            End Get
            Set(ByVal value As String)
                Me.ispostavaField = value
                Me.RaisePropertyChanged("ispostava")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=12)>  _
        Public Property up() As String
            Get
                Return Me.upField
            End Get
            Set(ByVal value As String)
                Me.upField = value
                Me.RaisePropertyChanged("up")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=13)>  _
        Public Property drzava_oznaka() As String
            Get
                Return Me.drzava_oznakaField
            End Get
            Set(ByVal value As String)
                Me.drzava_oznakaField = value
                Me.RaisePropertyChanged("drzava_oznaka")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=14)>  _
        Public Property drzava_naziv() As String
            Get
                Return Me.drzava_nazivField
            End Get
            Set(ByVal value As String)
                Me.drzava_nazivField = value
                Me.RaisePropertyChanged("drzava_naziv")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=15)>  _
        Public Property obveznik_pib_jmbg() As String
            Get
                Return Me.obveznik_pib_jmbgField
            End Get
            Set(ByVal value As String)
                Me.obveznik_pib_jmbgField = value
                Me.RaisePropertyChanged("obveznik_pib_jmbg")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=16)>  _
        Public Property obveznik_naziv() As String
            Get
                Return Me.obveznik_nazivField
            End Get
            Set(ByVal value As String)
                Me.obveznik_nazivField = value
                Me.RaisePropertyChanged("obveznik_naziv")
            End Set
        End Property

        ''' <summary>
        ''' Last element, at Order 17; a property added after it needs its own unique Order, for
        ''' example 18, or XmlSerializer rejects the type.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=17)>  _
        Public Property obveznik_sediste() As String
            Get
                Return Me.obveznik_sedisteField
            End Get
            Set(ByVal value As String)
                Me.obveznik_sedisteField = value
                Me.RaisePropertyChanged("obveznik_sediste")
            End Set
        End Property

        ''' <summary>
        ''' Same notification helper as in request; each class carries its own copy, since they
        ''' share no base type.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Response with 24 string elements, Order 0 to 23. It shares many element names with
    ''' responseObv but also has elements that type lacks, such as srodstvo, ulica, opstina and the
    ''' _nosioca fields, while it lacks responseObv's drzava_ and obveznik_ elements.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://service.rzzo.rs/")>  _
    Public Class response
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Every field starts as Nothing, and an element missing from the XML leaves its property
        ''' unset, so readers must handle Nothing for any value.
        ''' </summary>
        Private brojField As String

        Private broj_ZK_nosilacField As String

        Private broj_zkField As String

        Private datum_odjaveField As String

        Private datum_ponistavanjaField As String

        Private filijalaField As String

        Private imeField As String

        Private ime_nosiocaField As String

        Private ispostavaField As String

        Private jmbgField As String

        Private jmbg_nosiocaField As String

        Private lboField As String

        Private lbo_nosilacField As String

        Private ooField As String

        Private opstinaField As String

        Private overena_doField As String

        Private pooField As String

        Private prezimeField As String

        Private prezime_nosiocaField As String

        Private srednje_imeField As String

        Private srodstvoField As String

        Private trajnoField As String

        Private ulicaField As String

        Private upField As String

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=0)>  _
        Public Property broj() As String
            Get
                Return Me.brojField
            End Get
            Set(ByVal value As String)
                Me.brojField = value
                Me.RaisePropertyChanged("broj")
            End Set
        End Property

        ''' <summary>
        ''' XML names are case-sensitive, so this property binds only to an element spelled with
        ''' uppercase ZK. A differently cased element is treated as unknown and ignored, which
        ''' leaves the property Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=1)>  _
        Public Property broj_ZK_nosilac() As String
            Get
                Return Me.broj_ZK_nosilacField
            End Get
            Set(ByVal value As String)
                Me.broj_ZK_nosilacField = value
                Me.RaisePropertyChanged("broj_ZK_nosilac")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=2)>  _
        Public Property broj_zk() As String
            Get
                Return Me.broj_zkField
            End Get
            Set(ByVal value As String)
                Me.broj_zkField = value
                Me.RaisePropertyChanged("broj_zk")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=3)>  _
        Public Property datum_odjave() As String
            Get
                Return Me.datum_odjaveField
            End Get
            Set(ByVal value As String)
                Me.datum_odjaveField = value
                Me.RaisePropertyChanged("datum_odjave")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=4)>  _
        Public Property datum_ponistavanja() As String
            Get
                Return Me.datum_ponistavanjaField
            End Get
            Set(ByVal value As String)
                Me.datum_ponistavanjaField = value
                Me.RaisePropertyChanged("datum_ponistavanja")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=5)>  _
        Public Property filijala() As String
            Get
                Return Me.filijalaField
            End Get
            Set(ByVal value As String)
                Me.filijalaField = value
                Me.RaisePropertyChanged("filijala")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=6)>  _
        Public Property ime() As String
            Get
                Return Me.imeField
            End Get
            Set(ByVal value As String)
                Me.imeField = value
                Me.RaisePropertyChanged("ime")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=7)>  _
        Public Property ime_nosioca() As String
            Get
                Return Me.ime_nosiocaField
            End Get
            Set(ByVal value As String)
                Me.ime_nosiocaField = value
                Me.RaisePropertyChanged("ime_nosioca")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=8)>  _
        Public Property ispostava() As String
            Get
                Return Me.ispostavaField
            End Get
            Set(ByVal value As String)
                Me.ispostavaField = value
                Me.RaisePropertyChanged("ispostava")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=9)>  _
        Public Property jmbg() As String
            Get
                Return Me.jmbgField
            End Get
            Set(ByVal value As String)
                Me.jmbgField = value
                Me.RaisePropertyChanged("jmbg")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=10)>  _
        Public Property jmbg_nosioca() As String
            Get
                Return Me.jmbg_nosiocaField
            End Get
            Set(ByVal value As String)
                Me.jmbg_nosiocaField = value
                Me.RaisePropertyChanged("jmbg_nosioca")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=11)>  _
        Public Property lbo() As String
            Get
                Return Me.lboField
            End Get
            Set(ByVal value As String)
                Me.lboField = value
                Me.RaisePropertyChanged("lbo")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=12)>  _
        Public Property lbo_nosilac() As String
            Get
                Return Me.lbo_nosilacField
            End Get
            Set(ByVal value As String)
                Me.lbo_nosilacField = value
                Me.RaisePropertyChanged("lbo_nosilac")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=13)>  _
        Public Property oo() As String
            Get
                Return Me.ooField
            End Get
            Set(ByVal value As String)
                Me.ooField = value
                Me.RaisePropertyChanged("oo")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=14)>  _
        Public Property opstina() As String
            Get
                Return Me.opstinaField
            End Get
            Set(ByVal value As String)
                Me.opstinaField = value
                Me.RaisePropertyChanged("opstina")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=15)>  _
        Public Property overena_do() As String
            Get
                Return Me.overena_doField
            End Get
            Set(ByVal value As String)
                Me.overena_doField = value
                Me.RaisePropertyChanged("overena_do")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=16)>  _
        Public Property poo() As String
            Get
                Return Me.pooField
            End Get
            Set(ByVal value As String)
                Me.pooField = value
                Me.RaisePropertyChanged("poo")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=17)>  _
        Public Property prezime() As String
            Get
                Return Me.prezimeField
            End Get
            Set(ByVal value As String)
                Me.prezimeField = value
                Me.RaisePropertyChanged("prezime")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=18)>  _
        Public Property prezime_nosioca() As String
            Get
                Return Me.prezime_nosiocaField
            End Get
            Set(ByVal value As String)
                Me.prezime_nosiocaField = value
                Me.RaisePropertyChanged("prezime_nosioca")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=19)>  _
        Public Property srednje_ime() As String
            Get
                Return Me.srednje_imeField
            End Get
            Set(ByVal value As String)
                Me.srednje_imeField = value
                Me.RaisePropertyChanged("srednje_ime")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=20)>  _
        Public Property srodstvo() As String
            Get
                Return Me.srodstvoField
            End Get
            Set(ByVal value As String)
                Me.srodstvoField = value
                Me.RaisePropertyChanged("srodstvo")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=21)>  _
        Public Property trajno() As String
            Get
                Return Me.trajnoField
            End Get
            Set(ByVal value As String)
                Me.trajnoField = value
                Me.RaisePropertyChanged("trajno")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=22)>  _
        Public Property ulica() As String
            Get
                Return Me.ulicaField
            End Get
            Set(ByVal value As String)
                Me.ulicaField = value
                Me.RaisePropertyChanged("ulica")
            End Set
        End Property

        ''' <summary>
        ''' up is last here at Order 23 but sits at Order 12 in responseObv; each type has its own
        ''' sequence, so a property copied between the two types needs its Order adjusted.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, Order:=23)>  _
        Public Property up() As String
            Get
                Return Me.upField
            End Get
            Set(ByVal value As String)
                Me.upField = value
                Me.RaisePropertyChanged("up")
            End Set
        End Property

        ''' <summary>
        ''' Fires with Me as the sender once per setter call; with no subscriber attached, the
        ''' RaiseEvent does nothing.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
