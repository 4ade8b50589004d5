Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Xunit
Imports ReferralService

' One tick of the service's own module (Pocetak, then ObradamvTimera) against the MariaDB of database/
' and the referral stand-in on the port of IZISUPU.INI, serving data/uputi (IZ-1001: GLU,ZZZ9; IZ-1002: HB,WBC,CRP).
Public Class IZISUPUJobTests
    Private Const Port As Integer = 58006
    Private Const Db As String = "IZISUPU"
    Private ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly Data As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")

    Public Sub New()
        Exec(Db, "DELETE FROM EUputSadrzaj WHERE IIDEUputa IN (SELECT IID FROM EUput WHERE EksID LIKE 'IZ-%');" &
             "DELETE FROM EUput WHERE EksID LIKE 'IZ-%'; DELETE FROM Lekar WHERE EksID='LEK-7';" &
             "DELETE FROM Odeljenje WHERE EksID IN ('12','13'); DELETE FROM Dijagnoza WHERE Dijagnoza IN ('E11','K35');" &
             "DELETE FROM Vid WHERE Vid IN ('1','2'); DELETE FROM GeneralSekcijaParametara WHERE Parametar='EUputTotalRowsIZISRS'")
        ' analyses and parameters with external codes, the same file a person loads with mariadb
        Exec(Db, File.ReadAllText(Path.Combine(Data, "sifarnik.sql")))
    End Sub

    <Fact>
    Public Sub TickDownloadsTwoReferralsWithCodeMapping()
        ' the first tick of the day also purges stale unprocessed referrals, only IZISRS ones
        Exec(Db, "INSERT INTO EUput(IID,EksID,Datum,EMetod) VALUES(990001,'IZ-9001','2020-01-01','IZISRS');" &
             "INSERT INTO EUputSadrzaj(IID,IIDEUputa,Analiza) VALUES(990001,990001,'GLUK');" &
             "INSERT INTO EUput(IID,EksID,Datum,EMetod) VALUES(990002,'IZ-9002','2020-01-01','DRMEDIC')")
        Tick("")

        Assert.Equal("IZ-9002", Scalar(Db, "SELECT GROUP_CONCAT(EksID) FROM EUput WHERE IID IN (990001,990002)"))
        Assert.Equal(0, CInt(Scalar(Db, "SELECT COUNT(*) FROM EUputSadrzaj WHERE IIDEUputa=990001")))
        Dim iid As Integer = CInt(Scalar(Db, "SELECT IID FROM EUput WHERE EksID='IZ-1001'"))
        Assert.Equal("-" & iid & "|IZ-1001|10.03.2026|Petrović|Ana|12.04.1985|Ž|BZK-111|11111111111|1|4|Interna|12|Jovanović Milan|E11|IZISRS",
                     Scalar(Db, "SELECT CONCAT_WS('|',ELabBroj,Broj,DATE_FORMAT(Datum,'%d.%m.%Y'),Prezime,Ime,DATE_FORMAT(DatumRodjenja,'%d.%m.%Y'),Pol,BZK,LBO,Vid,Prioritet,NazivOdeljenja,EksIDOdeljenja,PrezimeImeLekara,Dijagnoza,EMetod) FROM EUput WHERE IID=@p0", iid))
        ' GLU is the parameter of GLUK; ZZZ9 is no one's code and stays a line of its own without an analysis
        Assert.Equal("GLUK:GLU1:1:GLU:|:::ZZZ9:", Scalar(Db, "SELECT GROUP_CONCAT(CONCAT_WS(':',Analiza,HemPar,RBrHemPar,EksSifraHemPar,EksSifraAnalize) ORDER BY Analiza DESC SEPARATOR '|') FROM EUputSadrzaj WHERE IIDEUputa=@p0", iid))
        ' HB and WBC fill the panel KKS1; CRP is the own code of CRP1, which has no parameters
        Assert.Equal("KKS1:HGB1:1:HB:|KKS1:WBC1:2:WBC:|CRP1::::CRP", Scalar(Db, "SELECT GROUP_CONCAT(CONCAT_WS(':',s.Analiza,s.HemPar,s.RBrHemPar,s.EksSifraHemPar,s.EksSifraAnalize) ORDER BY s.Analiza DESC, s.HemPar SEPARATOR '|') FROM EUputSadrzaj s JOIN EUput u ON s.IIDEUputa=u.IID WHERE u.EksID='IZ-1002'"))
        Assert.Equal("P", Scalar(Db, "SELECT NacinSlanjaRez FROM EUput WHERE EksID='IZ-1002'"))   ' a child's referral
        Assert.Equal("2", Scalar(Db, "SELECT Vrednost FROM GeneralSekcijaParametara WHERE Parametar='EUputTotalRowsIZISRS'"))
        Assert.Equal("Jovanović|Milan|dr med.|IZISRS", Scalar(Db, "SELECT CONCAT_WS('|',Prezime,Ime,TitulaUzPrezimeIme,EksTag) FROM Lekar WHERE EksID='LEK-7'"))
        Assert.Equal("Hirurgija,Interna", Scalar(Db, "SELECT GROUP_CONCAT(Naziv ORDER BY Naziv) FROM Odeljenje WHERE EksID IN ('12','13')"))
        Assert.Equal(2, CInt(Scalar(Db, "SELECT COUNT(*) FROM Dijagnoza WHERE Dijagnoza IN ('E11','K35')")))
        Assert.Equal(2, CInt(Scalar(Db, "SELECT COUNT(*) FROM Vid WHERE Vid IN ('1','2')")))
    End Sub

    <Fact>
    Public Sub ReferralWithoutSexIsStoredAndTheDoctorKeepsHisJmbg()
        Exec(Db, "INSERT INTO Lekar(Lekar,EksID,EksTag,JMBG) VALUES('99907','LEK-7','IZISRS','0101975715001')")
        Dim uput = JObject.Parse(File.ReadAllText(Path.Combine(Data, "uputi", "1.json")))   ' its doctor comes without a JMBG
        CType(uput("patient"), JObject).Remove("sex")
        uput("patient")("jmbg") = "0101990710008"
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "izisupu_" & Guid.NewGuid().ToString("N"))).FullName
        Try
            File.WriteAllText(Path.Combine(folder, "1.json"), uput.ToString())
            Tick("", folder)
        Finally
            Directory.Delete(folder, True)
        End Try
        Assert.Equal("M", Scalar(Db, "SELECT Pol FROM EUput WHERE EksID='IZ-1001'"))   ' from the patient's JMBG
        Assert.Equal("0101975715001", Scalar(Db, "SELECT JMBG FROM Lekar WHERE EksID='LEK-7'"))
    End Sub

    <Fact>
    Public Sub TickMarksDeletedReferral()
        Tick(Path.Combine(Data, "obrisani.txt"))
        Assert.Equal("D|1", Scalar(Db, "SELECT CONCAT_WS('|',Brisan,VremeDelete IS NOT NULL) FROM EUput WHERE EksID='IZ-1001'"))
        Assert.Equal("|0", Scalar(Db, "SELECT CONCAT_WS('|',Brisan,VremeDelete IS NOT NULL) FROM EUput WHERE EksID='IZ-1002'"))
    End Sub

    <Fact>
    Public Sub StartArchivesLogsAndTickDeletesTheStaleOne()
        Dim logs = Path.Combine(Bin, "LOGUPU")
        If Directory.Exists(logs) Then Directory.Delete(logs, True)
        Directory.CreateDirectory(logs)
        File.WriteAllText(Path.Combine(logs, "old.LOG"), "old")
        File.SetLastWriteTime(Path.Combine(logs, "old.LOG"), Now.AddDays(-3))
        File.WriteAllText(Path.Combine(logs, "new.LOG"), "new")
        Tick("")
        Assert.Empty(Directory.GetFiles(logs, "old.LOG", SearchOption.AllDirectories))
        Dim kept = Directory.GetFiles(logs, "new.LOG", SearchOption.AllDirectories)
        Assert.Single(kept)
        Assert.NotEqual(logs, Path.GetDirectoryName(kept(0)))
    End Sub

    Private Sub Tick(ByVal deletedFile As String, Optional ByVal folder As String = Nothing)
        Dim srv As New ReferralServer(Port, If(folder, Path.Combine(Data, "uputi")), deletedFile, "", "")
        srv.Start()
        Try
            g_sDatumZaBrisanje = ""   ' as in a freshly started service: its first tick runs the daily purge
            Start()
            Using t As New Timers.Timer()
                ObradamvTimera(Nothing, Nothing, t)
            End Using
        Finally
            srv.Stop()
        End Try
    End Sub

    ' Pocetak archives into a folder named by the second: each start in a second of its own.
    Private Shared Sub Start()
        Threading.Thread.Sleep(1001 - Now.Millisecond)
        Pocetak()
    End Sub
End Class
