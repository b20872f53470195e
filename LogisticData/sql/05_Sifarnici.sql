-- Sifarnici, kursne liste, sifarnici robe, garancije, ugovori i komintenti: tabele, pogledi, funkcija
-- udf_EUPovlastica i procedure koje pozivaju clsSifranikData, clsSifarnikKCData, clsSifarnikRobeData,
-- clsInterniSifarnikData, clsKursnaListaData, clsGarancijeData, clsUgovoriData i clsKomintentData.
-- Tabele koje puni updater su u 02_Sifarnici.sql. Skripta je u obliku skripti za azuriranje: delovi
-- se seku na uspravnoj crti. usp_SnimiGaranciju i usp_SnimiKomintenta sa kljucem 0 upisuju novi red i
-- vracaju njegov kljuc, inace menjaju red; procedure Insert vracaju kljuc novog reda.
CREATE TABLE PosaoVrsta (
    PosaoVrstaID int NOT NULL PRIMARY KEY,
    Naziv nvarchar(100) NOT NULL
)
|
CREATE TABLE PosaoPodvrsta (
    PodvrstaID int NOT NULL PRIMARY KEY,
    PosaoVrstaID int NOT NULL,
    Sifra varchar(20) NOT NULL,
    Naziv nvarchar(100) NOT NULL
)
|
CREATE TABLE PosaoPostupak (
    PostupakID int NOT NULL PRIMARY KEY,
    PodvrstaID int NOT NULL,
    Naziv nvarchar(100) NOT NULL
)
|
-- Postupak sa vrstom posla kojoj pripada preko svoje podvrste.
CREATE VIEW vPostupak AS
SELECT p.PostupakID, p.Naziv, p.PodvrstaID, v.PosaoVrstaID
FROM PosaoPostupak p INNER JOIN PosaoPodvrsta v ON v.PodvrstaID = p.PodvrstaID
|
CREATE TABLE Odeljak (
    OdeljakID int NOT NULL PRIMARY KEY,
    Naziv nvarchar(255) NOT NULL
)
|
-- Napomenu glave upisuje updater (SnimiPoglavljeTarife).
CREATE TABLE Glava (
    GlavaID int NOT NULL PRIMARY KEY,
    OdeljakID int NOT NULL,
    Naziv nvarchar(255) NOT NULL,
    Napomena image NULL
)
|
-- Tarifa pod tarifnim brojem TB, kako je cita clsSifranikData.
CREATE VIEW vCarinskaTarifa AS
SELECT CTID, TarifniBroj AS TB, RedniBroj, ExBroj, Naimenovanje, JM, Stopa, PDV, OdeljakID, GlavaID,
       SifraPorez, SifraAkciza, EUPovlastica, EUPovlasticaIznos
