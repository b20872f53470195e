-- Base schema: users, organisational units, company settings, station registration, field and
-- duty settings per customs procedure, and print layouts. Batches are separated by a line holding
-- the separator character, as in the scripts clsUpdater.IzvrsiScript runs.
CREATE TABLE OrgJed (
    OrgJedID varchar(20) NOT NULL PRIMARY KEY,
    Naziv nvarchar(100) NOT NULL,
    Mesto nvarchar(100) NOT NULL,
    OJNAPID nvarchar(50) NULL,
    IsCurrent bit NOT NULL DEFAULT 0,
    VerID int NULL
)
|
CREATE TABLE Korisnik (
    KorisnikID varchar(20) NOT NULL PRIMARY KEY,
    OrgJedID varchar(20) NOT NULL,
    Ime nvarchar(50) NOT NULL,
    Prezime nvarchar(50) NOT NULL,
    KorisnickoIme nvarchar(50) NOT NULL,
    Lozinka nvarchar(50) NOT NULL,
    Uloga int NOT NULL,
    BrojAgenta varchar(20) NULL,
    PristupniKod varchar(50) NULL,
    SNSertifikat varchar(100) NULL
)
|
CREATE VIEW vKorisnik AS
SELECT KorisnikID, OrgJedID, Ime, Prezime, KorisnickoIme, Lozinka, Uloga, BrojAgenta, PristupniKod,
       SNSertifikat, Ime + N' ' + Prezime AS ImePrezime
FROM Korisnik
|
CREATE TABLE OsnovnaPodesavanja (
    PIBPreduzeca varchar(20) NULL,
    NazivPreduzeca nvarchar(200) NULL,
    AdresaPreduzeca nvarchar(200) NULL,
    KontaktOsoba nvarchar(100) NULL,
    AdresaEPD nvarchar(200) NULL,
    EPDCertURL nvarchar(200) NULL,
    EPDLogOUT bit NULL,
    EPDTimeOUT int NULL,
    URLERP nvarchar(200) NULL,
    ERPUkljuceno bit NULL,
    Lozinka nvarchar(50) NULL,
    Otvaranje int NULL,
    SnimanjeInterval int NULL,
    PregledInterval int NULL,
    RokSazeta int NULL,
    BackupInterval int NULL,
    FormatPozicije nvarchar(50) NULL,
    StampajPoziciju bit NULL,
    PotpisujKorisnika bit NULL,
    PutanjaBackup nvarchar(260) NULL,
    Rubrika3 bit NULL,
    SamoKorisnikPregled bit NULL,
    SamoKorisnikEPD bit NULL,
    CDExchangeURL nvarchar(200) NULL,
    EPDTip int NULL,
    KontaktBroj nvarchar(50) NULL,
    NAPServiceURL varchar(200) NULL
)
|
CREATE TABLE UpdateLog (
    UpdateLogID int IDENTITY(1,1) PRIMARY KEY,
    Datum datetime NULL,
    Opis nvarchar(500) NULL
)
|
CREATE TABLE RBClient (
    RB varchar(50) NOT NULL PRIMARY KEY,
    DT datetime NULL,
    DTS rowversion
)
|
CREATE TABLE PodesavanjeRubrika (
    PostupakID int NOT NULL,
    Oznaka nvarchar(20) NOT NULL,
    indeks int NOT NULL DEFAULT 0,
    DuzinaTeksta int NOT NULL DEFAULT 0,
    Blokirana tinyint NOT NULL DEFAULT 0,
    Kalkulator tinyint NOT NULL DEFAULT 0,
    Tekst nvarchar(500) NOT NULL DEFAULT '',
    SifarnikTip int NOT NULL DEFAULT 0,
    Sifra nvarchar(50) NOT NULL DEFAULT '',
    Naziv nvarchar(200) NOT NULL DEFAULT '',
    Pravilnik nvarchar(500) NOT NULL DEFAULT '',
    PRIMARY KEY (PostupakID, Oznaka)
)
|
CREATE VIEW vPodesavanjeRubrika AS
SELECT PostupakID, Oznaka, indeks, DuzinaTeksta, Blokirana, Kalkulator, Tekst, SifarnikTip, Sifra, Naziv,
       Pravilnik
