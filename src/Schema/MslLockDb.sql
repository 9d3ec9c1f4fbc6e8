-- MacLock database (msllockdb): record locks, companies-updater counter, product updater files and update history.
-- The key makes a second lock on the same row fail, which MacLockFunctions.InsertLockRecord reports as not inserted.
CREATE TABLE MACLOCKS (
    SessionID int NULL,
    ServerName char(50) NOT NULL,
    DBName char(50) NOT NULL,
    TableName char(50) NOT NULL,
    RowID char(255) NOT NULL,
    CONSTRAINT PK_MACLOCKS PRIMARY KEY (ServerName, DBName, TableName, RowID)
);
CREATE TABLE wsCompaniesUpdater (
    Contract varchar(20) NULL,
    CompanyDB varchar(50) NULL
);
CREATE TABLE wsproductupdater (
    itemcode varchar(255) NULL,
    fileversion datetime NULL,
    targetdir varchar(255) NULL,
    register char(1) NULL,
    filetype char(1) NULL,
    release varchar(10) NULL,
    attachment varbinary(max) NULL
);
CREATE TABLE wsHistUpdater (
    Contract varchar(20) NULL,
    FName varchar(255) NULL,
    FSize varchar(50) NULL,
    FStatus varchar(50) NULL,
    FDate varchar(50) NULL,
    FDesc varchar(255) NULL,
    FVersion varchar(50) NULL,
    FDone varchar(10) NULL
);
