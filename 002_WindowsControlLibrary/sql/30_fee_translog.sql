-- Tables and procedures used by the fee, haul-log, order, price, WeChat, work-day and weather-recipient managers:
-- ClassTaxiFeiManager, ClassTaxiFeiRecordManager, ClassTaxiFeiRecordReportManager, ClassTransLogManager,
-- ClassTransLogDetailsManager, ClassTransOrdersManager, ClassTransPriceManager, ClassWeiXinManager,
-- ClassWorkDaySetManager and ZenriRen.ClassZenrirenWeatherAlertUserManager.
CREATE TABLE UserInfo (
    UserName nvarchar(50) NOT NULL,
    Centersn int NOT NULL,
    BelongsTo int NOT NULL DEFAULT 0
)
GO
CREATE TABLE _Grouping (
    CenterSN int NOT NULL,
    VehicleSN int NOT NULL,
    GroupID int NULL
)
GO
CREATE TABLE TaxiFei (
    TID nvarchar(50) NOT NULL PRIMARY KEY,
    companyId nvarchar(50) NULL,
    yuE decimal(18, 2) NOT NULL DEFAULT 0,
    operateUser nvarchar(50) NULL,
    oprDate datetime NOT NULL DEFAULT GETDATE(),
    oprIp nvarchar(50) NULL,
    ackCount int NOT NULL DEFAULT 0
)
GO
CREATE TABLE TaxiFeiRecord (
    id int IDENTITY(1,1) PRIMARY KEY,
    TID nvarchar(50) NOT NULL,
    companyId nvarchar(50) NULL,
    yuE decimal(18, 2) NOT NULL DEFAULT 0,
    operateUser nvarchar(50) NULL,
    oprDate datetime NOT NULL DEFAULT GETDATE(),
    oprIp nvarchar(50) NULL,
    fei decimal(18, 2) NOT NULL DEFAULT 0,
    feiType tinyint NOT NULL DEFAULT 0,
    addr nvarchar(200) NULL,
    callID int NOT NULL DEFAULT 0,
    callPhone nvarchar(50) NULL,
    driverPayStatus tinyint NOT NULL DEFAULT 0,
    passengerPayStatus tinyint NOT NULL DEFAULT 0
)
GO
CREATE TABLE transLog (
    sn int IDENTITY(1,1) PRIMARY KEY,
    vehicleNo nvarchar(50) NOT NULL,
    loadSite nvarchar(200) NULL,
    loadDate datetime NULL,
    unLoadSite nvarchar(200) NULL,
    unloadDate datetime NULL,
    materialName nvarchar(100) NULL,
    distance decimal(18, 2) NULL,
    weight decimal(18, 2) NULL,
    materialDensity decimal(18, 2) NULL,
    totalPrice decimal(18, 2) NULL,
    createDate datetime NOT NULL DEFAULT GETDATE(),
    loadLng decimal(12, 6) NULL,
    loadLat decimal(12, 6) NULL,
    unloadLng decimal(12, 6) NULL,
    unloadLat decimal(12, 6) NULL
)
GO
CREATE PROCEDURE transLogInsert
    @createDate datetime,
    @distance decimal(18, 2),
    @loadDate datetime,
    @loadSite nvarchar(200),
    @materialDensity decimal(18, 2),
    @materialName nvarchar(100),
    @totalPrice decimal(18, 2),
    @unloadDate datetime,
    @unLoadSite nvarchar(200),
    @vehicleNo nvarchar(50),
    @weight decimal(18, 2),
    @loadLng decimal(12, 6),
    @loadLat decimal(12, 6),
    @unloadLng decimal(12, 6),
    @unloadLat decimal(12, 6)
AS
BEGIN
    INSERT INTO transLog (vehicleNo, loadSite, loadDate, unLoadSite, unloadDate, materialName, distance, weight,
        materialDensity, totalPrice, createDate, loadLng, loadLat, unloadLng, unloadLat)
    VALUES (@vehicleNo, @loadSite, @loadDate, @unLoadSite, @unloadDate, @materialName, @distance, @weight,
        @materialDensity, @totalPrice, @createDate, @loadLng, @loadLat, @unloadLng, @unloadLat)
    RETURN SCOPE_IDENTITY()
END
GO
CREATE TABLE transLogDetails (
    sn int IDENTITY(1,1) PRIMARY KEY,
    transLogIndex int NOT NULL,
    zoneName nvarchar(200) NULL,
    inWeight decimal(18, 2) NULL,
    outWeight decimal(18, 2) NULL,
    inDate datetime NULL,
    outDate datetime NULL,
    inOil decimal(18, 2) NULL,
    outOil decimal(18, 2) NULL,
    createDate datetime NOT NULL DEFAULT GETDATE(),
    runIndex int NULL
)
GO
CREATE TABLE transOrders (
    sn int IDENTITY(1,1) PRIMARY KEY,
    vehicleNo nvarchar(50) NOT NULL,
    departAddr nvarchar(200) NULL,
    destAddr nvarchar(200) NULL,
    orderNo nvarchar(50) NOT NULL,
    createDate datetime NOT NULL DEFAULT GETDATE()
)
GO
CREATE TABLE transOrdersTemp (
    sn int IDENTITY(1,1) PRIMARY KEY,
    vehicleNo nvarchar(50) NOT NULL,
    departAddr nvarchar(200) NULL,
    destAddr nvarchar(200) NULL,
    orderNo nvarchar(50) NOT NULL,
    createDate datetime NOT NULL DEFAULT GETDATE(),
    oprState tinyint NOT NULL DEFAULT 0
)
GO
CREATE TABLE transPrice (
    sn int IDENTITY(1,1) PRIMARY KEY,
    materialName nvarchar(100) NOT NULL,
    materialPrice decimal(18, 2) NOT NULL DEFAULT 0,
    materialDensity decimal(18, 2) NOT NULL DEFAULT 0,
    fstKmPrice decimal(18, 2) NOT NULL DEFAULT 0,
    stepKmPrice decimal(18, 2) NOT NULL DEFAULT 0,
    maxKmLimit int NOT NULL DEFAULT 0,
    centersn int NOT NULL,
    createDate datetime NOT NULL DEFAULT GETDATE()
)
GO
CREATE TABLE weixinLog (
    sn int IDENTITY(1,1) PRIMARY KEY,
    weixin nvarchar(100) NOT NULL,
    actCode tinyint NOT NULL,
    tag nvarchar(200) NULL,
    server nvarchar(100) NULL,
    systemTime datetime NOT NULL DEFAULT GETDATE()
)
GO
CREATE TABLE weiXinUser (
    sn int IDENTITY(1,1) PRIMARY KEY,
    weixin nvarchar(100) NOT NULL,
    server nvarchar(100) NULL,
    userName nvarchar(50) NULL,
    pwd nvarchar(50) NULL,
    centersn int NOT NULL,
    createDate datetime NOT NULL DEFAULT GETDATE()
)
GO
CREATE TABLE WorkDaySet (
    Sn int IDENTITY(1,1) PRIMARY KEY,
    terminalid nvarchar(50) NOT NULL,
    workDay int NOT NULL,
    data varbinary(max) NULL,
    createDate datetime NOT NULL DEFAULT GETDATE()
)
GO
CREATE TABLE ZenrirenWeatherAlertUser (
    sn int IDENTITY(1,1) PRIMARY KEY,
    accountName nvarchar(50) NOT NULL,
    userRole tinyint NOT NULL,
    userName nvarchar(50) NULL,
    phone nvarchar(50) NULL
)
GO