FROM PodesavanjeRubrika
|
CREATE TABLE PostupakDazbine (
    PostupakID int NOT NULL,
    SifraDazbine varchar(10) NOT NULL,
    ObracunavaSe bit NOT NULL DEFAULT 0,
    Vrsta bit NOT NULL DEFAULT 0,
    Osnovica bit NOT NULL DEFAULT 0,
    Stopa bit NOT NULL DEFAULT 0,
    Iznos bit NOT NULL DEFAULT 0,
    SamoPrvoNaim bit NOT NULL DEFAULT 0,
    IznosDazbina money NOT NULL DEFAULT 0,
    PRIMARY KEY (PostupakID, SifraDazbine)
)
|
CREATE VIEW vPostupakDazbine AS
SELECT PostupakID, SifraDazbine, ObracunavaSe, Vrsta, Osnovica, Stopa, Iznos, SamoPrvoNaim, IznosDazbina
FROM PostupakDazbine
|
CREATE TABLE ObrazacStampa (
    ObrazacID int NOT NULL PRIMARY KEY,
    Naziv nvarchar(100) NOT NULL
)
|
CREATE TABLE PodesavanjeStampa (
    PodesavanjeID int IDENTITY(1,1) PRIMARY KEY,
    ObrazacID int NOT NULL,
    Naziv nvarchar(100) NOT NULL,
    Stampac nvarchar(200) NULL,
    Korisnik varchar(20) NULL,
    Standard bit NOT NULL DEFAULT 0
)
|
CREATE TABLE RubrikeStampa (
    PodesavanjeID int NOT NULL,
    Oznaka nvarchar(20) NOT NULL,
    Polja nvarchar(200) NOT NULL,
    PozicijaX int NOT NULL,
    PozicijaY int NOT NULL,
    Sirina int NOT NULL,
    Visina int NOT NULL,
    NazivFonta nvarchar(100) NOT NULL,
    VelicinaFonta int NOT NULL,
    StilFonta nvarchar(50) NOT NULL,
    Uravnanje nvarchar(20) NOT NULL,
    ZnakSpajanje nvarchar(10) NOT NULL,
    indeks int NOT NULL,
    PRIMARY KEY (PodesavanjeID, Oznaka)
)
|
-- Inserts a new user or updates an existing one. Some callers leave out PristupniKod and
-- SNSertifikat; then the stored value stays.
CREATE PROCEDURE usp_SnimiKorisnika
    @KorisnikID varchar(20),
    @OrgJedID varchar(20),
    @Ime nvarchar(50),
    @Prezime nvarchar(50),
    @KorisnickoIme nvarchar(50),
    @Lozinka nvarchar(50),
    @Uloga int,
    @BrojAgenta varchar(20),
    @PristupniKod varchar(50) = NULL,
    @SNSertifikat varchar(100) = NULL
AS
IF EXISTS (SELECT KorisnikID FROM Korisnik WHERE KorisnikID = @KorisnikID)
    UPDATE Korisnik SET OrgJedID = @OrgJedID, Ime = @Ime, Prezime = @Prezime, KorisnickoIme = @KorisnickoIme,
        Lozinka = @Lozinka, Uloga = @Uloga, BrojAgenta = @BrojAgenta,
        PristupniKod = ISNULL(@PristupniKod, PristupniKod), SNSertifikat = ISNULL(@SNSertifikat, SNSertifikat)
    WHERE KorisnikID = @KorisnikID
ELSE
    INSERT INTO Korisnik (KorisnikID, OrgJedID, Ime, Prezime, KorisnickoIme, Lozinka, Uloga, BrojAgenta,
        PristupniKod, SNSertifikat)
    VALUES (@KorisnikID, @OrgJedID, @Ime, @Prezime, @KorisnickoIme, @Lozinka, @Uloga, @BrojAgenta,
        @PristupniKod, @SNSertifikat)
|
-- Inserts or updates an organisational unit. The ERP import sends no OJNAPID and IsCurrent, and
-- only it sends VerID; a value left out stays as stored. A unit saved with IsCurrent = 1 becomes the
-- only current one.
CREATE PROCEDURE usp_SnimiOrgJed
    @OrgJedID varchar(20),
    @Naziv nvarchar(100),
    @Mesto nvarchar(100),
    @OJNAPID nvarchar(50) = NULL,
    @IsCurrent bit = NULL,
    @VerID int = NULL
AS
IF @IsCurrent = 1
    UPDATE OrgJed SET IsCurrent = 0 WHERE OrgJedID <> @OrgJedID
IF EXISTS (SELECT OrgJedID FROM OrgJed WHERE OrgJedID = @OrgJedID)
    UPDATE OrgJed SET Naziv = @Naziv, Mesto = @Mesto, OJNAPID = ISNULL(@OJNAPID, OJNAPID),
        IsCurrent = ISNULL(@IsCurrent, IsCurrent), VerID = ISNULL(@VerID, VerID)
    WHERE OrgJedID = @OrgJedID
