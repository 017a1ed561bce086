-- Tables used by the taxi net-call server (Voice.ClassTaxiNetCallServer) and its managers:
-- ClassTaxiRunningInfoManager, ClassTaxiFeeSetManager, ClassTempGroupingManager, the driver-ack tmp table
-- watched by ClassMonitorDriverAckInfoTmpChange, and ClassTaxiVoiceCallRecordManger.
CREATE TABLE TaxiRunningInfo (
    sn int IDENTITY(1,1) PRIMARY KEY,
    terminalID nvarchar(50) NOT NULL DEFAULT '',
    vehicleNo nvarchar(50) NOT NULL DEFAULT '',
    beginDate datetime NOT NULL DEFAULT GETDATE(),
    endDate datetime NOT NULL DEFAULT GETDATE(),
    createDate datetime NOT NULL DEFAULT GETDATE(),
    startLng decimal(18, 6) NOT NULL DEFAULT 0,
    startLat decimal(18, 6) NOT NULL DEFAULT 0,
    endLng decimal(18, 6) NOT NULL DEFAULT 0,
    endLat decimal(18, 6) NOT NULL DEFAULT 0,
    startAddr nvarchar(200) NOT NULL DEFAULT '',
    endAddr nvarchar(200) NOT NULL DEFAULT '',
    countDistance decimal(18, 2) NOT NULL DEFAULT 0,
    loadOffDistance decimal(18, 2) NOT NULL DEFAULT 0,
    currentCarNumber int NOT NULL DEFAULT 0,
    extendFei decimal(18, 2) NOT NULL DEFAULT 0,
    tradeFei decimal(18, 2) NOT NULL DEFAULT 0,
    tradeType int NOT NULL DEFAULT 0,
    weiTimeSecond int NOT NULL DEFAULT 0,
    yingYunZheng nvarchar(50) NOT NULL DEFAULT '',
    yingYunID int NOT NULL DEFAULT 0,
    zhiGeZheng nvarchar(50) NOT NULL DEFAULT '',
    dianZhaoID int NOT NULL DEFAULT 0,
    pingJia int NOT NULL DEFAULT 0
)
GO
CREATE TABLE TaxiFeeSet (
    sn int IDENTITY(1,1) PRIMARY KEY,
    centersn int NOT NULL,
    dayStartPrice decimal(18, 2) NOT NULL DEFAULT 0,
    dayPrice decimal(18, 2) NOT NULL DEFAULT 0,
    dayGBPrice decimal(18, 2) NOT NULL DEFAULT 0,
    nightStartPrice decimal(18, 2) NOT NULL DEFAULT 0,
    nightPrice decimal(18, 2) NOT NULL DEFAULT 0,
    nightStartTime nvarchar(10) NOT NULL DEFAULT '2300',
    nightEndTime nvarchar(10) NOT NULL DEFAULT '0500',
    startDistance decimal(18, 2) NOT NULL DEFAULT 0,
    distance decimal(18, 2) NOT NULL DEFAULT 1
)
GO
CREATE TABLE TempGrouping (
    tempGroupID int NOT NULL,
    VehicleSN int NOT NULL
)
GO
CREATE TABLE TaxiDriverAckInfoTmp (
    sn int IDENTITY(1,1) PRIMARY KEY,
    ackTid nvarchar(50) NOT NULL DEFAULT '',
    ackVno nvarchar(50) NOT NULL DEFAULT '',
    ackDriverPhone nvarchar(50) NOT NULL DEFAULT '',
    callId int NOT NULL DEFAULT 0,
    companyID nvarchar(20) NOT NULL DEFAULT '',
    createDate datetime NOT NULL DEFAULT GETDATE(),
    callPhoneNum nvarchar(50) NOT NULL DEFAULT '',
    callSrc tinyint NOT NULL DEFAULT 0,
    ackLng float NOT NULL DEFAULT 0,
    ackLat float NOT NULL DEFAULT 0,
    oprState tinyint NOT NULL DEFAULT 0
)
GO
CREATE TABLE TaxiVoiceCallMsg (
    sn int IDENTITY(1,1) PRIMARY KEY,
    callPhone nvarchar(50) NOT NULL DEFAULT '',
    callID int NOT NULL DEFAULT 0,
    callDate datetime NOT NULL DEFAULT GETDATE(),
    callData varbinary(max) NULL,
    callResult bit NOT NULL DEFAULT 0,
    createDate datetime NOT NULL DEFAULT GETDATE(),
    callSrc tinyint NOT NULL DEFAULT 0,
    callChannel tinyint NOT NULL DEFAULT 0,
    companyID nvarchar(20) NOT NULL DEFAULT ''
)
GO
CREATE TABLE TaxiCallAckSms (
    sn int IDENTITY(1,1) PRIMARY KEY,
    callId int NOT NULL DEFAULT 0,
    callPhone nvarchar(50) NOT NULL DEFAULT '',
    ackVno nvarchar(50) NOT NULL DEFAULT '',
    ackDriverPhone nvarchar(50) NOT NULL DEFAULT '',
    sendSms nvarchar(500) NOT NULL DEFAULT '',
    ackTid nvarchar(50) NOT NULL DEFAULT '',
    companyName nvarchar(100) NOT NULL DEFAULT '',
    ackAddr nvarchar(200) NOT NULL DEFAULT '',
    createDate datetime NOT NULL DEFAULT GETDATE(),
    result tinyint NOT NULL DEFAULT 0,
    companyID nvarchar(20) NOT NULL DEFAULT ''
)
GO
