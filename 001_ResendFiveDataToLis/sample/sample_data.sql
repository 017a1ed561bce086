-- A small data set for trying the resend program against the SQL Server stand-in.
INSERT INTO Vehicle (TerminalID, ProductModel, SimNO, VehicleNO, VehicleType, VehicleModel, Owner, OwnerAddress, OwnerMobileTelephone, OwnerPhone1, OwnerPhone2, OwnerPhone3, RegisterTime, EndServerTime, ServerCharge, QueryPWD, EmptyCostOil, HalfCostOil, FullCostOil, VehicleEnableState)
VALUES ('860000000000001', 'M1', '13900000001', '豫A12345', 0, 'V1', '张三*True*未知*未知*', '郑州', '13900000001', '0*a@b.c*450000*王师傅*13800000001*李师傅*13800000002', '', '', '2026-01-01 08:00:00', '2027-12-31 00:00:00', 0, '111111', 1, 1, 1, 'true')
GO
INSERT INTO Vehicle (TerminalID, ProductModel, SimNO, VehicleNO, VehicleType, VehicleModel, Owner, OwnerAddress, OwnerMobileTelephone, OwnerPhone1, OwnerPhone2, OwnerPhone3, RegisterTime, EndServerTime, ServerCharge, QueryPWD, EmptyCostOil, HalfCostOil, FullCostOil, VehicleEnableState)
VALUES ('860000000000002', 'M1', '13900000002', '豫B67890', 0, 'V1', '李四*True*未知*未知*', '开封', '13900000002', '0*c@d.e*475000*赵师傅*13800000003**', '', '', '2026-01-01 08:00:00', '2027-12-31 00:00:00', 0, '111111', 1, 1, 1, 'true')
GO
INSERT INTO FiveData (Doc_Number, syncType, currentState, oprMan, beginImei, Carrier_Name, Carrier_Number, Driver_Name, Driver_Phone, Car_Card_Number, Gps_Num, unload_id, UNLOAD_DESC, UNLOAD_TYPE)
VALUES ('ZXD2026120001', 0, 1, '', '860000000000001', '顺达物流', 'C001', '王师傅', '13800000001', '豫A12345', 'G001', 7, '港口', '港口')
GO
INSERT INTO FiveData (Doc_Number, syncType, currentState, oprMan, beginImei, Carrier_Name, Carrier_Number, Driver_Name, Driver_Phone, Car_Card_Number, Gps_Num, unload_id, UNLOAD_DESC, UNLOAD_TYPE)
VALUES ('ZXD2026120001', 0, 1, '', '860000000000001', '顺达物流', 'C001', '王师傅', '13800000001', '豫A12345', 'G001', 7, '港口', '港口')
GO
INSERT INTO FiveData (Doc_Number, syncType, currentState, oprMan, beginImei, Carrier_Name, Carrier_Number, Driver_Name, Driver_Phone, Car_Card_Number, Gps_Num, unload_id, UNLOAD_DESC, UNLOAD_TYPE)
VALUES ('ZXD2026120002', 0, 1, '', '860000000000002', '顺达物流', 'C001', '赵师傅', '13800000003', '豫B67890', 'G002', 7, '港口', '港口')
GO
INSERT INTO FiveDetailData (Five_Id, Line_Id) VALUES (1, 'L001')
GO
INSERT INTO FiveDetailData (Five_Id, Line_Id) VALUES (1, 'L002')
GO
INSERT INTO FiveDetailData (Five_Id, Line_Id) VALUES (2, 'L003')
GO
INSERT INTO FiveDetailData (Five_Id, Line_Id) VALUES (3, 'L004')
GO
INSERT INTO FiveDetailData (Five_Id, Line_Id) VALUES (3, 'L005')
GO
INSERT INTO ZenriRenTransitCategory (Line_Id, OutTransitCarrier, OutTransitImei, OutTransitVehicleNo, OutTransitTerminalid, OutTransitMan)
VALUES ('L002', '中转运输公司', '860000000000002', '豫B67890', 'G002', '周库管')
GO
INSERT INTO ZenriRenTransitCategory (Line_Id, OutTransitCarrier, OutTransitImei, OutTransitVehicleNo, OutTransitTerminalid, OutTransitMan)
VALUES ('L009', '中转运输公司', '860000000000002', '豫B67890', 'G002', '吴库管')
GO
INSERT INTO ZenriRenCarrier (carrier_name, carrier_num) VALUES ('中转运输公司', 'C100')
GO
INSERT INTO ZenriRenTransitReceiveParty (unload_id, UNLOAD_DESC) VALUES (21, 'ReceivingParty_中转库')
GO