ELSE
    INSERT INTO OrgJed (OrgJedID, Naziv, Mesto, OJNAPID, IsCurrent, VerID)
    VALUES (@OrgJedID, @Naziv, @Mesto, @OJNAPID, ISNULL(@IsCurrent, 0), ISNULL(@VerID, 0))
|
CREATE PROCEDURE usp_InsertOrgJed
    @OrgJedID varchar(20),
    @Naziv nvarchar(100),
    @Mesto nvarchar(100),
    @OJNAPID nvarchar(50)
AS
INSERT INTO OrgJed (OrgJedID, Naziv, Mesto, OJNAPID) VALUES (@OrgJedID, @Naziv, @Mesto, @OJNAPID)
|
-- The settings are one row: the first call inserts it, later calls update it. First-time setup
-- sends only the company fields; a value left out stays as stored.
CREATE PROCEDURE usp_SnimiOsnovnaPodesavanja
    @PIBPreduzeca varchar(20),
    @NazivPreduzeca nvarchar(200),
    @AdresaPreduzeca nvarchar(200),
    @KontaktOsoba nvarchar(100),
    @AdresaEPD nvarchar(200) = NULL,
    @EPDCertURL nvarchar(200) = NULL,
    @EPDLogOUT bit = NULL,
    @EPDTimeOUT int = NULL,
    @URLERP nvarchar(200) = NULL,
    @ERPUkljuceno bit = NULL,
    @Lozinka nvarchar(50) = NULL,
    @Otvaranje int = NULL,
    @SnimanjeInterval int = NULL,
    @PregledInterval int = NULL,
    @RokSazeta int = NULL,
    @BackupInterval int = NULL,
    @FormatPozicije nvarchar(50) = NULL,
    @StampajPoziciju bit = NULL,
    @PotpisujKorisnika bit = NULL,
    @PutanjaBackup nvarchar(260) = NULL,
    @Rubrika3 bit = NULL,
    @SamoKorisnikPregled bit = NULL,
    @SamoKorisnikEPD bit = NULL,
    @CDExchangeURL nvarchar(200) = NULL,
    @EPDTip int = NULL,
    @KontaktBroj nvarchar(50) = NULL,
    @NAPServiceURL varchar(200) = NULL
AS
IF EXISTS (SELECT PIBPreduzeca FROM OsnovnaPodesavanja)
    UPDATE OsnovnaPodesavanja SET PIBPreduzeca = @PIBPreduzeca, NazivPreduzeca = @NazivPreduzeca,
        AdresaPreduzeca = @AdresaPreduzeca, KontaktOsoba = @KontaktOsoba,
        AdresaEPD = ISNULL(@AdresaEPD, AdresaEPD), EPDCertURL = ISNULL(@EPDCertURL, EPDCertURL),
        EPDLogOUT = ISNULL(@EPDLogOUT, EPDLogOUT), EPDTimeOUT = ISNULL(@EPDTimeOUT, EPDTimeOUT),
        URLERP = ISNULL(@URLERP, URLERP), ERPUkljuceno = ISNULL(@ERPUkljuceno, ERPUkljuceno),
        Lozinka = ISNULL(@Lozinka, Lozinka), Otvaranje = ISNULL(@Otvaranje, Otvaranje),
        SnimanjeInterval = ISNULL(@SnimanjeInterval, SnimanjeInterval),
        PregledInterval = ISNULL(@PregledInterval, PregledInterval), RokSazeta = ISNULL(@RokSazeta, RokSazeta),
        BackupInterval = ISNULL(@BackupInterval, BackupInterval),
        FormatPozicije = ISNULL(@FormatPozicije, FormatPozicije),
        StampajPoziciju = ISNULL(@StampajPoziciju, StampajPoziciju),
        PotpisujKorisnika = ISNULL(@PotpisujKorisnika, PotpisujKorisnika),
        PutanjaBackup = ISNULL(@PutanjaBackup, PutanjaBackup), Rubrika3 = ISNULL(@Rubrika3, Rubrika3),
        SamoKorisnikPregled = ISNULL(@SamoKorisnikPregled, SamoKorisnikPregled),
        SamoKorisnikEPD = ISNULL(@SamoKorisnikEPD, SamoKorisnikEPD),
        CDExchangeURL = ISNULL(@CDExchangeURL, CDExchangeURL), EPDTip = ISNULL(@EPDTip, EPDTip),
        KontaktBroj = ISNULL(@KontaktBroj, KontaktBroj), NAPServiceURL = ISNULL(@NAPServiceURL, NAPServiceURL)
