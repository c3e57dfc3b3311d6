-- Home page and navigation: German texts, module texts, order areas; the elements QR links name (DOX elements,
-- books, meters, RKV plan elements); the plan tables of a project.
CREATE TABLE T_FM_WEB_TRANSLATION (
    TextKey nvarchar(200) NOT NULL,
    Language nvarchar(10) NOT NULL,
    Text nvarchar(max) NOT NULL,
    PRIMARY KEY (TextKey, Language)
);
CREATE TABLE T_FM_MODUL_TEXT (
    Modul nvarchar(100) NOT NULL,
    Name nvarchar(100) NOT NULL,
    Text nvarchar(max) NOT NULL,
    PRIMARY KEY (Modul, Name)
);
-- StatusNum / StatusMitMangel: the status an order of the area gets when closed / closed with a defect.
CREATE TABLE ATV_Bereich (
    ID int NOT NULL PRIMARY KEY,
    NAME nvarchar(200) NOT NULL,
    ProvidedName nvarchar(200) NOT NULL,
    StatusNum int NULL,
    StatusMitMangel int NULL
);
-- DOX elements: STATE 10 = active; REF_TEMPLATE_UID: the template element it was made from.
CREATE TABLE TORTERIO_DOX.PIDX (
    UID uniqueidentifier NOT NULL PRIMARY KEY,
    HID nvarchar(400) NOT NULL,
    NAME nvarchar(400) NULL,
    Description nvarchar(max) NULL,
    COMMENT nvarchar(max) NULL,
    INTEND int NULL,
    TYPE_UID uniqueidentifier NULL,
    STATE int NOT NULL DEFAULT 10,
    REF_TEMPLATE_UID uniqueidentifier NULL,
    RKV_ID nvarchar(50) NULL,
    SERIALNR nvarchar(100) NULL,
    SERIALNR2 nvarchar(100) NULL
);
CREATE TABLE T_BU_INVENTAR (
    ID int NOT NULL PRIMARY KEY,
    InvNr nvarchar(50) NOT NULL,
    Titel nvarchar(400) NOT NULL
);
CREATE TABLE T_EM_ZAEHLER (
    ZAEHLER_ID int NOT NULL PRIMARY KEY,
    ZAEHLER_NAME nvarchar(200) NOT NULL
);
CREATE TABLE fmsProject (
    ID int NOT NULL PRIMARY KEY,
    ParentId int NULL,
    Name nvarchar(200) NOT NULL,
    Tooltip nvarchar(400) NULL,
    NameSort nvarchar(200) NULL,
    RKV_KEY nvarchar(50) NULL,
    ClassId nvarchar(50) NULL,
    DWF nvarchar(400) NULL
);
CREATE TABLE fmsProjectWebPlan (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PROJECT_ID int NOT NULL,
    PLAN_ID uniqueidentifier NULL,
    DWG_NAME nvarchar(400) NULL,
    DWF_NAME nvarchar(400) NULL,
    VIEW_INFO nvarchar(max) NULL,
    CRDAT datetime NOT NULL DEFAULT getdate(),
    END_DATE datetime NULL
);
CREATE TABLE rkv.T_ITEMS_AREA (
    ID int NOT NULL PRIMARY KEY,
    RKV_ID nvarchar(50) NULL,
    RAUMBUCHNUMMER nvarchar(50) NULL,
    GEWERK_ID int NULL,
    DWG_NAME nvarchar(400) NOT NULL,
    ATTRIBUTES nvarchar(max) NULL,
    GEOM_BIN varbinary(max) NULL,
    NUTZUNG nvarchar(200) NULL,
    TUERSNR nvarchar(50) NULL,
    END_DATE datetime NULL
);
-- Geometry shown on web plans: GEOM_TYPE A = polygon, P = point.
CREATE TABLE rkv.qrr_geom (
    ID uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY,
    RKV_ID nvarchar(50) NULL,
    GEWERK_ID int NOT NULL,
    DWG_NAME nvarchar(400) NOT NULL,
    Name nvarchar(200) NULL,
    GEOM_TYPE nvarchar(20) NULL,
    GEOM_BIN varbinary(max) NULL,
    GEOM_TEXT nvarchar(max) NULL,
    END_DATE datetime NULL
);
-- How a drawing's layers are taken over into RKV: per drawing the gewerke taken over, per gewerk its layers.
CREATE TABLE rkv.T_UEBERNAHME_BESCHREIB (
    ID int NOT NULL PRIMARY KEY,
    DWG_NAME nvarchar(400) NOT NULL,
    GEWERK_ID int NOT NULL,
    BESCHREIBUNG nvarchar(max) NULL
);
CREATE TABLE rkv.T_UEBERNAHME_DEFINITION (
    ID int NOT NULL PRIMARY KEY,
    GEWERK_ID int NOT NULL,
    LAYER nvarchar(200) NOT NULL,
    GEOM_TYPE nvarchar(20) NULL
);
-- 360° camera blocks of the drawings (QRR_360CAMS adds those set on web plans).
CREATE TABLE rkv.T_ITEMS_360CAMS (
    POS_UID uniqueidentifier NOT NULL DEFAULT newid() PRIMARY KEY,
    RKV_ID nvarchar(50) NULL,
    GEWERK_ID int NULL,
    DWG_NAME nvarchar(400) NOT NULL,
    X float NOT NULL,
    Y float NOT NULL,
    BL_NAME nvarchar(200) NULL,
    ATTRIBUTES nvarchar(max) NULL,
    METADATA nvarchar(max) NULL,
    END_DATE datetime NULL
);
CREATE TABLE T_FM_BAUDOKU_POSITION (
    POS_UID uniqueidentifier NULL,
    MANGEL_UID uniqueidentifier NOT NULL,
    DWG_PATH nvarchar(400) NULL,
    DWG_NAME nvarchar(400) NULL,
    DWF_PATH nvarchar(400) NULL,
    DWF_NAME nvarchar(400) NULL,
    X float NULL,
    Y float NULL
);
