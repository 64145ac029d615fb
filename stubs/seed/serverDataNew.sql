-- Sample data for tries: account demo has vehicles in two groups, with records in April and
-- May 2017 (粤A10002 has none in May); account other has one vehicle.
INSERT INTO UserInfo (UserName, CenterSN) VALUES ('demo', 1), ('other', 2);

INSERT INTO VehicleInfo (Vsn, VehicleNO, TId, groupName, fullCostOil, UserName) VALUES
    (1, '粤A10001', 'T1001', '一队', 0.5, 'demo'),
    (2, '粤A10002', 'T1002', '二队', 2, 'demo'),
    (3, '粤B20001', 'T2001', '一队', 1, 'other');

INSERT INTO SendMsg (SendInfoSeq, Vsn, TerminalID, RecTime, Longitude, Latitude, Oil, Distance) VALUES
    (1, 1, 'T1001', '2017-04-10 08:00:00', 113.264, 23.129, 10, 0),
    (2, 1, 'T1001', '2017-04-10 08:10:00', 113.274, 23.129, 12, 0),
    (3, 1, 'T1001', '2017-04-10 08:20:00', 113.274, 23.139, 14, 0),
    (4, 1, 'T1001', '2017-05-02 09:00:00', 113.3, 23.15, 20, 0),
    (5, 1, 'T1001', '2017-05-02 09:30:00', 113.31, 23.15, 22, 0),
    (6, 2, 'T1002', '2017-04-20 10:00:00', 113.35, 23.1, 30, 0),
    (7, 2, 'T1002', '2017-04-20 10:05:00', 113.36, 23.1, 31, 0),
    (8, 3, 'T2001', '2017-04-15 12:00:00', 114, 22.5, 5, 0);
