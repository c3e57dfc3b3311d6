-- DOX assets: types and their field tables, positions on plans with the symbols of a representation, full names,
-- assignments, maintenance, inventories and device confirmations; the orders, rooms, persons and stock-taking they read.
-- Object types of an app space; the fields of an element of a type are a row of TORTERIO_DOX.[TABLENAME].
CREATE TABLE TORTERIO_DOX.TYPES (
    TYPE_UID uniqueidentifier NOT NULL PRIMARY KEY,
    NAME nvarchar(200) NOT NULL,
    TABLENAME nvarchar(128) NULL,
    APPSPACE_UID uniqueidentifier NULL
);
-- The fields of a type table shown in an element's details; LISTVALUE_CONVERTER_TYPE: the converter class of the value.
CREATE TABLE TORTERIO_DOX.TYPE_TABLE_FIELDS (
    TABLE_NAME nvarchar(128) NOT NULL,
    NAME nvarchar(128) NOT NULL,
    DISPLAY_NAME nvarchar(200) NULL,
    LISTVALUE_CONVERTER_TYPE nvarchar(400) NULL
);
-- Type tables: maintained installations (with their test number) and inventory.
CREATE TABLE TORTERIO_DOX.OT_WI_COMMON (
    UID uniqueidentifier NOT NULL PRIMARY KEY,
    PRUEFNUMMER nvarchar(100) NULL,
    Typenbezeichnung nvarchar(200) NULL,
    Hersteller nvarchar(200) NULL,
    GeraeteVerantwortlicher_PNR nvarchar(50) NULL,
    Inbetriebname datetime NULL
);
CREATE TABLE TORTERIO_DOX.OT_INVENTAR (
    UID uniqueidentifier NOT NULL PRIMARY KEY,
    HID nvarchar(400) NOT NULL,
    Barcode nvarchar(100) NULL,
    Inventarnummer nvarchar(100) NULL,
    Bezeichnung2 nvarchar(200) NULL,
    Kostenstelle nvarchar(50) NULL,
    Abteilung nvarchar(200) NULL
);
-- Elements placed on DWFs by a handler (X, Y in drawing units, Z_REL above the storey; ZU_RKV_ID: the room it is in).
CREATE TABLE TORTERIO_DOX.PIDX_POSITION (
    PIDX_UID uniqueidentifier NOT NULL,
    HANDLER nvarchar(100) NOT NULL,
    DWF_PATH nvarchar(400) NULL,
    DWF_NAME nvarchar(400) NOT NULL,
    X float NOT NULL,
    Y float NOT NULL,
    Z_REL float NULL,
    ZU_RKV_ID nvarchar(50) NULL
);
-- The symbol a type is drawn with in a symbol representation, and the representation a user chose for an app space.
CREATE TABLE TORTERIO_DOX.TYPE_SYMBOLS (
    REPRESENTATION_UID uniqueidentifier NOT NULL,
    TYPE_UID uniqueidentifier NOT NULL,
    SYMBOL_NAME nvarchar(200) NOT NULL,
    SCALE float NOT NULL DEFAULT 1,
    TEXTSCALE float NOT NULL DEFAULT 1
);
CREATE TABLE TORTERIO_DOX.USER_SYMB_REPRESENTATION (
    USER_ID int NOT NULL,
    APPSPACE_UID uniqueidentifier NOT NULL,
    REPRESENTATION_UID uniqueidentifier NOT NULL
);
-- The HIDs of an element and of its parents (first one, two and three parts of the HID).
CREATE VIEW TORTERIO_DOX.PIDX_PARTS AS
SELECT UID, HID, TORTERIO_DOX.gethidpart(HID, 0, 1) AS HID_L0, TORTERIO_DOX.gethidpart(HID, 0, 2) AS HID_L1, TORTERIO_DOX.gethidpart(HID, 0, 3) AS HID_L2
FROM TORTERIO_DOX.PIDX;
CREATE TABLE TORTERIO_DOX.PIDX_FULLNAMES (
    HID nvarchar(400) NOT NULL PRIMARY KEY,
    FULLNAME nvarchar(max) NULL,
    INTEND int NULL
);
CREATE TABLE TORTERIO_DOX.PIDX_ASSIGN_TYPES (
    ID uniqueidentifier NOT NULL PRIMARY KEY,
    NAME nvarchar(100) NOT NULL
);
-- Inventory scans: an element (HID) scanned in a room (RKVID) during a scan run.
CREATE TABLE TORTERIO_DOX.PIDX_SCANS (
    ScanUID uniqueidentifier NOT NULL,
    HID nvarchar(400) NOT NULL,
    RKVID nvarchar(50) NULL
);
-- Maintenance: assignments of a maintenance to an element (in ranges, ';'-separated ids), deactivated assignments,
-- instances (STATE 0 pending) and the list of an element's assignments with its pending instance.
CREATE TABLE TORTERIO_DOX.MT_RANGES (
    ID uniqueidentifier NOT NULL PRIMARY KEY,
    NAME nvarchar(200) NOT NULL
);
CREATE TABLE TORTERIO_DOX.MT_ASSIGN (
    ASSIGN_UID uniqueidentifier NOT NULL PRIMARY KEY,
    PIDX_UID uniqueidentifier NOT NULL,
    NAME nvarchar(200) NULL,
    DESCRIPTION nvarchar(max) NULL,
    COMMENT nvarchar(max) NULL,
    MA_RANGES_IDS nvarchar(max) NULL
);
CREATE TABLE TORTERIO_DOX.OT_MT_ASSIGN_DEACT (
    PIDX_UID uniqueidentifier NOT NULL,
    ASSIGN_UID uniqueidentifier NOT NULL
);
CREATE TABLE TORTERIO_DOX.MT_INSTANCES (
    INS_ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ASSIGN_UID uniqueidentifier NOT NULL,
    PIDX_HID nvarchar(400) NOT NULL,
    PARENT_INS_ID int NULL,
    DATE_MAINTAIN datetime NULL,
    DATE_REMIND datetime NULL,
    COMMENT nvarchar(max) NULL,
    RESULT nvarchar(max) NULL,
    ATV_AUFTRAGSNUMMER nvarchar(50) NULL,
    STATE int NOT NULL,
    SOURCE nvarchar(10) NULL,
    COSTS decimal(18,2) NULL,
    CRUID int NOT NULL,
    CRDAT datetime NOT NULL
);
CREATE VIEW TORTERIO_DOX.MT_INSLIST AS
SELECT a.ASSIGN_UID, a.PIDX_UID, p.HID AS PIDX_HID, p.STATE AS PIDX_STATE, a.NAME, a.DESCRIPTION, a.COMMENT, a.MA_RANGES_IDS,
    i.INS_ID, i.DATE_MAINTAIN, i.DATE_REMIND, i.ATV_AUFTRAGSNUMMER
