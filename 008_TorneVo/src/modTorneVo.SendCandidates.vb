' Finds up to 100 measured and checked analysis-parameter rows whose visits and referrals are
' ready to send, narrowed by an optional visit IID and RBr. It reduces them to distinct visit IID
' and RBr pairs and calls SrediEksTag once for each pair. The result comes back as a client-side
' recordset. The query is built in the shared globals g_SELECT, g_WHERE, g_ORDERBY and g_SQL,
' which are cleared first. The call blocks until OpenConn succeeds, retrying every five seconds.
Option Strict Off
Option Explicit On

Imports System.ServiceProcess
Imports ADODB
Partial Module modTorneVo
	
	'Database and Recordset variables

    Public Function DajKandidateZaESlanje(ByVal lIIDPosete As Long, ByVal sRBr As String) As ADODB.Recordset

        Dim rsResult_BHMPIS As New ADODB.Recordset

        rsResult_BHMPIS.CursorLocation = CursorLocationEnum.adUseClient
        rsResult_BHMPIS.LockType = LockTypeEnum.adLockOptimistic
        rsResult_BHMPIS.CursorType = CursorTypeEnum.adOpenDynamic
        rsResult_BHMPIS.Fields.Append("IID", DataTypeEnum.adNumeric)
        Call rsResult_BHMPIS.Open(, , -1, -1)

        Dim sSQL As String
        sSQL = ""

        'u slucaju da su prethodno postavljene preko globalnih
        g_SQL = ""
        g_SELECT = ""
        g_WHERE = ""
        g_ORDERBY = ""

        'Obezbedjujemo se od gresaka ukoliko je slucajno zatvorena veza dok je program radio
        g_bConnOpen = False
        ' Loops without limit, so the function never returns while the database stays unreachable.
        Do While g_bConnOpen = False
            g_bConnOpen = OpenConn()
            If g_bConnOpen = False Then
                Threading.Thread.Sleep(5000)
            End If
        Loop

        sSQL = "SELECT TOP 100 Poseta.IID,PosetaUput.RBr FROM ((((ProtokolPrijema WITH (NOLOCK) INNER JOIN Poseta WITH (NOLOCK) ON ProtokolPrijema.IID=Poseta.IIDProtokola) INNER JOIN PosetaUput WITH (NOLOCK) ON Poseta.IID=PosetaUput.IIDPosete) INNER JOIN PosetaAnaliza WITH (NOLOCK) ON PosetaUput.IIDPosete=PosetaAnaliza.IIDPosete AND PosetaUput.RBr=PosetaAnaliza.RBr) INNER JOIN Analiza ON PosetaAnaliza.Analiza=Analiza.Analiza) INNER JOIN PosetaAnalizaHemPar WITH (NOLOCK) ON PosetaAnaliza.IID=PosetaAnalizaHemPar.IIDPoseteAnalize "
        g_SELECT = sSQL

        Dim s As String
        s = ""
        ' Optional filters end in " AND " so the fixed conditions can follow. With lIIDPosete=57
        ' and sRBr="1" the prefix is " Poseta.IID=57 AND  PosetaUput.RBr='1' AND ". A zero IID or
        ' an empty RBr adds nothing.
        s = IIf(lIIDPosete <> 0, " Poseta.IID=" & lIIDPosete & " AND ", "") & IIf(sRBr <> "", " PosetaUput.RBr='" & Replace(sRBr, "'", "''") & "' AND ", "")
        s = s & " PosetaUput.BrojUputa<>'' AND Poseta.BHMKontrolisane='4' AND (PosetaUput.EksTag='IZISRS' OR PosetaAnaliza.EksTag='IZISRS') AND Poseta.Brisan<>'D' AND PosetaUput.Brisan<>'D' AND PosetaAnaliza.Brisan<>'D' AND Poseta.IID<>0 AND PosetaAnaliza.IID<>0 "

        If g_sPoslovniceProtokola <> "" Then
            ' Quotes are doubled before commas are expanded, so a value of "A,B" becomes IN
            ' ('A','B').
            s = s & " AND ProtokolPrijema.Poslovnica IN ('" & Replace(Replace(g_sPoslovniceProtokola, "'", "''"), ",", "','") & "')"
        End If

        Dim sStavkeIzracunaveMin As String
        sStavkeIzracunaveMin = ""

        Dim sMinStavkeTxt As String
        sMinStavkeTxt = "("
        sMinStavkeTxt = sMinStavkeTxt & "PosetaAnalizaHemPar.Izmeren='4' AND PosetaAnalizaHemPar.Kontrolisan IN('2','4') AND PosetaAnalizaHemPar.NexTExIID <> 0 AND PosetaAnalizaHemPar.Tag <>'E' AND PosetaAnalizaHemPar.Brisan<>'D' AND PosetaAnalizaHemPar.IID<>0 AND PosetaAnalizaHemPar.IIDPoseteAnalize<>0 "

        If g_VerifikacijaDelay <> 0 Then
            ' Only applied when g_VerifikacijaDelay is nonzero. A visit qualifies if its control
            ' time is before the general cutoff, before the urgent cutoff with Prioritet '4', or
            ' before the critical cutoff with CriticalStatus 5, 7 or 8.
            sMinStavkeTxt = sMinStavkeTxt & " AND (Poseta.BHMVremeKontrole<=" & zrSqlDate(g_VremeVerifikacijeDo, SQLServer) & " OR (Poseta.BHMVremeKontrole<=" & zrSqlDate(g_VremeVerifikacijeHitanDo, 1) & " AND Poseta.Prioritet='4') OR (Poseta.BHMVremeKontrole<=" & zrSqlDate(g_VremeVerifikacijeCriticalDo, 1) & " AND Poseta.CriticalStatus IN ('5','7','8')))"
        End If

        sMinStavkeTxt = sMinStavkeTxt & ")"

        sStavkeIzracunaveMin = sStavkeIzracunaveMin & sMinStavkeTxt

        s = s & " AND (" & sStavkeIzracunaveMin & ")"

        g_WHERE = s


        ' The highest Prioritet and CriticalStatus sort first, so TOP 100 keeps the most pressing
        ' rows when more qualify.
        g_ORDERBY = " Poseta.Prioritet DESC, Poseta.CriticalStatus DESC, PosetaUput.IIDPosete ASC, PosetaUput.RBr ASC, PosetaAnaliza.IID ASC "

        g_SQL = g_SELECT & " WHERE " & g_WHERE & " ORDER BY " & g_ORDERBY

        sSQL = g_SQL

        rsResult_BHMPIS.Close()
        rsResult_BHMPIS = New ADODB.Recordset
        rsResult_BHMPIS.CursorLocation = CursorLocationEnum.adUseClient
        rsResult_BHMPIS.LockType = LockTypeEnum.adLockOptimistic
        rsResult_BHMPIS.CursorType = CursorTypeEnum.adOpenForwardOnly

        Dim rsResult_BHMPIS_Distinct As New ADODB.Recordset
        rsResult_BHMPIS_Distinct.CursorLocation = CursorLocationEnum.adUseClient
        rsResult_BHMPIS_Distinct.LockType = LockTypeEnum.adLockOptimistic
        rsResult_BHMPIS_Distinct.CursorType = CursorTypeEnum.adOpenDynamic
        rsResult_BHMPIS_Distinct.Fields.Append("IID", DataTypeEnum.adNumeric)
        rsResult_BHMPIS_Distinct.Fields.Append("RBr", DataTypeEnum.adVarChar, 2)
        Call rsResult_BHMPIS_Distinct.Open(, , -1, -1)

        ' The full SQL text is logged before it runs, so the log shows what was executed.
        Call WF(g_LogFile, Now & " Dohvatanje kandidata za slanje... " & vbCrLf & sSQL)

        '*******************************************
        On Error Resume Next
        ' Passing -1 for cursor and lock type leaves them unspecified, so the client cursor,
        ' optimistic lock and forward-only settings above apply.
        Call rsResult_BHMPIS.Open(sSQL, conn, -1, -1)
        Dim lErr As Long
        Dim sErr As String
        ' Err is captured before On Error GoTo 0 clears it.
        lErr = Err.Number
        sErr = Err.Description
        On Error GoTo 0
        '*******************************************
        If lErr = 0 Then
            ' This count is of joined parameter rows, not referrals. One referral with five
            ' parameters counts five times.
            Call WF(g_LogFile, Now & " TOP 100 kandidata (analiza i parametara): .RecordCount=" & rsResult_BHMPIS.RecordCount)
            If rsResult_BHMPIS.RecordCount > 0 Then

                'odredjivanje jedinstvenih uputa (IID-RBr) medju TOP 100 kandidata

                rsResult_BHMPIS.Sort = "IID"

                Do While Not rsResult_BHMPIS.EOF

                    ' The filter selects any pair already copied. RBr is quoted as text and IID is
                    ' used as a number.
                    rsResult_BHMPIS_Distinct.Filter = "IID=" & rsResult_BHMPIS.Fields("IID").Value & " AND RBr='" & rsResult_BHMPIS.Fields("RBr").Value & "'"

                    ' An empty filtered view means the pair is new. Rows (12,'01'), (12,'01'),
                    ' (12,'02') yield two distinct rows.
                    If rsResult_BHMPIS_Distinct.BOF = True Or rsResult_BHMPIS_Distinct.EOF = True Then

                        rsResult_BHMPIS_Distinct.AddNew()
                        rsResult_BHMPIS_Distinct.Fields("IID").Value = rsResult_BHMPIS.Fields("IID").Value
                        rsResult_BHMPIS_Distinct.Fields("RBr").Value = rsResult_BHMPIS.Fields("RBr").Value
                        rsResult_BHMPIS_Distinct.Update()

                    End If

                    rsResult_BHMPIS.MoveNext()
                Loop

                'prepisujemo jedinstvene upute u rezultat i sredjujemo EksTag

                rsResult_BHMPIS.Close()
                rsResult_BHMPIS = Nothing
                rsResult_BHMPIS = New ADODB.Recordset
                rsResult_BHMPIS.CursorLocation = CursorLocationEnum.adUseClient
                rsResult_BHMPIS.LockType = LockTypeEnum.adLockOptimistic
                rsResult_BHMPIS.CursorType = CursorTypeEnum.adOpenDynamic
                rsResult_BHMPIS.Fields.Append("IID", DataTypeEnum.adNumeric)
                rsResult_BHMPIS.Fields.Append("RBr", DataTypeEnum.adVarChar, 2)
                Call rsResult_BHMPIS.Open(, , -1, -1)

                ' Clears the filter left by the last pass, which would otherwise show only one
                ' pair.
                rsResult_BHMPIS_Distinct.Filter = FilterGroupEnum.adFilterNone

                Do While Not rsResult_BHMPIS_Distinct.EOF

                    rsResult_BHMPIS.AddNew()
                    rsResult_BHMPIS.Fields("IID").Value = rsResult_BHMPIS_Distinct.Fields("IID").Value
                    rsResult_BHMPIS.Fields("RBr").Value = rsResult_BHMPIS_Distinct.Fields("RBr").Value
                    rsResult_BHMPIS.Update()

                    ' Called once per distinct pair with the visit IID alone, so a visit with two
                    ' referrals is passed twice.
                    Call SrediEksTag(rsResult_BHMPIS_Distinct.Fields("IID").Value)

                    rsResult_BHMPIS_Distinct.MoveNext()
                Loop

                rsResult_BHMPIS.Filter = FilterGroupEnum.adFilterNone

            End If 'rsResult_BHMPIS.RecordCount > 0
            ' After an error this line is skipped. The error number and text are logged instead,
            ' and the recordset that failed to open is returned.
            Call WF(g_LogFile, Now & " Broj uputa za slanje: " & rsResult_BHMPIS.RecordCount)
        Else
            Call WF(g_LogFile, Now & " Greška pri dohvatanju kandidata za slanje: " & lErr & vbCrLf & sErr)
        End If

        rsResult_BHMPIS_Distinct.Close()

        DajKandidateZaESlanje = rsResult_BHMPIS

        ' g_lRadi is reset to zero on the single exit path, whether the query succeeded or failed.
        g_lRadi = 0

    End Function

End Module
