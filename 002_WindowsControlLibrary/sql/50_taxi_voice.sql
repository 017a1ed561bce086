-- Tables read and written by the taxi voice-dispatch unit (Voice.ClassTaxiVoiceManager and its managers).
CREATE TABLE zipcode (
    sn int IDENTITY(1,1) PRIMARY KEY,
    zipCode nvarchar(20) NOT NULL DEFAULT '',
    cityName nvarchar(50) NOT NULL DEFAULT '',
    regionName nvarchar(50) NOT NULL DEFAULT ''
)
GO
CREATE TABLE taxicompanyinfo (
    sn int IDENTITY(1,1) PRIMARY KEY,
    companyID nvarchar(20) NOT NULL,
    centersn int NOT NULL DEFAULT 0,
    companyName nvarchar(100) NOT NULL DEFAULT '',
    shortName nvarchar(50) NOT NULL DEFAULT '',
    servicePhone nvarchar(50) NOT NULL DEFAULT '',
    servicePhone2 nvarchar(50) NOT NULL DEFAULT '',
    addr nvarchar(200) NOT NULL DEFAULT '',
    contactMan nvarchar(50) NOT NULL DEFAULT '',
    contactManPhone nvarchar(50) NOT NULL DEFAULT '',
    fei float NOT NULL DEFAULT 0,
    isSendSms bit NOT NULL DEFAULT 0,
    isEnable bit NOT NULL DEFAULT 1,
    isEnableLoadOffAccept bit NOT NULL DEFAULT 0,
    isLoadOnReverse bit NOT NULL DEFAULT 0,
    beginDate datetime NOT NULL DEFAULT GETDATE(),
    endDate datetime NOT NULL DEFAULT GETDATE(),
    createDate datetime NOT NULL DEFAULT GETDATE(),
    updateDate datetime NOT NULL DEFAULT GETDATE(),
    taxiCallMode tinyint NOT NULL DEFAULT 0,
    payMode tinyint NOT NULL DEFAULT 0,
    microMsgLink nvarchar(200) NOT NULL DEFAULT '',
    aliPayLink nvarchar(200) NOT NULL DEFAULT ''
)
GO
CREATE TABLE taxiCallMsg (
    sn int IDENTITY(1,1) PRIMARY KEY,
    callID int NOT NULL DEFAULT -1,
    callDate datetime NOT NULL DEFAULT GETDATE(),
    callSrc tinyint NOT NULL DEFAULT 0,
    createDate datetime NOT NULL DEFAULT GETDATE(),
    callType tinyint NOT NULL DEFAULT 0,
    callPhone nvarchar(50) NOT NULL DEFAULT '',
    callContent nvarchar(200) NOT NULL DEFAULT '',
    depLng float NOT NULL DEFAULT 0,
    depLat float NOT NULL DEFAULT 0,
    depAddr nvarchar(200) NOT NULL DEFAULT '',
    destLng float NOT NULL DEFAULT 0,
    destLat float NOT NULL DEFAULT 0,
    destAddr nvarchar(200) NOT NULL DEFAULT '',
    companyId nvarchar(20) NOT NULL DEFAULT '',
    ackDate datetime NOT NULL DEFAULT GETDATE(),
    isAcked tinyint NOT NULL DEFAULT 0,
    ackVno nvarchar(50) NOT NULL DEFAULT '',
    ackPhone nvarchar(50) NOT NULL DEFAULT '',
    yuYueDate datetime NOT NULL DEFAULT GETDATE(),
    personCount int NOT NULL DEFAULT 0,
    xiaoFei float NOT NULL DEFAULT 0
)
GO
CREATE TABLE TaxiCallPhoneBlack (
    id int IDENTITY(1,1) PRIMARY KEY,
    tel nvarchar(50) NOT NULL,
    createDate datetime NOT NULL DEFAULT GETDATE(),
    oprUser int NOT NULL DEFAULT 0,
    reason nvarchar(200) NOT NULL DEFAULT ''
)
GO
CREATE TABLE TaxiDriverAckInfo (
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
    ackLat float NOT NULL DEFAULT 0
)
GO
CREATE TABLE ZenrirenYujingSms (
    id int IDENTITY(1,1) PRIMARY KEY,
    createDate datetime NOT NULL DEFAULT GETDATE(),
    Doc_Number nvarchar(50) NOT NULL DEFAULT '',
    yuJingSite nvarchar(50) NOT NULL DEFAULT '',
    yuJingContent nvarchar(500) NOT NULL DEFAULT '',
    rcvPhone nvarchar(50) NOT NULL DEFAULT '',
    userName nvarchar(50) NOT NULL DEFAULT '',
    userRole int NOT NULL DEFAULT 0
)
GO
CREATE TABLE TaxiZone (
    sn int IDENTITY(1,1) PRIMARY KEY,
    centersn int NOT NULL DEFAULT 0,
    companyID nvarchar(20) NOT NULL DEFAULT '',
    infoName nvarchar(100) NOT NULL DEFAULT '',
    points nvarchar(max) NOT NULL DEFAULT '[]'
)
GO
