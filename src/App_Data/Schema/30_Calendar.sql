-- The calendar feeds: orders (read by spATVToCalendar) and the event management's courses, course dates, their days,
-- participants and participant statuses.
CREATE TABLE ATV_Auftrag (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Auftragsnummer nvarchar(50) NULL,
    Kurztitel nvarchar(200) NULL,
    Langtitel nvarchar(max) NULL,
    Bereich int NULL,
    Startdatum datetime NULL,
    Endedatum datetime NULL,
    ParentID int NULL,
    Bemerkung nvarchar(max) NULL,
    TechBemerkung nvarchar(max) NULL,
    StatusNum int NULL,
    chuid int NULL,
    chdat datetime NULL
);
CREATE TABLE EM_Kurs (
    AutoID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Kurzbez nvarchar(100) NULL
);
CREATE TABLE EM_Termin (
    AutoID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    KursID int NULL,
    Terminbeschreibung nvarchar(500) NULL,
    TerminVon datetime NULL,
    TerminBis datetime NULL,
    Zeitangabe nvarchar(100) NULL,
    Dauer nvarchar(100) NULL,
    Seminarort nvarchar(200) NULL,
    Trainer nvarchar(200) NULL,
    TeilnehmerMin int NULL,
    TeilnehmerMax int NULL,
    Anmerkung nvarchar(max) NULL
);
CREATE TABLE EM_Termin_Tage (
    AutoID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TerminID int NOT NULL,
    Datum datetime NOT NULL
);
CREATE TABLE EM_Teilnehmer (
    AutoID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TerminID int NOT NULL,
    PersonID int NULL,
    StatusID int NULL
);
CREATE TABLE EM_Status (
    StatusID int NOT NULL PRIMARY KEY,
    Statusbez nvarchar(100) NOT NULL
);
