' Finds up to 100 rows of visit referrals marked for external sending and returns them as a list
' of distinct (IID, RBr) pairs. The query text is built from the caller's optional filters and
' several module-level settings (branch list, cutoff times, verification delay). That text is also
' stored in the shared g_SELECT, g_WHERE, g_ORDERBY and g_SQL variables. The query runs over the
' shared conn, which is reopened first. Duplicate pairs are removed in a disconnected work
' recordset and copied into a fresh recordset, which the caller receives. g_lRadi is reset to zero
' on exit.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.io

Partial Module modMedicRez
	
	Public Function DajKandidateZaESlanje(ByVal lIIDPosete As Long, ByVal sRBr As String) As ADODB.Recordset
		Dim ProtokolPrijema As ADODB.Recordset
        Dim ProtokolPrijema1 As ADODB.Recordset

        ProtokolPrijema = New ADODB.Recordset
        ProtokolPrijema.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ProtokolPrijema.LockType = ADODB.LockTypeEnum.adLockOptimistic
        ProtokolPrijema.CursorType = ADODB.CursorTypeEnum.adOpenStatic
        ProtokolPrijema.Fields.Append("IID", ADODB.DataTypeEnum.adInteger)
        ProtokolPrijema.Open()


        Dim sSQL As String, sWhere As String
        sSQL = ""

        g_SQL = ""
        g_SELECT = ""
        g_WHERE = ""
        g_ORDERBY = ""

        ' Retries OpenConn every 5 seconds until it succeeds, so this call blocks for as long as
        ' the database cannot be reached.
        g_bConnOpen = False
        Do While g_bConnOpen = False
            g_bConnOpen = OpenConn()
            If g_bConnOpen = False Then
                System.Threading.Thread.Sleep(5000)
            End If
        Loop

        sSQL = "SELECT TOP 100 Poseta.IID,PosetaUput.RBr " & _
            "FROM ((((ProtokolPrijema WITH (NOLOCK) INNER JOIN Poseta WITH (NOLOCK) ON ProtokolPrijema.IID=Poseta.IIDProtokola) INNER JOIN PosetaUput WITH (NOLOCK) ON Poseta.IID=PosetaUput.IIDPosete) INNER JOIN PosetaAnaliza WITH (NOLOCK) ON PosetaUput.IIDPosete=PosetaAnaliza.IIDPosete AND PosetaUput.RBr=PosetaAnaliza.RBr) INNER JOIN Analiza ON PosetaAnaliza.Analiza=Analiza.Analiza) LEFT JOIN PosetaAnalizaHemPar WITH (NOLOCK) ON PosetaAnaliza.IID=PosetaAnalizaHemPar.IIDPoseteAnalize "

        g_SELECT = sSQL

        sWhere = ""

		' The visit filter is added only for a nonzero id, and the RBr filter only for a non-empty
		' string, with quotes doubled: "A'1" becomes 'A''1'.
		sWhere = VB.IIf(lIIDPosete <> 0, " Poseta.IID=" & CStr(lIIDPosete) & " AND ", "") & _
		VB.IIf(sRBr <> "", " PosetaUput.RBr='" & Replace(sRBr, "'", "''") & "' AND ", "") & _
		" PosetaUput.BrojUputa<>'' AND (PosetaUput.EksTag='DRMEDIC' OR PosetaAnaliza.EksTag='DRMEDIC') AND Poseta.Brisan<>'D' AND PosetaUput.Brisan<>'D' AND PosetaAnaliza.Brisan<>'D' AND Poseta.IID<>0 AND PosetaAnaliza.IID<>0 "
		
		If g_sPoslovniceProtokola <> "" Then
			' Each comma in the branch list becomes a quoted separator, so "01,02" yields IN
			' ('01','02').
			sWhere = sWhere & " AND ProtokolPrijema.Poslovnica IN ('" & Replace(Replace(g_sPoslovniceProtokola, "'", "''"), ",", "','") & "')"
		End If
		
		Dim sDetaljiWhere As String
		
		' First branch covers sample-taking analyses added after g_VremeBajatOd. Their parameter
		' row must be measured ('4') and controlled ('4' or '2'), or the LEFT JOIN found no
		' parameter row at all. AND binds tighter than OR inside the inner parentheses.
		sDetaljiWhere = " (Analiza.UzimanjeUzorka='D' AND PosetaAnaliza.EksImpeks IN('','I') AND PosetaAnaliza.VremeAddNew>" & zrSqlDate(g_VremeBajatOd, SQLServer) & ") AND ((PosetaAnalizaHemPar.Izmeren='4' AND (PosetaAnalizaHemPar.Kontrolisan='4' OR PosetaAnalizaHemPar.Kontrolisan='2') OR PosetaAnalizaHemPar.IID IS NULL)) "
		sDetaljiWhere = sDetaljiWhere & " OR "
		
		Dim sMasterDetaljiWhere4 As String
		
		sMasterDetaljiWhere4 = "("
		sMasterDetaljiWhere4 = sMasterDetaljiWhere4 & "PosetaAnalizaHemPar.Izmeren='4' AND PosetaAnalizaHemPar.Kontrolisan='4' AND PosetaAnalizaHemPar.Tag IN('','I') AND PosetaAnalizaHemPar.Brisan<>'D' AND PosetaAnalizaHemPar.IID<>0 AND PosetaAnalizaHemPar.IIDPoseteAnalize<>0 "
		' With a nonzero delay, the control time must fall on or before one of three cutoffs: the
		' normal one, the urgent one when Prioritet is '4', or the critical one when
		' CriticalStatus is 5, 7 or 8.
		If g_VerifikacijaDelay <> 0 Then
            sMasterDetaljiWhere4 = sMasterDetaljiWhere4 & " AND " & "(PosetaAnalizaHemPar.VremeKontrole<=" & zrSqlDate(g_VremeVerifikacijeDo, SQLServer) & " OR (PosetaAnalizaHemPar.VremeKontrole<=" & zrSqlDate(g_VremeVerifikacijeHitanDo, 1) & " AND Poseta.Prioritet='4')" & " OR " & "(PosetaAnalizaHemPar.VremeKontrole<=" & zrSqlDate(g_VremeVerifikacijeCriticalDo, 1) & " AND Poseta.CriticalStatus IN ('5','7','8')))"
        End If
		sMasterDetaljiWhere4 = sMasterDetaljiWhere4 & ")"

		sDetaljiWhere = sDetaljiWhere & sMasterDetaljiWhere4
		sWhere = sWhere & " AND (" & sDetaljiWhere & ")"

        g_WHERE = sWhere

		' Priority and critical status sort first, so TOP 100 keeps the most urgent rows when more
		' qualify.
		g_ORDERBY = " Poseta.Prioritet DESC, Poseta.CriticalStatus DESC, PosetaUput.IIDPosete ASC, PosetaUput.RBr ASC, PosetaAnaliza.IID ASC "

		g_SQL = g_SELECT & " WHERE " & g_WHERE & " ORDER BY " & g_ORDERBY
        sSQL = g_SQL

        ' The recordset opened at the start is closed and replaced by one that will hold the query
        ' result.
        ProtokolPrijema.Close()
        ProtokolPrijema = New ADODB.Recordset
        ProtokolPrijema.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ProtokolPrijema.LockType = ADODB.LockTypeEnum.adLockOptimistic
        ProtokolPrijema.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly

        ' Disconnected work set used only to collect each (IID, RBr) pair once.
        ProtokolPrijema1 = New ADODB.Recordset
        ProtokolPrijema1.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ProtokolPrijema1.LockType = ADODB.LockTypeEnum.adLockOptimistic
        ProtokolPrijema1.CursorType = ADODB.CursorTypeEnum.adOpenStatic
        ProtokolPrijema1.Fields.Append("IID", ADODB.DataTypeEnum.adInteger)
        ProtokolPrijema1.Fields.Append("RBr", ADODB.DataTypeEnum.adVarChar, 2)
        ProtokolPrijema1.Open()

        WF(g_LogFile, Now & " Dohvatanje kandidata za slanje...  " & vbNewLine & sSQL)

		Dim lErrorNumber As Long
		Dim sErrorMsg As String

        ' The error is captured and local error handling is switched off again, so a failed query
        ' is logged instead of raised.
        On Error Resume Next
        ProtokolPrijema.Open(sSQL, conn)
        lErrorNumber = Err.Number
        sErrorMsg = Err.Description
        On Error GoTo 0

        If lErrorNumber = 0 Then

            WF(g_LogFile, Now & " TOP 100 kandidata (analiza i parametara): .RecordCount=" & ProtokolPrijema.RecordCount)

            If ProtokolPrijema.RecordCount > 0 Then

                ' Sorting by IID groups the rows of one visit together before they are copied.
                ProtokolPrijema.Sort = "IID"

                Do While Not ProtokolPrijema.EOF = True

                    ' The filter leaves the work set empty only for an unseen pair. For example,
                    ' rows (5,'01'), (5,'01'), (5,'02') produce two entries.
                    ProtokolPrijema1.Filter = "IID=" & ProtokolPrijema.Fields("IID").Value & " AND RBr='" & ProtokolPrijema.Fields("RBr").Value & "'"
                    If ProtokolPrijema1.BOF Or ProtokolPrijema1.EOF Then
                        ProtokolPrijema1.AddNew()
                        ProtokolPrijema1.Fields("IID").Value = ProtokolPrijema.Fields("IID").Value
                        ProtokolPrijema1.Fields("RBr").Value = ProtokolPrijema.Fields("RBr").Value
                        ProtokolPrijema1.Update()
                    End If

                    ProtokolPrijema.MoveNext()
                Loop

                ' The query result is discarded and replaced by a disconnected recordset with just
                ' the IID and RBr fields. The connection is therefore no longer needed by whoever
                ' reads the returned rows.
                ProtokolPrijema.Close()
                ProtokolPrijema = Nothing
                ProtokolPrijema = New ADODB.Recordset
                ProtokolPrijema.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                ProtokolPrijema.LockType = ADODB.LockTypeEnum.adLockOptimistic
                ProtokolPrijema.CursorType = ADODB.CursorTypeEnum.adOpenStatic
                ProtokolPrijema.Fields.Append("IID", ADODB.DataTypeEnum.adInteger)
                ProtokolPrijema.Fields.Append("RBr", ADODB.DataTypeEnum.adVarChar, 2)
                ProtokolPrijema.Open()

                ' Clearing the filter exposes every collected pair and positions at the first one
                ' before copying.
                ProtokolPrijema1.Filter = ADODB.FilterGroupEnum.adFilterNone
                Do While Not ProtokolPrijema1.EOF = True

                    ProtokolPrijema.AddNew()
                    ProtokolPrijema.Fields("IID").Value = ProtokolPrijema1.Fields("IID").Value
                    ProtokolPrijema.Fields("RBr").Value = ProtokolPrijema1.Fields("RBr").Value
                    ProtokolPrijema.Update()

                    ProtokolPrijema1.MoveNext()
                Loop

                ProtokolPrijema.Filter = ADODB.FilterGroupEnum.adFilterNone

            End If

            ' When the query returned no rows, the count logged is that of the empty query result.
            WF(g_LogFile, Now & " Broj uputa za slanje: " & ProtokolPrijema.RecordCount)

        Else
            ' On failure the recordset returned is the one whose Open did not succeed.
            WF(g_LogFile, Now & " Greška pri dohvatanju kandidata za slanje: " & lErrorNumber & vbNewLine & sErrorMsg)
		End If
		
		' Only the work set is closed; the returned recordset stays open for the caller.
		ProtokolPrijema1.Close()
		DajKandidateZaESlanje = ProtokolPrijema
		g_lRadi = 0

	End Function

End Module
