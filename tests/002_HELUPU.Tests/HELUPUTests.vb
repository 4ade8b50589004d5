Imports System.IO
Imports Xunit

' HELUPU started as its users start it (mono-service, OnStart) from this bin folder, with the INI of
' data/ (database HELUPU, lab peer stand-in on 58002).
Public Class HELUPUTests

    Private ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory

    <Fact>
    Public Sub OnStartSendsOneVisitsResultsToThePeer()
        ' The INI is copied next to HELUPU.exe, overwriting any earlier copy, so the service
        ' starts with the test settings.
        File.Copy(Path.Combine(Bin, "data", "TELRENIX.INI"), Path.Combine(Bin, "TELRENIX.INI"), True)
        Dim primljeno = Path.Combine(Bin, "Primljeno")
        ' Output folders from earlier runs are removed, so Assert.Single below counts only the
        ' file this run produces.
        For Each d In {primljeno, Path.Combine(Bin, "LOGREZ"), Path.Combine(Bin, "LOGREZMSG")}
            If Directory.Exists(d) Then Directory.Delete(d, True)
        Next
        ' One visit is linked by IID 2101 across the tables: PosetaAnaliza.IIDPosete and
        ' PosetaAnalizaHemPar.IIDPoseteAnalize both point to it. Lekar, Odeljenje, Analiza and
        ' HemPar hold the codes that the message fields below are checked against.
        Exec("HELUPU", "DELETE FROM Poseta; DELETE FROM ProtokolPrijema; DELETE FROM PosetaAnaliza; DELETE FROM PosetaAnalizaHemPar;" &
                "DELETE FROM EUput; DELETE FROM Lekar; DELETE FROM Odeljenje; DELETE FROM Korisnik; DELETE FROM Analiza; DELETE FROM HemPar;" &
                "INSERT INTO ProtokolPrijema (IID, Datum) VALUES (2101, NOW());" &
                "INSERT INTO Lekar (Lekar, PrezimeIme, JMBG) VALUES ('L21', 'Jovanovic Ana', '0101975715001');" &
                "INSERT INTO Odeljenje (Odeljenje, Naziv) VALUES ('O21', 'Interno');" &
                "INSERT INTO Analiza (Analiza, Naziv, ZURZZOSifra) VALUES ('A21', 'Kreatinin', 'Z21');" &
                "INSERT INTO HemPar (HemPar, Naziv, NumFormat, PrirodaVrednosti) VALUES ('H21', 'Kreatinin', '0', 'N');" &
                "INSERT INTO Poseta (IID, IIDProtokola, BrojUputa, LekarUputa, OdeljenjeUputa, Prezime, Ime) VALUES (2101, 2101, 'U2101', 'L21', 'O21', 'Ilic', 'Vera');" &
                "INSERT INTO PosetaAnaliza (IID, IIDPosete, Analiza, Kolicina, VremeAddNew) VALUES (2101, 2101, 'A21', 1, NOW() - INTERVAL 1 DAY);" &
                "INSERT INTO PosetaAnalizaHemPar (IID, IIDPoseteAnalize, HemPar, Izmeren, Kontrolisan, VremeKontrole, VrednostN, JM) " &
                "VALUES (2101, 2101, 'H21', '4', '4', NOW() - INTERVAL 1 HOUR, 88, 'umol/L')")

        ' The peer is started before the service, so the first send finds it listening; received
        ' messages land in Primljeno.
        Dim peer As New LabPeer.LabPeerServer(58002, primljeno, "accept")
        peer.Start()
        ' A lock file left by an earlier run is removed before mono-service is given the same
        ' path.
        Dim lockFile = Path.Combine(Bin, "HELUPU.lock")
        If File.Exists(lockFile) Then File.Delete(lockFile)
        ' --no-daemon keeps the service a child of this process, so p.Kill can stop it. -d makes
        ' Bin its working directory, so the INI and output folders resolve there.
        Dim psi As New ProcessStartInfo("mono-service", "--no-daemon -l:" & lockFile & " -d:" & Bin & " " & Path.Combine(Bin, "HELUPU.exe")) With {.UseShellExecute = False}
        psi.EnvironmentVariables("LANG") = "de_CH.UTF-8"
        ' MONO_IOMAP=all makes Mono match file paths case-insensitively and accept backslashes.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim p = Process.Start(psi)
        Try
            ' The database is polled every 200 ms for up to 30 seconds. A timeout does not fail
            ' here; the assertions below do.
            Dim kraj = Now.AddSeconds(30)
            Do While Now < kraj AndAlso Scalar("HELUPU", "SELECT EksImpEks FROM PosetaAnaliza WHERE IID=2101") <> "E"
                Threading.Thread.Sleep(200)
            Loop
            ' The extra second gives the service time to finish after the flag is set, before it
            ' is killed.
            Threading.Thread.Sleep(1000)
        Finally
            ' The service is killed and the peer stopped even if polling throws, which frees port
            ' 58002 for later tests.
            p.Kill()
            peer.Stop()
        End Try

        Dim files = Directory.GetFiles(primljeno)
        Assert.Single(files)
        Dim seg = File.ReadAllLines(files(0))
        ' seg(0) is the MSH header carrying the ORU^R01 type. seg(1) holds the visit's
        ' Prezime^Ime. seg(2) and seg(3) are not checked.
        Assert.Contains("||ORU^R01|", seg(0))
        Assert.StartsWith("PID|||0||Ilic^Vera^", seg(1))
        ' OBR carries BrojUputa, the Analiza code and its ZURZZOSifra. OBX joins the analysis and
        ' parameter codes as A21_H21 and carries the value 88 with its unit.
        Assert.StartsWith("OBR|1|U2101|A21|Z21|", seg(4))
        Assert.StartsWith("OBX|1|NM|A21_H21^H21||88|umol/L|", seg(5))
        ' After sending, both the analysis row and its parameter row are marked "E".
        Assert.Equal("E", Scalar("HELUPU", "SELECT EksImpEks FROM PosetaAnaliza WHERE IID=2101"))
        Assert.Equal("E", Scalar("HELUPU", "SELECT Tag FROM PosetaAnalizaHemPar WHERE IID=2101"))
    End Sub
End Class