ELSE
    INSERT INTO OsnovnaPodesavanja (PIBPreduzeca, NazivPreduzeca, AdresaPreduzeca, KontaktOsoba, AdresaEPD,
        EPDCertURL, EPDLogOUT, EPDTimeOUT, URLERP, ERPUkljuceno, Lozinka, Otvaranje, SnimanjeInterval,
        PregledInterval, RokSazeta, BackupInterval, FormatPozicije, StampajPoziciju, PotpisujKorisnika,
        PutanjaBackup, Rubrika3, SamoKorisnikPregled, SamoKorisnikEPD, CDExchangeURL, EPDTip, KontaktBroj,
        NAPServiceURL)
    VALUES (@PIBPreduzeca, @NazivPreduzeca, @AdresaPreduzeca, @KontaktOsoba, @AdresaEPD, @EPDCertURL,
        @EPDLogOUT, @EPDTimeOUT, @URLERP, @ERPUkljuceno, @Lozinka, @Otvaranje, @SnimanjeInterval,
        @PregledInterval, @RokSazeta, @BackupInterval, @FormatPozicije, @StampajPoziciju, @PotpisujKorisnika,
        @PutanjaBackup, @Rubrika3, @SamoKorisnikPregled, @SamoKorisnikEPD, @CDExchangeURL, @EPDTip,
        @KontaktBroj, @NAPServiceURL)
|
CREATE PROCEDURE usp_SnimiPodesavanjeRubrika
    @PostupakID int,
    @Oznaka nvarchar(20),
    @DuzinaTeksta int,
    @Blokirana tinyint,
    @Kalkulator tinyint,
    @Tekst nvarchar(500),
    @SifarnikTip int,
    @Sifra nvarchar(50),
    @Naziv nvarchar(200),
    @Pravilnik nvarchar(500)
AS
IF EXISTS (SELECT Oznaka FROM PodesavanjeRubrika WHERE PostupakID = @PostupakID AND Oznaka = @Oznaka)
    UPDATE PodesavanjeRubrika SET DuzinaTeksta = @DuzinaTeksta, Blokirana = @Blokirana, Kalkulator = @Kalkulator,
        Tekst = @Tekst, SifarnikTip = @SifarnikTip, Sifra = @Sifra, Naziv = @Naziv, Pravilnik = @Pravilnik
    WHERE PostupakID = @PostupakID AND Oznaka = @Oznaka
ELSE
    INSERT INTO PodesavanjeRubrika (PostupakID, Oznaka, DuzinaTeksta, Blokirana, Kalkulator, Tekst, SifarnikTip,
        Sifra, Naziv, Pravilnik)
    VALUES (@PostupakID, @Oznaka, @DuzinaTeksta, @Blokirana, @Kalkulator, @Tekst, @SifarnikTip, @Sifra, @Naziv,
        @Pravilnik)
|
CREATE PROCEDURE usp_SnimiPostupakDazbina
    @PostupakID int,
    @SifraDazbine varchar(10),
    @ObracunavaSe bit,
    @Vrsta bit,
    @Osnovica bit,
    @Stopa bit,
    @Iznos bit,
    @SamoPrvoNaim bit,
    @IznosDazbina money
AS
IF EXISTS (SELECT SifraDazbine FROM PostupakDazbine WHERE PostupakID = @PostupakID AND SifraDazbine = @SifraDazbine)
    UPDATE PostupakDazbine SET ObracunavaSe = @ObracunavaSe, Vrsta = @Vrsta, Osnovica = @Osnovica, Stopa = @Stopa,
        Iznos = @Iznos, SamoPrvoNaim = @SamoPrvoNaim, IznosDazbina = @IznosDazbina
    WHERE PostupakID = @PostupakID AND SifraDazbine = @SifraDazbine
ELSE
    INSERT INTO PostupakDazbine (PostupakID, SifraDazbine, ObracunavaSe, Vrsta, Osnovica, Stopa, Iznos,
        SamoPrvoNaim, IznosDazbina)
    VALUES (@PostupakID, @SifraDazbine, @ObracunavaSe, @Vrsta, @Osnovica, @Stopa, @Iznos, @SamoPrvoNaim,
        @IznosDazbina)
