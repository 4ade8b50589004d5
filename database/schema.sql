-- Tables and views of the parts (MariaDB); loaded into each database by database/start.sh.
-- Strings NOT NULL DEFAULT '', dates DATETIME (nullable), integer ids, DOUBLE for numbers.

-- 003, 006 (referrals), 007, 008
CREATE TABLE IF NOT EXISTS EUput (IID INT NOT NULL, ELabBroj INT NOT NULL DEFAULT 0,
  EksID varchar(255) NOT NULL DEFAULT '', Broj varchar(255) NOT NULL DEFAULT '', Datum DATETIME,
  Sadrzaj text NOT NULL DEFAULT '', Status varchar(1) NOT NULL DEFAULT '', StatusImporta varchar(1) NOT NULL DEFAULT '',
  StatusEksporta varchar(1) NOT NULL DEFAULT '', VremeAddNew DATETIME, VremeLISImporta DATETIME,
  KorisnikLISImporta varchar(255) NOT NULL DEFAULT '', ComputerLISImporta varchar(255) NOT NULL DEFAULT '',
  JMBG varchar(13) NOT NULL DEFAULT '', BebaBroj varchar(255) NOT NULL DEFAULT '', EksIDPacijenta varchar(255) NOT NULL DEFAULT '',
  EksIDPosete varchar(255) NOT NULL DEFAULT '', BZK varchar(32) NOT NULL DEFAULT '', LBO varchar(32) NOT NULL DEFAULT '',
  Prezime varchar(255) NOT NULL DEFAULT '', Ime varchar(255) NOT NULL DEFAULT '', ImeRoditelja varchar(255) NOT NULL DEFAULT '',
  DatumRodjenja DATETIME, Pol varchar(1) NOT NULL DEFAULT '', EMail varchar(255) NOT NULL DEFAULT '',
  Telefon varchar(255) NOT NULL DEFAULT '', Mesto varchar(255) NOT NULL DEFAULT '', Adresa varchar(255) NOT NULL DEFAULT '',
  NosilacOsiguranja varchar(255) NOT NULL DEFAULT '', Vid varchar(3) NOT NULL DEFAULT '', OsnovKP varchar(255) NOT NULL DEFAULT '',
  FilijalaID varchar(255) NOT NULL DEFAULT '', IspostavaID varchar(255) NOT NULL DEFAULT '', VrstaLecenja varchar(255) NOT NULL DEFAULT '',
  Drzava varchar(255) NOT NULL DEFAULT '', NazivDrzave varchar(255) NOT NULL DEFAULT '', PrezimeImeLekara varchar(255) NOT NULL DEFAULT '',
  JMBGLekara varchar(255) NOT NULL DEFAULT '', LBOLekara varchar(255) NOT NULL DEFAULT '', EksIDLekara varchar(255) NOT NULL DEFAULT '',
  Partner varchar(255) NOT NULL DEFAULT '', EksIDOdeljenja varchar(255) NOT NULL DEFAULT '', NazivOdeljenja varchar(255) NOT NULL DEFAULT '',
  Napomena varchar(255) NOT NULL DEFAULT '', Dijagnoza varchar(255) NOT NULL DEFAULT '', OpisDijagnoze varchar(255) NOT NULL DEFAULT '',
  Prioritet varchar(1) NOT NULL DEFAULT '', EMetod varchar(255) NOT NULL DEFAULT '', Brisan varchar(1) NOT NULL DEFAULT '',
  VremeDelete DATETIME, SNexT text NOT NULL DEFAULT '', NacinSlanjaRez varchar(1) NOT NULL DEFAULT '',
  EksportProblem varchar(255) NOT NULL DEFAULT '', PRIMARY KEY (IID));
CREATE TABLE IF NOT EXISTS EUputSadrzaj (IID INT NOT NULL, IIDEUputa INT NOT NULL DEFAULT 0,
  RBrAnalize varchar(255) NOT NULL DEFAULT '', Analiza varchar(4) NOT NULL DEFAULT '', RFZOSifra varchar(255) NOT NULL DEFAULT '',
  EksSifraAnalize varchar(255) NOT NULL DEFAULT '', RBrHemPar varchar(255) NOT NULL DEFAULT '', HemPar varchar(4) NOT NULL DEFAULT '',
  EksSifraHemPar varchar(255) NOT NULL DEFAULT '', EksID varchar(255) NOT NULL DEFAULT '', PRIMARY KEY (IID));
