' Compares a visit's patient data with its matching electronic referral and reports field
' differences. It uses a tolerant string comparison and a tagged key/value text format, and it
' hosts the Windows service that drives periodic work with two timers. The comparison loads a
' Poseta row and an EUput row, starting either from a visit id or from a referral number, then
' checks names, birth date, parent name, sex and JMBG. The service's job timer runs ObradamvTimera
' and reschedules itself. A watchdog timer counts its own ticks and periodically re-enables the
' job timer unless a job is in progress; the two share mvJobRunning and the flag bInTimer.
Imports System.ServiceProcess
Imports System.Timers
Imports ADODB

Partial Module modTelreNix
#Region "   Declaration  "


#End Region
#Region "   General  "
    ''' <summary>
    ''' Returns "" when no comparison is possible: zero ids, missing rows, a visit whose EE is "D",
    ''' or no referral found. The visit-id path finds the referral through the visit's BrojUputa and
    ''' writes the referral's IID to lIIDEUputa. The referral-number path writes lIIDEUputa before
    ''' the visit is looked up through the SNexT tag. Otherwise it returns "Razlike Poseta-Uput: "
    ''' followed by comma-separated "field visit-referral" pairs.
    ''' </summary>
    Public Function RazlikaUPodacimaPoseteIEUputa(ByVal lIIDPosete As Long, _
                                                  ByVal lBrojUputa As Long, _
                                                  ByRef lIIDEUputa As Long _
                                                  ) As String
        Dim rsData1 As ADODB.Recordset
        Dim rsData2 As ADODB.Recordset
        Dim sStr1 As String
        Dim lBroj As Long
        Dim bOK As Boolean

        sStr1 = ""
        lBroj = 0
        RazlikaUPodacimaPoseteIEUputa = ""
        bOK = False

        ' A nonzero visit id takes priority; lBrojUputa is used only when lIIDPosete is 0.
        If lIIDPosete <> 0 Then
            rsData1 = zrGetRs(conn, "SELECT EE,Prezime,Ime,DatumRodjenja,Pol,ImeRoditelja,JMBG,BrojUputa FROM Poseta WHERE IID=" & lIIDPosete & " AND IID<>0", CursorLocationEnum.adUseClient, 1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, False)
            If Not (rsData1.BOF Or rsData1.EOF) Then
                If UCase("" & rsData1.Fields("EE").Value) = "D" Then 'Napustena , nema nista
                    bOK = False
                    rsData1.Close()
                Else
                    If "" & rsData1.Fields("BrojUputa").Value <> "" And "" & rsData1.Fields("BrojUputa").Value <> "0" Then 'ako postoji broj uputa.
                        ' Single quotes in the referral number are doubled so the value stays one
                        ' SQL string literal.
                        rsData2 = zrGetRs(conn, "SELECT IID,Prezime,Ime,DatumRodjenja,Pol,ImeRoditelja,JMBG FROM EUput WHERE Broj='" & Replace("" & rsData1.Fields("BrojUputa").Value, "'", "''") & "'", CursorLocationEnum.adUseClient, 1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, False)
                        ' Both recordsets are left open only when bOK becomes True. Every other
                        ' branch closes what it opened, because the comparison block below reads
                        ' and then closes them.
                        If Not (rsData2.BOF Or rsData2.EOF) Then
                            lIIDEUputa = rsData2.Fields("IID").Value
                            bOK = True
                        Else
                            rsData2.Close()
                            rsData1.Close()
                        End If
                    Else
                        rsData1.Close()
                    End If
                End If
            Else
                rsData1.Close()
            End If
        ElseIf lBrojUputa <> 0 Then
            rsData2 = zrGetRs(conn, "SELECT IID,Prezime,Ime,DatumRodjenja,Pol,ImeRoditelja,JMBG,SNexT FROM EUput WHERE Broj='" & lBrojUputa & "'", CursorLocationEnum.adUseClient, 1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, False)
            If Not (rsData2.BOF Or rsData2.EOF) Then
                ' The visit id is read from a "<::IIDPosete:=:n::>" tag in SNexT. A missing tag
                ' gives "", which Val turns into 0, so the visit lookup is skipped.
                lIIDPosete = Val(zrDesc("" & rsData2.Fields("SNexT").Value, "IIDPosete"))
                lIIDEUputa = rsData2.Fields("IID").Value
                If lIIDPosete <> 0 Then
                    rsData1 = zrGetRs(conn, "SELECT EE,Prezime,Ime,DatumRodjenja,Pol,ImeRoditelja,JMBG,BrojUputa FROM Poseta WHERE IID=" & lIIDPosete & " AND IID<>0", CursorLocationEnum.adUseClient, 1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly, False)
                    If Not (rsData1.BOF Or rsData1.EOF) Then
                        If UCase("" & rsData1.Fields("EE").Value) = "D" Then 'Napustena , nema nista
                            bOK = False
                            rsData1.Close()
                            rsData2.Close()
                        Else
                            bOK = True
                        End If
                    Else
                        rsData1.Close()
                        rsData2.Close()
                    End If
                Else
                    rsData2.Close()
                End If
            Else
                rsData2.Close()
            End If
        End If

        If bOK = True Then
            ' A text field is reported only when both sides are non-empty and ZP judges them
            ' different beyond its tolerance, so a blank side or a small typo is not listed.
            If ZP("" & rsData1.Fields("Prezime").Value, "" & rsData2.Fields("Prezime").Value) And "" & rsData1.Fields("Prezime").Value <> "" And "" & rsData2.Fields("Prezime").Value <> "" Then
                lBroj = lBroj + 1
                sStr1 = sStr1 & ", Prezime " & rsData1.Fields("Prezime").Value & "-" & rsData2.Fields("Prezime").Value
            End If

            If ZP("" & rsData1.Fields("Ime").Value, "" & rsData2.Fields("Ime").Value) And "" & rsData1.Fields("Ime").Value <> "" And "" & rsData2.Fields("Ime").Value <> "" Then
                lBroj = lBroj + 1
                sStr1 = sStr1 & ", Ime " & rsData1.Fields("Ime").Value & "-" & rsData2.Fields("Ime").Value
            End If

            ' Dates are compared exactly rather than with ZP's tolerance, and the same zrNz values
            ' are written into the report.
            If zrNz(rsData1.Fields("DatumRodjenja").Value, "01.01.1900") <> zrNz(rsData2.Fields("DatumRodjenja").Value, "01.01.1900") Then
                lBroj = lBroj + 1
                sStr1 = sStr1 & ", Datum rođenja " & zrNz(rsData1.Fields("DatumRodjenja").Value, "01.01.1900") & "-" & zrNz(rsData2.Fields("DatumRodjenja").Value, "01.01.1900")
            End If

            ' ImeRoditelja is reported under the label "Ime oca".
            If ZP("" & rsData1.Fields("ImeRoditelja").Value, "" & rsData2.Fields("ImeRoditelja").Value) And "" & rsData1.Fields("ImeRoditelja").Value <> "" And "" & rsData2.Fields("ImeRoditelja").Value <> "" Then
                lBroj = lBroj + 1
                sStr1 = sStr1 & ", Ime oca " & rsData1.Fields("ImeRoditelja").Value & "-" & rsData2.Fields("ImeRoditelja").Value
            End If

            If ZP("" & rsData1.Fields("Pol").Value, "" & rsData2.Fields("Pol").Value) And "" & rsData1.Fields("Pol").Value <> "" And "" & rsData2.Fields("Pol").Value <> "" Then
                lBroj = lBroj + 1
                sStr1 = sStr1 & ", Pol " & rsData1.Fields("Pol").Value & "-" & rsData2.Fields("Pol").Value
            End If

            If ZP("" & rsData1.Fields("JMBG").Value, "" & rsData2.Fields("JMBG").Value) And "" & rsData1.Fields("JMBG").Value <> "" And "" & rsData2.Fields("JMBG").Value <> "" Then
                ' A JMBG difference is listed only when both numbers also pass CheckJMBG, so an
                ' invalid number on either side is not reported.
                If (CheckJMBG("" & rsData2.Fields("JMBG").Value, SQLServer) = True) And (CheckJMBG("" & rsData1.Fields("JMBG").Value, SQLServer) = True) Then
                    lBroj = lBroj + 1
                    sStr1 = sStr1 & ", JMBG " & rsData1.Fields("JMBG").Value & "-" & rsData2.Fields("JMBG").Value
                End If
            End If

            ' Drops the leading ", " written before the first difference. With no differences Mid
            ' returns "", so no header is added below.
            sStr1 = Mid(sStr1, 3)

            rsData1.Close()
            rsData2.Close()

            If sStr1 <> "" Then sStr1 = "Razlike Poseta-Uput: " & sStr1
        End If

        RazlikaUPodacimaPoseteIEUputa = sStr1

    End Function

    ''' <summary>
    ''' Returns True when two strings differ by more than a tolerance, after ConvertString and
    ''' upper-casing. Order is ignored: each character of one string removes one occurrence from the
    ''' other, and the leftover count is tested against a limit set by the first string's length. If
    ''' no difference is found, the test repeats with the roles swapped. Example with the default 2:
    ''' MARKO vs MIRKO leaves "I", then "A". One leftover is not above the limit of 1 for lengths 3
    ''' to 6, so the result is False.
    ''' </summary>
    Public Function ZP(ByVal sStari As String, _
                      ByVal sNovi As String, _
                      Optional ByVal lBrojRazlika As Long = 2) As Boolean

        Dim lCount As Long
        Dim sChar As String
        Dim sStariU As String
        Dim sNoviU As String

        ' A negative tolerance makes every pair count as equal.
        If lBrojRazlika < 0 Then
            ZP = False
            Exit Function
        End If

        sStariU = UCase(ConvertString(sStari, TextType.LAT1250, TextType.AMERICKI, False))
        sNoviU = UCase(ConvertString(sNovi, TextType.LAT1250, TextType.AMERICKI, False))

        ' A length gap above the tolerance is a difference without any character check, e.g. 3
        ' against 7 characters.
        If Math.Abs(Len(sStariU) - Len(sNoviU)) > lBrojRazlika Then
            ZP = True
            Exit Function
        End If

        For lCount = 1 To Len(sStariU)
            sChar = Mid(sStariU, lCount, 1)
            sNoviU = Replace(sNoviU, sChar, "", , 1)
        Next lCount

        ' Strings no longer than the tolerance allow no leftover, strings up to 6 characters allow
        ' one, and longer strings allow lBrojRazlika leftovers.
        If Len(sStariU) <= lBrojRazlika Then
            If Len(sNoviU) > 0 Then
                ZP = True
            Else
                ZP = False
            End If
        ElseIf Len(sStariU) <= 6 Then
            If Len(sNoviU) > 1 Then
                ZP = True
            Else
                ZP = False
            End If
        Else
            If Len(sNoviU) > lBrojRazlika Then
                ZP = True
            Else
                ZP = False
            End If
        End If

        ' The reverse pass catches characters found only in the old string. ANA vs AN leaves
        ' nothing in the first pass, but "A" in the second, so the result is True.
        If Not ZP Then
            sStariU = UCase(ConvertString(sStari, TextType.LAT1250, TextType.AMERICKI, False))
            sNoviU = UCase(ConvertString(sNovi, TextType.LAT1250, TextType.AMERICKI, False))

            For lCount = 1 To Len(sNoviU)
                sChar = Mid(sNoviU, lCount, 1)
                sStariU = Replace(sStariU, sChar, "", , 1)
            Next lCount

            If Len(sNoviU) <= lBrojRazlika Then
                If Len(sStariU) > 0 Then
                    ZP = True
                Else
                    ZP = False
                End If
            ElseIf Len(sNoviU) <= 6 Then
                If Len(sStariU) > 1 Then
                    ZP = True
                Else
                    ZP = False
                End If
            Else
                If Len(sStariU) > lBrojRazlika Then
                    ZP = True
                Else
                    ZP = False
                End If
            End If
        End If


    End Function

    ''' <summary>
    ''' Reads or writes one value in a text of "&lt;::Name:=:Value::&gt;" tags; reading returns ""
    ''' when the tag is absent. Writing replaces an existing tag, removes it when sValue is "", or
    ''' appends a new tag when the lookup found nothing. A tag holding an empty value also counts as
    ''' not found, so a second tag is appended.
    ''' </summary>
    Public Function zrDesc(ByVal sDesc As String, _
                           ByVal sName As String, _
                           Optional ByVal sValue As String = "", _
                           Optional ByVal sSet As Boolean = False _
                           ) As String

        Dim sTemp1 As String
        Dim sTemp2 As String

        sTemp1 = zrSegment(sDesc, "<::" & sName & ":=:", "::>")

        If sSet Then
            If sValue = "" Then
                sTemp2 = ""
            Else
                sTemp2 = "<::" & sName & ":=:" & sValue & "::>"
            End If

            If sTemp1 = "" Then
                zrDesc = sDesc & sTemp2
            Else
                zrDesc = Replace(sDesc, "<::" & sName & ":=:" & sTemp1 & "::>", sTemp2)
            End If
        Else
            zrDesc = sTemp1
        End If

    End Function

    ''' <summary>
    ''' Returns the text between the segOrder-th segBegin and the following segEnd, or "" when a
    ''' delimiter is missing. With -1 it takes the first match and moves segPos past its end, so
    ''' repeated calls walk the text. With -2 it takes the first match and balances parentheses.
    ''' segInclude nonzero keeps the delimiters, segRek matches nested pairs, and CompareMethod.Text
    ''' searches case-insensitively but returns the original casing.
    ''' </summary>
    Public Function zrSegment(ByVal segFrom As String, _
                     ByVal segBegin As String, _
                     ByVal segEnd As String, _
                     Optional ByVal segOrder As Integer = 1, _
                     Optional ByVal segInclude As Integer = 0, _
                     Optional ByRef segPos As Long = 1, _
                     Optional ByVal segRek As Boolean = False, _
                     Optional ByVal optCompare As CompareMethod = CompareMethod.Binary) As String
        Dim i As Long, j As Long, Pos As Long, Count As Long, nOrder As Long
        Dim segFrom2 As String
        Dim nLenFrom As Long, nLenBegin As Long, nLenEnd As Long
        Dim nIfParentheses As Long

        nLenFrom = Len(segFrom)
        nLenBegin = Len(segBegin)
        nLenEnd = Len(segEnd)

        If segOrder = -2 Then
            If (Right(segBegin, 1) = "(") And (segEnd = ")") Then
                nIfParentheses = 1
            End If
        End If

        zrSegment = ""
        If segOrder = -1 Or segOrder = -2 Then
            nOrder = 1
        Else
            nOrder = segOrder
        End If
        Pos = segPos
        segFrom2 = segFrom

        ' Only the working copies are upper-cased; segFrom2 keeps the original text for the
        ' extraction below.
        If optCompare = CompareMethod.Text Then
            segFrom = UCase(segFrom)
            segBegin = UCase(segBegin)
            segEnd = UCase(segEnd)
        End If

        ' Each pass resumes after the previous segEnd, so segOrder 2 skips the first complete
        ' segment.
        Do While Count < nOrder
            'Pronalazi segBegin u tekstu segFrom pocev od pozicije Pos
            i = InStr(Pos, segFrom, segBegin, optCompare)
            If i = 0 Then GoTo ExitError

            i = i + nLenBegin

            'Pronalazi segEnd u tekstu segFrom, na odredjenoj poziciji pocev od pozicije i
            j = InStr(i, segFrom, segEnd, optCompare)
            If j = 0 Then GoTo ExitError
            'Problem pronalazenja ako je separator "(" i ")" a u tekstu ".....(a(bb)c......"
            If nIfParentheses = 1 Then
                Dim segSearch As String
                segSearch = Mid(segFrom, i, j - i)
                ' Grows the end until the candidate holds as many "(" as ")" and stops on ")". In
                ' "f(a(bb)c)" with begin "f(" the result becomes "a(bb)c" instead of "a(bb".
                Do While UBound(Split(segSearch, "(")) <> UBound(Split(segSearch, ")")) Or Mid(segFrom, j, 1) <> ")"
                    j = j + 1
                    If j > Len(segFrom) Then GoTo ExitError
                    segSearch = Mid(segFrom, i, j - i)
                Loop
            End If

            Count = Count + 1
            Pos = j + nLenEnd
        Loop

        ' Nested mode rescans from just after the last segBegin with depth 1; each segBegin raises
        ' the depth and each segEnd lowers it. j ends at the segEnd that brings the depth to 0,
        ' and unbalanced text returns "".
        If segRek = True Then
            Pos = 1
            j = 0
            Count = i
            Do While Pos > 0 And Count <= nLenFrom
                If Mid(segFrom, Count, nLenBegin) = segBegin Then
                    Pos = Pos + 1
                    j = Count
                    Count = Count + nLenBegin
                ElseIf Mid(segFrom, Count, nLenEnd) = segEnd Then
                    Pos = Pos - 1
                    j = Count
                    Count = Count + nLenEnd
                Else
                    Count = Count + 1
                End If
            Loop
            If Pos > 0 Then GoTo ExitError
        End If

        If segInclude = 0 Then
            zrSegment = Mid(IIf(optCompare = CompareMethod.Text, segFrom2, segFrom), i, j - i)
        Else
            zrSegment = Mid(IIf(optCompare = CompareMethod.Text, segFrom2, segFrom), i - nLenBegin, j - i + nLenBegin + nLenEnd)
        End If

        If segOrder = -1 Then
            segPos = j + Len(segEnd)
        End If

