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
