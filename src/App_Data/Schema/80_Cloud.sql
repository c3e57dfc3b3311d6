-- Defects of the construction documentation (STATUS 0 open, 1 closed) and the view of them with orders and positions,
-- their orders, the quick actions that set an order's status, the order states, 360° camera positions set on web plans
-- and the view of all 360° cameras, and the web sync sessions with what the Baudoku clients upload into them.
CREATE TABLE T_FM_BAUDOKU_MANGEL (
    MANGEL_UID uniqueidentifier NOT NULL PRIMARY KEY,
    RKV_ID nvarchar(50) NULL,
    MANGEL_TEXT nvarchar(max) NULL,
    MANGEL_ZUS nvarchar(max) NULL,
    STATUS int NOT NULL DEFAULT 0,
    MASSNAHME_ERLEDIGTDT datetime NULL,
    ART_UID uniqueidentifier NULL,
    DRINGLICHKEIT_UID uniqueidentifier NULL,
    GEFAEHRDUNG_UID uniqueidentifier NULL,
    GEWERK_UID uniqueidentifier NULL,
    VISIBILITY_LEVEL int NULL,
    BAUPROJEKT_ID int NULL,
    CRUID int NULL,
    CRDAT datetime NULL,
    CHUID int NULL,
    CHDAT datetime NULL
);
-- Orders and what they are for (here: a defect by its UID).
CREATE TABLE ATV_Auftrag_Zuw_Typed (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AuftragID int NOT NULL,
    ASSIGN_VALUE_UID uniqueidentifier NULL
);
-- Defects with their orders and plan positions, the columns the reports read.
CREATE VIEW qrr_ATV_Baumangel AS
SELECT m.MANGEL_UID, m.MANGEL_TEXT AS mangel_TEXT, m.ART_UID AS mangel_ART_UID, m.DRINGLICHKEIT_UID AS mangel_DRINGLICHKEIT_UID,
    m.GEFAEHRDUNG_UID AS mangel_GEFAEHRDUNG_UID, m.GEWERK_UID AS mangel_GEWERK_UID, m.VISIBILITY_LEVEL AS mangel_VISIBILITY_LEVEL, m.BAUPROJEKT_ID AS mangel_BAUPROJEKT_ID,
    m.CRUID AS mangel_CRUID, m.CRDAT AS mangel_CRDAT,
    a.Auftragsnummer AS auftrag_Auftragsnummer, a.NummerIntern AS auftrag_NummerIntern, a.StatusNum AS auftrag_StatusNum, a.Endedatum AS auftrag_Endedatum,
    a.FIRMA_ID AS auftrag_FIRMA_ID, a.FIRMA_NAME AS auftrag_FIRMA_NAME, p.DWG_PATH AS position_DWG_PATH, p.DWG_NAME AS position_DWG_NAME,
    p.DWF_PATH AS position_DWF_PATH, p.DWF_NAME AS position_DWF_NAME, p.X AS position_X, p.Y AS position_Y
FROM T_FM_BAUDOKU_MANGEL m
LEFT JOIN ATV_Auftrag_Zuw_Typed z ON z.ASSIGN_VALUE_UID = m.MANGEL_UID
LEFT JOIN ATV_Auftrag a ON a.ID = z.AuftragID
LEFT JOIN T_FM_BAUDOKU_POSITION p ON p.MANGEL_UID = m.MANGEL_UID;
CREATE TABLE T_FM_BAUDOKU_QUICKACTIONS (
    AutoID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name nvarchar(200) NULL,
    TargetStatusNum int NOT NULL
);
-- A 360° camera block set on a web plan: drawing point, rotation and scale, the room (RKV id, gewerk) under it.
CREATE TABLE T_FM_BAUDOKU_FOTOPOSITION (
    POS_UID uniqueidentifier NOT NULL PRIMARY KEY,
    RKV_ID nvarchar(50) NULL,
    GEWERK_ID int NULL,
    X float NOT NULL,
    Y float NOT NULL,
    ROTATION float NULL,
    SCALE float NULL,
    EditableWeb bit NOT NULL DEFAULT 1,
    DWG_NAME nvarchar(400) NULL,
    DWF_NAME nvarchar(400) NULL,
    FLOOR_ID nvarchar(100) NULL,
    CRUID int NOT NULL,
    CRDAT datetime NOT NULL
);
-- 360° cameras on plans: the drawings' camera blocks, and those set on web plans in the room under them.
CREATE VIEW QRR_360CAMS AS
SELECT POS_UID, RKV_ID, GEWERK_ID, DWG_NAME, X, Y, BL_NAME, ATTRIBUTES, METADATA, 0 AS EditableWeb, END_DATE FROM rkv.T_ITEMS_360CAMS
UNION ALL
SELECT POS_UID, RKV_ID, GEWERK_ID, DWG_NAME, X, Y, '360Kamera', 'ZU_RAUM_ID:' + RKV_ID, NULL, EditableWeb, NULL FROM T_FM_BAUDOKU_FOTOPOSITION;
-- The rooms as dbo names them.
CREATE VIEW T_ITEMS_AREA AS SELECT * FROM rkv.T_ITEMS_AREA;
CREATE TABLE T_WEB_SYNC_SESSION (
    SESSION_UID uniqueidentifier NOT NULL PRIMARY KEY,
    SESSION_TYPE nvarchar(50) NULL,
    SESSION_STATE nvarchar(50) NULL,
    SESSION_RESULT nvarchar(max) NULL,
    SESSION_ERROR nvarchar(max) NULL,
    CRUID int NOT NULL,
    CRDAT datetime NOT NULL,
    CHUID int NULL,
    CHDAT datetime NULL
);
CREATE TABLE T_WEB_SYNC_BAUDOKU_MANGEL (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SESSION_UID uniqueidentifier NOT NULL,
    MANGEL_JSON nvarchar(max) NULL,
    MANGEL_POS nvarchar(max) NULL,
    COMMENT_JSON nvarchar(max) NULL,
    VIEWINFO nvarchar(max) NULL,
    CRUID int NOT NULL,
    CRDAT datetime NOT NULL
);
CREATE TABLE T_WEB_SYNC_BAUDOKU_DOCUMENTS (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SESSION_UID uniqueidentifier NOT NULL,
    MANGEL_UID uniqueidentifier NOT NULL,
    FILENAME nvarchar(400) NULL,
    FILEDATA varbinary(max) NULL,
    CRUID int NOT NULL,
    CRDAT datetime NOT NULL
);