CREATE TABLE IF NOT EXISTS NexTKeys (Tabela varchar(255) NOT NULL DEFAULT '', Vrednost INT NOT NULL DEFAULT 0, PRIMARY KEY (Tabela));
CREATE TABLE IF NOT EXISTS GeneralSekcijaParametara (Parametar varchar(255) NOT NULL DEFAULT '',
  Vrednost varchar(255) NOT NULL DEFAULT '', Opis varchar(255) NOT NULL DEFAULT '', PRIMARY KEY (Parametar));
CREATE TABLE IF NOT EXISTS Lekar (Lekar varchar(5) NOT NULL DEFAULT '', Prezime varchar(255) NOT NULL DEFAULT '',
  Ime varchar(255) NOT NULL DEFAULT '', PrezimeIme varchar(255) NOT NULL DEFAULT '', JMBG varchar(13) NOT NULL DEFAULT '',
  LBO varchar(255) NOT NULL DEFAULT '', EksID varchar(255) NOT NULL DEFAULT '', EksImpEks varchar(1) NOT NULL DEFAULT '',
  EksTag varchar(255) NOT NULL DEFAULT '', TitulaUzPrezimeIme varchar(64) NOT NULL DEFAULT '', PRIMARY KEY (Lekar));
CREATE TABLE IF NOT EXISTS Odeljenje (Odeljenje varchar(4) NOT NULL DEFAULT '', Naziv varchar(255) NOT NULL DEFAULT '',
  EksID varchar(255) NOT NULL DEFAULT '', EksImpEks varchar(1) NOT NULL DEFAULT '', EksTag varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (Odeljenje));
CREATE TABLE IF NOT EXISTS Dijagnoza (Dijagnoza varchar(255) NOT NULL DEFAULT '', PRIMARY KEY (Dijagnoza));
CREATE TABLE IF NOT EXISTS Vid (Vid varchar(3) NOT NULL DEFAULT '', PRIMARY KEY (Vid));
CREATE TABLE IF NOT EXISTS Analiza (Analiza varchar(4) NOT NULL DEFAULT '', Naziv varchar(255) NOT NULL DEFAULT '',
  EksSifra varchar(32) NOT NULL DEFAULT '', Status varchar(1) NOT NULL DEFAULT '', SNexT text NOT NULL DEFAULT '',
  MCB varchar(1) NOT NULL DEFAULT '', MCBImaHemPar varchar(1) NOT NULL DEFAULT '', UzimanjeUzorka varchar(1) NOT NULL DEFAULT '',
  ZURZZOSifra varchar(255) NOT NULL DEFAULT '', PRIMARY KEY (Analiza));
CREATE TABLE IF NOT EXISTS HemPar (HemPar varchar(4) NOT NULL DEFAULT '', Naziv varchar(255) NOT NULL DEFAULT '',
  EksSifra varchar(32) NOT NULL DEFAULT '', Status varchar(1) NOT NULL DEFAULT '', GrupaHemPar varchar(255) NOT NULL DEFAULT '',
  NumFormat varchar(255) NOT NULL DEFAULT '', Komentar varchar(255) NOT NULL DEFAULT '', StilStampeNule varchar(255) NOT NULL DEFAULT '',
  NormalUCASElcase varchar(255) NOT NULL DEFAULT '', PrirodaVrednosti varchar(1) NOT NULL DEFAULT '',
  Napomena varchar(255) NOT NULL DEFAULT '', SNexT text NOT NULL DEFAULT '', StampaRefVrednosti varchar(255) NOT NULL DEFAULT '',
  ObavezanUnos varchar(255) NOT NULL DEFAULT '', PRIMARY KEY (HemPar));
CREATE TABLE IF NOT EXISTS AnalizaHemPar (Analiza varchar(4) NOT NULL DEFAULT '', HemPar varchar(4) NOT NULL DEFAULT '',
  RBr INT NOT NULL DEFAULT 0, Status varchar(1) NOT NULL DEFAULT '', PRIMARY KEY (Analiza, HemPar));

