-- Reports: defects (the columns the reports read) and the orders they are assigned to, construction projects and
-- their digital sites, order output, delivery notes.
-- An order's assignments typed by value; ASSIGN_VALUE_UID e.g. the defect the order was made for.
-- Objects (buildings) of a property: LIEGID = the first six characters of an RKV key, OBJID characters 8 to 10.
-- Staff directory: Id = personnel number.
CREATE TABLE T_FM_BAUPROJEKT (
    ID int NOT NULL PRIMARY KEY,
    NAME nvarchar(200) NOT NULL
);
-- The document key of a construction project's digital site.
CREATE TABLE T_FM_DIGITALE_BAUSTELLE (
    BAUPROJEKT_ID int NOT NULL PRIMARY KEY,
    DOC_ID nvarchar(400) NOT NULL
);
-- Order output (Bauauftrag): one row per order.
CREATE VIEW Q_BA_Ausgabe AS
SELECT ID AS atvid, Auftragsnummer, Kurztitel FROM ATV_Auftrag;
-- Delivery notes (lfv_: head) with their positions (lfp_), one row per position; Anzahl = the billable quantity.
CREATE TABLE Q_LFV_UNIVERSUM (
    lfp_txt_T_LF_ScheinNR nvarchar(50) NOT NULL,
    lfp_txt_T_LF_BES_PosNR int NOT NULL,
    lfp_txt_T_LF_Datum datetime NULL,
    lfp_txt_T_LF_BES_Einheit nvarchar(50) NULL,
    lfp_txt_T_LF_BES_Beschreibung nvarchar(max) NULL,
    Anzahl decimal(18,3) NULL,
    lfv_txt_T_LF_Kunde nvarchar(200) NULL,
    lfv_txt_T_LF_Ort nvarchar(200) NULL,
    lfv_txt_T_LF_AuftragVon nvarchar(200) NULL,
    lfv_txt_T_LF_RNr nvarchar(50) NULL,
    lfv_txt_T_LF_AngebotNr nvarchar(50) NULL,
    PRIMARY KEY (lfp_txt_T_LF_ScheinNR, lfp_txt_T_LF_BES_PosNR)
);
