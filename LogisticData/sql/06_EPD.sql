-- Elektronsko podnosenje (EPD/NAP), statusne poruke, razmena carinskih dokumenata i pregled dokumenata:
-- kolone, tabele, pogledi, funkcija i procedure koje pozivaju clsEPDData, clsEPDNAPData, clsCDExchangeData
-- i clsPregledDokumenataData. Vrste dokumenata: 1 Deklaracija, 2 SazetaDeklaracija, 5 CMR, 6 EUR, 7 CIM,
-- 8 AWB, 9 FBL, 10 CT2. EPDStatus: 1, 2 za standardno slanje, 11, 12 za slanje sa sertifikatom, 3 i 13 poslato.
-- Datum deklaracije je dan kad je uneta; procedure deklaracije ga ne salju.
ALTER TABLE Deklaracija ADD Datum datetime NULL DEFAULT GETDATE(), NAP int NULL, NAPStatus varchar(50) NULL,
    NAPPoruka varchar(max) NULL, ScenarioID varchar(100) NULL, PackageID varchar(100) NULL, Autorizovan int NULL,
    EPDUpdate int NULL, EPDVerzija int NULL, BrojAgenta nvarchar(100) NULL, DatumCarinskeOznake datetime NULL
|
ALTER TABLE SazetaDeklaracija ADD EPDStatus int NULL DEFAULT 0, BrojAgenta nvarchar(100) NULL, EPDUpdate int NULL,
    CarinskaOznaka nvarchar(255) NULL, DatumCarinskeOznake datetime NULL
|
-- SELECT * pogleda se na SQL Serveru vezuje za kolone u trenutku pravljenja, pa se pogled osvezava.
ALTER VIEW vDeklaracija AS
SELECT * FROM Deklaracija
|
CREATE TABLE AWB (
    BrojDokumenta varchar(14) NOT NULL PRIMARY KEY, KorisnikID varchar(100) NULL, Pozicija nvarchar(255) NULL,
    Opis nvarchar(255) NULL, TipDokumenta int NULL, Datum datetime NULL, Datum2 datetime NULL,
    Napomena nvarchar(max) NULL
)
|
-- Poruke elektronskog podnosenja. PorukaID raste sa svakom porukom; SifraPoruke je brojna sifra (420, 429...).
CREATE TABLE NAPPoruka (
    PorukaID int IDENTITY(1,1) NOT NULL PRIMARY KEY, Operacija varchar(50) NULL, MessageID varchar(100) NULL,
    TipPoruke varchar(50) NULL, Rezultat varchar(50) NULL, SifraPoruke varchar(20) NULL, Opis nvarchar(max) NULL,
    Datum datetime NULL, DatumNAP datetime NULL, PackageID varchar(100) NULL, ScenarioID varchar(100) NULL,
    CommunicationID varchar(100) NULL, StatusPoruke tinyint NULL DEFAULT 0, BrojDokumenta varchar(14) NULL,
    KorisnikID varchar(100) NULL, ErrCode nvarchar(100) NULL, ErrType nvarchar(100) NULL, ErrDescr nvarchar(max) NULL,
    Prilog nvarchar(max) NULL, BrojKontrolnik varchar(100) NULL, LG nvarchar(100) NULL
)
|
-- Razmena carinskih dokumenata. TStatus: 0 ponovo za razmenu, 1 ceka azuriranje statusa, 2 zavrseno.
CREATE TABLE CGTDoc (
    DocNo varchar(14) NOT NULL PRIMARY KEY, DocStatus int NULL, StatusDate datetime NULL, TStatus int NULL
)
|
CREATE TABLE ERPPrimalac (
    BrojDokumenta varchar(14) NOT NULL, OrgJedID varchar(100) NOT NULL, VrstaDokumentaID int NULL,
    PRIMARY KEY (BrojDokumenta, OrgJedID)
)
|
CREATE TABLE VrstaDokumenta (
    VrstaDokumentaID int NOT NULL PRIMARY KEY, Naziv nvarchar(255) NULL
)
|
-- Grupe pregleda dokumenata. TipGrupe: 1 vrste dokumenata, 2 EPD, 3 ERP, 4 KC, 5 NAP statusi; VrstaDokumentaID
-- je vrsta ili status koji grupa prikazuje.
CREATE TABLE GrupeDokumenata (
    GrupaID int NOT NULL PRIMARY KEY, Naziv nvarchar(255) NULL, NadGrupaID int NULL, Brisanje bit NULL,
    VrstaDokumentaID int NULL, TipGrupe int NULL
)
|
-- Svi dokumenti. Datum je datum dokumenta, Datum2 drugi datum (za deklaraciju datum KC).
CREATE VIEW vDokumentacija AS
SELECT BrojDokumenta, BrojDokumenta AS Broj, 1 AS VrstaDokumentaID, TipDokumenta, KorisnikID, Datum,
    KCDatum AS Datum2, EPDStatus, NAP, NAPStatus, ERPStatus, KCStatus FROM Deklaracija
