-- Tables and procedures used by ModulePublicFunction's jobs: InsertPlanetData (writePlanetData),
-- the GetAddr family (ClassAddrManager) and GetBestRoad (ClassHistoryRoadInfoManager).
CREATE TABLE PlanetData (
    VehicleSN int NOT NULL PRIMARY KEY,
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
CREATE PROCEDURE writePlanetData
    @VehicleSN int,
    @SystemTime datetime,
    @IsNavigation bit,
    @PlanetTime datetime,
    @Longitude decimal(12, 6),
    @Latitude decimal(12, 6),
    @Speed tinyint,
    @Direction smallint,
    @EnterArea bit,
    @LeaveArea bit,
    @AreaName nvarchar(500),
    @oil real,
    @BigLongitude decimal(12, 6),
    @mile real,
    @BigLatitude decimal(12, 6),
    @AreaOverSpeed bit,
    @OverSpeed bit,
    @Alert bit,
    @CutElectricity bit,
    @LowerVoltage bit,
    @ConnectedElectricity bit,
    @LoadedOn tinyint,
    @PowerOn tinyint,
    @temp real,
    @altitude smallint,
    @voltage real
AS
BEGIN
    IF EXISTS (SELECT VehicleSN FROM PlanetData WHERE VehicleSN = @VehicleSN)
        UPDATE PlanetData SET SystemTime = @SystemTime, IsNavigation = @IsNavigation, PlanetTime = @PlanetTime,
            Longitude = @Longitude, Latitude = @Latitude, Speed = @Speed, Direction = @Direction,
            EnterArea = @EnterArea, LeaveArea = @LeaveArea, AreaName = @AreaName, oil = @oil,
            BigLongitude = @BigLongitude, BigLatitude = @BigLatitude, mile = @mile,
            AreaOverSpeed = @AreaOverSpeed, OverSpeed = @OverSpeed, Alert = @Alert,
            CutElectricity = @CutElectricity, LowerVoltage = @LowerVoltage,
            ConnectedElectricity = @ConnectedElectricity, LoadedOn = @LoadedOn, PowerOn = @PowerOn,
            temp = @temp, altitude = @altitude, voltage = @voltage
        WHERE VehicleSN = @VehicleSN
    ELSE
        INSERT INTO PlanetData (VehicleSN, SystemTime, IsNavigation, PlanetTime, Longitude, Latitude, Speed, Direction,
            EnterArea, LeaveArea, AreaName, oil, BigLongitude, BigLatitude, mile, AreaOverSpeed, OverSpeed, Alert,
            CutElectricity, LowerVoltage, ConnectedElectricity, LoadedOn, PowerOn, temp, altitude, voltage)
        VALUES (@VehicleSN, @SystemTime, @IsNavigation, @PlanetTime, @Longitude, @Latitude, @Speed, @Direction,
            @EnterArea, @LeaveArea, @AreaName, @oil, @BigLongitude, @BigLatitude, @mile, @AreaOverSpeed, @OverSpeed, @Alert,
            @CutElectricity, @LowerVoltage, @ConnectedElectricity, @LoadedOn, @PowerOn, @temp, @altitude, @voltage)
    RETURN 0
END
GO
CREATE TABLE AddrInfo (
    sn int IDENTITY(1,1) PRIMARY KEY,
    lng decimal(12, 6) NOT NULL,
    lat decimal(12, 6) NOT NULL,
    addr nvarchar(200) NOT NULL DEFAULT ''
)
GO
CREATE TABLE HistoryRoadInfo (
    sn int IDENTITY(1,1) PRIMARY KEY,
    roadName nvarchar(200) NULL,
    departure nvarchar(200) NULL,
    destination nvarchar(200) NULL,
    distance float NULL,
    duration int NULL,
    startDate datetime NULL,
    endDate datetime NULL,
    createDate datetime NULL DEFAULT GETDATE(),
    roadPoints varbinary(max) NULL,
    terminalid nvarchar(50) NULL,
    vehicleno nvarchar(50) NULL,
    send_Company nvarchar(100) NULL,
    distanceInPrice float NULL,
    set_Price decimal(18, 2) NULL,
    goods_name nvarchar(200) NULL,
    goods_description nvarchar(500) NULL,
    details nvarchar(500) NULL,
    category_type int NULL,
    isBest int NOT NULL DEFAULT 0
)
GO
