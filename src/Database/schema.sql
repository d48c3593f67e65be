-- Tables that the program reads and writes. tblDBSynk and tblSetSynk live in the server's default
-- database; the rest in each planning database named in tblDBSynk.

-- Default database
CREATE TABLE [tblDBSynk] ([Databas] VARCHAR(128) NOT NULL);

CREATE TABLE [tblSetSynk] (
    [KatSynka] VARCHAR(60) NULL, [KatExcept] VARCHAR(255) NULL, [DataToNote] SMALLINT DEFAULT 0,
    [DescToNote] SMALLINT DEFAULT 0, [BusyStatus1] SMALLINT DEFAULT 0, [BusyStatus2] SMALLINT DEFAULT 0,
    [Duration] SMALLINT DEFAULT 2, [VisaLog] BIT DEFAULT 0, [VisaPrg] SMALLINT DEFAULT 1,
    [DelOutlook] SMALLINT DEFAULT 0, [TypAuth] SMALLINT DEFAULT 0, [Admin] VARCHAR(255) NULL,
    [AdminSynk] VARCHAR(255) NULL, [ClientID] VARCHAR(100) NULL, [TenantID] VARCHAR(100) NULL,
    [ClientSecret] VARCHAR(255) NULL, [OneWay] SMALLINT DEFAULT 0, [Delay] SMALLINT NULL);

-- Each planning database
CREATE TABLE [tblEpost] ([PostID] INT NOT NULL, [Tabell] VARCHAR(40) NOT NULL, [Exchange] VARCHAR(255) NULL, [Sync] SMALLINT DEFAULT 0);

CREATE TABLE [Kopplade] ([TabellID] VARCHAR(40) NOT NULL);

CREATE TABLE [tblFilter] ([Filternr] SMALLINT NOT NULL, [Filternamn] VARCHAR(60) NOT NULL, [SetLedig] BIT DEFAULT 0);

CREATE TABLE [tblUppdrag] (
    [PostID] INT NOT NULL, [UppdragTxt] VARCHAR(255) NULL, [Tabell] VARCHAR(40) NULL, [ProjektID] VARCHAR(40) NULL,
    [Beskrivning] TEXT NULL, [ProjektPL] SMALLINT DEFAULT 0, [Offert] SMALLINT DEFAULT 0, [Deleted] BIT DEFAULT 0,
    [Startdatum] DATETIME NULL, [Slutdatum] DATETIME NULL);

CREATE TABLE [tblProjektPL] ([PostID] INT NOT NULL, [Namn] VARCHAR(60) NULL);

CREATE TABLE [tblKunder] (
    [PostID] INT NOT NULL, [Kundnummer] VARCHAR(20) DEFAULT '', [Kund] VARCHAR(60) DEFAULT '', [Adress] VARCHAR(60) DEFAULT '',
    [Adress2] VARCHAR(60) DEFAULT '', [Postnr] VARCHAR(10) DEFAULT '', [Ort] VARCHAR(40) DEFAULT '', [Kontakt] VARCHAR(60) DEFAULT '',
    [Tel arbete] VARCHAR(30) DEFAULT '', [Tel mobil] VARCHAR(30) DEFAULT '', [Epost] VARCHAR(100) DEFAULT '');

CREATE TABLE [tblSetup] ([ArbTidStart] SMALLINT NULL, [ArbTidSlut] SMALLINT NULL);

CREATE TABLE [tblSetupBok] ([Info17] TEXT NULL, [Info18] TEXT NULL, [Info42] TEXT NULL, [Info43] TEXT NULL);

