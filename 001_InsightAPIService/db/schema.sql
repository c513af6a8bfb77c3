-- Schema of the service's database (SQLite; the library's SQLDB stand-in runs the service's
-- SQL Server SQL on it). Every table and column the service's SQL reads; declared types give the
-- .NET types the readers convert (INT -> Int32, BIGINT -> Int64, BIT -> Boolean,
-- DATETIME -> DateTime stored as 'yyyy-MM-dd HH:mm:ss' text, IMAGE -> Byte()).

CREATE TABLE Servers (
    ServerID INT NOT NULL PRIMARY KEY,
    ServerName NVARCHAR(100) NOT NULL,
    SecurityEnabled BIT NOT NULL DEFAULT 0,
    IPAddress NVARCHAR(50) NOT NULL,
    DefaultPort INT NOT NULL,
    CommandPort INT NOT NULL,
    LocalDataPath NVARCHAR(260) NOT NULL DEFAULT '',
    Active BIT NOT NULL DEFAULT 1
);

-- Locations (network profiles) and the address of each server seen from a location.
CREATE TABLE WA_Location (
    LocationID INT NOT NULL PRIMARY KEY,
    LocationName NVARCHAR(100) NOT NULL,
    LocationFPS INT NOT NULL
);

CREATE TABLE WA_Location_Server (
    LocationID INT NOT NULL,
    ServerID INT NOT NULL,
    WA_IP NVARCHAR(50) NOT NULL,
    DefaultPort INT NOT NULL,
    CommandPort INT NOT NULL,
    PRIMARY KEY (LocationID, ServerID)
);

-- IPUserName/IPPassword hold Crypto-encrypted text (or ''); IPCaptureFrameRate is fps x 1,000,000.
CREATE TABLE Cameras (
    CameraID INT NOT NULL PRIMARY KEY,
    CameraName NVARCHAR(100) NOT NULL,
    CameraNumber INT NOT NULL,
    ServerID INT NOT NULL,
    Active BIT NOT NULL DEFAULT 1,
    Priority INT NOT NULL DEFAULT 0,
    IPTypeKey NVARCHAR(50) NOT NULL,
    IPAddress NVARCHAR(50) NOT NULL,
    IPHttpPort INT NOT NULL DEFAULT 80,
    IPUserName NVARCHAR(200) NOT NULL DEFAULT '',
    IPPassword NVARCHAR(200) NOT NULL DEFAULT '',
    IPCaptureFrameRate INT NOT NULL,
    VSPtzPort INT NOT NULL DEFAULT 0,
    MultiBroadCastIP NVARCHAR(50) NOT NULL DEFAULT '',
    IPUrlPattern NVARCHAR(200) NOT NULL DEFAULT '',
    RTPPort INT NOT NULL DEFAULT 0,
    IPUseCameraMD BIT NOT NULL DEFAULT 0,
    ImageTransform INT NOT NULL DEFAULT 0,
    RecordingLocalDataPath NVARCHAR(260) NOT NULL DEFAULT '',
    IPCameraVideoStreamingMode INT NOT NULL DEFAULT 0
);

CREATE TABLE VideoFiles (
    FileID INT NOT NULL PRIMARY KEY,
    FileName NVARCHAR(260) NOT NULL,
    ServerID INT NOT NULL,
    CameraID INT NOT NULL,
    TotalFrames INT NOT NULL,
    StartTime DATETIME NOT NULL,
    EndTime DATETIME NOT NULL
);

-- Alarms and bookmarks (LogTypeID 8) in the recorded files.
CREATE TABLE VideoFilesLog (
    LogID INT NOT NULL PRIMARY KEY,
    FileID INT NOT NULL,
    oCameraID INT NOT NULL,
    oServerID INT NOT NULL,
    LogTypeID INT NOT NULL,
    StartFrame INT NOT NULL,
    KeyFrame INT NOT NULL,
    EndFrame INT NOT NULL,
    StartTime DATETIME NOT NULL,
    KeyTime DATETIME NOT NULL,
    EndTime DATETIME NOT NULL
);

CREATE TABLE System_Log (
    SystemLogID BIGINT NOT NULL PRIMARY KEY,
    ServerID INT NOT NULL,
    CameraID INT NOT NULL DEFAULT 0,
    ErrorCount INT NOT NULL DEFAULT 0,
    LogTime DATETIME NOT NULL,
    ApplicationID INT NOT NULL,
    LogType INT NOT NULL,
    Component NVARCHAR(100) NOT NULL,
    Line INT NOT NULL DEFAULT 0,
    LogMsg NVARCHAR(1000) NOT NULL
);

