-- Vehicles, groups and photos for PhotoTrackJobsTests.
INSERT INTO Vehicle (TerminalID, SimNO, VehicleNO) VALUES (N'T0001', N'13900000001', N'豫A10001')
INSERT INTO Vehicle (TerminalID, SimNO, VehicleNO) VALUES (N'T0002', N'13900000002', N'豫A10002')
INSERT INTO GroupInfo (GroupID, GroupName) VALUES (7, N'一车队')
INSERT INTO _Grouping (CenterSN, VehicleSN, GroupID) VALUES (1, 1, 7)
INSERT INTO _Grouping (CenterSN, VehicleSN, GroupID) VALUES (1, 2, 7)
INSERT INTO photos (VehicleSN, SystemTime, photo, cameraNo, mmType, mmFormat, mmSource) VALUES (1, '2026-11-02 08:00:00', 0x01, 1, 0, 0, 0)
INSERT INTO photos (VehicleSN, SystemTime, photo, cameraNo, mmType, mmFormat, mmSource) VALUES (1, '2026-11-02 09:00:00', 0x02, NULL, 0, 0, 1)
INSERT INTO photos (VehicleSN, SystemTime, photo, cameraNo, mmType, mmFormat, mmSource) VALUES (1, '2026-11-02 10:00:00', 0x03, 2, 0, 0, 2)
GO
