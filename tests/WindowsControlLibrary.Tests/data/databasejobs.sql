-- Address table rows for DatabaseJobsTests (ClassAddrManager has no insert function).
INSERT INTO AddrInfo (lng, lat, addr) VALUES (120.100000, 30.200000, N'西湖区文三路')
INSERT INTO AddrInfo (lng, lat, addr) VALUES (120.200000, 30.300000, N'上城区解放路')
GO
