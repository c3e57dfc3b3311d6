-- Documents: the index (key: RKVID or HID by KeyType 0 RKV, 1 HID, 2 object), fields, data and thumbnail,
-- categories and their words, assignments, comments, user pictures.
CREATE TABLE ixDoc (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    KeyType int NOT NULL,
    RKVID nvarchar(400) NULL,
    HID nvarchar(400) NULL,
    DataType int NOT NULL,
    Tooltip nvarchar(400) NULL,
    Name nvarchar(400) NULL,
    Label nvarchar(400) NULL,
    Ext nvarchar(50) NULL,
    FileSize int NULL,
    SourceFile nvarchar(1000) NULL,
    FileCreateDate datetime NULL,
    FileChangeDate datetime NULL,
    CRUID int NOT NULL,
    CRDAT datetime NOT NULL
);
CREATE TABLE T_DOC_EXT (
    DocID int NOT NULL PRIMARY KEY,
    CategoryId int NOT NULL,
    WID int NOT NULL,
    Bezeichnung nvarchar(400) NULL,
    Kurzinfo nvarchar(max) NULL,
    Aktenzeichnung nvarchar(200) NULL,
    EMail1 nvarchar(200) NULL,
    EMail2 nvarchar(200) NULL,
    EMail3 nvarchar(200) NULL,
    Person1 nvarchar(200) NULL,
    Firma int NULL,
    Schlagwoerter nvarchar(max) NULL,
    Schlagwoerter2 nvarchar(max) NULL,
    DatumVertrag datetime NULL,
    DatumBegin datetime NULL,
    DatumEnde datetime NULL,
    DatumErinnerung datetime NULL,
    LaufzeitVon datetime NULL,
    LaufzeitBis datetime NULL,
    ReportId int NULL
);
CREATE TABLE T_DOC_BIN (
    DocID int NOT NULL PRIMARY KEY,
    Data varbinary(max) NULL,
    Zipped bit NOT NULL,
    Thumbnail varbinary(max) NULL
);
-- ProvidedName: the rights that guard the category's documents.
CREATE TABLE T_DOC_CAT (
    CategoryId int NOT NULL PRIMARY KEY,
    Category nvarchar(200) NOT NULL,
    Modul nvarchar(100) NULL,
    ProvidedName nvarchar(200) NULL,
    Sortierung int NULL
);
CREATE TABLE T_DOC_WORDTOCAT (
    CategoryId int NOT NULL,
    WID int NOT NULL,
    Word nvarchar(200) NOT NULL,
    PRIMARY KEY (CategoryId, WID)
);
CREATE TABLE T_DOC_ASSIGN (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DocID int NOT NULL,
    AssignType int NOT NULL,
    AssignKeyInt int NULL,
    AssignKeyStr nvarchar(400) NULL,
    AssignKeyUid uniqueidentifier NULL,
    CRUID int NOT NULL,
    CRDAT datetime NOT NULL
);
CREATE TABLE T_DOC_COMMENT (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AssignType int NOT NULL,
    AssignKey nvarchar(400) NOT NULL,
    Msg nvarchar(max) NULL,
    DocID int NULL,
    CRUID int NOT NULL,
    CRDAT datetime NOT NULL
);
CREATE TABLE T_USER_IMAGE (
    UserId int NOT NULL PRIMARY KEY,
    Image varbinary(max) NOT NULL
);
-- Tickets, their files and the settings of their ticket types.
CREATE TABLE TORTERIO_DOX.OT_TICKETS (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    GUID uniqueidentifier NOT NULL,
    TYPE_UID uniqueidentifier NOT NULL,
    CRUID int NOT NULL,
    CRDAT datetime NOT NULL
);
CREATE TABLE TORTERIO_DOX.OT_FILE_UPLOAD (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TicketID int NOT NULL,
    Bezeichnung nvarchar(400) NULL,
    Filename nvarchar(400) NOT NULL,
    Datei varbinary(max) NULL,
    Schlagwort nvarchar(200) NULL,
    CRUID int NOT NULL,
    CRDAT datetime NOT NULL
);
CREATE TABLE TORTERIO_DOX.OT_TICKET_SETTINGS (
    TYPE_UID uniqueidentifier NOT NULL,
    NAME nvarchar(200) NOT NULL,
    VALUE nvarchar(max) NULL,
    PRIMARY KEY (TYPE_UID, NAME)
);
-- Events for the process manager: Status 0 new (it picks these up), 2 aborted.
CREATE TABLE T_PM_EVENT (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Bereich nvarchar(200) NOT NULL,
    SubBereich nvarchar(200) NOT NULL,
    EventKey nvarchar(400) NULL,
    Data nvarchar(max) NULL,
    Status int NOT NULL,
    CRUID int NOT NULL,
    CRDAT datetime NOT NULL
);
-- Orders (below a parent order) and the process manager's orders with documents.
CREATE TABLE ATV_Auftrag (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Auftragsnummer nvarchar(50) NULL,
    NummerIntern nvarchar(50) NULL,
    ParentID int NULL,
    Kurztitel nvarchar(200) NULL,
    Langtitel nvarchar(max) NULL,
    Bereich int NULL,
    Startdatum datetime NULL,
    Endedatum datetime NULL,
    Bemerkung nvarchar(max) NULL,
    TechBemerkung nvarchar(max) NULL,
    StatusNum int NULL,
    Bearbeiter int NULL,
    Erledigungsdatum datetime NULL,
    FIRMA_ID int NULL,
    FIRMA_NAME nvarchar(200) NULL,
    CHUID int NULL,
    CHDAT datetime NULL
);
-- An order made without number is numbered by its ID.
CREATE TRIGGER ATV_Auftrag_Nummer ON ATV_Auftrag AFTER INSERT AS
UPDATE ATV_Auftrag SET Auftragsnummer = ID WHERE Auftragsnummer IS NULL AND ID IN (SELECT ID FROM inserted);
CREATE TABLE T_PM_DOC_AUFTRAG (
    ID int NOT NULL PRIMARY KEY,
    RKV_KEY nvarchar(50) NULL,
    HID nvarchar(400) NULL,
    REPORT_ID int NULL
);
