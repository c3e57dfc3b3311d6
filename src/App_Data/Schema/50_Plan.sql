-- Project tree, web plans and their geometry, rooms, photo offsets, IFC models, room lists.
-- Projects with their web plans: a plan belongs to the project of its ID or of its DWF name.
CREATE VIEW Q_fmsProjectWebPlan AS
SELECT p.ID, p.ParentId, p.Name, p.NameSort, p.RKV_KEY, wp.PLAN_ID, wp.PROJECT_ID, wp.DWF_NAME, wp.DWG_NAME, wp.CRDAT, wp.END_DATE
FROM fmsProject p INNER JOIN fmsProjectWebPlan wp ON wp.PROJECT_ID = p.ID OR wp.DWF_NAME = p.DWF;
-- Rooms (areas) of drawings, their outline as OGC well-known binary; DWG_NAME is the drawing's full path.
CREATE VIEW rkv.QRR_RAUM AS
SELECT ID, RKV_ID, RAUMBUCHNUMMER, DWG_NAME FROM rkv.T_ITEMS_AREA WHERE END_DATE IS NULL;
CREATE TABLE T_FM_BAUDOKU_OFFSET (
    UID uniqueidentifier NOT NULL PRIMARY KEY DEFAULT newid(),
    DocId int NOT NULL,
    X_OFFSET real NULL,
    Y_OFFSET real NULL,
    Z_OFFSET real NULL
);
CREATE TABLE fmsProjectIfcProject (
    IFC_PROJECT_ID uniqueidentifier NOT NULL PRIMARY KEY,
    NAME nvarchar(400) NULL
);
CREATE TABLE fmsProjectIfcProjectAssign (
    IFC_PROJECT_ID uniqueidentifier NOT NULL,
    FMS_PROJECT_ID int NOT NULL
);
CREATE TABLE fmsProjectIfcModel (
    IFC_MODEL_ID uniqueidentifier NOT NULL PRIMARY KEY,
    IFC_PROJECT_ID uniqueidentifier NOT NULL,
    NAME nvarchar(400) NOT NULL,
    DISPLAY_NAME nvarchar(400) NULL,
    IS_VISIBLE bit NOT NULL DEFAULT 1
);
CREATE TABLE fmsProjectIfcModelFile (
    IFC_FILE_ID uniqueidentifier NOT NULL PRIMARY KEY,
    IFC_MODEL_ID uniqueidentifier NOT NULL,
    FILE_NAME nvarchar(400) NOT NULL,
    FILE_PATH nvarchar(800) NOT NULL,
    CRUID int NOT NULL,
    CRDAT datetime NOT NULL,
    CHUID int NOT NULL,
    CHDAT datetime NOT NULL,
    END_DATE datetime NULL
);
-- Rooms with their usage and size, the persons and cost centres in them per version (Bestand = the version in stock).
CREATE TABLE Q_WEB_ROOMLIST (
    raumID nvarchar(50) NOT NULL PRIMARY KEY,
    raumBezeichnung nvarchar(200) NULL,
    flaechennutzungText nvarchar(200) NULL,
    flaeche float NULL
);
CREATE TABLE T_FM_VERSION (
    ID int NOT NULL PRIMARY KEY,
    Bestand bit NOT NULL
);
CREATE TABLE T_FM_BELEGUNG (
    RKV_ID nvarchar(50) NOT NULL,
    VERS_ID int NOT NULL,
    NAME nvarchar(200) NOT NULL
);
CREATE TABLE T_FM_BELEGKOSTEN (
    RKV_ID nvarchar(50) NOT NULL,
    VERS_ID int NOT NULL,
    KOSTEN_ID nvarchar(50) NOT NULL,
    PROZENT decimal(5,2) NOT NULL
);
-- DOX objects, IT components and assignments (XID 00000000-0000-0000-0004-000000000050: component ID1 in room ID2).
CREATE TABLE TORTERIO_DOX.OT_IT_KOMPONENTE (
    UID uniqueidentifier NOT NULL PRIMARY KEY,
    HID nvarchar(400) NOT NULL,
    Telefonnummer nvarchar(100) NULL,
    outlet nvarchar(100) NULL,
    Doseneinsatz nvarchar(100) NULL,
    Ticketnummer nvarchar(100) NULL,
    Abteilung nvarchar(200) NULL,
    MAC nvarchar(100) NULL,
    IPAdresse nvarchar(100) NULL
);
CREATE TABLE TORTERIO_DOX.PIDX_ASSIGNS (
    XID uniqueidentifier NOT NULL,
    ID1 nvarchar(400) NOT NULL,
    ID2 nvarchar(400) NOT NULL
);