|
CREATE PROCEDURE usp_InsertPodesavanjeStampa
    @ObrazacID int,
    @Naziv nvarchar(100),
    @Stampac nvarchar(200),
    @Korisnik varchar(20),
    @PodesavanjeID int OUTPUT
AS
INSERT INTO PodesavanjeStampa (ObrazacID, Naziv, Stampac, Korisnik) VALUES (@ObrazacID, @Naziv, @Stampac, @Korisnik)
SET @PodesavanjeID = SCOPE_IDENTITY()
|
CREATE PROCEDURE usp_InsertRubrikeStampa
    @PodesavanjeID int,
    @Oznaka nvarchar(20),
    @Polja nvarchar(200),
    @PozicijaX int,
    @PozicijaY int,
    @Sirina int,
    @Visina int,
    @NazivFonta nvarchar(100),
    @VelicinaFonta int,
    @StilFonta nvarchar(50),
    @Uravnanje nvarchar(20),
    @ZnakSpajanje nvarchar(10),
    @indeks int
AS
INSERT INTO RubrikeStampa (PodesavanjeID, Oznaka, Polja, PozicijaX, PozicijaY, Sirina, Visina, NazivFonta,
    VelicinaFonta, StilFonta, Uravnanje, ZnakSpajanje, indeks)
VALUES (@PodesavanjeID, @Oznaka, @Polja, @PozicijaX, @PozicijaY, @Sirina, @Visina, @NazivFonta, @VelicinaFonta,
    @StilFonta, @Uravnanje, @ZnakSpajanje, @indeks)
|
CREATE PROCEDURE usp_UpdatePodesavanjeStampa
    @PodesavanjeID int,
    @Stampac nvarchar(200),
    @Korisnik varchar(20)
AS
UPDATE PodesavanjeStampa SET Stampac = @Stampac, Korisnik = @Korisnik WHERE PodesavanjeID = @PodesavanjeID
|
-- Saves one field of a print layout (RubrikeStampa), keyed by PodesavanjeID and Oznaka.
CREATE PROCEDURE usp_SnimiPodesavanjeStampe
    @PodesavanjeID int,
    @Oznaka nvarchar(20),
    @Polja nvarchar(200),
    @PozicijaX int,
    @PozicijaY int,
    @Sirina int,
    @Visina int,
    @NazivFonta nvarchar(100),
    @VelicinaFonta int,
    @StilFonta nvarchar(50),
    @Uravnanje nvarchar(20),
    @ZnakSpajanje nvarchar(10),
    @indeks int
AS
IF EXISTS (SELECT Oznaka FROM RubrikeStampa WHERE PodesavanjeID = @PodesavanjeID AND Oznaka = @Oznaka)
    UPDATE RubrikeStampa SET Polja = @Polja, PozicijaX = @PozicijaX, PozicijaY = @PozicijaY, Sirina = @Sirina,
        Visina = @Visina, NazivFonta = @NazivFonta, VelicinaFonta = @VelicinaFonta, StilFonta = @StilFonta,
        Uravnanje = @Uravnanje, ZnakSpajanje = @ZnakSpajanje, indeks = @indeks
    WHERE PodesavanjeID = @PodesavanjeID AND Oznaka = @Oznaka
ELSE
    INSERT INTO RubrikeStampa (PodesavanjeID, Oznaka, Polja, PozicijaX, PozicijaY, Sirina, Visina, NazivFonta,
        VelicinaFonta, StilFonta, Uravnanje, ZnakSpajanje, indeks)
    VALUES (@PodesavanjeID, @Oznaka, @Polja, @PozicijaX, @PozicijaY, @Sirina, @Visina, @NazivFonta,
        @VelicinaFonta, @StilFonta, @Uravnanje, @ZnakSpajanje, @indeks)
|
-- A form has one default layout: the form's other layouts stop being the default.
CREATE PROCEDURE usp_StandardnoPodesavanjeStampa
    @PodesavanjeID int,
    @ObrazacID int
AS
UPDATE PodesavanjeStampa SET Standard = 0 WHERE ObrazacID = @ObrazacID AND PodesavanjeID <> @PodesavanjeID
UPDATE PodesavanjeStampa SET Standard = 1 WHERE PodesavanjeID = @PodesavanjeID
|
CREATE PROCEDURE usp_ObrisiPodesavanjeStampa
    @PodesavanjeID int
AS
DELETE FROM RubrikeStampa WHERE PodesavanjeID = @PodesavanjeID
DELETE FROM PodesavanjeStampa WHERE PodesavanjeID = @PodesavanjeID
