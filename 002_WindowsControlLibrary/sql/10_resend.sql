-- Tables read by the packing-list resend job (ResendFiveDataToLis) and ClassVehicleInfoManager.
CREATE TABLE Vehicle (
    VehicleSN int IDENTITY(1,1) PRIMARY KEY,
    TerminalID nvarchar(50) NOT NULL,
    ProductModel nvarchar(50) NULL,
    SimNO nvarchar(50) NULL,
    VehicleNO nvarchar(50) NULL,
    VehicleType int NULL,
    VehicleModel nvarchar(50) NULL,
    Owner nvarchar(200) NULL,
    OwnerAddress nvarchar(200) NULL,
    OwnerMobileTelephone nvarchar(50) NULL,
    OwnerPhone1 nvarchar(200) NULL,
    OwnerPhone2 nvarchar(50) NULL,
    OwnerPhone3 nvarchar(50) NULL,
    RegisterTime datetime NULL,
    EndServerTime datetime NULL,
    ServerCharge decimal(18, 2) NULL,
    QueryPWD nvarchar(50) NULL,
    EmptyCostOil decimal(18, 2) NULL,
    HalfCostOil decimal(18, 2) NULL,
    FullCostOil decimal(18, 2) NULL,
    VehicleEnableState bit NULL
)
GO
CREATE TABLE FiveData (
    ID int IDENTITY(1,1) PRIMARY KEY,
    Doc_Number nvarchar(50) NOT NULL,
    syncType tinyint NULL,
    currentState int NULL,
    oprMan nvarchar(50) NULL,
    beginImei nvarchar(50) NULL,
    Carrier_Name nvarchar(100) NULL,
    Carrier_Number nvarchar(50) NULL,
    Driver_Name nvarchar(50) NULL,
    Driver_Phone nvarchar(50) NULL,
    Car_Card_Number nvarchar(50) NULL,
    Gps_Num nvarchar(50) NULL,
    unload_id int NULL,
    UNLOAD_DESC nvarchar(100) NULL,
    UNLOAD_TYPE nvarchar(100) NULL
)
GO
CREATE TABLE FiveDetailData (
    ID int IDENTITY(1,1) PRIMARY KEY,
    Five_Id int NOT NULL,
    Line_Id nvarchar(50) NOT NULL
)
GO
CREATE TABLE ZenriRenTransitCategory (
    sn int IDENTITY(1,1) PRIMARY KEY,
    Line_Id nvarchar(50) NOT NULL,
    OutTransitCarrier nvarchar(100) NULL,
    OutTransitImei nvarchar(50) NULL,
    OutTransitVehicleNo nvarchar(50) NULL,
    OutTransitTerminalid nvarchar(50) NULL,
    OutTransitMan nvarchar(50) NULL
)
GO
CREATE TABLE ZenriRenCarrier (
    sn int IDENTITY(1,1) PRIMARY KEY,
    carrier_name nvarchar(100) NOT NULL,
    carrier_num nvarchar(50) NULL
)
GO
CREATE TABLE ZenriRenTransitReceiveParty (
    unload_id int PRIMARY KEY,
    UNLOAD_DESC nvarchar(100) NOT NULL
)
GO
