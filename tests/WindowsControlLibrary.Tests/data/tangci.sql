-- Addresses at the load point A and the unload point B of BatchTangCiJobsTests' runs.
INSERT INTO AddrInfo (lng, lat, addr) VALUES (113.6, 34.7, N'郑州 A矿')
INSERT INTO AddrInfo (lng, lat, addr) VALUES (113.7, 34.75, N'郑州 B港')
