-- Zip codes, taxi companies and vehicles for TaxiVoiceJobsTests.
INSERT INTO zipcode (zipCode, cityName, regionName) VALUES ('710061', N'西安市', N'雁塔区')
INSERT INTO zipcode (zipCode, cityName, regionName) VALUES ('710001', N'西安市', N'碑林区')
INSERT INTO zipcode (zipCode, cityName, regionName) VALUES ('100010', N'北京市', N'东城区')
INSERT INTO taxicompanyinfo (companyID, centersn, companyName, shortName, servicePhone, addr, isSendSms) VALUES ('0000000001', 1, N'雁塔出租', N'雁塔', '02988880001', N'陕西省西安市雁塔区', 1)
INSERT INTO taxicompanyinfo (companyID, centersn, companyName, shortName, servicePhone, addr, isSendSms) VALUES ('0000000002', 2, N'碑林出租', N'碑林', '02988880002', N'陕西省西安市碑林区', 0)
INSERT INTO taxicompanyinfo (companyID, centersn, companyName, shortName, servicePhone, addr, isSendSms) VALUES ('0000000003', 3, N'东城出租', N'东城', '01088880003', N'北京市东城区', 0)
INSERT INTO Vehicle (TerminalID, VehicleNO, Owner, OwnerMobileTelephone) VALUES ('013900000001', N'陕A00001', N'张师傅', '13900000001')
INSERT INTO Vehicle (TerminalID, VehicleNO, Owner, OwnerMobileTelephone) VALUES ('013900000002', N'陕A00002', N'李师傅', '13900000002')
INSERT INTO Vehicle (TerminalID, VehicleNO, Owner, OwnerMobileTelephone) VALUES ('013900000003', N'陕A00003', N'王师傅', '13900000003')
INSERT INTO zipcode (zipCode, cityName, regionName) VALUES ('200001', N'上海市', N'黄浦区')
GO
