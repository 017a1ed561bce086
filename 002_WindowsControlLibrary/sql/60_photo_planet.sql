-- Tables read and written by ClassPhotoManager (photos, one table a month) and ClassPlanetDataManager.
CREATE TABLE photos (
    photoindex int IDENTITY(1,1) PRIMARY KEY,
    VehicleSN int NOT NULL,
    SystemTime datetime NOT NULL,
    photo varbinary(max) NULL,
    longititude float NULL,
    latitude float NULL,
    speed float NULL,
    cameraNo int NULL,
    mmType tinyint NULL,
    mmFormat tinyint NULL,
    mmSource tinyint NULL
)
GO
CREATE TABLE photos01 (
    photoindex int IDENTITY(1,1) PRIMARY KEY,
    VehicleSN int NOT NULL,
    SystemTime datetime NOT NULL,
    photo varbinary(max) NULL,
    longititude float NULL,
    latitude float NULL,
    speed float NULL,
    cameraNo int NULL,
    mmType tinyint NULL,
    mmFormat tinyint NULL,
    mmSource tinyint NULL
)
GO
CREATE TABLE photos02 (
    photoindex int IDENTITY(1,1) PRIMARY KEY,
    VehicleSN int NOT NULL,
    SystemTime datetime NOT NULL,
    photo varbinary(max) NULL,
    longititude float NULL,
    latitude float NULL,
    speed float NULL,
    cameraNo int NULL,
    mmType tinyint NULL,
    mmFormat tinyint NULL,
    mmSource tinyint NULL
)
GO
CREATE TABLE photos03 (
    photoindex int IDENTITY(1,1) PRIMARY KEY,
    VehicleSN int NOT NULL,
    SystemTime datetime NOT NULL,
    photo varbinary(max) NULL,
    longititude float NULL,
    latitude float NULL,
    speed float NULL,
    cameraNo int NULL,
    mmType tinyint NULL,
    mmFormat tinyint NULL,
    mmSource tinyint NULL
)
GO
CREATE TABLE photos04 (
    photoindex int IDENTITY(1,1) PRIMARY KEY,
    VehicleSN int NOT NULL,
    SystemTime datetime NOT NULL,
    photo varbinary(max) NULL,
    longititude float NULL,
    latitude float NULL,
    speed float NULL,
    cameraNo int NULL,
    mmType tinyint NULL,
    mmFormat tinyint NULL,
    mmSource tinyint NULL
)
GO
CREATE TABLE photos05 (
    photoindex int IDENTITY(1,1) PRIMARY KEY,
    VehicleSN int NOT NULL,
    SystemTime datetime NOT NULL,
    photo varbinary(max) NULL,
    longititude float NULL,
    latitude float NULL,
    speed float NULL,
    cameraNo int NULL,
    mmType tinyint NULL,
    mmFormat tinyint NULL,
    mmSource tinyint NULL
)
GO
CREATE TABLE photos06 (
    photoindex int IDENTITY(1,1) PRIMARY KEY,
    VehicleSN int NOT NULL,
    SystemTime datetime NOT NULL,
    photo varbinary(max) NULL,
    longititude float NULL,
    latitude float NULL,
    speed float NULL,
    cameraNo int NULL,
    mmType tinyint NULL,
    mmFormat tinyint NULL,
    mmSource tinyint NULL
)
GO
CREATE TABLE photos07 (
    photoindex int IDENTITY(1,1) PRIMARY KEY,
    VehicleSN int NOT NULL,
    SystemTime datetime NOT NULL,
    photo varbinary(max) NULL,
    longititude float NULL,
    latitude float NULL,
    speed float NULL,
    cameraNo int NULL,
    mmType tinyint NULL,
    mmFormat tinyint NULL,
    mmSource tinyint NULL
)
GO
CREATE TABLE photos08 (
    photoindex int IDENTITY(1,1) PRIMARY KEY,
    VehicleSN int NOT NULL,
    SystemTime datetime NOT NULL,
    photo varbinary(max) NULL,
    longititude float NULL,
    latitude float NULL,
    speed float NULL,
    cameraNo int NULL,
    mmType tinyint NULL,
    mmFormat tinyint NULL,
    mmSource tinyint NULL
)
GO
CREATE TABLE photos09 (
    photoindex int IDENTITY(1,1) PRIMARY KEY,
    VehicleSN int NOT NULL,
    SystemTime datetime NOT NULL,
    photo varbinary(max) NULL,
    longititude float NULL,
    latitude float NULL,
    speed float NULL,
    cameraNo int NULL,
    mmType tinyint NULL,
    mmFormat tinyint NULL,
    mmSource tinyint NULL
)
GO
CREATE TABLE photos10 (
    photoindex int IDENTITY(1,1) PRIMARY KEY,
    VehicleSN int NOT NULL,
    SystemTime datetime NOT NULL,
    photo varbinary(max) NULL,
    longititude float NULL,
    latitude float NULL,
    speed float NULL,
    cameraNo int NULL,
    mmType tinyint NULL,
    mmFormat tinyint NULL,
    mmSource tinyint NULL
)
GO
CREATE TABLE photos11 (
    photoindex int IDENTITY(1,1) PRIMARY KEY,
    VehicleSN int NOT NULL,
    SystemTime datetime NOT NULL,
    photo varbinary(max) NULL,
    longititude float NULL,
    latitude float NULL,
    speed float NULL,
    cameraNo int NULL,
    mmType tinyint NULL,
    mmFormat tinyint NULL,
    mmSource tinyint NULL
)
GO
CREATE TABLE photos12 (
    photoindex int IDENTITY(1,1) PRIMARY KEY,
    VehicleSN int NOT NULL,
    SystemTime datetime NOT NULL,
    photo varbinary(max) NULL,
    longititude float NULL,
    latitude float NULL,
    speed float NULL,
    cameraNo int NULL,
    mmType tinyint NULL,
    mmFormat tinyint NULL,
    mmSource tinyint NULL
)
GO
CREATE TABLE GroupInfo (
    GroupID int NOT NULL PRIMARY KEY,
    GroupName nvarchar(50) NULL
)
GO
CREATE TABLE planetdata01 (
    VehicleSN int NOT NULL,
    SystemTime datetime NULL,
    IsNavigation bit NULL,
    PlanetTime datetime NULL,
    Longitude decimal(12, 6) NULL,
    Latitude decimal(12, 6) NULL,
    Speed tinyint NULL,
    Direction smallint NULL,
    EnterArea bit NULL,
    LeaveArea bit NULL,
    AreaName nvarchar(500) NULL,
    oil real NULL,
    BigLongitude decimal(12, 6) NULL,
    BigLatitude decimal(12, 6) NULL,
    mile real NULL,
    AreaOverSpeed bit NULL,
    OverSpeed bit NULL,
    Alert bit NULL,
    CutElectricity bit NULL,
    LowerVoltage bit NULL,
    ConnectedElectricity bit NULL,
    LoadedOn tinyint NULL,
    PowerOn tinyint NULL,
    temp real NULL,
    altitude smallint NULL,
    voltage real NULL
)
GO
CREATE TABLE planetdata02 (
    VehicleSN int NOT NULL,
    SystemTime datetime NULL,
    IsNavigation bit NULL,
    PlanetTime datetime NULL,
    Longitude decimal(12, 6) NULL,
    Latitude decimal(12, 6) NULL,
    Speed tinyint NULL,
    Direction smallint NULL,
    EnterArea bit NULL,
    LeaveArea bit NULL,
    AreaName nvarchar(500) NULL,
    oil real NULL,
    BigLongitude decimal(12, 6) NULL,
    BigLatitude decimal(12, 6) NULL,
    mile real NULL,
    AreaOverSpeed bit NULL,
    OverSpeed bit NULL,
    Alert bit NULL,
    CutElectricity bit NULL,
    LowerVoltage bit NULL,
    ConnectedElectricity bit NULL,
    LoadedOn tinyint NULL,
    PowerOn tinyint NULL,
    temp real NULL,
    altitude smallint NULL,
    voltage real NULL
)
GO
CREATE TABLE planetdata03 (
    VehicleSN int NOT NULL,
    SystemTime datetime NULL,
    IsNavigation bit NULL,
    PlanetTime datetime NULL,
    Longitude decimal(12, 6) NULL,
    Latitude decimal(12, 6) NULL,
    Speed tinyint NULL,
    Direction smallint NULL,
    EnterArea bit NULL,
    LeaveArea bit NULL,
    AreaName nvarchar(500) NULL,
    oil real NULL,
    BigLongitude decimal(12, 6) NULL,
    BigLatitude decimal(12, 6) NULL,
    mile real NULL,
    AreaOverSpeed bit NULL,
    OverSpeed bit NULL,
    Alert bit NULL,
    CutElectricity bit NULL,
    LowerVoltage bit NULL,
    ConnectedElectricity bit NULL,
    LoadedOn tinyint NULL,
    PowerOn tinyint NULL,
    temp real NULL,
    altitude smallint NULL,
    voltage real NULL
)
GO
CREATE TABLE planetdata04 (
    VehicleSN int NOT NULL,
    SystemTime datetime NULL,
    IsNavigation bit NULL,
    PlanetTime datetime NULL,
    Longitude decimal(12, 6) NULL,
    Latitude decimal(12, 6) NULL,
    Speed tinyint NULL,
    Direction smallint NULL,
    EnterArea bit NULL,
    LeaveArea bit NULL,
    AreaName nvarchar(500) NULL,
    oil real NULL,
    BigLongitude decimal(12, 6) NULL,
    BigLatitude decimal(12, 6) NULL,
    mile real NULL,
    AreaOverSpeed bit NULL,
    OverSpeed bit NULL,
    Alert bit NULL,
    CutElectricity bit NULL,
    LowerVoltage bit NULL,
    ConnectedElectricity bit NULL,
    LoadedOn tinyint NULL,
    PowerOn tinyint NULL,
    temp real NULL,
    altitude smallint NULL,
    voltage real NULL
)
GO
CREATE TABLE planetdata05 (
    VehicleSN int NOT NULL,
    SystemTime datetime NULL,
    IsNavigation bit NULL,
    PlanetTime datetime NULL,
    Longitude decimal(12, 6) NULL,
    Latitude decimal(12, 6) NULL,
    Speed tinyint NULL,
    Direction smallint NULL,
    EnterArea bit NULL,
    LeaveArea bit NULL,
    AreaName nvarchar(500) NULL,
    oil real NULL,
    BigLongitude decimal(12, 6) NULL,
    BigLatitude decimal(12, 6) NULL,
    mile real NULL,
    AreaOverSpeed bit NULL,
    OverSpeed bit NULL,
    Alert bit NULL,
    CutElectricity bit NULL,
    LowerVoltage bit NULL,
    ConnectedElectricity bit NULL,
    LoadedOn tinyint NULL,
    PowerOn tinyint NULL,
    temp real NULL,
    altitude smallint NULL,
    voltage real NULL
)
GO
CREATE TABLE planetdata06 (
    VehicleSN int NOT NULL,
    SystemTime datetime NULL,
    IsNavigation bit NULL,
    PlanetTime datetime NULL,
    Longitude decimal(12, 6) NULL,
    Latitude decimal(12, 6) NULL,
    Speed tinyint NULL,
    Direction smallint NULL,
    EnterArea bit NULL,
    LeaveArea bit NULL,
    AreaName nvarchar(500) NULL,
    oil real NULL,
    BigLongitude decimal(12, 6) NULL,
    BigLatitude decimal(12, 6) NULL,
    mile real NULL,
    AreaOverSpeed bit NULL,
    OverSpeed bit NULL,
    Alert bit NULL,
    CutElectricity bit NULL,
    LowerVoltage bit NULL,
    ConnectedElectricity bit NULL,
    LoadedOn tinyint NULL,
    PowerOn tinyint NULL,
    temp real NULL,
    altitude smallint NULL,
    voltage real NULL
)
GO
CREATE TABLE planetdata07 (
    VehicleSN int NOT NULL,
    SystemTime datetime NULL,
    IsNavigation bit NULL,
    PlanetTime datetime NULL,
    Longitude decimal(12, 6) NULL,
    Latitude decimal(12, 6) NULL,
    Speed tinyint NULL,
    Direction smallint NULL,
    EnterArea bit NULL,
    LeaveArea bit NULL,
    AreaName nvarchar(500) NULL,
    oil real NULL,
    BigLongitude decimal(12, 6) NULL,
    BigLatitude decimal(12, 6) NULL,
    mile real NULL,
    AreaOverSpeed bit NULL,
    OverSpeed bit NULL,
    Alert bit NULL,
    CutElectricity bit NULL,
    LowerVoltage bit NULL,
    ConnectedElectricity bit NULL,
    LoadedOn tinyint NULL,
    PowerOn tinyint NULL,
    temp real NULL,
    altitude smallint NULL,
    voltage real NULL
)
GO
CREATE TABLE planetdata08 (
    VehicleSN int NOT NULL,
    SystemTime datetime NULL,
    IsNavigation bit NULL,
    PlanetTime datetime NULL,
    Longitude decimal(12, 6) NULL,
    Latitude decimal(12, 6) NULL,
    Speed tinyint NULL,
    Direction smallint NULL,
    EnterArea bit NULL,
    LeaveArea bit NULL,
    AreaName nvarchar(500) NULL,
    oil real NULL,
    BigLongitude decimal(12, 6) NULL,
    BigLatitude decimal(12, 6) NULL,
    mile real NULL,
    AreaOverSpeed bit NULL,
    OverSpeed bit NULL,
    Alert bit NULL,
    CutElectricity bit NULL,
    LowerVoltage bit NULL,
    ConnectedElectricity bit NULL,
    LoadedOn tinyint NULL,
    PowerOn tinyint NULL,
    temp real NULL,
    altitude smallint NULL,
    voltage real NULL
)
GO
CREATE TABLE planetdata09 (
    VehicleSN int NOT NULL,
    SystemTime datetime NULL,
    IsNavigation bit NULL,
    PlanetTime datetime NULL,
    Longitude decimal(12, 6) NULL,
    Latitude decimal(12, 6) NULL,
    Speed tinyint NULL,
    Direction smallint NULL,
    EnterArea bit NULL,
    LeaveArea bit NULL,
    AreaName nvarchar(500) NULL,
    oil real NULL,
    BigLongitude decimal(12, 6) NULL,
    BigLatitude decimal(12, 6) NULL,
    mile real NULL,
    AreaOverSpeed bit NULL,
    OverSpeed bit NULL,
    Alert bit NULL,
    CutElectricity bit NULL,
    LowerVoltage bit NULL,
    ConnectedElectricity bit NULL,
    LoadedOn tinyint NULL,
    PowerOn tinyint NULL,
    temp real NULL,
    altitude smallint NULL,
    voltage real NULL
)
GO
CREATE TABLE planetdata10 (
    VehicleSN int NOT NULL,
    SystemTime datetime NULL,
    IsNavigation bit NULL,
    PlanetTime datetime NULL,
    Longitude decimal(12, 6) NULL,
    Latitude decimal(12, 6) NULL,
    Speed tinyint NULL,
    Direction smallint NULL,
    EnterArea bit NULL,
    LeaveArea bit NULL,
    AreaName nvarchar(500) NULL,
    oil real NULL,
    BigLongitude decimal(12, 6) NULL,
    BigLatitude decimal(12, 6) NULL,
    mile real NULL,
    AreaOverSpeed bit NULL,
    OverSpeed bit NULL,
    Alert bit NULL,
    CutElectricity bit NULL,
    LowerVoltage bit NULL,
    ConnectedElectricity bit NULL,
    LoadedOn tinyint NULL,
    PowerOn tinyint NULL,
    temp real NULL,
    altitude smallint NULL,
    voltage real NULL
)
GO
CREATE TABLE planetdata11 (
    VehicleSN int NOT NULL,
    SystemTime datetime NULL,
    IsNavigation bit NULL,
    PlanetTime datetime NULL,
    Longitude decimal(12, 6) NULL,
    Latitude decimal(12, 6) NULL,
    Speed tinyint NULL,
    Direction smallint NULL,
    EnterArea bit NULL,
    LeaveArea bit NULL,
    AreaName nvarchar(500) NULL,
    oil real NULL,
    BigLongitude decimal(12, 6) NULL,
    BigLatitude decimal(12, 6) NULL,
    mile real NULL,
    AreaOverSpeed bit NULL,
    OverSpeed bit NULL,
    Alert bit NULL,
    CutElectricity bit NULL,
    LowerVoltage bit NULL,
    ConnectedElectricity bit NULL,
    LoadedOn tinyint NULL,
    PowerOn tinyint NULL,
    temp real NULL,
    altitude smallint NULL,
    voltage real NULL
)
GO
CREATE TABLE planetdata12 (
    VehicleSN int NOT NULL,
    SystemTime datetime NULL,
    IsNavigation bit NULL,
    PlanetTime datetime NULL,
    Longitude decimal(12, 6) NULL,
    Latitude decimal(12, 6) NULL,
    Speed tinyint NULL,
    Direction smallint NULL,
    EnterArea bit NULL,
    LeaveArea bit NULL,
    AreaName nvarchar(500) NULL,
    oil real NULL,
    BigLongitude decimal(12, 6) NULL,
    BigLatitude decimal(12, 6) NULL,
    mile real NULL,
    AreaOverSpeed bit NULL,
    OverSpeed bit NULL,
    Alert bit NULL,
    CutElectricity bit NULL,
    LowerVoltage bit NULL,
    ConnectedElectricity bit NULL,
    LoadedOn tinyint NULL,
    PowerOn tinyint NULL,
    temp real NULL,
    altitude smallint NULL,
    voltage real NULL
)
GO
CREATE TABLE taxiCallUserinfo (
    phone nvarchar(50) NOT NULL,
    userType int NULL,
    companyID nvarchar(20) NOT NULL DEFAULT '',
    reviewStatus tinyint NOT NULL DEFAULT 0,
    userName nvarchar(50) NOT NULL DEFAULT '',
    vno nvarchar(50) NOT NULL DEFAULT ''
)
GO
CREATE PROCEDURE GetOfflineVehicleReportByCentersn
    @centersn int