FROM CarinskaTarifa
|
CREATE TABLE SifarnikTip (
    SifarnikTip int NOT NULL PRIMARY KEY,
    Naziv nvarchar(100) NOT NULL
)
|
-- Sifre sa nazivom svog sifarnika.
CREATE VIEW vKodeksSifara AS
SELECT s.SifarnikTip, t.Naziv AS NazivSifarnika, s.RedniBroj, s.RBPodpodela, s.Sifra, s.Vrednost, s.Napomena
FROM Sifarnik s INNER JOIN SifarnikTip t ON t.SifarnikTip = s.SifarnikTip
|
CREATE TABLE Komintent (
    KomintentID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Naziv nvarchar(255) NOT NULL,
    Adresa nvarchar(255) NULL,
    PostBroj nvarchar(20) NULL,
    Mesto nvarchar(100) NULL,
    Email nvarchar(100) NULL,
    Telefon nvarchar(50) NULL,
    Kontakt nvarchar(100) NULL,
    PIB nvarchar(20) NULL,
    ZiroRacun nvarchar(50) NULL,
    MaticniBroj nvarchar(20) NULL,
    ZP nvarchar(10) NULL
)
|
CREATE TABLE TroskoviR44 (
    RedniBroj int NOT NULL PRIMARY KEY,
    Naziv nvarchar(255) NOT NULL,
    Iznos money NOT NULL
)
|
CREATE TABLE Porez (
    Sifra varchar(20) NOT NULL PRIMARY KEY,
    Naziv nvarchar(255) NOT NULL,
    Stopa money NOT NULL
)
|
CREATE TABLE PovlasticaStopa (
    TarifniBroj varchar(20) NOT NULL,
    Povlastica varchar(20) NOT NULL,
    Stopa decimal(18, 4) NOT NULL
)
|
CREATE VIEW vPPDazbine AS
SELECT TarifniBroj AS TB, RedniBroj, Iznos, JM FROM PPDazbine
|
CREATE VIEW vSezonskeStope AS
SELECT TarifniBroj AS TB, RedniBroj, Stopa, DatumOD, DatumDO FROM SezonskeStope
|
-- Akcize po tarifnim brojevima koji nose sifru akcize.
CREATE VIEW vAkcize AS
SELECT c.TarifniBroj AS TB, c.RedniBroj, c.ExBroj, a.Sifra, a.Naziv, a.Iznos, a.Procenat, a.JM
FROM CarinskaTarifa c INNER JOIN Akciza a ON a.Sifra = c.SifraAkciza
|
CREATE VIEW vZemljeEU AS
SELECT SifraZemlje FROM ZemljeEU
|
-- Stope jedne EU povlastice po tarifnim brojevima.
CREATE FUNCTION udf_EUPovlastica (@EUPovlastica varchar(20))
RETURNS TABLE
AS
RETURN SELECT TarifniBroj AS TB, RedniBroj, ExBroj, EUPovlastica, EUPovlasticaIznos
       FROM CarinskaTarifa WHERE EUPovlastica = @EUPovlastica
|
CREATE TABLE SifarnikKC (
    RID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PIB varchar(20) NOT NULL,
    VrstaResenja varchar(20) NOT NULL,
    BrojResenja nvarchar(50) NOT NULL,
    Godina int NOT NULL,
    CIResenja varchar(20) NOT NULL,
    RedniBroj int NOT NULL,
    TarifniBroj varchar(20) NOT NULL,
    Postupak varchar(20) NOT NULL,
    TrgNaziv nvarchar(255) NOT NULL,
    StraniNaziv nvarchar(255) NOT NULL,
    SifraRobe nvarchar(50) NOT NULL
)
|
CREATE PROCEDURE usp_InsertSifarnikKC
    @PIB varchar(20), @VrstaResenja varchar(20), @BrojResenja nvarchar(50), @Godina int,
    @CIResenja varchar(20), @RedniBroj int, @TarifniBroj varchar(20), @Postupak varchar(20),
    @TrgNaziv nvarchar(255), @StraniNaziv nvarchar(255), @SifraRobe nvarchar(50), @RID int OUTPUT
AS
INSERT INTO SifarnikKC (PIB, VrstaResenja, BrojResenja, Godina, CIResenja, RedniBroj, TarifniBroj, Postupak,
    TrgNaziv, StraniNaziv, SifraRobe)
VALUES (@PIB, @VrstaResenja, @BrojResenja, @Godina, @CIResenja, @RedniBroj, @TarifniBroj, @Postupak,
    @TrgNaziv, @StraniNaziv, @SifraRobe)
SET @RID = SCOPE_IDENTITY()
|
CREATE PROCEDURE usp_UpdateSifarnikKC
    @RID int, @PIB varchar(20), @VrstaResenja varchar(20), @BrojResenja nvarchar(50), @Godina int,
    @CIResenja varchar(20), @RedniBroj int, @TarifniBroj varchar(20), @Postupak varchar(20),
    @TrgNaziv nvarchar(255), @StraniNaziv nvarchar(255), @SifraRobe nvarchar(50)
