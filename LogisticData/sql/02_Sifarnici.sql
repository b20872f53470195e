-- Šifarnici koje updater puni iz XML fajlova (clsUpdater.AzurirajPodatke) i propisi
-- (usp_SnimiPropis). Delovi skripta su odvojeni znakom za razdvajanje koji updater seče.
-- Tipovi kolona prate SqlDbType parametara koje updater šalje. usp_SnimiPropis upisuje propis,
-- ili menja postojeći sa istim PropisID.
-- CTID je kljuc reda koji pogled vCarinskaTarifa (05_Sifarnici.sql) daje clsSifranikData.
CREATE TABLE CarinskaTarifa (
    CTID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TarifniBroj varchar(20) NOT NULL,
    RedniBroj int NOT NULL,
    ExBroj varchar(20) NOT NULL,
    Naimenovanje ntext NOT NULL,
    JM varchar(20) NOT NULL,
    Stopa float NULL,
    PDV float NOT NULL,
    RezimIzvoz varchar(50) NOT NULL,
    RezimIzvozDod varchar(50) NOT NULL,
    RezimUvoz varchar(50) NOT NULL,
    RezimUvozDod varchar(50) NOT NULL,
    Stopa2 float NOT NULL,
    OdeljakID int NOT NULL,
    GlavaID int NOT NULL,
    SifraPorez varchar(20) NOT NULL,
    SifraAkciza varchar(20) NOT NULL,
    Sporazum nvarchar(255) NOT NULL,
    SporazumKom nvarchar(255) NOT NULL,
    DokUvoz nvarchar(255) NOT NULL,
    DokUvozKom nvarchar(255) NOT NULL,
    DokIzvoz nvarchar(255) NOT NULL,
    DokIzvozKom nvarchar(255) NOT NULL,
    Verzija bigint NOT NULL,
    Datum datetime NOT NULL,
    EUPovlastica varchar(20) NULL,
    EUPovlasticaIznos decimal(18, 4) NULL,
    AL decimal(18, 4) NULL,
    BA decimal(18, 4) NULL,
    MK decimal(18, 4) NULL,
    MD decimal(18, 4) NULL,
    HR decimal(18, 4) NULL,
    CG decimal(18, 4) NULL,
    UN1244 decimal(18, 4) NULL,
    RU decimal(18, 4) NULL,
    BLR decimal(18, 4) NULL,
    TR decimal(18, 4) NULL,
    TRPovl nvarchar(50) NULL,
    ISL decimal(18, 4) NULL,
    ISLPovl nvarchar(50) NULL,
    NOR decimal(18, 4) NULL,
    NORPovl nvarchar(50) NULL,
    CH decimal(18, 4) NULL,
    CHPovl nvarchar(50) NULL,
    LI decimal(18, 4) NULL,
    LIPovl nvarchar(50) NULL,
    ALPovl nvarchar(50) NULL,
    BAPovl nvarchar(50) NULL,
    MKPovl nvarchar(50) NULL,
    MDPovl nvarchar(50) NULL,
    CGPovl nvarchar(50) NULL,
    KSPovl nvarchar(50) NULL,
    RUPovl nvarchar(50) NULL,
    BLRPovl nvarchar(50) NULL,
    GB decimal(18, 4) NULL,
    GBPovl nvarchar(50) NULL,
    KZ decimal(18, 4) NULL,
    KZPovl nvarchar(50) NULL,
    AM decimal(18, 4) NULL,
    AMPovl nvarchar(50) NULL,
    KG decimal(18, 4) NULL,
    KGPovl nvarchar(50) NULL,
    CN decimal(18, 4) NULL,
    CNPovl nvarchar(50) NULL,
    AE decimal(18, 4) NULL,
    AEPovl nvarchar(50) NULL,
    EG decimal(18, 4) NULL,
    EGPovl nvarchar(50) NULL
)
|
CREATE TABLE Akciza (
    Sifra varchar(20) NOT NULL PRIMARY KEY,
    Naziv nvarchar(255) NOT NULL,
    Iznos money NOT NULL,
    Procenat money NOT NULL,
    JM varchar(20) NOT NULL
)
|
CREATE TABLE Sifarnik (
    SifarnikTip int NOT NULL,
    RedniBroj int NOT NULL,
    RBPodpodela int NOT NULL,
    Sifra nvarchar(50) NOT NULL,
    Vrednost nvarchar(255) NOT NULL,
    Datum datetime NOT NULL,
    Verzija bigint NOT NULL,
    Napomena nvarchar(255) NOT NULL
)
|
CREATE TABLE PPDazbine (
    TarifniBroj varchar(20) NOT NULL,
    RedniBroj int NOT NULL,
    Iznos money NOT NULL,
    JM varchar(20) NOT NULL
)
|
CREATE TABLE SezonskeStope (
    TarifniBroj varchar(20) NOT NULL,
    RedniBroj int NOT NULL,
    Stopa money NOT NULL,
    DatumOD varchar(20) NOT NULL,
    DatumDO varchar(20) NOT NULL
)
|
CREATE TABLE Povlastice (
    Sifra varchar(20) NOT NULL PRIMARY KEY,
    Naziv nvarchar(255) NOT NULL,
    Procenat decimal(18, 4) NOT NULL,
    Verzija bigint NOT NULL,
    Datum datetime NOT NULL,
    Stopa decimal(18, 4) NOT NULL
)
|
CREATE TABLE Kvota (
    TarifniBroj varchar(20) NOT NULL,
    RB int NOT NULL,
    Drzava varchar(20) NOT NULL,
    Povlastica varchar(20) NOT NULL,
    RBKvota int NOT NULL,
    Kolicina decimal(18, 4) NOT NULL,
    Stopa decimal(18, 4) NOT NULL
)
|
CREATE TABLE KoletarnaTaksa (
    RedniBroj int NOT NULL PRIMARY KEY,
    OD decimal(18, 4) NOT NULL,
    DO decimal(18, 4) NOT NULL,
    NaSvakih decimal(18, 4) NOT NULL,
    Iznos money NOT NULL
)
|
CREATE TABLE TipPosebneOznake (
    Oznaka int NOT NULL PRIMARY KEY,
    Opis nvarchar(255) NOT NULL
)
|
CREATE TABLE CTPosebneOznake (
    TarifniBroj varchar(20) NOT NULL,
    Oznaka int NOT NULL,
    TipOznake int NOT NULL
)
|
CREATE TABLE NaknadaRezerve (
    TarifniBroj varchar(20) NOT NULL,
    RedniBroj int NOT NULL,
    Iznos money NOT NULL,
    JM varchar(20) NOT NULL
)
|
CREATE TABLE NaknadaEE (
    TarifniBroj varchar(20) NOT NULL,
    RedniBroj int NOT NULL,
    Iznos money NOT NULL,
    JM varchar(20) NOT NULL
)
|
CREATE TABLE NaknadaEkoTaksa (
    TarifniBroj varchar(20) NOT NULL,
    RedniBroj int NOT NULL,
    Iznos money NOT NULL,
    JM varchar(20) NOT NULL
)
|
CREATE TABLE Otrovi (
    RedniBroj int NULL,
    KL varchar(20) NULL,
    UNBroj varchar(20) NULL,
    Naziv nvarchar(255) NULL,
    CASBroj varchar(20) NULL,
    TarifnaOznaka varchar(20) NULL
)
|
CREATE TABLE ZemljeEU (
    SifraZemlje varchar(10) NOT NULL PRIMARY KEY
)
|
CREATE TABLE ZemljeEAEU (
    Zemlja varchar(100) NOT NULL,
    Sifra varchar(10) NOT NULL PRIMARY KEY
)
|
CREATE TABLE Propisi (
    PropisID varchar(50) NOT NULL PRIMARY KEY,
    Naziv nvarchar(255) NOT NULL,
    PropisDATA image NULL,
    VrstaPropisaID int NOT NULL,
    TipPropisa int NOT NULL,
    Datum datetime NOT NULL
)
|
CREATE PROCEDURE usp_SnimiPropis
    @PropisID varchar(50),
    @Naziv nvarchar(255),
    @PropisDATA image,
    @VrstaPropisaID int,
    @TipPropisa int,
    @Datum datetime
AS
IF EXISTS (SELECT PropisID FROM Propisi WHERE PropisID = @PropisID)
    UPDATE Propisi
    SET Naziv = @Naziv, PropisDATA = @PropisDATA, VrstaPropisaID = @VrstaPropisaID,
        TipPropisa = @TipPropisa, Datum = @Datum
    WHERE PropisID = @PropisID
ELSE
    INSERT INTO Propisi (PropisID, Naziv, PropisDATA, VrstaPropisaID, TipPropisa, Datum)
    VALUES (@PropisID, @Naziv, @PropisDATA, @VrstaPropisaID, @TipPropisa, @Datum)
