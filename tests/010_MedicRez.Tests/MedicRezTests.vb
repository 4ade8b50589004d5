Imports System.IO
Imports Xunit

' One tick of the service (Pocetak, then ObradamvTimera) against database MedicRez.
Public Class MedicRezTests

    ''' <summary>
    ''' The INI written in Pripremi points RezultatiPath here, so the service writes its exported
    ''' files where the tests look for them.
    ''' </summary>
    Private ReadOnly Rezultati As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Rezultati")

    ''' <summary>
    ''' Shared, so the INI is written and Pocetak runs once per test run. Later Pripremi calls only
    ''' reset the directory and the data.
    ''' </summary>
    Private Shared bPocetak As Boolean
    Private Const Db As String = "MedicRez"

    ''' <summary>
    ''' Called at the start of each test. Emptying Rezultati makes the file counts reflect only that
    ''' test's ticks.
    ''' </summary>
    Private Sub Pripremi()
        If Directory.Exists(Rezultati) Then Directory.Delete(Rezultati, True)
        Directory.CreateDirectory(Rezultati)
        ' Pocetak once per run, as the service does at its start.
        If Not bPocetak Then
            ' Writes the settings file that Pocetak reads: server, database name, results path,
            ' logging and VerifikacijaDelay.
            File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MedicRez.INI"),
                "[WELNOVIK]" & vbCrLf & "SQLServer=127.0.0.1,53306" & vbCrLf & "DBName=MedicRez" & vbCrLf & "saPWD=NexT2026" & vbCrLf &
                "[WELROVIA]" & vbCrLf & "RezultatiPath=" & Rezultati & vbCrLf &
                "[OPTIONS]" & vbCrLf & "Log=D" & vbCrLf & "VerifikacijaDelay=1" & vbCrLf)
            Pocetak()
            bPocetak = True
        End If
        ' conn, opened here, is what the assertions pass to zrGetFieldValue.
        Assert.True(OpenConn())
        ' Deletes the 9100–9399 rows and the test codes, then recreates analyses T91 and T90
        ' (UzimanjeUzorka 'D') and user DR91. RefVrednostiStilStampe is removed, so only the test
        ' that inserts it runs with that parameter.
        Exec(Db, "DELETE FROM Poseta WHERE IID BETWEEN 9100 AND 9399; DELETE FROM ProtokolPrijema WHERE IID BETWEEN 9100 AND 9399;" &
            "DELETE FROM PosetaAnaliza WHERE IID BETWEEN 9100 AND 9399; DELETE FROM EUput WHERE IID BETWEEN 9100 AND 9399;" &
            "DELETE FROM PosetaUput WHERE IIDPosete BETWEEN 9100 AND 9399; DELETE FROM PosetaAnalizaHemPar WHERE IIDPoseteAnalize BETWEEN 9100 AND 9399;" &
            "DELETE FROM HemPar WHERE HemPar IN ('H91','H31','H32'); DELETE FROM Analiza WHERE Analiza IN ('T90','T91'); DELETE FROM Korisnik WHERE Korisnik='DR91';" &
            "DELETE FROM GeneralSekcijaParametara WHERE Parametar='RefVrednostiStilStampe';" &
            "INSERT INTO Analiza (Analiza, Naziv) VALUES ('T91', 'Biohemija'); INSERT INTO Analiza (Analiza, Naziv, UzimanjeUzorka) VALUES ('T90', 'Uzorak', 'D');" &
            " INSERT INTO Korisnik (Korisnik, Potpis) VALUES ('DR91', 'Dr Test')")
    End Sub

    ' A visit with its DRMEDIC referral (number 70<iid>) and one verified analysis.
    Private Sub Poseta(iid As Integer)
        ' For IID 9101 the parameters are referral number "709101", sample "S9101" and EksID
        ' "E9101". EksID is the file name prefix the tests search for. The analysis is already
        ' controlled ('4') and was added a day ago.
        Exec(Db, "INSERT INTO ProtokolPrijema (IID, Datum) VALUES (@p0, NOW());" &
            "INSERT INTO Poseta (IID, IIDProtokola, BrojUputa, BrojUzorka, BHMKontrolisane) VALUES (@p0, @p0, @p1, @p2, '4');" &
            "INSERT INTO PosetaUput (IIDPosete, RBr, BrojUputa, EksID, EksTag, DatumUputa) VALUES (@p0, '01', @p1, @p3, 'DRMEDIC', CURDATE());" &
            "INSERT INTO PosetaAnaliza (IID, IIDPosete, RBr, Analiza, Kontrolisana, VremeAddNew) VALUES (@p0, @p0, '01', 'T91', '4', NOW() - INTERVAL 1 DAY)",
            iid, "70" & iid, "S" & iid, "E" & iid)
    End Sub

    Private Sub Parametar(iid As Integer, iidPA As Integer, hemPar As String, kontrolisan As String)
        ' The SNexT code is "C" plus the HemPar code, so H91 must appear as laboratory_tests_code
        ' CH91. Kontrolisao DR91 has the Potpis expected as validatedBy.
        Exec(Db, "INSERT INTO HemPar (HemPar, Naziv, NumFormat, PrirodaVrednosti, SNexT) VALUES (@p2, 'Glukoza', '0.00', 'N', @p4);" &
            "INSERT INTO PosetaAnalizaHemPar (IID, IIDPoseteAnalize, HemPar, Izmeren, Kontrolisan, Kontrolisao, VremeKontrole, VrednostN, JM, DonjaVrednostN, GornjaVrednostN) " &
            "VALUES (@p0, @p1, @p2, '4', @p3, 'DR91', NOW() - INTERVAL 1 HOUR, 5.4, 'mmol/L', 3.9, 6.1)",
            iid, iidPA, hemPar, kontrolisan, "<::EksHemParCode:=:C" & hemPar & "::>")
    End Sub

    Private Sub Tick()
        ' Does not call Pocetak, so it relies on Pripremi having run it first.
        ObradamvTimera(Nothing, Nothing, New System.Timers.Timer)
    End Sub

    <Fact>
    Public Sub VerifiedResultsGiveOneXmlFileAndAreFlagged()
        Pripremi()
        Poseta(9101)
        Parametar(9101, 9101, "H91", "4")
        Exec(Db, "INSERT INTO GeneralSekcijaParametara (Parametar, Vrednost) VALUES ('RefVrednostiStilStampe', '2')")
        ' Visit 9100, taken first: a sampled analysis without parameter rows, written with no results.
        Poseta(9100)
        ' Visit 9100 becomes the T90 analysis, with a current VremeAddNew.
        Exec(Db, "UPDATE PosetaAnaliza SET Analiza='T90', VremeAddNew=NOW() WHERE IID=9100")
        Tick()

        ' Single() fails on zero or several matches, so exactly one file for visit 9100 must
        ' exist, and it must hold no result element.
        Assert.Empty(XDocument.Load(Directory.GetFiles(Rezultati, "E9100_*").Single()).Descendants("result"))
        Dim files = Directory.GetFiles(Rezultati, "E9101_*")
        Assert.Single(files)
        ' For 9101 the file name is made of EksID, referral number, IID, RBr, the literal
        ' BrojUzorka and the sample number, joined by underscores.
        Assert.StartsWith("E9101_709101_9101_01_BrojUzorka_S9101_", Path.GetFileName(files(0)))
        Dim x = XDocument.Load(files(0)).Root
        Assert.Equal("709101", x.Element("orderId").Value)
        Assert.Equal("Dr Test", x.Element("validatedBy").Value)
        Dim r = x.Element("results").Elements("result").Single()
        Assert.Equal("CH91", r.Element("laboratory_tests_code").Value)
        Assert.Equal("5.40", r.Element("value").Value)
        Assert.Equal("mmol/L", r.Element("unit_of_measurement").Value)
        ' The test set RefVrednostiStilStampe to '2', and the bounds 3.9 and 6.1 are written with
        ' two decimals.
        Assert.Equal("3.90 - 6.10", r.Element("reference").Value)
        Assert.Equal("E", zrGetFieldValue("EksImpEks", "PosetaAnaliza", "IID=9101", conn, 1, ""))
        Assert.Equal("E", zrGetFieldValue("Tag", "PosetaAnalizaHemPar", "IID=9101", conn, 1, ""))

        ' Exported rows are not exported again.
        Tick()
        ' The second tick adds nothing, leaving the 9100 file and the 9101 file.
        Assert.Equal(2, Directory.GetFiles(Rezultati).Length)
    End Sub

    <Fact>
    Public Sub SampledAnalysisIsExportedOnceItIsControlled()
        Pripremi()
        Poseta(9110)
        ' An empty Kontrolisana on the analysis must block both the file and the flag.
        Exec(Db, "UPDATE PosetaAnaliza SET Analiza='T90', Kontrolisana='', VremeAddNew=NOW() WHERE IID=9110")
        Tick()
        Assert.Empty(Directory.GetFiles(Rezultati))
        Assert.Equal("", zrGetFieldValue("EksImpEks", "PosetaAnaliza", "IID=9110", conn, 1, ""))

        ' Once Kontrolisana is '4', the next tick exports the analysis and flags it.
        Exec(Db, "UPDATE PosetaAnaliza SET Kontrolisana='4' WHERE IID=9110")
        Tick()
        Assert.Single(Directory.GetFiles(Rezultati, "E9110_*"))
        Assert.Equal("E", zrGetFieldValue("EksImpEks", "PosetaAnaliza", "IID=9110", conn, 1, ""))
    End Sub

    <Fact>
    Public Sub ReferralWithoutDateGetsOneFromTheReferralBefore()
        Pripremi()
        ' EUput 9201 has a date and 9202 has none. After a tick, 9201's date must be copied into
        ' EUput 9202 and into the DatumUputa of both the referral and the visit.
        Exec(Db, "INSERT INTO EUput (IID, Broj, Datum) VALUES (9201, 'R9201', '2026-01-10');" &
            "INSERT INTO EUput (IID, Broj) VALUES (9202, 'R9202');" &
            "INSERT INTO Poseta (IID, BrojUputa) VALUES (9202, 'R9202');" &
            "INSERT INTO PosetaUput (IIDPosete, RBr, BrojUputa) VALUES (9202, '01', 'R9202')")
        Tick()

        Dim d As New Date(2026, 1, 10)
        ' The Nothing default makes a missing value fail the comparison instead of matching an
        ' empty string.
        Assert.Equal(d, zrGetFieldValue("Datum", "EUput", "IID=9202", conn, 1, Nothing))
        Assert.Equal(d, zrGetFieldValue("DatumUputa", "PosetaUput", "IIDPosete=9202", conn, 1, Nothing))
        Assert.Equal(d, zrGetFieldValue("DatumUputa", "Poseta", "IID=9202", conn, 1, Nothing))
    End Sub

    <Fact>
    Public Sub UnverifiedResultIsNotExported()
        Pripremi()
        Poseta(9301)
        Parametar(9301, 9301, "H31", "4")
        ' A second parameter under the same analysis with an empty Kontrolisan.
        Parametar(9302, 9301, "H32", "")
        Tick()

        Dim files = Directory.GetFiles(Rezultati)
        Assert.Single(files)
        Dim codes = XDocument.Load(files(0)).Descendants("laboratory_tests_code").Select(Function(e) e.Value).ToArray()
        ' Only CH31 is written. The uncontrolled H32 stays out of the file and keeps an empty Tag.
        Assert.Equal({"CH31"}, codes)
        Assert.Equal("E", zrGetFieldValue("Tag", "PosetaAnalizaHemPar", "IID=9301", conn, 1, ""))
        Assert.Equal("", zrGetFieldValue("Tag", "PosetaAnalizaHemPar", "IID=9302", conn, 1, ""))
    End Sub

End Class
