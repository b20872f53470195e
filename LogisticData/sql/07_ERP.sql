-- Razmena sa ERP-om (clsERPData). ERPStatus: 1 spremno za ERP, 2 poslato ERP-u, 3 snimljeno iz ERP-a.
-- Primaoci naloga za carinjenje.
CREATE TABLE ERPNalogPrimalac (
    NalogID varchar(14) NOT NULL, OrgJedID varchar(20) NOT NULL, PRIMARY KEY (NalogID, OrgJedID)
)
|
CREATE PROCEDURE usp_ObrisiOrgJed
    @OrgJedID varchar(20)
AS
DELETE OrgJed WHERE OrgJedID = @OrgJedID
|
-- VrstaDokumentaID 1 je deklaracija, 2 sazeta deklaracija.
CREATE PROCEDURE usp_PotvrdiSlanjeDokumenta
    @BrojDokumenta varchar(14), @VrstaDokumentaID int
AS
IF @VrstaDokumentaID = 1
    UPDATE Deklaracija SET ERPStatus = 2 WHERE BrojDokumenta = @BrojDokumenta
IF @VrstaDokumentaID = 2
    UPDATE SazetaDeklaracija SET ERPStatus = 2 WHERE BrojDokumenta = @BrojDokumenta
|
-- Obelezava samo dokument koji se od citanja nije menjao (ista Izmena); vraca trenutnu Izmena.
CREATE PROCEDURE usp_ObeleziDokumentZaERP
    @BrojDokumenta varchar(14), @VrstaDokumentaID int, @Izmena timestamp OUTPUT
AS
IF @VrstaDokumentaID = 1
BEGIN
    UPDATE Deklaracija SET ERPStatus = 1 WHERE BrojDokumenta = @BrojDokumenta AND Izmena = @Izmena
    SELECT @Izmena = Izmena FROM Deklaracija WHERE BrojDokumenta = @BrojDokumenta
END
IF @VrstaDokumentaID = 2
BEGIN
    UPDATE SazetaDeklaracija SET ERPStatus = 1 WHERE BrojDokumenta = @BrojDokumenta AND Izmena = @Izmena
    SELECT @Izmena = Izmena FROM SazetaDeklaracija WHERE BrojDokumenta = @BrojDokumenta
END
|
CREATE PROCEDURE usp_ObeleziZaERP
    @BrojDokumenta varchar(14), @VrstaDokumentaID int
AS
IF @VrstaDokumentaID = 1
    UPDATE Deklaracija SET ERPStatus = 1 WHERE BrojDokumenta = @BrojDokumenta
IF @VrstaDokumentaID = 2
    UPDATE SazetaDeklaracija SET ERPStatus = 1 WHERE BrojDokumenta = @BrojDokumenta
|
CREATE PROCEDURE usp_ObeleziNalogSSZaERP
    @BrojNaloga varchar(14)
AS
UPDATE NalogSS SET ERPStatus = 1 WHERE BrojNaloga = @BrojNaloga
|
CREATE PROCEDURE usp_PotvrdiSlanjeNaloga
    @NalogID varchar(14)
AS
UPDATE NalogCarinjenje SET ERPStatus = 2 WHERE NalogID = @NalogID
|
CREATE PROCEDURE usp_SnimiPrimaocaNalog
    @OrgJedID varchar(20), @NalogID varchar(14)
AS
IF NOT EXISTS (SELECT NalogID FROM ERPNalogPrimalac WHERE NalogID = @NalogID AND OrgJedID = @OrgJedID)
    INSERT INTO ERPNalogPrimalac (NalogID, OrgJedID) VALUES (@NalogID, @OrgJedID)
|
-- Primaoci naloga pod imenom kolone BrojDokumenta, kao vERPPrimalac.
CREATE VIEW vERPPrimalacNalog AS
SELECT p.NalogID AS BrojDokumenta, p.OrgJedID, o.Naziv
FROM ERPNalogPrimalac p LEFT JOIN OrgJed o ON o.OrgJedID = p.OrgJedID
|
CREATE PROCEDURE usp_SnimiUgovor
    @UgovorID bigint, @BrojUgovora varchar(50), @DelvBr nvarchar(50) = NULL, @PIB varchar(20) = NULL,
    @KomintentNaziv nvarchar(255) = NULL, @KomintentAdresa nvarchar(255) = NULL,
    @KomintentMesto nvarchar(100) = NULL, @TipUgovoraID int = NULL, @TipNaziv nvarchar(255) = NULL,
    @DatumPotpisivanja datetime = NULL, @RokUsluga int = NULL, @RokCarina int = NULL, @StatusID int = NULL,
    @RokFinansiranja int = NULL, @IznosFinansiranja decimal(18, 4) = NULL, @NacinPlacanjaID varchar(20) = NULL,
    @NacinPlacanjaNaziv nvarchar(255) = NULL, @DepSredstva bit = NULL, @RBAneks int = NULL,
    @DatumVazenja datetime = NULL, @AneksUgovoraID bigint = NULL, @OrgJedID varchar(20) = NULL,
    @OrgJedNaziv nvarchar(100) = NULL, @Granicni varchar(10) = NULL
