-- The ToolSaver database (SQL Server): the tables and columns that the program's SQL uses, with
-- the widths its code cuts values to. Load it into an empty database named ToolSaver.
CREATE TABLE Employees (
    EmployeeId varchar(20) NOT NULL PRIMARY KEY,
    LastName varchar(50) NULL,
    FirstName varchar(50) NULL
)
GO
CREATE TABLE TagAssoc (
    TagId varchar(20) NOT NULL,
    AssetType char(1) NOT NULL,
    AssetId varchar(20) NOT NULL
)
GO
CREATE TABLE TagAssocHistory (
    TagId varchar(20) NULL,
    AssetType char(1) NULL,
    AssetId varchar(20) NULL,
    ActionCode char(1) NULL,
    Timestamp datetime NULL
)
GO
CREATE TABLE Tools (
    ToolId varchar(50) NOT NULL PRIMARY KEY,
    UTCNumber varchar(50) NULL,
    Description varchar(50) NULL,
    SerialNumber varchar(50) NULL,
    CatID varchar(50) NULL,
    MFRName varchar(50) NULL,
    MFRPart varchar(50) NULL,
    LastCalDate datetime NULL,
    CalDueDate datetime NULL,
    InServiceDate datetime NULL,
    OutServiceDate datetime NULL,
    MaxComRating varchar(50) NULL,
    MaxComCategory varchar(50) NULL,
    SAMM_ID varchar(50) NULL,
    SAMM_Status varchar(50) NULL,
    ShelfLife varchar(50) NULL,
    RecordLastUpdated datetime NULL,
    ToolRemoved bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE CatID (
    CatID varchar(50) NOT NULL,
    Description varchar(50) NULL
)
GO
CREATE TABLE ToolStatus (
    ToolID varchar(50) NOT NULL PRIMARY KEY,
    TimeStamp datetime NULL,
    CurrentStatus char(1) NULL,
    EmployeeID varchar(20) NULL,
    CurrentZone varchar(50) NULL,
    CurrentWorkGroup varchar(50) NULL,
    Quantity int NULL
)
GO
CREATE TABLE ToolDescriptionList (
    ToolDescription varchar(150) NOT NULL
)
GO
CREATE TABLE NextSeqNumber (
    NextSeqNumber int NOT NULL
)
GO
CREATE TABLE Zones (
    Zone varchar(20) NOT NULL PRIMARY KEY
)
GO
CREATE TABLE WorkGroups (
    WorkGroup varchar(50) NOT NULL,
    Zone varchar(50) NULL
)
GO
CREATE TABLE Remarks (
    RemarkText varchar(250) NOT NULL
)
GO
CREATE TABLE PhotoInfo (
    PhotoId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ToolID varchar(50) NOT NULL,
    PhotoLocation varchar(255) NULL,
    FileName varchar(255) NULL
)
GO
CREATE TABLE UserActivity (
    UserName varchar(101) NULL,
    UserID varchar(20) NULL,
    TimeStamp datetime NULL,
    ActionCode char(1) NULL
)
GO
CREATE TABLE FENROZA_Activity (
    EntryID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ActionCode char(1) NULL,
    CartID varchar(20) NULL,
    Zone varchar(20) NULL,
    FirstName varchar(50) NULL,
    LastName varchar(50) NULL,
    WorkGroup varchar(20) NULL,
    TimeStamp datetime NULL,
    ToolID varchar(50) NULL,
    TagID varchar(128) NULL,
    Remarks varchar(250) NULL,
    Disposition int NULL,
    Inspected bit NULL,
    Lanyard bit NULL,
    Quantity int NOT NULL,
    DateIN datetime NULL,
    DateOut datetime NULL
)
GO