UNION ALL SELECT BrojDokumenta, BrojDokumenta, 2, TipDokumenta, KorisnikID, Datum, NULL, EPDStatus, NULL, NULL,
    ERPStatus, NULL FROM SazetaDeklaracija
UNION ALL SELECT BrojDokumenta, BrojDokumenta, 5, TipDokumenta, KorisnikID, Datum, Datum2, NULL, NULL, NULL, NULL, NULL FROM CMR
UNION ALL SELECT BrojDokumenta, BrojDokumenta, 6, TipDokumenta, KorisnikID, Datum, Datum2, NULL, NULL, NULL, NULL, NULL FROM EUR
UNION ALL SELECT BrojDokumenta, BrojDokumenta, 7, TipDokumenta, KorisnikID, Datum, Datum2, NULL, NULL, NULL, NULL, NULL FROM CIM
UNION ALL SELECT BrojDokumenta, BrojDokumenta, 8, TipDokumenta, KorisnikID, Datum, Datum2, NULL, NULL, NULL, NULL, NULL FROM AWB
UNION ALL SELECT BrojDokumenta, BrojDokumenta, 9, TipDokumenta, KorisnikID, Datum, Datum2, NULL, NULL, NULL, NULL, NULL FROM FBL
UNION ALL SELECT BrojDokumenta, BrojDokumenta, 10, TipDokumenta, KorisnikID, Datum, Datum2, NULL, NULL, NULL, NULL, NULL FROM CT2
|
-- Isto sto i vDokumentacija; @VrstaDatuma 2 daje kao Datum drugi datum dokumenta.
CREATE FUNCTION udf_Dokumentacija (@VrstaDatuma int)
RETURNS TABLE
AS
RETURN (SELECT BrojDokumenta, Broj, VrstaDokumentaID, TipDokumenta, KorisnikID,
    CASE WHEN @VrstaDatuma = 2 THEN Datum2 ELSE Datum END AS Datum, Datum2, EPDStatus, NAP, NAPStatus, ERPStatus,
    KCStatus FROM vDokumentacija)
|
-- Deklaracije podnete elektronski; BrojPollingPoruka je broj nepotvrdjenih POLLING poruka deklaracije.
CREATE VIEW vDeklaracijaNAP AS
SELECT d.BrojDokumenta, d.BrojDokumenta AS Broj, d.KorisnikID, d.Datum, d.EPDStatus, d.NAPStatus, d.NAPPoruka,
    d.ScenarioID, d.PackageID,
    (SELECT COUNT(*) FROM NAPPoruka p WHERE p.BrojDokumenta = d.BrojDokumenta AND p.Operacija = 'POLLING'
        AND p.StatusPoruke = 0) AS BrojPollingPoruka
FROM Deklaracija d WHERE d.NAP = 1
|
CREATE PROCEDURE usp_ObeleziZaEPD
    @BrojDokumenta varchar(14) = NULL, @VrstaDokumentaID int = NULL, @EPDStatus int = NULL,
    @BrojAgenta nvarchar(100) = NULL
