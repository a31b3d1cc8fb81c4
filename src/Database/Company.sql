-- A company database: every table and column the add-in reads or writes.
CREATE TABLE Company (
    fldReference INT IDENTITY(1,1) PRIMARY KEY,
    fldCompanyName NVARCHAR(100),
    fldAttsPath NVARCHAR(255),
    fldEmailFilerPath NVARCHAR(255)
);
CREATE TABLE LocalSalesNames (
    fldReference INT IDENTITY(1,1) PRIMARY KEY,
    fldLOReference NVARCHAR(50),
    fldAutofileInhibit NVARCHAR(1),
    fldMobile NVARCHAR(50),
    fldRooteMail NVARCHAR(255),
    fldRoot NVARCHAR(255)
);
CREATE TABLE Contacts (
    fldReference INT IDENTITY(1,1) PRIMARY KEY,
    fldLOReference NVARCHAR(50),
    fldAutofileInhibit NVARCHAR(1),
    fldMobile NVARCHAR(50),
    fldeMail NVARCHAR(255)
);
CREATE TABLE Relate (
    fldReference INT IDENTITY(1,1) PRIMARY KEY,
    fldFromClass NVARCHAR(3),
    fldFromID INT,
    fldToClass NVARCHAR(3),
    fldToID INT,
    fldConAutofileInhibit NVARCHAR(1),
    fldConMobile NVARCHAR(50),
    fldConeMail NVARCHAR(255)
);
CREATE TABLE AdditionalAddresseseMails (
    fldReference INT IDENTITY(1,1) PRIMARY KEY,
    fldReccType NVARCHAR(3),
    fldReccid INT,
    fldAF NVARCHAR(1),
    fldMobile NVARCHAR(50),
    fldeMail NVARCHAR(255)
);
CREATE TABLE EvEvents (
    fldReference INT IDENTITY(1,1) PRIMARY KEY,
    fldManref NVARCHAR(50),
    fldRecctype NVARCHAR(3),
    fldReccid INT,
    fldType INT,
    fldUser NVARCHAR(50)
);
CREATE TABLE Details (
    fldReference INT IDENTITY(1,1) PRIMARY KEY,
    fldApplication NVARCHAR(50),
    fldReccType NVARCHAR(3),
    fldReccID INT,
    fldDateTime DATETIME,
    fldType NVARCHAR(50),
    fldDept NVARCHAR(50),
    fldUser NVARCHAR(100),
    fldComment NVARCHAR(255),
    fldContact NVARCHAR(255),
    fldInvoiceTranRef INT,
    fldFilePath NVARCHAR(255),
    fldInOut NVARCHAR(3),
    fldSMSNumberUsed NVARCHAR(50),
    fldVersion INT,
    fldComplete NVARCHAR(1),
    fldOriginatingFile INT,
    fldRecRef INT,
    fldEvent INT,
    fldEventType INT,
    fldKeyFile NVARCHAR(1),
    fldFileTypeCode INT,
    fldPack NVARCHAR(1),
    fldQuoteref INT,
    fldPromoType INT,
    fldPromotion INT,
    fldBundleFolder NVARCHAR(255),
    fldBundleSelect NVARCHAR(50),
    fldReccStatus NVARCHAR(10),
    fldReccDate DATETIME,
    fldReccSNID NVARCHAR(250),
    fldEntryID NVARCHAR(255),
    fldControl INT
);
CREATE TABLE ATTACHNOS (
    fldReccType NVARCHAR(3),
    fldReccID INT,
    fldLastAttNo INT
);
CREATE TABLE EmailExclusions (
    fldReference INT IDENTITY(1,1) PRIMARY KEY,
    fldEmailDomain NVARCHAR(255),
    fldUserCode NVARCHAR(50)
);
CREATE TABLE EmailExceptions (
    fldReference INT IDENTITY(1,1) PRIMARY KEY,
    fldEmail NVARCHAR(255)
);
CREATE TABLE Actions (
    fldReference INT IDENTITY(1,1) PRIMARY KEY,
    fldInstigator NVARCHAR(50),
    fldReccType NVARCHAR(3),
    fldReccID INT,
    fldUser NVARCHAR(50),
    fldDept NVARCHAR(50),
    fldDateCreated DATETIME,
    fldActionBy DATETIME,
    fldInstigatorAlert INT,
    fldDescription NVARCHAR(255),
    fldContact INT,
    fldComment NVARCHAR(255),
    fldStatus NVARCHAR(1),
    fldDoneBy NVARCHAR(50),
    fldAlert BIT,
    fldUserCompleted NVARCHAR(50),
    fldDiaryDate DATETIME,
    fldEvent INT,
    fldEventType INT,
    fldThread INT,
    fldSchedule INT,
    fldDetailId INT,
    fldFixed BIT,
    fldRelRef INT
);
CREATE TABLE Users (
    UserCode NVARCHAR(50) PRIMARY KEY,
    Username NVARCHAR(100),
    fldDocControlTeams NVARCHAR(255),
    fldDefaultDocControlTeam INT
);
CREATE TABLE Control (
    fldReference INT IDENTITY(1,1) PRIMARY KEY,
    fldControlTeam NVARCHAR(100),
    fldDocControl BIT
);
