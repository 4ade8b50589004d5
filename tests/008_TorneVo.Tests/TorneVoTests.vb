Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Xunit
Imports TorneVo.modTorneVo
Imports TorneVo.modCode2Code

' Ticks of the service's own module (Pocetak, then ObradamvTimera) with the shipped TorneVo.INI
' (database TorneVo, results service on 127.0.0.1:58008) against the MariaDB of database/ and the
' results stand-in, then the rows and the received files are read.
Public Class TorneVoTests
    Implements IDisposable
    Private Const Db As String = "TorneVo"
    ''' <summary>
    ''' A new temp path for each test instance, because xUnit builds a fresh class instance per
    ''' test, so each test sees only its own posted files. The directory is not created here, which
    ''' is why Dispose checks that it exists.
    ''' </summary>
    Private ReadOnly Received As String = Path.Combine(Path.GetTempPath(), "tornevo_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Orders As String = Path.Combine(Path.GetTempPath(), "tornevo_" & Guid.NewGuid().ToString("N") & ".txt")

    ''' <summary>
    ''' Runs before every test. It first deletes the 8100–8499 rows, child tables before their
    ''' parents. REPLACE then seeds the shared parameters, users, analysis and HemPar rows, so the
    ''' seeding runs again without key errors. The Administrator SNexT value 123 is what the posted
    ''' JSON must carry as userId.
    ''' </summary>
    Public Sub New()
        Exec(Db, "DELETE FROM PosetaAnalizaHemPar WHERE IID BETWEEN 8100 AND 8499;" &
             "DELETE FROM PosetaAnaliza WHERE IID BETWEEN 8100 AND 8499;" &
             "DELETE FROM PosetaUputAnaliza WHERE IIDPosete BETWEEN 8100 AND 8499;" &
             "DELETE FROM PosetaUput WHERE IIDPosete BETWEEN 8100 AND 8499;" &
             "DELETE FROM Poseta WHERE IID BETWEEN 8100 AND 8499;" &
             "DELETE FROM ProtokolPrijema WHERE IID BETWEEN 8100 AND 8499;" &
             "REPLACE INTO GeneralSekcijaParametara (Parametar, Vrednost) VALUES ('IZISRSSifraUstanove','10001'), ('FormatIspisivanjaLabRezultata','0.00'), ('RefVrednostiStilStampe','1');" &
             "REPLACE INTO Korisnik (Korisnik, SNexT) VALUES ('Administrator','<::IZISRSUserID:=:123::>');" &
             "REPLACE INTO Korisnik (Korisnik, Prefiks, Potpis) VALUES ('T81','dr','Ana Ilić');" &
             "REPLACE INTO Analiza (Analiza, Naziv) VALUES ('T81','Glukoza');" &
             "REPLACE INTO HemPar (HemPar, EksSifra, PrirodaVrednosti, SNexT) VALUES ('T81','5001','N','<::EksHemParCode:=:GLU-S::><::EksHemParNaziv:=:Glukoza u serumu::>'), ('T82','5002','N','')")
        File.WriteAllText(Orders, "")
    End Sub

    ''' <summary>
    ''' Received may never be created when nothing is posted, hence the existence check. The
    ''' recursive delete removes every saved body.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Received) Then Directory.Delete(Received, True)
        File.Delete(Orders)
    End Sub

    ' A verified visit (BHMKontrolisane 4, an hour ago) with one referral and one measured result.
    Private Shared Sub VerifiedVisit(iid As Integer, brojUputa As String)
        ' @p0 serves as the IID of the protocol, visit, analysis and parameter rows, so the whole
        ' chain joins on one number. @p1 is both the visit's and the referral's BrojUputa, which
        ' the tests then expect as orderId and as the file name prefix.
        Exec(Db, "INSERT INTO ProtokolPrijema (IID, Datum) VALUES (@p0, CURDATE());" &
             "INSERT INTO Poseta (IID, IIDProtokola, BrojUputa, Prezime, Ime, BHMKontrolisane, BHMVremeKontrole) VALUES (@p0, @p0, @p1, 'Petrović', 'Ana', '4', NOW() - INTERVAL 1 HOUR);" &
             "INSERT INTO PosetaUput (IIDPosete, RBr, BrojUputa, EksTag) VALUES (@p0, '01', @p1, 'IZISRS');" &
             "INSERT INTO PosetaAnaliza (IID, IIDPosete, RBr, Analiza, Kontrolisana) VALUES (@p0, @p0, '01', 'T81', '4');" &
             "INSERT INTO PosetaAnalizaHemPar (IID, IIDPoseteAnalize, HemPar, Izmeren, Kontrolisan, Kontrolisao, NexTExIID, VrednostN, JM, DonjaVrednostN, GornjaVrednostN, VremeKontrole) " &
             "VALUES (@p0, @p0, 'T81', '4', '4', 'T81', 1, 5.25, 'mmol/L', 3.9, 6.1, '2026-03-02 10:15:00')", iid, brojUputa)
    End Sub

    ''' <summary>
    ''' Two ticks but one file: a result already flagged must not be posted again on the next tick.
    ''' </summary>
    <Fact>
    Public Sub VerifiedVisitIsPostedOnceAndFlagged()
        VerifiedVisit(8101, "708101")
        File.WriteAllText(Orders, "708101;N" & vbLf)
        Tick()
        Tick()
        Dim posted = Directory.GetFiles(Received, "708101_*.json")
        Assert.Single(posted)
        Dim json = JObject.Parse(File.ReadAllText(posted(0)))
        ' orderId is the referral number and userId comes from the Administrator SNexT.
        ' validatedBy is the Kontrolisao user's Prefiks, a space, then Potpis, giving "dr" plus
        ' the signature.
        Assert.Equal("708101|123|Y|dr Ana Ilić", String.Join("|", json("orderId"), json("userId"), json("finish"), json("validatedBy")))
        Dim r = json("results")(0)
        ' In the expected result, 5001 is HemPar.EksSifra, and the code and name come from the
        ' EksHemParCode and EksHemParNaziv items in SNexT. "%.2F" appears alongside the seeded
        ' '0.00' format parameter. The stored 3.9 and 6.1 come out as "3.90 - 6.10", and
        ' VremeKontrole is rewritten as day.month.year with seconds.
        Assert.Equal("5001|GLU-S|Glukoza u serumu|5.25|%.2F|mmol/L|N|02.03.2026 10:15:00|3.90 - 6.10",
                     String.Join("|", r("lab_tests_results_id"), r("laboratory_tests_code"), r("laboratory_tests_name"), r("value"), r("format"),
                                 r("unit_of_measurement"), r("critical_value"), r("time_completed"), r("reference")))
        ' Once the result is posted, both the analysis row (EksImpEks) and its parameter row (Tag)
        ' must read 'E'.
        Assert.Equal("E|E", Scalar(Db, "SELECT CONCAT_WS('|', PosetaAnaliza.EksImpEks, PosetaAnalizaHemPar.Tag) FROM PosetaAnaliza INNER JOIN PosetaAnalizaHemPar ON PosetaAnaliza.IID=PosetaAnalizaHemPar.IIDPoseteAnalize WHERE PosetaAnaliza.IID=8101"))
    End Sub

    <Fact>
    Public Sub EachReferralIsPostedWithItsOwnOrder()
        VerifiedVisit(8151, "708151")
        Exec(Db, "INSERT INTO PosetaUput (IIDPosete, RBr, BrojUputa, EksTag) VALUES (8151, '02', '708152', 'IZISRS');" &
             "INSERT INTO PosetaAnaliza (IID, IIDPosete, RBr, Analiza, Kontrolisana) VALUES (8152, 8151, '02', 'T81', '4');" &
             "INSERT INTO PosetaAnalizaHemPar (IID, IIDPoseteAnalize, HemPar, Izmeren, Kontrolisan, Kontrolisao, NexTExIID, VrednostN) VALUES (8152, 8152, 'T82', '4', '4', 'T81', 1, 7.1)")
        ' Both referral numbers are listed, so neither posting is refused.
        File.WriteAllText(Orders, "708151;N" & vbLf & "708152;N" & vbLf)
        Tick()
        Dim posted = Directory.GetFiles(Received, "708152_*.json")
        Assert.Single(posted)
        ' orderId is the second referral's number, not the visit's BrojUputa, so each referral's
        ' analyses go out under their own order. The stored 7.1 comes out as 7.10.
        Assert.Equal("708152|7.10", String.Join("|", JObject.Parse(File.ReadAllText(posted(0)))("orderId"), JObject.Parse(File.ReadAllText(posted(0)))("results")(0)("value")))
        ' Both analyses of the visit are flagged, in IID order 8151 then 8152.
        Assert.Equal("E,E", Scalar(Db, "SELECT GROUP_CONCAT(EksImpEks ORDER BY IID) FROM PosetaAnaliza WHERE IIDPosete=8151"))
    End Sub

    <Fact>
    Public Sub RefusedResultStaysUnflaggedUntilOrderIsDelivered()
        VerifiedVisit(8201, "708201")
        Tick()   ' order unknown to the service: refused, status empty
        ' "|" means both columns are empty strings. CONCAT_WS skips NULLs, so NULLs would give ""
        ' instead. The refused posting leaves the rows unflagged.
        Assert.Equal("|", Scalar(Db, "SELECT CONCAT_WS('|', PosetaAnaliza.EksImpEks, PosetaAnalizaHemPar.Tag) FROM PosetaAnaliza INNER JOIN PosetaAnalizaHemPar ON PosetaAnaliza.IID=PosetaAnalizaHemPar.IIDPoseteAnalize WHERE PosetaAnaliza.IID=8201"))
        File.WriteAllText(Orders, "708201;R" & vbLf)
        Tick()   ' refused again (already has results), but the order status says delivered
        ' The second tick flags both rows even though the posting is refused, so the flag follows
        ' the order status.
        Assert.Equal("E|E", Scalar(Db, "SELECT CONCAT_WS('|', PosetaAnaliza.EksImpEks, PosetaAnalizaHemPar.Tag) FROM PosetaAnaliza INNER JOIN PosetaAnalizaHemPar ON PosetaAnaliza.IID=PosetaAnalizaHemPar.IIDPoseteAnalize WHERE PosetaAnaliza.IID=8201"))
        ' No JSON body is saved for this order, so the flag here does not come from an accepted
        ' posting.
        Assert.Empty(Directory.GetFiles(Received, "708201_*.json"))
    End Sub

    <Fact>
    Public Sub MergesReferralsOfOneVisit()
        ' Referral 01 has no analyses; the analysis rows without RBr belong to the visit's last referral.
        Exec(Db, "INSERT INTO Poseta (IID, IIDProtokola) VALUES (8301, 8301);" &
             "INSERT INTO PosetaUput (IIDPosete, RBr, BrojUputa) VALUES (8301, '01', '708301'), (8301, '02', '708302');" &
             "INSERT INTO PosetaUputAnaliza (IIDPosete, RBr) VALUES (8301, '');" &
             "INSERT INTO PosetaAnaliza (IID, IIDPosete, RBr, Analiza) VALUES (8301, 8301, '', 'T81')")
        ' One tick is enough to merge the referrals.
        Tick()
        ' GROUP_CONCAT yields one "RBr:BrojUputa" entry per remaining row. A single "02:708302"
        ' therefore shows referral 01 was removed and 02 kept.
        Assert.Equal("02:708302", Scalar(Db, "SELECT GROUP_CONCAT(RBr, ':', BrojUputa) FROM PosetaUput WHERE IIDPosete=8301"))
        ' The empty RBr on both the referral-analysis row and the analysis row is rewritten to the
        ' surviving referral's 02.
        Assert.Equal("02|02", Scalar(Db, "SELECT CONCAT_WS('|', (SELECT RBr FROM PosetaUputAnaliza WHERE IIDPosete=8301), (SELECT RBr FROM PosetaAnaliza WHERE IID=8301))"))
    End Sub

    <Fact>
    Public Sub TagsAllButOneDuplicate()
        ' Analyses 8401 and 8402 are both T81 in the same visit. Parameters 8401 and 8403 hang
        ' under analysis 8401, and 8402, with Kontrolisan '2', under analysis 8402.
        Exec(Db, "INSERT INTO Poseta (IID, IIDProtokola) VALUES (8401, 8401);" &
             "INSERT INTO PosetaAnaliza (IID, IIDPosete, RBr, Analiza) VALUES (8401, 8401, '01', 'T81'), (8402, 8401, '01', 'T81');" &
             "INSERT INTO PosetaAnalizaHemPar (IID, IIDPoseteAnalize, HemPar, Izmeren, Kontrolisan) VALUES (8401, 8401, 'T81', '4', '4'), (8402, 8402, 'T81', '4', '2'), (8403, 8401, 'T81', '4', '4')")
        Tick()
        ' Only 8401, the lowest IID, keeps an empty Tag. A NULL Tag would make GROUP_CONCAT skip
        ' that row, so "8401:" proves it is an empty string. The other two rows are tagged E.
        Assert.Equal("8401:,8402:E,8403:E", Scalar(Db, "SELECT GROUP_CONCAT(IID, ':', Tag ORDER BY IID) FROM PosetaAnalizaHemPar WHERE IID BETWEEN 8401 AND 8403"))
    End Sub

    <Fact>
    Public Sub Code2CodeConvertsLatinToCyrillicAndBack()
        Const latin As String = "Čačak, Šabac, Đurđevo: džak, ljiljan, konj"
        ' Latin to Cyrillic maps each digraph dž, lj and nj to one letter, and leaves punctuation
        ' and spaces as they are. The reverse call must restore the exact input.
        Dim cyrillic = ConvertString(latin, TextType.LAT1250, TextType.CYROFFICE, False)
        Assert.Equal("Чачак, Шабац, Ђурђево: џак, љиљан, коњ", cyrillic)
        Assert.Equal(latin, ConvertString(cyrillic, TextType.CYROFFICE, TextType.LAT1250, False))
        ' Latin letters in Cyrillic UTF-8 text (read through code page 1250) become one Cyrillic letter each.
        Dim cp1250 = Text.Encoding.GetEncoding(1250)
        ' The input is UTF-8 bytes of Latin letters decoded as code page 1250. The expected value
        ' is code page 1251 bytes of single Cyrillic letters decoded the same way, so the
        ' comparison is byte for byte.
        Assert.Equal(cp1250.GetString(Text.Encoding.GetEncoding(1251).GetBytes("ч ш ж Ђ")),
                     ConvertString(cp1250.GetString(Text.Encoding.UTF8.GetBytes("č š ž Đ")), TextType.CYRUTF8, TextType.CYR1251, False))
    End Sub

    ''' <summary>
    ''' Shared, so it outlives the per-test instances and Pocetak runs only once per test run.
    ''' </summary>
    Private Shared Started As Boolean

    ' Pocetak runs once, as when the service starts; each tick is then one ObradamvTimera.
    Private Sub Tick()
        Dim srv As New ResultsService.ResultsServer(Received, Orders, 58008)
        srv.Start()
        Try
            ' Pocetak gets a throwaway timer.
            If Not Started Then Pocetak(New Timers.Timer())
            Started = True
            ' The timer is handed to ObradamvTimera and disposed right after that one call.
            Using t As New Timers.Timer()
                ObradamvTimera(Nothing, Nothing, t)
            End Using
        Finally
            srv.Stop()
        End Try
    End Sub
End Class
