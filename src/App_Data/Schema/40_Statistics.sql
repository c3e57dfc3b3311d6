-- The product's log: the statistics series (APP_NAME 'Prozessmanagement', SUBAPP_NAME 'Statistik', CONTEXT the series,
-- MSG the data set as XML), the plan (DWF) load times and the errors.
CREATE TABLE t_fm_log (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DATE datetime NOT NULL,
    APP_NAME nvarchar(100) NOT NULL,
    SUBAPP_NAME nvarchar(100) NULL,
    CONTEXT nvarchar(100) NULL,
    MSG nvarchar(max) NULL
);
-- LOAD_TIME in seconds.
CREATE TABLE T_FM_LOG_DWF (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LOG_DATE datetime NOT NULL,
    PC_NAME nvarchar(100) NOT NULL,
    REPORT_NAME nvarchar(200) NOT NULL,
    DWF nvarchar(400) NOT NULL,
    LOAD_TIME float NOT NULL
);
CREATE TABLE T_FM_LOG_ERROR (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LOG_DATE datetime NOT NULL,
    BENUTZER_ID int NOT NULL,
    MSG nvarchar(max) NULL
);