' Every failed search jumps here with the result still "" and segPos unchanged.
ExitError:
    End Function
#End Region
    Enum PE
        Comm = 1
        Timer = 2
    End Enum
    ''' <summary>
    ''' Each nonzero status is a separate bit, so states can be combined with Or and tested with
    ''' And.
    ''' </summary>
    Enum STATUSREZ
        IDLE = &H0
        CONNECTED = &H1
        SENDINGREZ = &H2
        WAITCONFIRMATION = &H4
        CONFIRMED = &H8
        TIMEOUTEXPIRED = &H10
        DBBUSY = &H20
        REFUSED = &H40
    End Enum
End Module

''' <summary>
''' Windows service hosting the job and watchdog timers; Main hands one instance to ServiceBase.Run.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class TelreNix
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Job timer; its Elapsed handler runs ObradamvTimera and restarts it with g_TimerInterval.
    ''' </summary>
    Private mvTimer As New Timers.Timer
    ''' <summary>
    ''' Watchdog timer that ticks every g_TimerCheckInterval ms and periodically re-enables the job
    ''' timer.
    ''' </summary>
    Private mvTimerCheck As New Timers.Timer
    ''' <summary>
    ''' Set only around the ObradamvTimera call; the watchdog reads it to skip restarting the job
    ''' timer while a job runs.
    ''' </summary>
    Private mvJobRunning As Boolean = False

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New TelreNix}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' components is released only on explicit disposal; the base class is disposed even if
            ' that throws.
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        AddHandler mvTimer.Elapsed, New ElapsedEventHandler(AddressOf Me.mvTimer_Elapsed)
        AddHandler mvTimerCheck.Elapsed, New ElapsedEventHandler(AddressOf Me.mvTimerCheck_Elapsed)

        ' Handlers are attached before this check, but when PrevInstance reports another instance
        ' neither timer is started.
        If PrevInstance() = False Then
            mvTimer.Enabled = False
            Pocetak()
            mvTimerCheck.Interval = g_TimerCheckInterval
            mvTimerCheck.Enabled = True
            mvTimerCheck.Start()

            If g_Protocol <> "" And g_RemotePort <> "" Then
                ' The first job tick comes after 1000 ms; later ticks use g_TimerInterval, applied
                ' after each run. Without g_Protocol and g_RemotePort the job timer is not started
                ' here, though the watchdog's periodic restart does not check these settings.
                mvTimer.Interval = 1000
                mvTimer.Enabled = True
                mvTimer.Start()
                WF(g_LogFile, "Startovan timer sa intervalom (SleepInterval) = " & g_TimerInterval & " " & Format(Now, "dd.MM.yyyy HH:mm:ss") & vbNewLine)
            End If
        End If

    End Sub

    Protected Overrides Sub OnStop()
        WF(g_LogFile, "OnStop")
        ' Timers are stopped first so no new job begins during teardown.
        mvTimer.Stop()
        mvTimer.Enabled = False
        mvTimerCheck.Stop()
        mvTimerCheck.Enabled = False

        ' Errors from removing handlers and closing g_rsPartial are ignored, so stopping continues
        ' even when the recordset is not open.
        On Error Resume Next
        RemoveHandler mvTimer.Elapsed, New ElapsedEventHandler(AddressOf Me.mvTimer_Elapsed)
        RemoveHandler mvTimerCheck.Elapsed, New ElapsedEventHandler(AddressOf Me.mvTimerCheck_Elapsed)
        mvTimer = Nothing
        g_rsPartial.Close()
        On Error GoTo 0

        g_rsPartial = Nothing
    End Sub

    Private Sub mvTimer_Elapsed(ByVal pSender As Object, ByVal pArgs As ElapsedEventArgs)
        ' When bInTimer is set, the job timer turns itself off. It stays off until the watchdog
        ' clears bInTimer and restarts it.
        If bInTimer Then
            mvTimer.Stop()
            mvTimer.Enabled = False
            Exit Sub
        End If

        mvJobRunning = True
        ' mvJobRunning is cleared in Finally, so an exception in the job cannot leave the watchdog
        ' believing a job is still running.
        Try
            ObradamvTimera(pSender, pArgs, mvTimer)
        Finally
            mvJobRunning = False
        End Try
        ' The interval is re-applied after every run, so a changed g_TimerInterval takes effect
        ' from the next tick.
        mvTimer.Interval = g_TimerInterval
        mvTimer.Enabled = True
        mvTimer.Start()
    End Sub

    Private Sub mvTimerCheck_Elapsed(ByVal pSender As Object, ByVal pArgs As ElapsedEventArgs)

        g_lRadi = g_lRadi + 1
        ' The job timer is forced back on every g_TimerCheckCount watchdog ticks, e.g. 5 ticks of
        ' 60000 ms restart it every 5 minutes, unless the job is still running.
        If g_lRadi >= g_TimerCheckCount Then
            g_lRadi = 0
            On Error Resume Next
            ' Clearing bInTimer here lets a self-stopped job timer run again. The counter was
            ' already reset, so if a job is running the next attempt waits another full cycle.
            If Not mvJobRunning Then
                bInTimer = False
                mvTimer.Interval = g_TimerInterval
                mvTimer.Enabled = True
                mvTimer.Start()
            End If
            On Error GoTo 0
        End If

        ' Logs every tick with the current counter, which reads 0 on restart ticks.
        WF(g_LogFile, Now & " TimerCheck: " & g_lRadi)

    End Sub
End Class