-- 005 (insurance checks)
CREATE TABLE IF NOT EXISTS Zahtev (sGUID varchar(64) NOT NULL DEFAULT '', StatusZahteva INT NOT NULL DEFAULT 0,
  BZK varchar(32) NOT NULL DEFAULT '', LBO varchar(32) NOT NULL DEFAULT '', VremeZahteva DATETIME,
  Osiguravac varchar(255) NOT NULL DEFAULT '', Poreklo varchar(4) NOT NULL DEFAULT '', Greska varchar(255) NOT NULL DEFAULT '',
  JMBG varchar(13) NOT NULL DEFAULT '', Prezime varchar(255) NOT NULL DEFAULT '', Ime varchar(255) NOT NULL DEFAULT '',
  ImeRoditelja varchar(255) NOT NULL DEFAULT '', DatumRodjenja DATETIME, PrezimeNosioca varchar(255) NOT NULL DEFAULT '',
  ImeNosioca varchar(255) NOT NULL DEFAULT '', BZKNosioca varchar(32) NOT NULL DEFAULT '', LBONosioca varchar(32) NOT NULL DEFAULT '',
  JMBGNosioca varchar(13) NOT NULL DEFAULT '', Srodstvo varchar(255) NOT NULL DEFAULT '', NazivOpstine varchar(255) NOT NULL DEFAULT '',
  Ulica varchar(255) NOT NULL DEFAULT '', NazivFilijale varchar(255) NOT NULL DEFAULT '', NazivIspostave varchar(255) NOT NULL DEFAULT '',
  OO varchar(2) NOT NULL DEFAULT '', POO varchar(2) NOT NULL DEFAULT '', OsnovKP varchar(4) NOT NULL DEFAULT '',
  OsnovKPCode varchar(255) NOT NULL DEFAULT '', DrzavaCode varchar(3) NOT NULL DEFAULT '', NazivDrzave varchar(255) NOT NULL DEFAULT '',
  NazivObveznika varchar(255) NOT NULL DEFAULT '', SedisteObveznika varchar(255) NOT NULL DEFAULT '',
  PIBJMBGObveznika varchar(50) NOT NULL DEFAULT '', PIBObveznika varchar(15) NOT NULL DEFAULT '',
  MaticniBrojObveznika varchar(13) NOT NULL DEFAULT '', DatumDo DATETIME, Nosilac varchar(1) NOT NULL DEFAULT '',
  Trajno varchar(1) NOT NULL DEFAULT '', OverenaDo DATETIME, DatumPonistavanja DATETIME, UP varchar(255) NOT NULL DEFAULT '',
  VremeOdgovora DATETIME, InternetOdziv DOUBLE NOT NULL DEFAULT 0, PRIMARY KEY (sGUID));
CREATE TABLE IF NOT EXISTS WebZahtev LIKE Zahtev;
ALTER TABLE WebZahtev ADD COLUMN IF NOT EXISTS sGUIDZahteva varchar(64) NOT NULL DEFAULT '' AFTER sGUID;

-- 007, 008, 010 (visits and results)
CREATE TABLE IF NOT EXISTS Poseta (IID INT NOT NULL, IIDProtokola INT NOT NULL DEFAULT 0,
  BrojUputa varchar(255) NOT NULL DEFAULT '', EE varchar(1) NOT NULL DEFAULT '', EP varchar(255) NOT NULL DEFAULT '',
  Prezime varchar(255) NOT NULL DEFAULT '', Ime varchar(255) NOT NULL DEFAULT '', ImeRoditelja varchar(255) NOT NULL DEFAULT '',
  DatumRodjenja DATETIME, Pol varchar(1) NOT NULL DEFAULT '', JMBG varchar(13) NOT NULL DEFAULT '',
  BZK varchar(32) NOT NULL DEFAULT '', LBO varchar(32) NOT NULL DEFAULT '', Adresa varchar(255) NOT NULL DEFAULT '',
  EMail varchar(255) NOT NULL DEFAULT '', IIDLica INT NOT NULL DEFAULT 0, BrojUzorka varchar(255) NOT NULL DEFAULT '',
  MCBBrojUzorka varchar(255) NOT NULL DEFAULT '', LekarUputa varchar(5) NOT NULL DEFAULT '', OdeljenjeUputa varchar(4) NOT NULL DEFAULT '',
  Prioritet varchar(1) NOT NULL DEFAULT '', CriticalStatus varchar(1) NOT NULL DEFAULT '', Brisan varchar(1) NOT NULL DEFAULT '',
  PDFVreme DATETIME, PDFFileName varchar(255) NOT NULL DEFAULT '', BHMKontrolisane varchar(1) NOT NULL DEFAULT '',
  BHMVremeKontrole DATETIME, KontrolisaoBHM varchar(255) NOT NULL DEFAULT '', DatumUputa DATETIME,
  NapomenaUzoraka varchar(255) NOT NULL DEFAULT '', KomentarRezultata varchar(255) NOT NULL DEFAULT '', PRIMARY KEY (IID));
