' Builds plain-text laboratory report fragments from database rows over ADO and records mismatches
' between a visit and its e-referral. DajTekstMCBNalaza reads an analysis row, the best-ranked
' finding for it, that finding's bacteria and each bacterium's antibiotic results, concatenating
' them into one multi-line string. The bH flag switches every query to the "H"-suffixed variant of
' each table, and the SQLServer value picks Access-style IIF or SQL Server CASE syntax.
' ProveraPodatakaEUputPoseta uses the module-level conn rather than a parameter, so conn must be
' open before it is called.
Imports System.ServiceProcess
Imports System.Reflection
Imports Microsoft.Win32

Module modTelreNix

    Public EOF As String
    ''' <summary>
    ''' Shared connection used by ProveraPodatakaEUputPoseta; DajTekstMCBNalaza declares its own
    ''' conn parameter, which hides this field inside that function.
    ''' </summary>
    Public conn As ADODB.Connection

    ''' <summary>
    ''' Dialect switch read the same way as DajTekstMCBNalaza's parameter of the same name, which
    ''' hides this field there: 0 means IIF/CSTR syntax, 1 or -1 means CASE/CAST syntax.
    ''' </summary>
    Public SQLServer As Integer

    ''' <summary>
    ''' Returns "" when no undeleted analysis row matches lIIDPoseteAnalize; otherwise returns the
    ''' analysis name, an optional note block, then one finding's result, causative bacteria with
    ''' antibiograms, DMP, note and interpretation, in that order.
    ''' </summary>
    Public Function DajTekstMCBNalaza(ByRef conn As ADODB.Connection, ByVal SQLServer As Integer, ByVal lIIDPoseteAnalize As Long, ByVal bH As Boolean) As String

        Dim rs1 As ADODB.Recordset
        Dim rs2 As ADODB.Recordset
        Dim rs3 As ADODB.Recordset
        Dim rs4 As ADODB.Recordset

        Dim sIzvestaj As String
        Dim sSQL As String
        Dim sKomentar As String
        Dim sBakterija As String
        Dim sAntibiogram As String
        Dim sNalazi As String

        sIzvestaj = ""
        sSQL = ""
        sNalazi = ""

        ' Both branches select the same columns and rows; only the conditional-expression syntax
        ' differs between the two engines.
        If SQLServer = 0 Then
            sSQL = "SELECT " & _
            "Analiza.Analiza," & _
            "IIF(PosetaAnaliza" & IIf(bH = True, "H", "") & ".JednokratniNaziv<>'',PosetaAnaliza" & IIf(bH = True, "H", "") & ".JednokratniNaziv,Analiza.Naziv) AS NazivAnalize," & _
            "Analiza.MCB,Analiza.MCBImaHemPar, " & _
            "PosetaAnaliza" & IIf(bH = True, "H", "") & ".Napomena, TipskaNapomena.Tekst AS TekstTipskeNapomene " & _
            "FROM (PosetaAnaliza" & IIf(bH = True, "H", "") & " INNER JOIN Analiza ON PosetaAnaliza" & IIf(bH = True, "H", "") & ".Analiza=Analiza.Analiza) " & _
            "LEFT JOIN TipskaNapomena ON PosetaAnaliza" & IIf(bH = True, "H", "") & ".TNA=TipskaNapomena.TipskaNapomena" & _
            " WHERE PosetaAnaliza" & IIf(bH = True, "H", "") & ".IID=" & (lIIDPoseteAnalize) & " AND PosetaAnaliza" & IIf(bH = True, "H", "") & ".Brisan<>'D'"
        ElseIf SQLServer = 1 Or SQLServer = -1 Then

            sSQL = "SELECT " & _
            "Analiza.Analiza, " & _
            "CASE WHEN (PosetaAnaliza" & IIf(bH = True, "H", "") & ".JednokratniNaziv<>'') THEN PosetaAnaliza" & IIf(bH = True, "H", "") & ".JednokratniNaziv Else Analiza.Naziv End AS NazivAnalize, " & _
            "Analiza.MCB, Analiza.MCBImaHemPar, " & _
            "PosetaAnaliza" & IIf(bH = True, "H", "") & ".Napomena, TipskaNapomena.Tekst AS TekstTipskeNapomene " & _
            "FROM (PosetaAnaliza" & IIf(bH = True, "H", "") & " INNER JOIN Analiza ON PosetaAnaliza" & IIf(bH = True, "H", "") & ".Analiza=Analiza.Analiza) " & _
            "LEFT JOIN TipskaNapomena ON PosetaAnaliza" & IIf(bH = True, "H", "") & ".TNA=TipskaNapomena.TipskaNapomena" & _
            " WHERE PosetaAnaliza" & IIf(bH = True, "H", "") & ".IID=" & (lIIDPoseteAnalize) & " AND PosetaAnaliza" & IIf(bH = True, "H", "") & ".Brisan<>'D'"
        End If

        rs1 = zrGetRs(conn, sSQL, ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, False)

        ' BOF Or EOF is true only for an empty recordset, so the report stays "" and only rs1 is
        ' closed.
        If Not (rs1.BOF Or rs1.EOF) Then

            Dim sMCB As String
            Dim sNazivAnalize As String
            Dim sMCBImaHemPar As String
            Dim sNapomena As String
            Dim sTekstTipskeNapomene As String

            sMCB = CStr("") & (rs1.Fields("MCB").Value)
            sNazivAnalize = CStr("") & (rs1.Fields("NazivAnalize").Value)
            sMCB = CStr("") & (rs1.Fields("MCB").Value)
            sMCBImaHemPar = CStr("") & (rs1.Fields("MCBImaHemPar").Value)

            sIzvestaj = sNazivAnalize

            ' With both notes present the text becomes name, a blank line, "Napomena: ", each note
            ' on its own line, then a trailing newline; with neither, nothing is added.
            If CStr("") & (rs1.Fields("Napomena").Value) <> "" Or _
            CStr("") & (rs1.Fields("TekstTipskeNapomene").Value) <> "" Then
                sIzvestaj = sIzvestaj & vbNewLine & vbNewLine & "Napomena: "
                If CStr("") & (rs1.Fields("Napomena").Value) <> "" Then sIzvestaj = sIzvestaj & vbNewLine & CStr("") & (rs1.Fields("Napomena").Value)
                If CStr("") & (rs1.Fields("TekstTipskeNapomene").Value) <> "" Then sIzvestaj = sIzvestaj & vbNewLine & CStr("") & (rs1.Fields("TekstTipskeNapomene").Value)
                sIzvestaj = sIzvestaj & vbNewLine
            End If

            ' Findings are ranked 1 when Rezultat is non-empty, 2 when only DMP is non-empty, else
            ' 3, so a finding with a result comes first.
            If SQLServer = 0 Then
                sSQL = "SELECT * FROM PosetaAnalizaMCBNalaz" & IIf(bH = True, "H", "") & " WHERE " & _
                "IIDPoseteAnalize=" & (lIIDPoseteAnalize) & " AND PosetaAnalizaMCBNalaz" & IIf(bH = True, "H", "") & ".IID<>0 AND PosetaAnalizaMCBNalaz" & IIf(bH = True, "H", "") & ".Brisan<>'D' ORDER BY IIF(CSTR(PosetaAnalizaMCBNalaz" & IIf(bH = True, "H", "") & ".Rezultat)<>'',1,IIF(CSTR(PosetaAnalizaMCBNalaz" & IIf(bH = True, "H", "") & ".DMP)<>'',2,3))"
            Else
                ' Casting to varchar(4000) makes the columns comparable with <> as ordinary
                ' strings; only the sort key is cast, not the selected data.
                sSQL = "SELECT * FROM PosetaAnalizaMCBNalaz" & IIf(bH = True, "H", "") & " WHERE " & _
                "IIDPoseteAnalize=" & (lIIDPoseteAnalize) & " AND PosetaAnalizaMCBNalaz" & IIf(bH = True, "H", "") & ".IID<>0 AND PosetaAnalizaMCBNalaz" & IIf(bH = True, "H", "") & ".Brisan<>'D' ORDER BY " & _
                " CASE WHEN (CAST(PosetaAnalizaMCBNalaz" & IIf(bH = True, "H", "") & ".Rezultat AS varchar(4000))<>'') THEN 1 " & _
                "WHEN (CAST(PosetaAnalizaMCBNalaz" & IIf(bH = True, "H", "") & ".DMP AS varchar(4000))<>'') THEN 2 " & _
                "ELSE 3 End"
            End If
            rs2 = zrGetRs(conn, sSQL, ADODB.CursorLocationEnum.adUseClient, 1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, False)

            ' Only the current (first-ranked) finding row is read; rs2 is never advanced, so
            ' lower-ranked findings do not appear in the text.
            If Not (rs2.BOF Or rs2.EOF) Then
                Dim sRezultat As String
                Dim sDMP As String
                Dim sInterpretacija As String
                Dim sNalaz As String
                Dim biIzvestaj As Long
                Dim iDonjeGraniceIUnitsDUK As Integer
                Dim iDonjeGraniceIUnitsDUK2 As Integer

                sRezultat = CStr("") & (rs2.Fields("Rezultat").Value)
                sDMP = CStr("") & (rs2.Fields("DMP").Value)
                sInterpretacija = CStr("") & (rs2.Fields("Interpretacija").Value)
                sNapomena = CStr("") & (rs2.Fields("Napomena").Value)

                ' The result is appended even when empty, which still adds a newline.
                sIzvestaj = sIzvestaj & vbNewLine & sRezultat

                sSQL = "SELECT " & _
                "BakterijaUUzorku" & IIf(bH = True, "H", "") & ".*, " & _
                "Bakterija.Naziv AS NazivBakterije " & _
                "FROM BakterijaUUzorku" & IIf(bH = True, "H", "") & " INNER JOIN Bakterija ON BakterijaUUzorku" & IIf(bH = True, "H", "") & ".Bakterija=Bakterija.Bakterija WHERE " & _
                "BakterijaUUzorku" & IIf(bH = True, "H", "") & ".IIDPoseteAnalizeMCBNalaza=" & rs2.Fields("IID").Value & " AND BakterijaUUzorku" & IIf(bH = True, "H", "") & ".Brisan<>'D' AND BakterijaUUzorku" & IIf(bH = True, "H", "") & ".IID<>0 ORDER BY BakterijaUUzorku" & IIf(bH = True, "H", "") & ".RBr,BakterijaUUzorku" & IIf(bH = True, "H", "") & ".IID"
                ' Bacteria are listed in RBr order, with IID breaking ties between equal RBr
                ' values.
                rs3 = zrGetRs(conn, sSQL, ADODB.CursorLocationEnum.adUseClient, 4, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, False)

                Dim sNazivBakterije As String
                Dim sAntibiogramUzorka As String

                ' With a client-side static cursor, RecordCount holds the real row count, so the
                ' header "Uzročnici:" appears only when at least one bacterium exists.
                If rs3.RecordCount > 0 Then
                    sNalazi = "Uzročnici:"
                    While Not rs3.EOF
                        sNazivBakterije = ""
                        sAntibiogramUzorka = ""
                        ' Example: name "Bacterium A", Znak ">", BrojBakterijaUN 10,
                        ' BrojBakterijaUT "5" gives "Bacterium A > 10 5"; with an empty Znak and a
                        ' UN of 0, only the name and UT remain, and Trim drops the trailing space
                        ' left by an empty UT.
                        sNazivBakterije = Trim(CStr("") & (rs3.Fields("NazivBakterije").Value) & IIf(CStr("") & (rs3.Fields("Znak").Value) <> "", " " & (rs3.Fields("Znak").Value), "") & IIf(rs3.Fields("BrojBakterijaUN").Value <> 0, " " & (rs3.Fields("BrojBakterijaUN").Value), "") & " " & (rs3.Fields("BrojBakterijaUT").Value))

                        sSQL = "SELECT " & _
                        "AntibiogramUzorka" & IIf(bH = True, "H", "") & ".*, " & _
                        "Antibiotik.Naziv AS NazivAntibiotika " & _
                        "FROM AntibiogramUzorka" & IIf(bH = True, "H", "") & " INNER JOIN Antibiotik ON AntibiogramUzorka" & IIf(bH = True, "H", "") & ".Antibiotik=Antibiotik.Antibiotik WHERE " & _
                        "AntibiogramUzorka" & IIf(bH = True, "H", "") & ".IIDBakterijeUUzorku=" & rs3.Fields("IID").Value & " AND AntibiogramUzorka" & IIf(bH = True, "H", "") & ".Brisan<>'D' AND AntibiogramUzorka" & IIf(bH = True, "H", "") & ".IID<>0 ORDER BY AntibiogramUzorka" & IIf(bH = True, "H", "") & ".RBr,AntibiogramUzorka" & IIf(bH = True, "H", "") & ".IID"
                        ' One query per bacterium, so the number of round trips grows with the
                        ' bacteria count.
                        rs4 = zrGetRs(conn, sSQL, ADODB.CursorLocationEnum.adUseClient, 20, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, False)

                        While Not rs4.EOF
                            ' Each antibiotic goes on its own line as "name : result" beneath its
                            ' bacterium line.
                            sAntibiogramUzorka = sAntibiogramUzorka & vbNewLine & (rs4.Fields("NazivAntibiotika").Value) & " : " & (rs4.Fields("Rezultat").Value)
                            rs4.MoveNext()
                        End While

                        rs4.Close()
                        sNalazi = sNalazi & vbNewLine & sNazivBakterije & sAntibiogramUzorka
                        rs3.MoveNext()
                    End While
                End If

                rs3.Close()

                ' sNalazi is only filled when rs3 has rows, so no header is written without
                ' bacteria.
                If Not sNalazi = "" Then sIzvestaj = sIzvestaj & vbNewLine & sNalazi


                If Not sDMP = "" Then sIzvestaj = sIzvestaj & vbNewLine & "DMP: " & sDMP
                ' sNapomena here holds the finding's note, not the analysis note shown earlier.
                If Not sNapomena = "" Then sIzvestaj = sIzvestaj & vbNewLine & sNapomena
                If Not sInterpretacija = "" Then sIzvestaj = sIzvestaj & vbNewLine & sInterpretacija
            End If

            rs2.Close()

        End If

        rs1.Close()

        DajTekstMCBNalaza = sIzvestaj

    End Function

    ''' <summary>
    ''' Builds a .NET custom format string of a leading "0" plus iDecPlaces zeros; the decimal mark
    ''' comes from the current culture.
    ''' </summary>
    Public Function msFormat(dVrednost As Double, iDecPlaces As Integer, sSysDecSepatator As String) As String
        Dim res As String
        ' Example: 3.14159 with 2 gives format "0.00" and "3.14"; with 0 the format is "0" and the
        ' value is rounded to a whole number; a negative count makes StrDup throw
        ' ArgumentException.
        res = Format(dVrednost, "0" & IIf(iDecPlaces > 0, ".", "") & StrDup(iDecPlaces, "0"))
        msFormat = res
    End Function


    ''' <summary>
    ''' Returns the difference text from RazlikaUPodacimaPoseteIEUputa; a non-empty result is also
    ''' written to both the EUput and Poseta rows.
    ''' </summary>
    Public Function ProveraPodatakaEUputPoseta(lIIDPosete As Long) As String
        Dim sSQL As String

        Dim sRazlika As String
        Dim lIIDEUputa As Long

        ' Starts at 0 and is passed to the comparison call; the EUput update uses whatever value
        ' it holds after that call.
        lIIDEUputa = 0

        sRazlika = ""

        sRazlika = RazlikaUPodacimaPoseteIEUputa(lIIDPosete, 0, lIIDEUputa)

        If Not sRazlika = "" Then
            ' The text is cut to 255 characters before single quotes are doubled, so the stored
            ' literal can exceed 255 characters when quotes are present.
            conn.Execute("UPDATE EUput SET EksportProblem='" & Replace(Left(sRazlika, 255), "'", "''") & "' WHERE IID=" & lIIDEUputa)
            ' EE is set to 'N' and the same truncated text is stored in EP, marking the visit with
            ' the problem text.
            conn.Execute("UPDATE Poseta SET EE='N',EP='" & Replace(Left(sRazlika, 255), "'", "''") & "' WHERE IID=" & lIIDPosete)
        End If

        ProveraPodatakaEUputPoseta = sRazlika

    End Function

End Module
