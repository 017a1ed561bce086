-- Tables used by the approval-flow, health, highway, sensor, fuel-curve and shared-point managers
-- (CarApplyInfoManager, ClassHealthInfoManager, ClassHighWay, ClassOcSensorConfigManager,
-- ClassOilOmManager, ClassSharePointManager).
CREATE TABLE CAR_APPLY_FLOW (
    FLOW_ID nvarchar(50) NOT NULL PRIMARY KEY,
    FLOW_NAME nvarchar(100) NULL,
    LEADER_ORG_CODE nvarchar(50) NULL,
    LEADER_ORG_NAME nvarchar(100) NULL,
    LIMIT_DAYS int NULL,
    CREATE_TIME datetime NULL,
    DESCRIPTION nvarchar(500) NULL
)
GO
CREATE TABLE healthinfo (
    sn int IDENTITY(1,1) PRIMARY KEY,
    terminalid nvarchar(50) NOT NULL,
    healthId int NOT NULL,
    healthInfo nvarchar(500) NULL,
    createDate datetime NULL DEFAULT GETDATE(),
    humanName nvarchar(50) NULL
)
GO
CREATE TABLE HighWayInfo (
    sn int IDENTITY(1,1) PRIMARY KEY,
    highwayInfo nvarchar(max) NULL,
    createDate datetime NULL DEFAULT GETDATE()
)
GO
CREATE TABLE OcSensorConfig (
    sn int IDENTITY(1,1) PRIMARY KEY,
    sensorID int NOT NULL,
    terminalID nvarchar(50) NOT NULL,
    displayName nvarchar(100) NULL,
    installPos nvarchar(100) NULL,
    createDate datetime NULL DEFAULT GETDATE(),
    sensorType tinyint NOT NULL
)
GO
CREATE TABLE OcSensorConfigTmp (
    sn int IDENTITY(1,1) PRIMARY KEY,
    sensorID int NOT NULL,
    terminalID nvarchar(50) NOT NULL,
    displayName nvarchar(100) NULL,
    installPos nvarchar(100) NULL,
    createDate datetime NULL DEFAULT GETDATE(),
    sensorType tinyint NOT NULL,
    oprState tinyint NOT NULL
)
GO
CREATE TABLE OilOmType (
    sn int IDENTITY(1,1) PRIMARY KEY,
    vehicleType nvarchar(50) NOT NULL,
    oilOm nvarchar(max) NULL,
    oilOm1 nvarchar(max) NULL,
    sensorType tinyint NOT NULL DEFAULT 0
)
GO
CREATE TABLE OilOm (
    sn int IDENTITY(1,1) PRIMARY KEY,
    vsn int NOT NULL,
    oilOm nvarchar(max) NULL,
    VehicleType nvarchar(50) NULL,
    sensorType tinyint NOT NULL DEFAULT 0,
    createDate datetime NULL DEFAULT GETDATE()
)
GO
CREATE TABLE oilOmTmp (
    sn int IDENTITY(1,1) PRIMARY KEY,
    vsn int NOT NULL,
    oilOm nvarchar(max) NULL,
    oprState tinyint NOT NULL,
    sensorType tinyint NOT NULL DEFAULT 0
)
GO
CREATE TABLE SharePoint (
    sn int IDENTITY(1,1) PRIMARY KEY,
    memo nvarchar(200) NULL,
    shareMan int NOT NULL,
    tidList nvarchar(max) NULL,
    lat float NULL,
    lng float NULL,
    groupName nvarchar(100) NULL,
    createDate datetime NULL DEFAULT GETDATE()
)
GO