CREATE TABLE IF NOT EXISTS ProtokolPrijema (IID INT NOT NULL, Datum DATETIME, Poslovnica varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (IID));
-- No key on PosetaUput: 008 (SrediViseUputaPosete) gives several rows of a visit the same RBr.
CREATE TABLE IF NOT EXISTS PosetaUput (IIDPosete INT NOT NULL DEFAULT 0, RBr varchar(2) NOT NULL DEFAULT '',
  BrojUputa varchar(255) NOT NULL DEFAULT '', EksTag varchar(255) NOT NULL DEFAULT '', Brisan varchar(1) NOT NULL DEFAULT '',
  DatumUputa DATETIME, EksID varchar(255) NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS PosetaUputAnaliza (IIDPosete INT NOT NULL DEFAULT 0, RBr varchar(2) NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS PosetaAnaliza (IID INT NOT NULL, IIDPosete INT NOT NULL DEFAULT 0, RBr varchar(2) NOT NULL DEFAULT '',
  Analiza varchar(4) NOT NULL DEFAULT '', EksID varchar(255) NOT NULL DEFAULT '', EksTag varchar(255) NOT NULL DEFAULT '',
  EksImpEks varchar(1) NOT NULL DEFAULT '', EksImpEksTime DATETIME, Brisan varchar(1) NOT NULL DEFAULT '',
  VremeKontrole DATETIME, VremeAddNew DATETIME, Kolicina DOUBLE, Kontrolisana varchar(1) NOT NULL DEFAULT '',
  JednokratniNaziv varchar(255) NOT NULL DEFAULT '', Napomena varchar(255) NOT NULL DEFAULT '', TNA varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (IID));
CREATE TABLE IF NOT EXISTS PosetaAnalizaHemPar (IID INT NOT NULL, IIDPoseteAnalize INT NOT NULL DEFAULT 0,
  HemPar varchar(4) NOT NULL DEFAULT '', Tag varchar(1) NOT NULL DEFAULT '', TagTime DATETIME, Izmeren varchar(1) NOT NULL DEFAULT '',
  Kontrolisan varchar(1) NOT NULL DEFAULT '', Kontrolisao varchar(255) NOT NULL DEFAULT '', Stampa varchar(1) NOT NULL DEFAULT '',
  Brisan varchar(1) NOT NULL DEFAULT '', VremeKontrole DATETIME, VremeMerenja DATETIME, VremeStampe DATETIME,
  NexTExIID INT NOT NULL DEFAULT 0, VrednostN DOUBLE, VrednostT varchar(255) NOT NULL DEFAULT '', Znak varchar(255) NOT NULL DEFAULT '',
  DonjaVrednostN DOUBLE, GornjaVrednostN DOUBLE, JM varchar(255) NOT NULL DEFAULT '', Metod varchar(255) NOT NULL DEFAULT '',
  UGranicama varchar(1) NOT NULL DEFAULT '', PrintVrednost varchar(255) NOT NULL DEFAULT '', Napomena varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (IID));
CREATE TABLE IF NOT EXISTS PosetaAnalizaMCBNalaz (IID INT NOT NULL, IIDPoseteAnalize INT NOT NULL DEFAULT 0,
  Brisan varchar(1) NOT NULL DEFAULT '', Rezultat text NOT NULL DEFAULT '', DMP text NOT NULL DEFAULT '',
  Interpretacija text NOT NULL DEFAULT '', Napomena varchar(255) NOT NULL DEFAULT '', VremeKontrole DATETIME,
  Kontrolisao varchar(255) NOT NULL DEFAULT '', PRIMARY KEY (IID));
CREATE TABLE IF NOT EXISTS BakterijaUUzorku (IID INT NOT NULL, IIDPoseteAnalizeMCBNalaza INT NOT NULL DEFAULT 0,
  Bakterija varchar(255) NOT NULL DEFAULT '', Brisan varchar(1) NOT NULL DEFAULT '', RBr INT NOT NULL DEFAULT 0,
  Znak varchar(255) NOT NULL DEFAULT '', BrojBakterijaUN DOUBLE NOT NULL DEFAULT 0, BrojBakterijaUT varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (IID));
CREATE TABLE IF NOT EXISTS AntibiogramUzorka (IID INT NOT NULL, IIDBakterijeUUzorku INT NOT NULL DEFAULT 0,
  Antibiotik varchar(255) NOT NULL DEFAULT '', Brisan varchar(1) NOT NULL DEFAULT '', RBr INT NOT NULL DEFAULT 0,
  Rezultat varchar(255) NOT NULL DEFAULT '', PRIMARY KEY (IID));
CREATE TABLE IF NOT EXISTS Bakterija (Bakterija varchar(255) NOT NULL DEFAULT '', Naziv varchar(255) NOT NULL DEFAULT '', PRIMARY KEY (Bakterija));
CREATE TABLE IF NOT EXISTS Antibiotik (Antibiotik varchar(255) NOT NULL DEFAULT '', Naziv varchar(255) NOT NULL DEFAULT '', PRIMARY KEY (Antibiotik));
CREATE TABLE IF NOT EXISTS TipskaNapomena (TipskaNapomena varchar(255) NOT NULL DEFAULT '', Tekst text NOT NULL DEFAULT '',
  PRIMARY KEY (TipskaNapomena));
CREATE TABLE IF NOT EXISTS Korisnik (Korisnik varchar(255) NOT NULL DEFAULT '', JMBG varchar(13) NOT NULL DEFAULT '',
  SNexT text NOT NULL DEFAULT '', Prefiks varchar(255) NOT NULL DEFAULT '', Potpis text NOT NULL DEFAULT '',
  Sufiks varchar(255) NOT NULL DEFAULT '', PRIMARY KEY (Korisnik));
CREATE TABLE IF NOT EXISTS HemParVrednostFormat (HemPar varchar(4) NOT NULL DEFAULT '', VrednostOd DOUBLE NOT NULL DEFAULT 0,
  VrednostDo DOUBLE NOT NULL DEFAULT 0, NumFormat varchar(255) NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS PosetaGrupa (IIDPosete INT NOT NULL DEFAULT 0, Grupa varchar(255) NOT NULL DEFAULT '',
  Napomena varchar(255) NOT NULL DEFAULT '');
CREATE TABLE IF NOT EXISTS GrupaHemPar (GrupaHemPar varchar(255) NOT NULL DEFAULT '', Naziv varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (GrupaHemPar));
CREATE TABLE IF NOT EXISTS LangRec (Lang varchar(255) NOT NULL DEFAULT '', Rec varchar(255) NOT NULL DEFAULT '',
  Namena varchar(255) NOT NULL DEFAULT '', LangRec varchar(255) NOT NULL DEFAULT '');

-- Views read by 008
CREATE OR REPLACE VIEW vPoseta AS SELECT Poseta.* FROM Poseta;
CREATE OR REPLACE VIEW vPosetaUput AS SELECT PosetaUput.* FROM PosetaUput;
CREATE OR REPLACE VIEW vPosetaAnalizaHemPar AS SELECT PosetaAnalizaHemPar.IID, PosetaAnalizaHemPar.IIDPoseteAnalize,
  PosetaAnaliza.IIDPosete, PosetaAnalizaHemPar.NexTExIID, PosetaAnalizaHemPar.HemPar, HemPar.SNexT, HemPar.Naziv AS NazivHemPar,
  PosetaAnalizaHemPar.VrednostT, PosetaAnalizaHemPar.VrednostN, HemPar.NumFormat, PosetaAnalizaHemPar.PrintVrednost,
  HemPar.PrirodaVrednosti, HemPar.StampaRefVrednosti, HemPar.Napomena AS NapomenaHP, HemPar.StilStampeNule, HemPar.ObavezanUnos,
  PosetaAnalizaHemPar.Znak, PosetaAnalizaHemPar.JM, PosetaAnalizaHemPar.DonjaVrednostN, PosetaAnalizaHemPar.GornjaVrednostN,
  PosetaAnalizaHemPar.Kontrolisao, PosetaAnalizaHemPar.VremeKontrole, PosetaAnalizaHemPar.UGranicama,
  PosetaAnalizaHemPar.Izmeren, PosetaAnalizaHemPar.Kontrolisan, PosetaAnalizaHemPar.Napomena
  FROM (PosetaAnalizaHemPar LEFT JOIN PosetaAnaliza ON PosetaAnalizaHemPar.IIDPoseteAnalize=PosetaAnaliza.IID)
  LEFT JOIN HemPar ON PosetaAnalizaHemPar.HemPar=HemPar.HemPar;