AS
-- Tabela Ugovor cuva samo ono sto se iz nje cita (UgovorID, BrojUgovora).
IF EXISTS (SELECT UgovorID FROM Ugovor WHERE UgovorID = @UgovorID)
    UPDATE Ugovor SET BrojUgovora = @BrojUgovora WHERE UgovorID = @UgovorID
ELSE
    INSERT INTO Ugovor (UgovorID, BrojUgovora) VALUES (@UgovorID, @BrojUgovora)
|
CREATE PROCEDURE usp_InsertUgovorCene
    @UgovorID bigint, @SifraUsluge varchar(20), @NazivUsluge nvarchar(255), @Iznos decimal(18, 4)
AS
INSERT INTO UgovorCene (UgovorID, SifraUsluge, NazivUsluge, Iznos) VALUES (@UgovorID, @SifraUsluge, @NazivUsluge, @Iznos)
|
CREATE PROCEDURE usp_InsertUgovorOrgJed
    @UgovorID bigint, @OrgJedID varchar(20), @NazivOrgJed nvarchar(100), @MestoOrgJed nvarchar(100),
    @NosilacPosla bit
AS
INSERT INTO Ugovor_OrgJed (UgovorID, OrgJedID, NazivOrgJed, MestoOrgJed, NosilacPosla)
VALUES (@UgovorID, @OrgJedID, @NazivOrgJed, @MestoOrgJed, @NosilacPosla)
|
CREATE PROCEDURE usp_InsertUgovor_VrstaUsluge
    @UgovorID bigint, @VrstaUslugeID varchar(20), @VrstaUslugeNaziv nvarchar(255)
AS
INSERT INTO Ugovor_VrstaUsluge (UgovorID, VrstaUslugeID, VrstaUslugeNaziv) VALUES (@UgovorID, @VrstaUslugeID, @VrstaUslugeNaziv)
|
CREATE PROCEDURE usp_InsertUgovorenaKamata
    @UgovorID bigint, @RedniBroj int, @OD int, @DO int, @Iznos decimal(18, 4)
AS
INSERT INTO UgovorenaKamata (UgovorID, RedniBroj, OD, DO, Iznos) VALUES (@UgovorID, @RedniBroj, @OD, @DO, @Iznos)
|
-- StatusNaloga: 1 potvrdjen, 2 storniran.
CREATE PROCEDURE usp_StornirajNalogSS
    @BrojNaloga varchar(14)
AS
UPDATE NalogSS SET StatusNaloga = 2 WHERE BrojNaloga = @BrojNaloga
|
CREATE PROCEDURE usp_PotvrdiNalogSS
    @BrojNaloga varchar(14)
AS
UPDATE NalogSS SET StatusNaloga = 1 WHERE BrojNaloga = @BrojNaloga
|
-- Primaoci dokumenata (ERPPrimalac) sa nazivom organizacione jedinice.
CREATE VIEW vERPPrimalac AS
SELECT p.BrojDokumenta, p.VrstaDokumentaID, p.OrgJedID, o.Naziv
FROM ERPPrimalac p LEFT JOIN OrgJed o ON o.OrgJedID = p.OrgJedID
|
-- Jedan primalac po dokumentu: postojeci se premesta na @OrgJedID.
CREATE PROCEDURE usp_SnimiPrimaoca
    @OrgJedID varchar(100), @BrojDokumenta varchar(14), @VrstaDokumentaID int
AS
IF EXISTS (SELECT BrojDokumenta FROM ERPPrimalac WHERE BrojDokumenta = @BrojDokumenta AND VrstaDokumentaID = @VrstaDokumentaID)
    UPDATE ERPPrimalac SET OrgJedID = @OrgJedID WHERE BrojDokumenta = @BrojDokumenta AND VrstaDokumentaID = @VrstaDokumentaID
ELSE
    INSERT INTO ERPPrimalac (BrojDokumenta, OrgJedID, VrstaDokumentaID) VALUES (@BrojDokumenta, @OrgJedID, @VrstaDokumentaID)