-- Calendar table: one per user, named as the user's Tabell in tblEpost, and the same layout for
-- the linked tables listed in Kopplade.
CREATE TABLE [tblKalender] (
    [PostID] INT NOT NULL, [Startdatum] DATETIME NULL, [Slutdatum] DATETIME NULL, [KvittDatum] DATETIME NULL,
    [Text] VARCHAR(60) NULL, [Tid] SMALLINT DEFAULT 0, [Aktiv] SMALLINT DEFAULT -1, [Startkl] SMALLINT DEFAULT 0,
    [Slutkl] SMALLINT DEFAULT 0, [Larmkl] SMALLINT DEFAULT 0, [Helg] SMALLINT DEFAULT 0, [Tabell] VARCHAR(40) NULL,
    [Post] INT DEFAULT 0, [Prioritet] SMALLINT DEFAULT 5, [Repetera] INT DEFAULT 0, [Deadline] SMALLINT DEFAULT 0,
    [DateDeadline] DATETIME NULL, [Filter] SMALLINT DEFAULT 0, [Uppdrag] SMALLINT DEFAULT 0, [Uppref] INT DEFAULT 0,
    [DebTid] INT DEFAULT 0, [Resurs] INT DEFAULT 0, [Resurser] TEXT NULL, [OrigStartdatum] DATETIME NULL,
    [OrigSlutdatum] DATETIME NULL, [OrigTid] SMALLINT DEFAULT 0, [Anteckning] TEXT NULL, [Duration] INT DEFAULT 0,
    [Planned] INT DEFAULT 0, [Created] VARCHAR(30) NULL, [CreatedTime] DATETIME NULL, [LastModified] VARCHAR(30) NULL,
    [LastModTime] DATETIME NULL, [Parent] INT DEFAULT 0, [Summaryref] INT DEFAULT 0, [Summary] SMALLINT DEFAULT 0,
    [WBS] VARCHAR(17) NULL, [WBSID] SMALLINT DEFAULT 0, [Disposition] INT DEFAULT 0, [VisaTim] BIT DEFAULT 0,
    [Kostnad] FLOAT DEFAULT 0, [Ledig] SMALLINT DEFAULT 0, [Levererad] SMALLINT DEFAULT 0, [Fakturerad] SMALLINT DEFAULT 0,
    [Checkbox3] SMALLINT DEFAULT 0, [Checkbox4] SMALLINT DEFAULT 0, [VerkligTid] FLOAT DEFAULT 0, [PlanTid] INT NULL,
    [PlanModify] BIT DEFAULT 0, [Dokument] VARCHAR(255) NULL, [ForegAktivitet] VARCHAR(255) NULL, [SerieMS] BIT DEFAULT 0,
    [Kundref] INT DEFAULT 0, [Kontaktref] INT DEFAULT 0, [Export] SMALLINT DEFAULT 0, [LåsDatum] BIT DEFAULT 0,
    [Löpande] BIT DEFAULT 0, [Dokref] TEXT NULL, [Intervall] SMALLINT DEFAULT 0, [MånadTyp] BIT DEFAULT 0,
    [MånadSteg] SMALLINT DEFAULT 0, [MånadDag] SMALLINT DEFAULT 0, [Veckodagar] SMALLINT DEFAULT 0, [SerieTyp] SMALLINT DEFAULT 0,
    [SerieSlut] DATETIME NULL, [EventID] TEXT NULL, [Privat] SMALLINT DEFAULT 0, [TypAvJobb] SMALLINT DEFAULT 0,
    [Kortare] SMALLINT DEFAULT 0, [Avdelning] VARCHAR(20) NULL, [HelaPerioden] BIT NULL, [TextHighlight] INT NULL,
    [Signatur] VARCHAR(8) NULL, [Kalender] SMALLINT NULL, [BeställtAv] VARCHAR(60) NULL, [Deleted] BIT DEFAULT 0,
    [Plats] VARCHAR(60) NULL, [Arbetsorder] VARCHAR(15) NULL, [ExtSystem] VARCHAR(3) NULL, [Ordernr] VARCHAR(20) NULL,
    [PrelBokad] SMALLINT DEFAULT 0, [PlanStopp] SMALLINT DEFAULT 0, [KlarOkvitt] SMALLINT DEFAULT 0, [ImportDate] DATETIME NULL,
    [BundleRef] INT DEFAULT 0, [InternRef] INT DEFAULT 0, [Milestone] INT NULL, [BeredningKlar] SMALLINT DEFAULT 0,
    [Planerad] SMALLINT DEFAULT 0);