AS
UPDATE SifarnikKC SET PIB = @PIB, VrstaResenja = @VrstaResenja, BrojResenja = @BrojResenja, Godina = @Godina,
    CIResenja = @CIResenja, RedniBroj = @RedniBroj, TarifniBroj = @TarifniBroj, Postupak = @Postupak,
    TrgNaziv = @TrgNaziv, StraniNaziv = @StraniNaziv, SifraRobe = @SifraRobe
WHERE RID = @RID
|
CREATE PROCEDURE usp_ObrisiSifarnikKC
    @RID int
AS
DELETE FROM SifarnikKC WHERE RID = @RID
|
CREATE TABLE SifarnikRobe (
    RobaID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PIB varchar(20) NOT NULL,
    SifraRobe nvarchar(50) NOT NULL,
    NazivRobe nvarchar(255) NOT NULL,
    TarifnaOznaka nvarchar(20) NOT NULL,
    JM nvarchar(20) NOT NULL,
    ZemljaPorekla nvarchar(10) NOT NULL
)
|
CREATE PROCEDURE usp_InsertRobaKomintent
    @PIB varchar(20), @SifraRobe nvarchar(50), @NazivRobe nvarchar(255), @TarifnaOznaka nvarchar(20),
    @JM nvarchar(20), @ZemljaPorekla nvarchar(10), @RobaID bigint OUTPUT
AS
INSERT INTO SifarnikRobe (PIB, SifraRobe, NazivRobe, TarifnaOznaka, JM, ZemljaPorekla)
VALUES (@PIB, @SifraRobe, @NazivRobe, @TarifnaOznaka, @JM, @ZemljaPorekla)
SET @RobaID = SCOPE_IDENTITY()
|
CREATE PROCEDURE usp_UpdateRobaKomintent
    @RobaID bigint, @PIB varchar(20), @SifraRobe nvarchar(50), @NazivRobe nvarchar(255),
    @TarifnaOznaka nvarchar(20), @JM nvarchar(20), @ZemljaPorekla nvarchar(10)
AS
UPDATE SifarnikRobe SET PIB = @PIB, SifraRobe = @SifraRobe, NazivRobe = @NazivRobe,
    TarifnaOznaka = @TarifnaOznaka, JM = @JM, ZemljaPorekla = @ZemljaPorekla
WHERE RobaID = @RobaID
|
CREATE PROCEDURE usp_ObrisiRobaKomintent
    @RobaID bigint
AS
DELETE FROM SifarnikRobe WHERE RobaID = @RobaID
|
CREATE PROCEDURE usp_ObrisiSifarnikRobe
    @PIB varchar(20), @SifraRobe nvarchar(50)
AS
DELETE FROM SifarnikRobe WHERE PIB = @PIB AND SifraRobe = @SifraRobe
|
CREATE TABLE InterniSifarnikRoba (
    ISID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TarifnaOznaka varchar(20) NOT NULL,
    Naimenovanje ntext NULL,
    TrgovackiNaziv ntext NULL,
    Grupa nvarchar(100) NULL
)
|
CREATE PROCEDURE usp_SnimiInterniSifarnik
    @TarifnaOznaka varchar(20), @Naimenovanje ntext, @TrgovackiNaziv ntext, @ISID bigint, @Grupa nvarchar(100)
AS
IF EXISTS (SELECT ISID FROM InterniSifarnikRoba WHERE ISID = @ISID)
    UPDATE InterniSifarnikRoba SET TarifnaOznaka = @TarifnaOznaka, Naimenovanje = @Naimenovanje,
        TrgovackiNaziv = @TrgovackiNaziv, Grupa = @Grupa
    WHERE ISID = @ISID
ELSE
    INSERT INTO InterniSifarnikRoba (TarifnaOznaka, Naimenovanje, TrgovackiNaziv, Grupa)
    VALUES (@TarifnaOznaka, @Naimenovanje, @TrgovackiNaziv, @Grupa)
