-- Fenbenex catalog database (Fenbenex): the product's own tables, only the columns src/ reads or writes.
CREATE TABLE wsCompany (
    CompanyDB varchar(30) NULL,
    SystemType varchar(10) NULL
);
CREATE TABLE wsUsers (
    UserID uniqueidentifier NULL,
    UserName varchar(50) NULL,
    DomainUserName varchar(50) NULL,
    Password varchar(255) NULL,
    FullName varchar(120) NULL,
    Admin smallint NULL,
    SecurityLvl smallint NULL,
    UseADforPassword bit NULL,
    IsAMUser bit NULL,
    IsAEUser bit NULL,
    IsAWUser bit NULL,
    UserImage varbinary(max) NULL,
    BlockAccess bit NOT NULL DEFAULT 0,
    LanguageCode nvarchar(10) NULL,
    CreatedBy varchar(50) NULL,
    CreatedDate datetime NULL,
    LastModifiedBy varchar(50) NULL,
    LastModifiedDate datetime NULL
);
CREATE TABLE wsUserCompany (
    UserName varchar(50) NULL
);
CREATE TABLE FenbeNexLicense (
    Module varchar(255) NULL,
    Contract varchar(50) NULL,
    ItemCode varchar(50) NULL,
    ItemDescription varchar(255) NULL,
    Quantity int NULL,
    LicenseType int NULL
);
CREATE TABLE FenbeNexConcurrency (
    userid char(100) NULL,
    productname char(50) NULL,
    SessionID int NULL
);
-- The tables below are read through the session's SqlProcessor, which points at this database
-- after OpenConnectionForFenbenexDb* (and the Fenbenex processor reads its SQLTimeOut here).
CREATE TABLE wssettings_sql (
    settinggroup char(30) NULL,
    settingname char(30) NULL,
    valuetype int NULL,
    StringValue varchar(255) NULL,
    IntValue int NULL,
    DecimalValue decimal(18,4) NULL,
    DateValue datetime NULL,
    longvalue int NULL,
    DblValue float NULL
);
CREATE TABLE wsTerms (
    TermsID int NULL,
    LanguageCode nvarchar(10) NULL,
    Description nvarchar(1000) NULL
);
CREATE TABLE wsLayout (
    LayoutID uniqueidentifier NULL,
    ProcessID uniqueidentifier NULL,
    Name varchar(30) NULL,
    Type varchar(3) NULL,
    LanguageCode nvarchar(10) NULL,
    SeqNo int NULL,
    SecurityLvl smallint NULL,
    Private bit NULL,
    UserPrivate bit NULL,
    PrivateOwner varchar(50) NULL,
    Stream text NULL,
    Stream2 text NULL,
    Stream3 text NULL,
    Stream4 text NULL,
    Stream5 text NULL,
    AprStream text NULL,
    AprStream2 text NULL,
    DockPanelStream text NULL,
    CreatedBy varchar(50) NULL,
    CreatedDate datetime NULL,
    LastModifiedBy varchar(50) NULL,
    LastModifiedDate datetime NULL
);
CREATE TABLE wsLayoutAssignment (
    LayoutID uniqueidentifier NULL,
    RoleUserID uniqueidentifier NULL
);
CREATE TABLE wsrole (
    RoleID uniqueidentifier NULL
);
CREATE TABLE wsUserRoles (
    RoleID uniqueidentifier NULL,
    UserID uniqueidentifier NULL
);
