-- ActiveCloud: the tables and columns that ProcessFiles and PrepData use

CREATE TABLE Staging (
  [Occurrence date] datetime,
  [Entry date] datetime,
  [Name] nvarchar(255),
  [Role] nvarchar(255),
  [Company name] nvarchar(255),
  [Company id] nvarchar(255),
  [Site name] nvarchar(255),
  [Site id] float,
  [Device name] nvarchar(255),
  [Device serial number] nvarchar(255),
  [Device id] nvarchar(255),
  [Patrol name] nvarchar(255),
  [Patrol id] nvarchar(255),
  [Patrol tag name] nvarchar(255),
  [Event alarm tag physical id] nvarchar(255),
  [Tag system id] nvarchar(255),
  [Patrol start] datetime,
  [Patrol id1] nvarchar(255),
  [GPS data date time] datetime,
  [GPS data longitude] float,
  [GPS data latitude] float,
  [GPS horizontal accuracy] float,
  [GPS vertical accuracy] float,
  [GPS data height] float,
  [GPS data speed] float,
  [GPS data heading] float,
  [Category name] nvarchar(255),
  [Event alarm priority] nvarchar(255),
  [Event alarm assigned] nvarchar(255),
  IDAsset int DEFAULT 0,
  IDTag int DEFAULT 0,
  IDAlertType int DEFAULT 0,
  Processing bit DEFAULT 1,
  Processed bit DEFAULT 0);

CREATE TABLE StagingExtended (
  Id nvarchar(255),
  [Occurrence date] datetime,
  [Entry date] datetime,
  [Name] nvarchar(255),
  [Role] nvarchar(255),
  [Company name] nvarchar(255),
  [Company id] nvarchar(255),
  [Site name] nvarchar(255),
  [Site id] float,
  [Device name] nvarchar(255),
  [Device serial number] nvarchar(255),
  [Device id] nvarchar(255),
  [Patrol name] nvarchar(255),
  [Patrol id] nvarchar(255),
  [Patrol tag name] nvarchar(255),
  [Event alarm tag physical id] nvarchar(255),
  [Tag system id] nvarchar(255),
  [Patrol start] datetime,
  [Patrol id1] nvarchar(255),
  [GPS data date time] datetime,
  [GPS data longitude] float,
  [GPS data latitude] float,
  [GPS horizontal accuracy] float,
  [GPS vertical accuracy] float,
  [GPS data height] float,
  [GPS data speed] float,
  [GPS data heading] float,
  [Category name] nvarchar(255),
  [Event alarm priority] nvarchar(255),
  [Event alarm assigned] nvarchar(255));

CREATE TABLE StagingArchive (
  [Occurrence date] datetime,
  [Entry date] datetime,
  [Name] nvarchar(255),
  [Role] nvarchar(255),
  [Company name] nvarchar(255),
  [Company id] nvarchar(255),
  [Site name] nvarchar(255),
  [Site id] float,
  [Device name] nvarchar(255),
  [Device serial number] nvarchar(255),
  [Device id] nvarchar(255),
  [Patrol name] nvarchar(255),
  [Patrol id] nvarchar(255),
  [Patrol tag name] nvarchar(255),
  [Event alarm tag physical id] nvarchar(255),
  [Tag system id] nvarchar(255),
  [Patrol start] datetime,
  [Patrol id1] nvarchar(255),
  [GPS data date time] datetime,
  [GPS data longitude] float,
  [GPS data latitude] float,
  [GPS horizontal accuracy] float,
  [GPS vertical accuracy] float,
  [GPS data height] float,
  [GPS data speed] float,
  [GPS data heading] float,
  [Category name] nvarchar(255),
  [Event alarm priority] nvarchar(255),
  [Event alarm assigned] nvarchar(255),
  IDAsset int DEFAULT 0,
  IDTag int DEFAULT 0,
  IDAlertType int DEFAULT 0,
  Processing bit DEFAULT 1,
  Processed bit DEFAULT 0);

CREATE TABLE Timing (LastBatch datetime, LastData datetime);
INSERT INTO Timing (LastBatch, LastData) VALUES (NULL, NULL);

CREATE TABLE Sites (IDSite integer IDENTITY(1,1) PRIMARY KEY, Site nvarchar(255), [Site id] float DEFAULT 0);
CREATE TABLE Assets (IDAsset integer IDENTITY(1,1) PRIMARY KEY, Serial nvarchar(255), [Device id] nvarchar(255));
CREATE TABLE StagingAssets (Serial nvarchar(255), DeviceID nvarchar(255));
CREATE TABLE SiteTags (IDTag integer IDENTITY(1,1) PRIMARY KEY, ID nvarchar(255), [Tag system id] nvarchar(255));
CREATE TABLE StagingTags (ID nvarchar(255), [Tag system id] nvarchar(255));
CREATE TABLE EventTypes (EventType nvarchar(255), BaseType nvarchar(255));
CREATE TABLE AlertType (IDAlertType integer IDENTITY(1,1) PRIMARY KEY, AlertType nvarchar(255));
CREATE TABLE Scans (IDAsset int, IDTag int, TagNumber nvarchar(255), Scanned datetime);
CREATE TABLE Alerts (Started datetime, IDAsset int, IDAlertType int);