|
CREATE PROCEDURE usp_ObrisiInterniSifarnik
    @ISID bigint
AS
DELETE FROM InterniSifarnikRoba WHERE ISID = @ISID
|
-- Vazeca lista je ona bez DatumDO; nova lista vazi od dana snimanja i zatvara prethodnu.
CREATE TABLE KursnaLista (
    KursnaListaID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Verzija bigint NOT NULL,
    DatumOD datetime NOT NULL,
    DatumDO datetime NULL
)
|
CREATE TABLE KursnaListaOdnos (
    KursnaListaID int NOT NULL,
    Valuta varchar(3) NOT NULL,
    Kurs decimal(18, 4) NOT NULL,
    RB decimal(18, 0) NOT NULL,
    VaziZa decimal(18, 0) NOT NULL
)
|
-- Vazeca lista u pogledu vazi do kraja kalendara, da bi je nasao i upit sa BETWEEN.
CREATE VIEW vKursnaLista AS
SELECT k.KursnaListaID, k.Verzija, k.DatumOD, ISNULL(k.DatumDO, CAST('9999-12-31' AS datetime)) AS DatumDO,
       o.RB, o.Valuta, o.Kurs, o.VaziZa
FROM KursnaLista k INNER JOIN KursnaListaOdnos o ON o.KursnaListaID = k.KursnaListaID
|
CREATE PROCEDURE usp_SnimiKursnuListu
    @Verzija bigint, @KursnaListaID int OUTPUT
AS
DECLARE @Danas datetime
SET @Danas = CAST(CONVERT(varchar(10), GETDATE(), 112) AS datetime)
UPDATE KursnaLista SET DatumDO = @Danas WHERE DatumDO IS NULL
INSERT INTO KursnaLista (Verzija, DatumOD) VALUES (@Verzija, @Danas)
SET @KursnaListaID = SCOPE_IDENTITY()
|
CREATE PROCEDURE usp_SnimiKursnaListaOdnos
    @KursnaListaID int, @Valuta varchar(3), @Kurs decimal(18, 4), @RB decimal(18, 0), @VaziZa decimal(18, 0)
AS
INSERT INTO KursnaListaOdnos (KursnaListaID, Valuta, Kurs, RB, VaziZa)
VALUES (@KursnaListaID, @Valuta, @Kurs, @RB, @VaziZa)
|
CREATE TABLE Garancija (
    GarancijaID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TipGarancije int NOT NULL,
    PIB nvarchar(20) NOT NULL,
    SifraCO nvarchar(20) NOT NULL,
    BrojGarancije nvarchar(50) NOT NULL,
    Godina nvarchar(4) NOT NULL,
    Opis nvarchar(255) NOT NULL,
    Svrha nvarchar(255) NOT NULL
)
|
CREATE PROCEDURE usp_SnimiGaranciju
    @TipGarancije int, @PIB nvarchar(20), @SifraCO nvarchar(20), @BrojGarancije nvarchar(50), @Godina nvarchar(4),
    @Opis nvarchar(255), @Svrha nvarchar(255), @GarancijaID int OUTPUT
AS
IF @GarancijaID = 0
BEGIN
    INSERT INTO Garancija (TipGarancije, PIB, SifraCO, BrojGarancije, Godina, Opis, Svrha)
    VALUES (@TipGarancije, @PIB, @SifraCO, @BrojGarancije, @Godina, @Opis, @Svrha)
    SET @GarancijaID = SCOPE_IDENTITY()
END
ELSE
    UPDATE Garancija SET TipGarancije = @TipGarancije, PIB = @PIB, SifraCO = @SifraCO,
        BrojGarancije = @BrojGarancije, Godina = @Godina, Opis = @Opis, Svrha = @Svrha
    WHERE GarancijaID = @GarancijaID
|
CREATE PROCEDURE usp_ObrisiGaranciju
    @GarancijaID int