AS
IF @VrstaDokumentaID = 2
    UPDATE SazetaDeklaracija SET EPDStatus = @EPDStatus, BrojAgenta = @BrojAgenta WHERE BrojDokumenta = @BrojDokumenta
ELSE
    UPDATE Deklaracija SET EPDStatus = @EPDStatus, BrojAgenta = @BrojAgenta WHERE BrojDokumenta = @BrojDokumenta
|
-- NAP vodi samo deklaracija (ResetujStatusNAP i citanja idu na Deklaracija), pa se vrsta ne gleda.
CREATE PROCEDURE usp_ObeleziZaEPDNAP
    @BrojDokumenta varchar(14) = NULL, @VrstaDokumentaID int = NULL, @EPDStatus int = NULL,
    @BrojAgenta nvarchar(100) = NULL, @ScenarioID varchar(100) = NULL, @PackageID varchar(100) = NULL,
    @NAPStatus varchar(50) = NULL
AS
UPDATE Deklaracija SET EPDStatus = @EPDStatus, BrojAgenta = @BrojAgenta, NAP = 1, ScenarioID = @ScenarioID,
    PackageID = @PackageID, NAPStatus = @NAPStatus
WHERE BrojDokumenta = @BrojDokumenta
|
-- Poslat dokument: standardno slanje (1, 2) prelazi u 3, slanje sa sertifikatom (11, 12) u 13.
CREATE PROCEDURE usp_ObeleziEPDPoslat
    @BrojDokumenta varchar(14) = NULL, @VrstaDokumentaID int = NULL, @EPDUpdate int = NULL
AS
IF @VrstaDokumentaID = 2
    UPDATE SazetaDeklaracija SET EPDStatus = CASE WHEN EPDStatus >= 11 THEN 13 ELSE 3 END, EPDUpdate = @EPDUpdate
    WHERE BrojDokumenta = @BrojDokumenta
ELSE
    UPDATE Deklaracija SET EPDStatus = CASE WHEN EPDStatus >= 11 THEN 13 ELSE 3 END, EPDUpdate = @EPDUpdate
    WHERE BrojDokumenta = @BrojDokumenta
|
-- @Datum je vreme snimanja, @DatumNAP vreme same poruke.
CREATE PROCEDURE usp_SnimiNAPPoruku
    @Operacija varchar(50) = NULL, @MessageID varchar(100) = NULL, @TipPoruke varchar(50) = NULL,
    @Rezultat varchar(50) = NULL, @SifraPoruke varchar(20) = NULL, @Opis nvarchar(max) = NULL, @Datum datetime = NULL,
    @DatumNAP datetime = NULL, @PackageID varchar(100) = NULL, @ScenarioID varchar(100) = NULL,
    @CommunicationID varchar(100) = NULL, @StatusPoruke tinyint = 0, @BrojDokumenta varchar(14) = NULL,
    @KorisnikID varchar(100) = NULL, @ErrCode nvarchar(100) = NULL, @ErrType nvarchar(100) = NULL,
    @ErrDescr nvarchar(max) = NULL, @Prilog nvarchar(max) = NULL, @BrojKontrolnik varchar(100) = NULL,
    @LG nvarchar(100) = NULL
AS
INSERT INTO NAPPoruka (Operacija, MessageID, TipPoruke, Rezultat, SifraPoruke, Opis, Datum, DatumNAP, PackageID,
    ScenarioID, CommunicationID, StatusPoruke, BrojDokumenta, KorisnikID, ErrCode, ErrType, ErrDescr, Prilog,
    BrojKontrolnik, LG)
VALUES (@Operacija, @MessageID, @TipPoruke, @Rezultat, @SifraPoruke, @Opis, @Datum, @DatumNAP, @PackageID,
    @ScenarioID, @CommunicationID, @StatusPoruke, @BrojDokumenta, @KorisnikID, @ErrCode, @ErrType, @ErrDescr, @Prilog,
    @BrojKontrolnik, @LG)
