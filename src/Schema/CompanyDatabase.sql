-- Company database (Macola or SAP Business One on SQL Server): the product's ws* tables, only the columns src/ reads or writes.
-- Column order of wssettings_sql matters: WsSettings.ReturnValue returns the first non-null column after settinggroup, settingname, valuetype.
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
-- attachment holds the raw file bytes (Macola); on SAP the same column holds Base64 text (cSqlProcessor.GetAttachment, bIsSAP).
CREATE TABLE wsDocuments (
    ID int IDENTITY(1,1) NOT NULL,
    DocType char(30) NULL,
    DocumentName varchar(50) NULL,
    FullPath varchar(255) NULL,
    AccessType char(1) NULL,
    Enabled bit NULL,
    UseDefault bit NULL,
    PromptFor bit NULL,
    DocNumber int NULL,
    Orientation varchar(20) NULL,
    CalcCarton bit NULL,
    Collated bit NULL,
    attachment varbinary(max) NULL
);
CREATE TABLE wsDocumentCustomer (
    DocType char(30) NULL,
    DocumentName varchar(50) NULL,
    Customer char(20) NULL,
    TableType smallint NULL,
    Carrier varchar(20) NULL,
    seqNo int NULL,
    excludeDefaults bit NULL
);
CREATE TABLE wsDocumentItem (
    DocType char(30) NULL,
    DocumentName varchar(50) NULL,
    ItemNo char(30) NULL,
    TableType smallint NULL,
    Carrier varchar(20) NULL,
    seqNo int NULL,
    excludeDefaults bit NULL
);
CREATE TABLE wsDeviceSettings (
    Company char(20) NULL,
    Device char(10) NULL,
    FenbeNexUser char(30) NULL,
    Name char(50) NULL,
    StringValue char(150) NULL,
    ProcessID uniqueidentifier NULL,
    DocType char(30) NULL,
    PaperSize varchar(100) NULL
);
CREATE TABLE wspkgtype (
    ID int NULL,
    pkg_type char(10) NULL,
    description varchar(50) NULL,
    displayDesc varchar(50) NULL
);
CREATE TABLE wsPKG (
    PKG_No int NULL,
    Shipment_No int NULL,
    trackingno varchar(50) NULL
);
CREATE TABLE wspkgshipment (
    Shipment_No int NULL,
    ParcelType varchar(10) NULL
);
CREATE TABLE WiErrLog (
    TrxDate datetime NULL,
    OrderNo char(8) NULL,
    ItemNo char(30) NULL,
    TrxQty decimal(16,4) NULL,
    Object char(20) NULL,
    Class char(20) NULL,
    ProcName char(20) NULL,
    SqlStatement varchar(8000) NULL,
    ErrorMsg varchar(8000) NULL,
    ExtraInfo varchar(8000) NULL,
    Line_No smallint NULL,
    Trx_id int NULL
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
