-- The store database's tables and columns that the API reads and writes, and the settings
-- without which no install runs. Store data (users, registers, business days, customers) is
-- each store's own.

CREATE TABLE tblSysParams (
    ParamName varchar(255) PRIMARY KEY,
    ParamValue varchar(255),
    ParamType varchar(20),
    ModifiedBy integer,
    Modified timestamp,
    Reserved1 varchar(255)
);

CREATE TABLE tblSystemSetting (
    STCODE varchar(5),
    VALIDCHAR_PLUSMINUS varchar(1)
);

CREATE TABLE tblAccDayClose (
    BusDate date PRIMARY KEY,
    Status varchar(1)
);

-- an open register has CLOSETIME ''
CREATE TABLE tblAccRegClose (
    BusDate date,
    CASHIER integer,
    CLOSETIME varchar(20) DEFAULT '',
    PRIMARY KEY (BusDate, CASHIER)
);

CREATE TABLE tblSecUsers (
    UserID integer PRIMARY KEY,
    Disabled boolean DEFAULT false,
    Deleted boolean DEFAULT false,
    AdminFlag integer DEFAULT 0
);

-- InUse is written as 0 and read as a truth value; TransVoidMode stays empty until a void
CREATE TABLE tblTOpenHeaders (
    TransID integer PRIMARY KEY,
    InUse integer,
    TransClass varchar(10),
    TransStatus varchar(10),
    TransVoidMode varchar(10),
    OpenDay date,
    ActionDay date,
    CloseDay date,
    Created timestamp,
    CreatedBy integer,
    Modified timestamp,
    ModifiedBy integer,
    Closed timestamp,
    ClosedBy integer,
    CreatorType varchar(10),
    LocationType varchar(10),
    LocationID integer,
    LedgerType varchar(10),
    LedgerRefID integer,
    EntityType varchar(10),
    EntityXRefType varchar(10),
    EntityXRefCode varchar(12),
    XRefType varchar(12),
    XRefCode varchar(40)
);

CREATE TABLE tblTOpenAudits (
    TransID integer,
    AttachMode varchar(10),
    AuditOrder integer,
    Created timestamp,
    CreatedBy integer,
    LocationType varchar(10),
    LocationID integer,
    AuditType varchar(10),
    PRIMARY KEY (TransID, AttachMode, AuditOrder)
);

CREATE TABLE tblTOpenDetails (TransID integer);
CREATE TABLE tblTOpenModifiers (TransID integer);
CREATE TABLE tblTOpenTenders (TransID integer);

CREATE TABLE tblSysTrack (
    FeaturePath varchar(255) PRIMARY KEY,
    UsageCount integer,
    FirstCount date,
    LastCount date
);

CREATE TABLE tblCustomers (
    CODE varchar(12) PRIMARY KEY,
    LNAME varchar(36),
    FNAME varchar(30),
    PH varchar(12),
    Unused25 varchar(1),
    Unused26 varchar(80),
    ENT_DATE date,
    GST varchar(20),
    ARLimit numeric(12, 2),
    BALANCE numeric(12, 2),
    PURCHAMT numeric(12, 2),
    MAIL_LST varchar(1)
);

INSERT INTO tblSysParams (ParamName, ParamValue) VALUES
    ('\SYSTEM\UPDATES\INSTALLED\REPORTED\USETVER\BUILD', '8.20000'),
    ('\SYSTEM\COUNTERS\TRANSACTION', '0'),
    ('\SYSTEM\PATHS\DATA', '/var/lib/torvilio/data');

INSERT INTO tblSystemSetting (STCODE, VALIDCHAR_PLUSMINUS) VALUES ('00001', 'N');
