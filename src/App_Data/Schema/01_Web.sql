-- Users, sessions, rights, settings and the request log of the web layer.
CREATE TABLE ixUser (
    Id int NOT NULL PRIMARY KEY,
    Name nvarchar(200) NOT NULL,
    LogonName nvarchar(200) NOT NULL,
    PNR nvarchar(50) NULL,
    ApiKey nvarchar(100) NULL,
    SGAdmin bit NOT NULL DEFAULT 0
);
CREATE TABLE T_FM_WEB_SESSION (
    SessionToken uniqueidentifier NOT NULL PRIMARY KEY,
    UserId int NOT NULL,
    Expires datetime NOT NULL
);
CREATE TABLE T_FM_SEC_POLICY (
    UserId int NOT NULL,
    ProvidedName nvarchar(200) NOT NULL,
    RkvKey nvarchar(50) NULL,
    AllowRead bit NOT NULL,
    AllowWrite bit NOT NULL,
    GroupLevel int NOT NULL
);
CREATE TABLE T_FM_WEB_CONFIG (
    Name nvarchar(200) NOT NULL PRIMARY KEY,
    Value nvarchar(max) NULL
);
CREATE TABLE T_FM_WEB_USER_CONFIG (
    UserId int NOT NULL,
    Name nvarchar(200) NOT NULL,
    Value nvarchar(max) NULL,
    PRIMARY KEY (UserId, Name)
);
CREATE TABLE T_FM_LOG_WEB_Request (
    RequestId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    RequestUID uniqueidentifier NOT NULL,
    CRUID int NOT NULL,
    CRDAT datetime NOT NULL,
    Bereich nvarchar(100) NULL,
    WebFunction nvarchar(200) NULL,
    RequestType nvarchar(10) NULL,
    ResponseStatusCode int NULL,
    ResponseReason nvarchar(200) NULL
);
CREATE TABLE T_FM_LOG_WEB_Request_Params (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    RequestUID uniqueidentifier NOT NULL,
    ParamType nvarchar(20) NOT NULL,
    ParamName nvarchar(200) NOT NULL,
    ParamValue nvarchar(max) NULL
);
-- DOX app spaces and their assignments (XID 1 user to group, 2 command to group, 3 app space to group, 130 HID to group).
CREATE TABLE TORTERIO_DOX.APPSPACES (
    APPSPACE_UID uniqueidentifier NOT NULL PRIMARY KEY,
    NAME nvarchar(200) NOT NULL,
    COMMENT nvarchar(max) NULL
);
CREATE TABLE TORTERIO_DOX.SEC_ASSIGN (
    XID int NOT NULL,
    Id1 nvarchar(100) NOT NULL,
    Id2 nvarchar(400) NOT NULL
);
CREATE TABLE TORTERIO_DOX.COMMAND (
    ID int NOT NULL PRIMARY KEY,
    NAME nvarchar(200) NOT NULL
);