-- CameraList: comma-separated items: "row-cameraID", "{tour*n-cameraID*...*}", "{FILE:path}", "{URL:address}".
CREATE TABLE Layout (
    LayoutID INT NOT NULL PRIMARY KEY,
    ServerID INT NOT NULL,
    LayoutType INT NOT NULL,
    Name NVARCHAR(100) NOT NULL,
    Description NVARCHAR(200) NOT NULL DEFAULT '',
    CameraList NVARCHAR(2000) NOT NULL,
    LayoutDefault INT NOT NULL DEFAULT 0,
    SystemDefault INT NOT NULL DEFAULT 0,
    Priority INT NOT NULL DEFAULT 0
);

CREATE TABLE LayoutGroups (
    LayoutGroupID INT NOT NULL PRIMARY KEY,
    ServerID INT NOT NULL,
    Name NVARCHAR(100) NOT NULL
);

CREATE TABLE LayoutMapping (
    LayoutGroupID INT NOT NULL,
    LayoutID INT NOT NULL,
    PRIMARY KEY (LayoutGroupID, LayoutID)
);

-- Width/Height: the image's size in pixels; item positions iX/iY are in thousandths of it.
CREATE TABLE FM_FacilityMap (
    FaciMapID INT NOT NULL PRIMARY KEY,
    FacilityName NVARCHAR(100) NOT NULL,
    ServerID INT NOT NULL,
    Width INT NOT NULL,
    Height INT NOT NULL,
    MapData IMAGE NOT NULL,
    DisplayOrder INT NOT NULL DEFAULT 0
);

CREATE TABLE FM_FacilityMapItems (
    ItemID INT NOT NULL PRIMARY KEY,
    FaciMapID INT NOT NULL,
    LinkID INT NOT NULL,
    iLinkType INT NOT NULL,
    iX INT NOT NULL,
    iY INT NOT NULL,
    iDirection INT NOT NULL DEFAULT 0,
    iLength INT NOT NULL DEFAULT 0,
    strData NVARCHAR(200) NOT NULL DEFAULT '',
    Coordinates NVARCHAR(1000),
    DisplayOrder INT NOT NULL DEFAULT 0
);

