Imports System.IO
Imports Xunit

' One tick of the service (Pocetak, then ObradamvTimera) against database TelreNix and the lab peer
' stand-in on the port of the shipped TELRENIX.INI (58007).
Public Class TelreNixTests

    ''' <summary>
    ''' The peer writes each message it receives into this folder, and Pripremi deletes it before
    ''' every test.
    ''' </summary>
    Private ReadOnly Primljeno As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Primljeno")

    ' A referral visit (U7101) with one analysis and one finished parameter; its e-referral has Ime;
    ' both have the birth date datumRodjenja (DBNull.Value: none).
    Private Sub Pripremi(euputIme As String, Optional datumRodjenja As Object = "1980-05-01")
        ' Pocetak archives the logs under the second it starts in; a fresh folder keeps two starts
        ' within one second apart.
        For Each d In {Primljeno, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LOGREZ"), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LOGREZMSG")}
            If Directory.Exists(d) Then Directory.Delete(d, True)
        Next
        Pocetak()
        ' As in a freshly started service the next tick is the first: every fifth one only retries refused visits.
        GetType(modTelreNix).GetField("m_bCheck", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, 0L)
        ' Everything in the IID range 7100–7199, plus the named code rows, is deleted before one
        ' visit is inserted. @p0 is the referral's first name and @p1 is the birth date for both
        ' the visit and the referral. Passing any name other than "Marko" makes the two rows
        ' differ. The analysis is dated a day ago and its parameter was checked by DR71 an hour
        ' ago.
        Exec("TelreNix", "DELETE FROM Poseta WHERE IID BETWEEN 7100 AND 7199; DELETE FROM ProtokolPrijema WHERE IID BETWEEN 7100 AND 7199;" &
                "DELETE FROM PosetaAnaliza WHERE IID BETWEEN 7100 AND 7199; DELETE FROM PosetaAnalizaHemPar WHERE IID BETWEEN 7100 AND 7199;" &
                "DELETE FROM EUput WHERE IID BETWEEN 7100 AND 7199; DELETE FROM Lekar WHERE Lekar='L71'; DELETE FROM Odeljenje WHERE Odeljenje='O71';" &
                "DELETE FROM Korisnik WHERE Korisnik='DR71'; DELETE FROM Analiza WHERE Analiza='A71'; DELETE FROM HemPar WHERE HemPar='H71';" &
                "INSERT INTO ProtokolPrijema (IID, Datum) VALUES (7101, NOW());" &
                "INSERT INTO Lekar (Lekar, PrezimeIme, JMBG) VALUES ('L71', 'Jovanovic Ana', '0101975715001');" &
                "INSERT INTO Odeljenje (Odeljenje, Naziv) VALUES ('O71', 'Interno');" &
                "INSERT INTO Korisnik (Korisnik, JMBG) VALUES ('DR71', '0202980715002');" &
                "INSERT INTO Analiza (Analiza, Naziv, ZURZZOSifra) VALUES ('A71', 'Glukoza', 'Z71');" &
                "INSERT INTO HemPar (HemPar, Naziv, NumFormat, PrirodaVrednosti) VALUES ('H71', 'Glukoza', '0.00', 'N');" &
                "INSERT INTO Poseta (IID, IIDProtokola, BrojUputa, LekarUputa, OdeljenjeUputa, Prezime, Ime, ImeRoditelja, DatumRodjenja, Pol, JMBG) " &
                "VALUES (7101, 7101, 'U7101', 'L71', 'O71', 'Petrovic', 'Marko', 'Jovan', @p1, 'M', '0105980710018');" &
                "INSERT INTO PosetaAnaliza (IID, IIDPosete, Analiza, Kolicina, VremeAddNew) VALUES (7101, 7101, 'A71', 1, NOW() - INTERVAL 1 DAY);" &
                "INSERT INTO PosetaAnalizaHemPar (IID, IIDPoseteAnalize, HemPar, Izmeren, Kontrolisan, Kontrolisao, VremeKontrole, VrednostN, JM, DonjaVrednostN, GornjaVrednostN) " &
                "VALUES (7101, 7101, 'H71', '4', '4', 'DR71', NOW() - INTERVAL 1 HOUR, 5.4, 'mmol/L', 3.9, 6.1);" &
                "INSERT INTO EUput (IID, Broj, Prezime, Ime, ImeRoditelja, DatumRodjenja, Pol, JMBG) VALUES (7101, 'U7101', 'Petrovic', @p0, 'Jovan', @p1, 'M', '0105980710018')",
             euputIme, datumRodjenja)
    End Sub

    ' One tick with the peer stand-in answering in the given mode ("" = nobody listening), on 127.0.0.1
    ' or the given address.
    Private Sub Tick(mode As String, Optional address As Net.IPAddress = Nothing)
        ' With mode "" peer stays Nothing, so nothing listens on 58007 during the tick.
        Dim peer As LabPeer.LabPeerServer = Nothing
        If mode <> "" Then
            peer = New LabPeer.LabPeerServer(58007, Primljeno, mode, address)
            peer.Start()
        End If
        Try
            ' The handler runs synchronously, so every send and database update has finished when
            ' Tick returns.
            ObradamvTimera(Nothing, Nothing, New Timers.Timer)
        Finally
            ' The peer is stopped in Finally, so a failing tick does not leave port 58007 taken.
            If peer IsNot Nothing Then peer.Stop()
        End Try
    End Sub

    Private Function Poruke() As String()
        ' The folder exists only once the peer has received something; otherwise an empty array is
        ' returned.
        Return If(Directory.Exists(Primljeno), Directory.GetFiles(Primljeno), New String() {})
    End Function

    <Fact>
    Public Sub FinishedResultsReachThePeerAsOneOruMessageAndGetE()
        Pripremi("Marko")
        Tick("accept")

        Dim files = Poruke()
        Assert.Single(files)
        ' Each line of the file is one segment: 0 is MSH, 1 is PID, 3 is ORC, 4 is OBR, and 5 and
        ' 6 are OBX.
        Dim seg = File.ReadAllLines(files(0))
        Assert.StartsWith("MSH|^~\&|WelnoVik|WelnoVik|SELVETOR_HL7_SERVER|BMC^^|", seg(0))
        Assert.Contains("||ORU^R01|", seg(0))
        ' The birth date 1980-05-01 is sent as 19800501.
        Assert.StartsWith("PID||0105980710018|0||Petrovic^Marko^Jovan^^^^^||19800501|M|", seg(1))
        ' Field 19 of this segment carries the referral number, and field 7 carries the referring
        ' doctor's JMBG and name.
        Assert.Equal("U7101", seg(2).Split("|"c)(19))
        Assert.Equal("0101975715001^Jovanovic Ana", seg(2).Split("|"c)(7))
        Assert.StartsWith("ORC|RE|U7101|", seg(3))
        Assert.StartsWith("OBR|1|U7101|A71|Z71|", seg(4))
        ' The NumFormat '0.00' turns 5.4 into 5.40 and the range into "3.90 - 6.10".
        Assert.StartsWith("OBX|1|NM|A71_H71^H71||5.40|mmol/L|3.90 - 6.10||||F|||", seg(5))
        ' The line ends with the JMBG of DR71, the Kontrolisao of the parameter.
        Assert.EndsWith("||0202980715002||", seg(5))
        ' An extra OBX reports the visit's Kolicina of 1 under LUSLUGA.
        Assert.StartsWith("OBX|2|NM|LUSLUGA||1||||||F|||", seg(6))
        Assert.Equal(7, seg.Length)
        ' E is set on the analysis and on its parameter once the peer accepts the message.
        Assert.Equal("E", Scalar("TelreNix", "SELECT EksImpEks FROM PosetaAnaliza WHERE IID=7101"))
        Assert.Equal("E", Scalar("TelreNix", "SELECT Tag FROM PosetaAnalizaHemPar WHERE IID=7101"))
    End Sub

    <Fact>
    Public Sub PeerAtAnIpv6AddressGetsTheMessage()
        Pripremi("Marko")
        ' This is set after Pripremi, whose Pocetak call runs before it, so the tick connects to
        ' the IPv6 loopback.
        g_RemoteIP = "::1"   ' RemoteIP=::1
        Tick("accept", Net.IPAddress.IPv6Loopback)

        Assert.Single(Poruke())
        Assert.Equal("E", Scalar("TelreNix", "SELECT EksImpEks FROM PosetaAnaliza WHERE IID=7101"))
    End Sub

    <Fact>
    Public Sub RefusingPeerGivesR()
        Pripremi("Marko")
        Tick("refuse")

        ' A refused message still reaches the peer's folder; only the marks change to R.
        Assert.Single(Poruke())
        Assert.Equal("R", Scalar("TelreNix", "SELECT EksImpEks FROM PosetaAnaliza WHERE IID=7101"))
        Assert.Equal("R", Scalar("TelreNix", "SELECT Tag FROM PosetaAnalizaHemPar WHERE IID=7101"))
    End Sub

    <Fact>
    Public Sub VisitWhoseDataDifferFromItsEReferralIsHeldBack()
        ' DBNull goes into both rows, so the birth dates match and the first name is the only
        ' difference.
        Pripremi("Nikola", DBNull.Value)   ' no birth date on either row: the check still runs
        Tick("accept")

        Assert.Empty(Poruke())
        Assert.Equal("N", Scalar("TelreNix", "SELECT EE FROM Poseta WHERE IID=7101"))
        ' The text names the field, then the visit's value, then the referral's value.
        Assert.Equal("Razlike Poseta-Uput: Ime Marko-Nikola", Scalar("TelreNix", "SELECT EP FROM Poseta WHERE IID=7101"))
        Assert.Equal("Razlike Poseta-Uput: Ime Marko-Nikola", Scalar("TelreNix", "SELECT EksportProblem FROM EUput WHERE IID=7101"))
        ' Nothing was sent, so the analysis carries no export mark.
        Assert.Equal("", Scalar("TelreNix", "SELECT EksImpEks FROM PosetaAnaliza WHERE IID=7101"))
    End Sub

    <Fact>
    Public Sub SilentPeerGivesRAndTheTickEnds()
        Pripremi("Marko")
        ' 2000 ms keeps the wait for the silent peer's answer short.
        g_ReceiveAnswerTimeOut = 2000   ' ReceiveAnswerTimeOut=2
        Dim silent As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 58007)
        silent.Start()   ' connections complete in its backlog and are never answered
        Try
            ObradamvTimera(Nothing, Nothing, New Timers.Timer)
        Finally
            silent.Stop()
        End Try

        ' bInTimer is False, so a tick that timed out still clears its running flag and the next
        ' tick can start.
        Assert.False(bInTimer)
        Assert.Equal("R", Scalar("TelreNix", "SELECT EksImpEks FROM PosetaAnaliza WHERE IID=7101"))
        Assert.Equal("R", Scalar("TelreNix", "SELECT Tag FROM PosetaAnalizaHemPar WHERE IID=7101"))
    End Sub

    <Fact>
    Public Sub NoPeerListeningGivesR()
        Pripremi("Marko")
        ' With mode "", the connection attempt fails and the marks are set to R, as with a
        ' refusal.
        Tick("")

        Assert.Equal("R", Scalar("TelreNix", "SELECT EksImpEks FROM PosetaAnaliza WHERE IID=7101"))
        Assert.Equal("R", Scalar("TelreNix", "SELECT Tag FROM PosetaAnalizaHemPar WHERE IID=7101"))
    End Sub
End Class
