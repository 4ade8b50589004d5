Imports System.IO
Imports Xunit

' One tick of the service (Pocetak, then ObradamvTimera) against database MedicRez.
Public Class MedicRezTests

    Private ReadOnly Rezultati As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Rezultati")

    Private Shared bPocetak As Boolean

    Private Sub Pripremi(ParamArray seed() As String)
        If Directory.Exists(Rezultati) Then Directory.Delete(Rezultati, True)
        Directory.CreateDirectory(Rezultati)
        ' Pocetak once per run, as the service does at its start.
        If Not bPocetak Then
            File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MedicRez.INI"),
                "[WELNOVIK]" & vbCrLf & "SQLServer=127.0.0.1,53306" & vbCrLf & "DBName=MedicRez" & vbCrLf & "saPWD=NexT2026" & vbCrLf &
                "[WELROVIA]" & vbCrLf & "RezultatiPath=" & Rezultati & vbCrLf &
                "[OPTIONS]" & vbCrLf & "Log=D" & vbCrLf & "VerifikacijaDelay=1" & vbCrLf)
            Pocetak()
            bPocetak = True
        End If
        Assert.True(OpenConn())
        For Each t In {"Poseta", "ProtokolPrijema", "PosetaAnaliza", "EUput"}
            conn.Execute("DELETE FROM " & t & " WHERE IID BETWEEN 9100 AND 9399")
        Next
        conn.Execute("DELETE FROM PosetaUput WHERE IIDPosete BETWEEN 9100 AND 9399")
        conn.Execute("DELETE FROM PosetaAnalizaHemPar WHERE IIDPoseteAnalize BETWEEN 9100 AND 9399")
        conn.Execute("DELETE FROM HemPar WHERE HemPar IN ('H91','H31','H32')")
        conn.Execute("DELETE FROM Analiza WHERE Analiza='T91'")
        conn.Execute("DELETE FROM Korisnik WHERE Korisnik='DR91'")
        conn.Execute("DELETE FROM GeneralSekcijaParametara WHERE Parametar='RefVrednostiStilStampe'")
        conn.Execute("INSERT INTO Analiza (Analiza, Naziv) VALUES ('T91', 'Biohemija')")
        conn.Execute("INSERT INTO Korisnik (Korisnik, Potpis) VALUES ('DR91', 'Dr Test')")
        For Each s In seed
            conn.Execute(s)
        Next
    End Sub

    ' A visit with its DRMEDIC referral and one verified analysis.
    Private Function Poseta(iid As Integer) As String()
        Return {"INSERT INTO ProtokolPrijema (IID, Datum) VALUES (" & iid & ", NOW())",
            "INSERT INTO Poseta (IID, IIDProtokola, BrojUputa, BrojUzorka, BHMKontrolisane) VALUES (" & iid & ", " & iid & ", 'R" & iid & "', 'S" & iid & "', '4')",
            "INSERT INTO PosetaUput (IIDPosete, RBr, BrojUputa, EksID, EksTag, DatumUputa) VALUES (" & iid & ", '01', 'R" & iid & "', 'E" & iid & "', 'DRMEDIC', CURDATE())",
            "INSERT INTO PosetaAnaliza (IID, IIDPosete, RBr, Analiza, Kontrolisana, VremeAddNew) VALUES (" & iid & ", " & iid & ", '01', 'T91', '4', NOW() - INTERVAL 1 DAY)"}
    End Function

    Private Function Parametar(iid As Integer, iidPA As Integer, hemPar As String, kontrolisan As String) As String()
        Return {"INSERT INTO HemPar (HemPar, Naziv, NumFormat, PrirodaVrednosti, SNexT) VALUES ('" & hemPar & "', 'Glukoza', '0.00', 'N', '<::EksHemParCode:=:C" & hemPar & "::>')",
            "INSERT INTO PosetaAnalizaHemPar (IID, IIDPoseteAnalize, HemPar, Izmeren, Kontrolisan, Kontrolisao, VremeKontrole, VrednostN, JM, DonjaVrednostN, GornjaVrednostN) " &
            "VALUES (" & iid & ", " & iidPA & ", '" & hemPar & "', '4', '" & kontrolisan & "', 'DR91', NOW() - INTERVAL 1 HOUR, 5.4, 'mmol/L', 3.9, 6.1)"}
    End Function

    Private Sub Tick()
        ObradamvTimera(Nothing, Nothing, New System.Timers.Timer)
    End Sub

    <Fact>
    Public Sub VerifiedResultsGiveOneXmlFileAndAreFlagged()
        Pripremi(Poseta(9101).Concat(Parametar(9101, 9101, "H91", "4")).Concat(
            {"INSERT INTO GeneralSekcijaParametara (Parametar, Vrednost) VALUES ('RefVrednostiStilStampe', '2')"}).ToArray())
        Tick()

        Dim files = Directory.GetFiles(Rezultati)
        Assert.Single(files)
        Assert.StartsWith("E9101_R9101_9101_01_BrojUzorka_S9101_", Path.GetFileName(files(0)))
        Dim x = XDocument.Load(files(0)).Root
        Assert.Equal("R9101", x.Element("orderId").Value)
        Assert.Equal("Dr Test", x.Element("validatedBy").Value)
        Dim r = x.Element("results").Elements("result").Single()
        Assert.Equal("CH91", r.Element("laboratory_tests_code").Value)
        Assert.Equal("5.40", r.Element("value").Value)
        Assert.Equal("mmol/L", r.Element("unit_of_measurement").Value)
        Assert.Equal("3.90 - 6.10", r.Element("reference").Value)
        Assert.Equal("E", zrGetFieldValue("EksImpEks", "PosetaAnaliza", "IID=9101", conn, 1, ""))
        Assert.Equal("E", zrGetFieldValue("Tag", "PosetaAnalizaHemPar", "IID=9101", conn, 1, ""))

        ' Exported rows are not exported again.
        Tick()
        Assert.Single(Directory.GetFiles(Rezultati))
    End Sub

    <Fact>
    Public Sub ReferralWithoutDateGetsOneFromTheReferralBefore()
        Pripremi("INSERT INTO EUput (IID, Broj, Datum) VALUES (9201, 'R9201', '2026-01-10')",
            "INSERT INTO EUput (IID, Broj) VALUES (9202, 'R9202')",
            "INSERT INTO Poseta (IID, BrojUputa) VALUES (9202, 'R9202')",
            "INSERT INTO PosetaUput (IIDPosete, RBr, BrojUputa) VALUES (9202, '01', 'R9202')")
        Tick()

        Dim d As New Date(2026, 1, 10)
        Assert.Equal(d, zrGetFieldValue("Datum", "EUput", "IID=9202", conn, 1, Nothing))
        Assert.Equal(d, zrGetFieldValue("DatumUputa", "PosetaUput", "IIDPosete=9202", conn, 1, Nothing))
        Assert.Equal(d, zrGetFieldValue("DatumUputa", "Poseta", "IID=9202", conn, 1, Nothing))
    End Sub

    <Fact>
    Public Sub UnverifiedResultIsNotExported()
        Pripremi(Poseta(9301).Concat(Parametar(9301, 9301, "H31", "4")).Concat(Parametar(9302, 9301, "H32", "")).ToArray())
        Tick()

        Dim files = Directory.GetFiles(Rezultati)
        Assert.Single(files)
        Dim codes = XDocument.Load(files(0)).Descendants("laboratory_tests_code").Select(Function(e) e.Value).ToArray()
        Assert.Equal({"CH31"}, codes)
        Assert.Equal("E", zrGetFieldValue("Tag", "PosetaAnalizaHemPar", "IID=9301", conn, 1, ""))
        Assert.Equal("", zrGetFieldValue("Tag", "PosetaAnalizaHemPar", "IID=9302", conn, 1, ""))
    End Sub

End Class