CREATE TABLE Door (
    DoorID INT NOT NULL PRIMARY KEY,
    DoorDescription NVARCHAR(200) NOT NULL,
    ServerID INT NOT NULL,
    CameraID INT NOT NULL,
    DeviceAddressID NVARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE VITask (
    TaskID INT NOT NULL PRIMARY KEY,
    ServerID INT NOT NULL,
    Name NVARCHAR(100) NOT NULL,
    Enabled BIT NOT NULL DEFAULT 1,
    ConditionLogic INT NOT NULL DEFAULT 0
);

CREATE TABLE TaskAction (
    ActionID INT NOT NULL PRIMARY KEY,
    TaskID INT NOT NULL,
    Name NVARCHAR(100) NOT NULL,
    Type INT NOT NULL,
    Active BIT NOT NULL DEFAULT 1,
    RunOrder INT NOT NULL DEFAULT 0,
    IntParameter_1 INT NOT NULL DEFAULT 0,
    IntParameter_2 INT NOT NULL DEFAULT 0,
    IntParameter_3 INT NOT NULL DEFAULT 0,
    IntParameter_4 INT NOT NULL DEFAULT 0,
    IntParameter_5 INT NOT NULL DEFAULT 0,
    IntParameter_6 INT NOT NULL DEFAULT 0,
    StrParameter_1 NVARCHAR(500) NOT NULL DEFAULT '',
    StrParameter_2 NVARCHAR(500) NOT NULL DEFAULT '',
    StrParameter_3 NVARCHAR(500) NOT NULL DEFAULT ''
);

CREATE TABLE TaskCondition (
    ConditionID INT NOT NULL PRIMARY KEY,
    TaskID INT NOT NULL,
    Name NVARCHAR(100) NOT NULL,
    Type INT NOT NULL,
    Active BIT NOT NULL DEFAULT 1,
    IntParameter_1 INT NOT NULL DEFAULT 0,
    IntParameter_2 INT NOT NULL DEFAULT 0,
    IntParameter_3 INT NOT NULL DEFAULT 0,
    StrParameter_1 NVARCHAR(500) NOT NULL DEFAULT '',
    StrParameter_2 NVARCHAR(500) NOT NULL DEFAULT ''
);

-- Client tasks; TaskType 1 is a guard tour.
CREATE TABLE ClientTask (
    ClientTaskID INT NOT NULL PRIMARY KEY,
    ServerID INT NOT NULL,
    Name NVARCHAR(100) NOT NULL,
    TaskType INT NOT NULL,
    StartTime DATETIME,
    EndTime DATETIME,
    DestinationType INT NOT NULL DEFAULT 0,
    DestinationList NVARCHAR(1000) NOT NULL DEFAULT '',
    strParameter1 NVARCHAR(500) NOT NULL DEFAULT '',
    strParameter2 NVARCHAR(500) NOT NULL DEFAULT '',
    strParameter3 NVARCHAR(500) NOT NULL DEFAULT '',
    intParameter1 INT NOT NULL DEFAULT 0,
    intParameter2 INT NOT NULL DEFAULT 0,
    intParameter3 INT NOT NULL DEFAULT 0
);

-- Groups the library loads (CameraGroup, FacilityMapGroup, ServerGroup).
CREATE TABLE CameraGroups (ID INT NOT NULL PRIMARY KEY, Name NVARCHAR(100) NOT NULL);
CREATE TABLE ResourceGroups (ID INT NOT NULL PRIMARY KEY, Name NVARCHAR(100) NOT NULL);
CREATE TABLE FacilityMapGroups (ID INT NOT NULL PRIMARY KEY, Name NVARCHAR(100) NOT NULL);
CREATE TABLE ServerGroups (ID INT NOT NULL PRIMARY KEY, Name NVARCHAR(100) NOT NULL);

-- Users, groups and permissions (read through usp_Server_Get_User_Setup).
CREATE TABLE Customers (
    CustomerID INT NOT NULL PRIMARY KEY,
    CustomerName NVARCHAR(100) NOT NULL
);

-- Password holds Crypto-encrypted text.
CREATE TABLE Users (
    UserID INT NOT NULL PRIMARY KEY,
    CustomerID INT NOT NULL,
    UserName NVARCHAR(100) NOT NULL,
    Password NVARCHAR(200) NOT NULL,
    FullName NVARCHAR(200) NOT NULL DEFAULT '',
    Email NVARCHAR(200) NOT NULL DEFAULT '',
    IsActive BIT NOT NULL DEFAULT 1,
    IsAdmin BIT NOT NULL DEFAULT 0,
    FromActiveDirectory BIT NOT NULL DEFAULT 0,
    AD_Domain NVARCHAR(100) NOT NULL DEFAULT '',
    TaskEnabled BIT NOT NULL DEFAULT 0,
    CreatedDate DATETIME NOT NULL,
    CreatedBy NVARCHAR(100) NOT NULL DEFAULT '',
    LastAccessDate DATETIME,
    LastUpdatedDate DATETIME,
    LastUpdatedBy NVARCHAR(100) NOT NULL DEFAULT ''
);

CREATE TABLE UserGroups (
    GroupID INT NOT NULL PRIMARY KEY,
    CustomerID INT NOT NULL,
    GroupName NVARCHAR(100) NOT NULL,
    IsAdmin BIT NOT NULL DEFAULT 0,
    FromActiveDirectory BIT NOT NULL DEFAULT 0,
    AD_Domain NVARCHAR(100) NOT NULL DEFAULT '',
    TaskEnabled BIT NOT NULL DEFAULT 0,
    CreatedDate DATETIME NOT NULL,
    CreatedBy NVARCHAR(100) NOT NULL DEFAULT '',
    LastUpdatedDate DATETIME,
    LastUpdatedBy NVARCHAR(100) NOT NULL DEFAULT ''
);

-- Group membership of users.
CREATE TABLE UserAssignment (
    UserAssignmentID INT NOT NULL PRIMARY KEY,
    UserID INT NOT NULL,
    GroupID INT NOT NULL
);

-- Camera grants of a user (IsGroup 0) or a group (IsGroup 1).
CREATE TABLE CameraPermissions (
    PermissionID BIGINT NOT NULL PRIMARY KEY,
    UserOrGroup_ID BIGINT NOT NULL,
    IsGroup BIT NOT NULL,
    ServerID INT NOT NULL,
    CameraID INT NOT NULL,
    AllowViewing BIT NOT NULL DEFAULT 0,
    AllowPlayback BIT NOT NULL DEFAULT 0,
    AllowClip BIT NOT NULL DEFAULT 0,
    AllowPTZ BIT NOT NULL DEFAULT 0,
    AllowAudio BIT NOT NULL DEFAULT 0,
    CreatedDate DATETIME NOT NULL,
    CreatedBy NVARCHAR(100) NOT NULL DEFAULT ''
);

-- Grants on other resources (ResourceType 1 layout, 2 facility map).
CREATE TABLE UserResourcePermissions (
    UDR_PermissionID BIGINT NOT NULL PRIMARY KEY,
    UserOrGroup_ID BIGINT NOT NULL,
    IsGroup BIT NOT NULL,
    ResourceID INT NOT NULL,
    ResourceType INT NOT NULL,
    CreatedDate DATETIME NOT NULL,
    CreatedBy NVARCHAR(100) NOT NULL DEFAULT ''
);

-- Stored procedures: SQL Server SQL that SQLDB runs for a bare call "Name arg, ...";
-- Parameters is the list "@name type, ...", bound to the call's arguments in order.
CREATE TABLE StoredProcedures (
    Name NVARCHAR(128) NOT NULL PRIMARY KEY,
    Parameters NVARCHAR(1000) NOT NULL,
    Body TEXT NOT NULL
);