AS
DELETE FROM Garancija WHERE GarancijaID = @GarancijaID
|
-- Ugovore i njihove stavke upisuje ERP deo (clsERPData.SnimiUgovor).
CREATE TABLE Ugovor (
    UgovorID bigint NOT NULL PRIMARY KEY,
    BrojUgovora varchar(50) NOT NULL
)
|
CREATE TABLE UgovorCene (
    UgovorID bigint NOT NULL,
    SifraUsluge varchar(20) NOT NULL,
    NazivUsluge nvarchar(255) NOT NULL,
    Iznos decimal(18, 4) NOT NULL
)
|
CREATE TABLE Ugovor_VrstaUsluge (
    UgovorID bigint NOT NULL,
    VrstaUslugeID varchar(20) NOT NULL,
    VrstaUslugeNaziv nvarchar(255) NOT NULL
)
|
CREATE TABLE Ugovor_OrgJed (
    UgovorID bigint NOT NULL,
    OrgJedID varchar(20) NOT NULL,
    NazivOrgJed nvarchar(100) NOT NULL,
    MestoOrgJed nvarchar(100) NOT NULL,
    NosilacPosla bit NOT NULL
)
|
CREATE TABLE UgovorenaKamata (
    UgovorID bigint NOT NULL,
    RedniBroj int NOT NULL,
    OD int NOT NULL,
    DO int NOT NULL,
    Iznos decimal(18, 4) NOT NULL
)
|
CREATE PROCEDURE usp_SnimiKomintenta
    @Naziv nvarchar(255), @Adresa nvarchar(255), @PostBroj nvarchar(20), @Mesto nvarchar(100), @Email nvarchar(100),
    @Telefon nvarchar(50), @Kontakt nvarchar(100), @PIB nvarchar(20), @ZiroRacun nvarchar(50),
    @MaticniBroj nvarchar(20), @ZP nvarchar(10), @KomintentID bigint OUTPUT
AS
IF @KomintentID = 0
BEGIN
    INSERT INTO Komintent (Naziv, Adresa, PostBroj, Mesto, Email, Telefon, Kontakt, PIB, ZiroRacun, MaticniBroj, ZP)
    VALUES (@Naziv, @Adresa, @PostBroj, @Mesto, @Email, @Telefon, @Kontakt, @PIB, @ZiroRacun, @MaticniBroj, @ZP)
    SET @KomintentID = SCOPE_IDENTITY()
END
ELSE
    UPDATE Komintent SET Naziv = @Naziv, Adresa = @Adresa, PostBroj = @PostBroj, Mesto = @Mesto, Email = @Email,
        Telefon = @Telefon, Kontakt = @Kontakt, PIB = @PIB, ZiroRacun = @ZiroRacun, MaticniBroj = @MaticniBroj,
        ZP = @ZP
    WHERE KomintentID = @KomintentID
|
CREATE PROCEDURE usp_ObrisiKomintenta
    @KomintentID bigint
AS
DELETE FROM Komintent WHERE KomintentID = @KomintentID
|
CREATE TABLE CrnaLista (
    PIB varchar(20) NOT NULL PRIMARY KEY,
    Naziv nvarchar(255) NOT NULL,
    Napomena nvarchar(255) NULL,
    Status tinyint NULL
)
|
-- Jedan red po PIB-u: postojeci se menja, nov se dodaje.
CREATE PROCEDURE usp_SnimiCrnuListu
    @PIB varchar(20), @Naziv nvarchar(255), @Napomena nvarchar(255), @Status tinyint
AS
IF EXISTS (SELECT PIB FROM CrnaLista WHERE PIB = @PIB)
    UPDATE CrnaLista SET Naziv = @Naziv, Napomena = @Napomena, Status = @Status WHERE PIB = @PIB
ELSE
    INSERT INTO CrnaLista (PIB, Naziv, Napomena, Status) VALUES (@PIB, @Naziv, @Napomena, @Status)