AS
BEGIN
    SELECT Vehicle.* FROM Vehicle INNER JOIN _Grouping ON Vehicle.VehicleSN = _Grouping.VehicleSN
        LEFT JOIN PlanetData ON Vehicle.VehicleSN = PlanetData.VehicleSN
    WHERE _Grouping.CenterSN = @centersn AND (PlanetData.SystemTime IS NULL OR DATEDIFF(day, PlanetData.SystemTime, GETDATE()) > 0)
    ORDER BY Vehicle.VehicleSN
END
GO
CREATE PROCEDURE GetOnlineVehicleReportByCentersn
    @centersn int
AS
BEGIN
    SELECT PlanetData.*, Vehicle.TerminalID, Vehicle.VehicleNO FROM PlanetData INNER JOIN Vehicle ON PlanetData.VehicleSN = Vehicle.VehicleSN
        INNER JOIN _Grouping ON Vehicle.VehicleSN = _Grouping.VehicleSN
    WHERE _Grouping.CenterSN = @centersn AND DATEDIFF(day, PlanetData.SystemTime, GETDATE()) = 0
    ORDER BY Vehicle.VehicleSN
END
GO
CREATE PROCEDURE GetLastPlanetDataWithVNOByUsername
    @userName nvarchar(50)
AS
BEGIN
    SELECT PlanetData.*, Vehicle.VehicleNO, Vehicle.TerminalID FROM PlanetData INNER JOIN Vehicle ON PlanetData.VehicleSN = Vehicle.VehicleSN
        INNER JOIN _Grouping ON Vehicle.VehicleSN = _Grouping.VehicleSN INNER JOIN UserInfo ON _Grouping.CenterSN = UserInfo.Centersn
    WHERE UserInfo.UserName = @userName
    ORDER BY Vehicle.VehicleSN
END
GO
CREATE PROCEDURE GetLastPlanetDataWithVNO
    @csn int
AS
BEGIN
    SELECT PlanetData.*, Vehicle.VehicleNO, Vehicle.TerminalID FROM PlanetData INNER JOIN Vehicle ON PlanetData.VehicleSN = Vehicle.VehicleSN
        INNER JOIN _Grouping ON Vehicle.VehicleSN = _Grouping.VehicleSN
    WHERE _Grouping.CenterSN = @csn
    ORDER BY Vehicle.VehicleSN
END
GO
CREATE PROCEDURE GetLastPlanetData
    @csn int
AS
BEGIN
    SELECT PlanetData.* FROM PlanetData INNER JOIN _Grouping ON PlanetData.VehicleSN = _Grouping.VehicleSN
    WHERE _Grouping.CenterSN = @csn
    ORDER BY PlanetData.VehicleSN
END
GO
