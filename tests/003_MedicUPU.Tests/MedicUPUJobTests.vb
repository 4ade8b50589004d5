Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Xunit
Imports ReferralService

' One tick of the service's own module (Pocetak, then ObradamvTimera) against the MariaDB of database/
' and the referral stand-in on the port of MedicUPU.INI, with that INI's user and password.
Public Class MedicUPUJobTests
    ''' <summary>
    ''' Tick passes User and either Password or an altered one to the server, so a test can make the
    ''' service's login fail while the service's own settings stay as they are.
    ''' </summary>
    Private Const User As String = "medicupu", Password As String = "Uput2026", Port As Integer = 58003
    Private Const Db As String = "MedicUPU"
    Private ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Uputi is the folder of referral JSON files that the server hands out; tests that need
    ''' changed referrals pass a temporary folder instead.
    ''' </summary>
    Private ReadOnly Uputi As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "uputi")

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so this cleanup runs before every test.
    ''' </summary>
    Public Sub New()
        ' PreuzetiUputiPath / PreuzetiObrisaniUputiPath of the INI are relative to the service's folder.
        Environment.CurrentDirectory = Bin
        ' Both download folders are recreated empty, so the file-name search on the copies finds
        ' only what the current tick wrote.
        For Each d In {"PreuzetiUputi", "PreuzetiObrisaniUputi"}
            If Directory.Exists(Path.Combine(Bin, d)) Then Directory.Delete(Path.Combine(Bin, d), True)
            Directory.CreateDirectory(Path.Combine(Bin, d))
        Next
        ' EUputSadrzaj rows are deleted before EUput because the subselect finds them through
        ' their EUput rows, and the reverse order would leave them unreachable. The
        ' EUputTotalRows% counters are cleared too, so every Vrednost checked later comes from one
        ' tick.
        Exec(Db, "DELETE FROM EUputSadrzaj WHERE IIDEUputa IN (SELECT IID FROM EUput WHERE EksID LIKE '99000%');" &
             "DELETE FROM EUput WHERE EksID LIKE '99000%'; DELETE FROM Lekar WHERE EksID='9977';" &
             "DELETE FROM Odeljenje WHERE EksID='9912'; DELETE FROM Dijagnoza WHERE Dijagnoza LIKE 'Z99%';" &
             "DELETE FROM Vid WHERE Vid='099'; DELETE FROM Analiza WHERE Analiza LIKE '99%';" &
             "DELETE FROM GeneralSekcijaParametara WHERE Parametar LIKE 'EUputTotalRows%'")
    End Sub

    <Fact>
    Public Sub TickDownloadsReferralsAndCodeLists()
        ' 9901 covers 9902: of 9901, 9902, 9903 only 9901 and 9903 are stored.
        Exec(Db, "INSERT INTO Analiza(Analiza,SNexT) VALUES('9901','<::ObuhvataUputneAnalize:=:9902::>')")
        ' An empty deleted-file path means the tick only downloads new referrals and marks none as
        ' deleted.
        Tick(Uputi, "", Password)

        ' The IID is assigned by the service and is read back, because ELabBroj and the copy's
        ' file name are built from it.
        Dim iid As Integer = CInt(Scalar(Db, "SELECT IID FROM EUput WHERE EksID='9900001'"))
        ' ELabBroj is the IID with a minus sign in front: an IID of 990100 is expected as
        ' "-990100".
        Assert.Equal("-" & iid & "|9900001|01.12.2026|Petrović|Ana|01.01.1990|Ž|12345678901|11111111111|099|Test interna|9912|Ilić Jovan|Z99.9|DRMEDIC",
                     Scalar(Db, "SELECT CONCAT_WS('|',ELabBroj,Broj,DATE_FORMAT(Datum,'%d.%m.%Y'),Prezime,Ime,DATE_FORMAT(DatumRodjenja,'%d.%m.%Y'),Pol,BZK,LBO,Vid,NazivOdeljenja,EksIDOdeljenja,PrezimeImeLekara,Dijagnoza,EMetod) FROM EUput WHERE IID=@p0", iid))
        ' 9902 is missing because the SNexT of 9901 names it as covered. ORDER BY inside
        ' GROUP_CONCAT keeps the list in a fixed order.
        Assert.Equal("9901,9903", Scalar(Db, "SELECT GROUP_CONCAT(Analiza ORDER BY Analiza) FROM EUputSadrzaj WHERE IIDEUputa=@p0", iid))
        ' 9900002 is a child's referral, which gets NacinSlanjaRez 'P'
        Assert.Equal("4|P|9904", Scalar(Db, "SELECT CONCAT_WS('|',Prioritet,NacinSlanjaRez,(SELECT GROUP_CONCAT(Analiza) FROM EUputSadrzaj WHERE IIDEUputa=EUput.IID)) FROM EUput WHERE EksID='9900002'"))
        ' The counter holds the number of referrals stored by this tick, which is two.
        Assert.Equal("2", Scalar(Db, "SELECT Vrednost FROM GeneralSekcijaParametara WHERE Parametar='EUputTotalRows'"))
        ' The doctor, the department, the diagnoses and the vid are created from the referral's
        ' own data; none of them exists after the constructor.
        Assert.Equal("Ilić|Jovan|dr med.", Scalar(Db, "SELECT CONCAT_WS('|',Prezime,Ime,TitulaUzPrezimeIme) FROM Lekar WHERE EksID='9977'"))
        Assert.Equal("Test interna", Scalar(Db, "SELECT Naziv FROM Odeljenje WHERE EksID='9912'"))
        Assert.Equal(2, CInt(Scalar(Db, "SELECT COUNT(*) FROM Dijagnoza WHERE Dijagnoza IN ('Z99.9','Z99.8')")))
        Assert.Equal(1, CInt(Scalar(Db, "SELECT COUNT(*) FROM Vid WHERE Vid='099'")))
        ' Copies are named IID_EksID_*.TXT. Assert.Single holds only because the constructor
        ' emptied this folder.
        Dim copy = Directory.GetFiles(Path.Combine(Bin, "PreuzetiUputi"), iid & "_9900001_*.TXT")
        Assert.Single(copy)
        ' The quoted surname shows that the copy keeps the referral's JSON text.
        Assert.Contains("""Petrović""", File.ReadAllText(copy(0)))
    End Sub

    <Fact>
    Public Sub ReferralWithoutSexOrDoctorJmbgIsStoredAndTheDoctorKeepsHisJmbg()
        ' The doctor already exists with a JMBG, and the referral below brings an empty one, which
        ' must not overwrite it.
        Exec(Db, "INSERT INTO Lekar(Lekar,EksID,EksTag,JMBG) VALUES('99977','9977','DRMEDIC','0101975715001')")
        ' Only an in-memory copy of the served file is changed: sex is removed, the patient's JMBG
        ' is set and the physician's JMBG is blanked.
        Dim uput = JObject.Parse(File.ReadAllText(Path.Combine(Uputi, "01.json")))
        CType(uput("patient"), JObject).Remove("sex")
        uput("patient")("jmbg") = "0101990710008"
        uput("physician")("jmbg") = ""
        ' A fresh temporary folder keeps the changed referral out of the shared data folder. The
        ' Finally block removes it even if the tick throws.
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "medicupu_" & Guid.NewGuid().ToString("N"))).FullName
        Try
            File.WriteAllText(Path.Combine(folder, "01.json"), uput.ToString())
            Tick(folder, "", Password)
        Finally
            Directory.Delete(folder, True)
        End Try
        Assert.Equal("M", Scalar(Db, "SELECT Pol FROM EUput WHERE EksID='9900001'"))   ' from the patient's JMBG
        Assert.Equal("0101975715001", Scalar(Db, "SELECT JMBG FROM Lekar WHERE EksID='9977'"))
    End Sub

    <Fact>
    Public Sub ReferralWhoseInsertFailsIsNotCounted()
        ' The key table lags behind EUput, so the first referral gets a key that is taken already.
        Exec(Db, "INSERT INTO EUput(IID,EksID) VALUES(990099,'9900099'); REPLACE INTO NexTKeys(Tabela,Vrednost) VALUES('EUput',990098)")
        Tick(Uputi, "", Password)
        ' Only the second referral is stored, because it gets a later, free key.
        Assert.Equal("9900002", Scalar(Db, "SELECT GROUP_CONCAT(EksID) FROM EUput WHERE EksID IN ('9900001','9900002')"))
        Assert.Equal("0", Scalar(Db, "SELECT Vrednost FROM GeneralSekcijaParametara WHERE Parametar='EUputTotalRows'"))
    End Sub

    <Fact>
    Public Sub TickMarksDeletedReferral()
        ' NOW() keeps this row clear of the daily purge, which would otherwise remove it before it
        ' could be marked.
        Exec(Db, "INSERT INTO EUput(IID,EksID,Datum) VALUES(990004,'9900004',NOW())")
        ' The deleted-referrals list has one EksID per line, each ending in a line feed.
        Dim deleted = Path.GetTempFileName()
        File.WriteAllText(deleted, "9900004" & vbLf)
        Try
            ' An empty referral folder keeps new downloads out of this tick.
            Tick(EmptyFolder(), deleted, Password)
        Finally
            File.Delete(deleted)
        End Try
        ' In MariaDB the IS NOT NULL test gives 1 or 0, so "D|1" means the row is marked as
        ' deleted and has a time of deletion.
        Assert.Equal("D|1", Scalar(Db, "SELECT CONCAT_WS('|',Brisan,VremeDelete IS NOT NULL) FROM EUput WHERE IID=990004"))
        Assert.Equal("1", Scalar(Db, "SELECT Vrednost FROM GeneralSekcijaParametara WHERE Parametar='EUputTotalRowsObrisanih'"))
    End Sub

    <Fact>
    Public Sub FirstTickOfTheDayPurgesStaleReferrals()
        ' The 2020 referral and its content row are stale; the referral dated NOW() is the control
        ' that must survive.
        Exec(Db, "INSERT INTO EUput(IID,EksID,Datum) VALUES(990003,'9900003','2020-01-01');" &
             "INSERT INTO EUputSadrzaj(IID,IIDEUputa,Analiza) VALUES(990003,990003,'9901');" &
             "INSERT INTO EUput(IID,EksID,Datum) VALUES(990005,'9900005',NOW())")
        ' datumZaBrisanje is left empty, so the tick runs the daily purge.
        Tick(EmptyFolder(), "", Password)
        Assert.Equal("9900005", Scalar(Db, "SELECT GROUP_CONCAT(EksID) FROM EUput WHERE IID IN (990003,990005)"))
        Assert.Equal(0, CInt(Scalar(Db, "SELECT COUNT(*) FROM EUputSadrzaj WHERE IIDEUputa=990003")))
    End Sub

    <Fact>
    Public Sub WrongPasswordIsLoggedAndLeavesTablesUnchanged()
        ' The six counts are joined into one string, so a single comparison covers every table.
        Const counts As String = "SELECT CONCAT_WS('|',(SELECT COUNT(*) FROM EUput),(SELECT COUNT(*) FROM EUputSadrzaj),(SELECT COUNT(*) FROM Lekar),(SELECT COUNT(*) FROM Odeljenje),(SELECT COUNT(*) FROM Dijagnoza),(SELECT COUNT(*) FROM Vid))"
        Dim before = Scalar(Db, counts)
        ' Passing today's date skips the daily purge, which could otherwise change the counts
        ' without any download.
        Tick(Uputi, "", "not-" & Password, Format(Now(), "dd.MM.yyyy"))
        Assert.Equal(before, Scalar(Db, counts))
        ' Tick removed LOGUPU before the run, so the joined text holds only this tick's logs.
        Dim log = String.Concat(Directory.GetFiles(Path.Combine(Bin, "LOGUPU")).Select(Function(f) File.ReadAllText(f)))
        Assert.Contains("Posle request.GetResponse", log)
        ' "(401)" is the HTTP status for a refused login, as it appears in the logged exception
        ' text.
        Assert.Contains("(401)", log)
    End Sub

    Private Sub Tick(ByVal folder As String, ByVal deletedFile As String, ByVal serverPassword As String, Optional ByVal datumZaBrisanje As String = "")
        ' The server serves the files in folder and the lines of deletedFile, and accepts only
        ' User with serverPassword.
        Dim srv As New ReferralServer(Port, folder, deletedFile, User, serverPassword)
        ' The server is started before the service's code runs, so the first request already finds
        ' it listening.
        srv.Start()
        Try
            ' As in a freshly started service: no earlier logs, no tick running, the first tick runs the daily purge
            ' (unless datumZaBrisanje is today).
            For Each d In {"LOGUPU", "LOGPreuzetiUputi", "LOGObrisaniUputi"}
                If Directory.Exists(Path.Combine(Bin, d)) Then Directory.Delete(Path.Combine(Bin, d), True)
            Next
            bInTimer = False
            Pocetak()
            ' This is set after Pocetak, so the value given here is the one the tick sees,
            ' whatever Pocetak leaves there.
            g_sDatumZaBrisanje = datumZaBrisanje
            ' The timer is only an argument for the handler; Using disposes it after the tick.
            Using t As New Timers.Timer()
                ' The handler is called directly, so the whole tick runs synchronously on the test
                ' thread.
                ObradamvTimera(Nothing, Nothing, t)
            End Using
        Finally
            ' The server is stopped in Finally even if the tick throws, so the port is free for
            ' the next test.
            srv.Stop()
        End Try
    End Sub

    Private Function EmptyFolder() As String
        ' CreateDirectory does nothing if the folder exists and returns it in either case, so the
        ' server has a folder with no referrals to serve.
        Return Directory.CreateDirectory(Path.Combine(Bin, "data", "none")).FullName
    End Function
End Class