FROM TORTERIO_DOX.MT_ASSIGN a
INNER JOIN TORTERIO_DOX.PIDX p ON p.UID = a.PIDX_UID
LEFT JOIN TORTERIO_DOX.MT_INSTANCES i ON i.ASSIGN_UID = a.ASSIGN_UID AND i.PIDX_HID = p.HID AND i.STATE = 0;
-- Inventories of an app space (STATE 10 open, 20 closed, 30 cancelled), their elements, the changes recorded for them
-- (KEY "table:column") and who checked them out; the log of the check-outs.
CREATE TABLE TORTERIO_DOX.PIDX_INVENTORY_HEADER (
    INVENTORY_UID uniqueidentifier NOT NULL PRIMARY KEY,
    APPSPACE_UID uniqueidentifier NOT NULL,
    STATE int NOT NULL,
    COMMENT nvarchar(max) NULL,
    DATE_BEGINN datetime NULL,
    DATE_END datetime NULL,
    IS_PLANNED bit NOT NULL DEFAULT 0,
    CRUID int NOT NULL,
    CRDAT datetime NOT NULL,
    CHUID int NULL,
    CHDAT datetime NULL
);
CREATE TABLE TORTERIO_DOX.PIDX_INVENTORY_ELEMENTS (
    INVENTORY_ELEMENT_UID uniqueidentifier NOT NULL PRIMARY KEY,
    INVENTORY_UID uniqueidentifier NOT NULL,
    PIDX_UID uniqueidentifier NULL,
    IS_PLANNED bit NOT NULL DEFAULT 0,
    SCANNED_DATE datetime NULL,
    PIDX_REF_TEMPLATE_UID uniqueidentifier NULL,
    CRUID int NOT NULL,
    CRDAT datetime NOT NULL,
    CHUID int NULL,
    CHDAT datetime NULL
);
CREATE TABLE TORTERIO_DOX.PIDX_INVENTORY_ELEMENTS_DATA (
    ROW_ID uniqueidentifier NOT NULL PRIMARY KEY,
    INVENTORY_ELEMENT_UID uniqueidentifier NOT NULL,
    [KEY] nvarchar(200) NOT NULL,
    [VALUE] nvarchar(max) NULL,
    VALUE_DATE datetime NULL
);
CREATE TABLE TORTERIO_DOX.PIDX_INVENTORY_CHECKOUT (
    AutoID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    INVENTORY_UID uniqueidentifier NOT NULL,
    UID int NOT NULL,
    DATE_CHECKOUT datetime NOT NULL,
    DATE_CHECKIN datetime NULL
);
CREATE VIEW TORTERIO_DOX.Q_INVENTORY_LOG AS
SELECT chk.AutoID, chk.INVENTORY_UID, h.COMMENT, chk.UID AS UserID, u.Name AS UserName, chk.DATE_CHECKOUT AS Begin_Date, chk.DATE_CHECKIN AS End_Date
FROM TORTERIO_DOX.PIDX_INVENTORY_CHECKOUT chk
INNER JOIN TORTERIO_DOX.PIDX_INVENTORY_HEADER h ON h.INVENTORY_UID = chk.INVENTORY_UID
LEFT JOIN dbo.ixUser u ON u.Id = chk.UID;
-- Device confirmations: per device (HID) and mailing (batchid) the person asked (PNR) and the answer;
-- the mass mailings with their parameters (XML: Abteilungen, Personalbereich, Personalteilbereich).
CREATE TABLE TORTERIO_DOX.OT_IT_Geraete_Bestaetigung_Log (
    id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    pidx_hid nvarchar(400) NOT NULL,
    batchid uniqueidentifier NULL,
    bestaetigt_von_pnr nvarchar(100) NULL,
    bestaetigt_status smallint NULL,
    Bestaetigt_am datetime NULL,
    CRDAT datetime NOT NULL DEFAULT getdate()
);
CREATE TABLE TORTERIO_DOX.OT_IT_Geraete_Bestaetigung_Massenaussendung_Log (
    batchid uniqueidentifier NOT NULL PRIMARY KEY,
    CRDAT datetime NOT NULL,
    Params xml NULL
);
-- Persons with the token of their web links and the end of their validity; their phone directory entries.
CREATE TABLE T_FMS_Person (
    PNR nvarchar(50) NOT NULL PRIMARY KEY,
    IDENT nvarchar(200) NULL,
    UID uniqueidentifier NULL,
    GueltigBis datetime NULL
);
CREATE TABLE T_telvz_vwMitarbeiterErw (
    Id nvarchar(50) NOT NULL PRIMARY KEY,
    Email nvarchar(200) NULL,
    Fax nvarchar(100) NULL,
    Handy nvarchar(100) NULL
);
-- Additional layers of web plans and their parameters (PARAM_NAME HidFilter: ';'-separated template HIDs, ...).
CREATE TABLE fmsProjectWebPlanLayerAdditional (
    LAYER_ID uniqueidentifier NOT NULL PRIMARY KEY,
    NAME nvarchar(200) NULL
);
CREATE TABLE fmsProjectWebPlanLayerAdditionalParams (
    ROW_ID uniqueidentifier NOT NULL PRIMARY KEY,
    LAYER_ID uniqueidentifier NOT NULL,
    PARAM_NAME nvarchar(100) NOT NULL,
    PARAM_VALUE nvarchar(max) NULL
);
-- Properties (LIEGID: the first six characters of an RKV id), buildings, cost centres, rooms with usage and door number, doors.
CREATE TABLE T_LIEGENSCHAFT (
    LIEGID nvarchar(50) NOT NULL PRIMARY KEY,
    Wirtschaftskoerper nvarchar(200) NULL,
    PLZ nvarchar(10) NULL,
    Ort nvarchar(100) NULL,
    Strasse nvarchar(200) NULL,
    Hausnr nvarchar(20) NULL
);
CREATE TABLE T_OBJEKT (
    LIEGID nvarchar(50) NOT NULL,
    OBJID nvarchar(50) NOT NULL,
    Bez nvarchar(200) NULL,
    NAME nvarchar(200) NULL,
    PRIMARY KEY (LIEGID, OBJID)
);
CREATE TABLE T_KOSTEN (
    ID nvarchar(50) NOT NULL PRIMARY KEY,
    NAME nvarchar(200) NULL,
    GÜLTIGBIS datetime NULL
);
CREATE VIEW QRR_RAUM AS
SELECT ID, RKV_ID, DWG_NAME, NUTZUNG, TUERSNR FROM rkv.T_ITEMS_AREA WHERE END_DATE IS NULL;
CREATE TABLE rkv.QRR_TUER (
    ID int NOT NULL PRIMARY KEY,
    RKV_ID nvarchar(50) NULL,
    TUER_ID nvarchar(50) NULL,
    ZU_RAUM_INNEN nvarchar(50) NULL,
    ZU_RAUM_AUSSEN nvarchar(50) NULL
);
-- Orders: statuses (closed states), assignments of keys to orders (MTID: maintenance instance, MTASSIGNUID: maintenance
-- assignment), efforts with unit and type.
CREATE TABLE ATV_Status (
    StatusNum int NOT NULL PRIMARY KEY,
    Name nvarchar(200) NULL,
    ClosedState int NOT NULL DEFAULT 0,
    IsClosedTechnically bit NOT NULL DEFAULT 0,
    IsClosedBusiness bit NOT NULL DEFAULT 0
);
CREATE TABLE ATV_Auftrag_Zuw (
    AuftragID int NOT NULL,
    [KEY] nvarchar(50) NOT NULL,
    [VALUE] nvarchar(400) NULL
);
CREATE TABLE ATV_Aufwand (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AuftragID int NOT NULL,
    EinheitID int NULL,
    Typ int NULL
);
CREATE TABLE ATV_Einheit (
    ID int NOT NULL PRIMARY KEY,
    Einheit nvarchar(50) NOT NULL
);
CREATE TABLE ATV_Aufwand_Typ (
    Autoid int NOT NULL PRIMARY KEY,
    Typbezeichnung nvarchar(200) NOT NULL
);
-- Stock-taking: counts of the stock-taking interface (batch = header), entered quantities (KEY ERFMG) per item.
CREATE TABLE DI.API_In_PVA_FINVHeader (
    API_batch_request_ID uniqueidentifier NOT NULL PRIMARY KEY,
    IBLNR nvarchar(50) NULL,
    GIDAT datetime NULL,
    Status int NOT NULL
);
CREATE VIEW DI.PVA_FINVHeader AS
SELECT * FROM DI.API_In_PVA_FINVHeader;
CREATE TABLE DI.API_In_PVA_FINVItem (
    API_UID uniqueidentifier NOT NULL PRIMARY KEY,
    API_batch_request_ID uniqueidentifier NOT NULL,
    MATNR nvarchar(50) NULL,
    ERFMG nvarchar(50) NULL
);
CREATE TABLE DI.API_PVA_Item_Data (
    ITEM_UID uniqueidentifier NOT NULL,
    [KEY] nvarchar(50) NOT NULL,
    [VALUE] nvarchar(100) NULL
);