|
CREATE PROCEDURE usp_SnimiNapomenuZaDokument
    @BrojDokumenta varchar(14) = NULL, @VrstaDokumentaID int = NULL, @Napomena nvarchar(max) = NULL
AS
IF @VrstaDokumentaID = 1 UPDATE Deklaracija SET Napomena = @Napomena WHERE BrojDokumenta = @BrojDokumenta
ELSE IF @VrstaDokumentaID = 2 UPDATE SazetaDeklaracija SET Napomena = @Napomena WHERE BrojDokumenta = @BrojDokumenta
ELSE IF @VrstaDokumentaID = 5 UPDATE CMR SET Napomena = @Napomena WHERE BrojDokumenta = @BrojDokumenta
ELSE IF @VrstaDokumentaID = 6 UPDATE EUR SET Napomena = @Napomena WHERE BrojDokumenta = @BrojDokumenta
ELSE IF @VrstaDokumentaID = 7 UPDATE CIM SET Napomena = @Napomena WHERE BrojDokumenta = @BrojDokumenta
ELSE IF @VrstaDokumentaID = 8 UPDATE AWB SET Napomena = @Napomena WHERE BrojDokumenta = @BrojDokumenta
ELSE IF @VrstaDokumentaID = 9 UPDATE FBL SET Napomena = @Napomena WHERE BrojDokumenta = @BrojDokumenta
ELSE IF @VrstaDokumentaID = 10 UPDATE CT2 SET Napomena = @Napomena WHERE BrojDokumenta = @BrojDokumenta
|
CREATE PROCEDURE usp_SnimiOpis
    @BrojDokumenta varchar(14) = NULL, @VrstaDokumentaID int = NULL, @Opis nvarchar(255) = NULL,
    @Pozicija nvarchar(255) = NULL
AS
IF @VrstaDokumentaID = 1 UPDATE Deklaracija SET Opis = @Opis, Pozicija = @Pozicija WHERE BrojDokumenta = @BrojDokumenta
ELSE IF @VrstaDokumentaID = 2 UPDATE SazetaDeklaracija SET Opis = @Opis, Pozicija = @Pozicija WHERE BrojDokumenta = @BrojDokumenta
ELSE IF @VrstaDokumentaID = 5 UPDATE CMR SET Opis = @Opis, Pozicija = @Pozicija WHERE BrojDokumenta = @BrojDokumenta
ELSE IF @VrstaDokumentaID = 6 UPDATE EUR SET Opis = @Opis, Pozicija = @Pozicija WHERE BrojDokumenta = @BrojDokumenta
ELSE IF @VrstaDokumentaID = 7 UPDATE CIM SET Opis = @Opis, Pozicija = @Pozicija WHERE BrojDokumenta = @BrojDokumenta
ELSE IF @VrstaDokumentaID = 8 UPDATE AWB SET Opis = @Opis, Pozicija = @Pozicija WHERE BrojDokumenta = @BrojDokumenta
ELSE IF @VrstaDokumentaID = 9 UPDATE FBL SET Opis = @Opis, Pozicija = @Pozicija WHERE BrojDokumenta = @BrojDokumenta
ELSE IF @VrstaDokumentaID = 10 UPDATE CT2 SET Opis = @Opis, Pozicija = @Pozicija WHERE BrojDokumenta = @BrojDokumenta
|
-- Carinska oznaka i njen datum vode se na deklaraciji i sazetoj deklaraciji.
CREATE PROCEDURE usp_UpisiCarinskuOznaku
    @BrojDokumenta varchar(14) = NULL, @VrstaDokumentaID int = NULL, @CarinskaOznaka nvarchar(255) = NULL,
    @Datum datetime = NULL
AS
IF @VrstaDokumentaID = 2
    UPDATE SazetaDeklaracija SET CarinskaOznaka = @CarinskaOznaka, DatumCarinskeOznake = @Datum
    WHERE BrojDokumenta = @BrojDokumenta
ELSE
    UPDATE Deklaracija SET CarinskaOznaka = @CarinskaOznaka, DatumCarinskeOznake = @Datum
    WHERE BrojDokumenta = @BrojDokumenta
