-- Sample addresses for tries: four near records of account demo, one near none.
INSERT INTO AddrInfo (Lng, Lat, Addr) VALUES
    (113.2641, 23.12905, '广州市越秀区解放中路'),
    (113.27405, 23.13902, '广州市越秀区东风中路'),
    (113.30002, 23.15001, '广州市天河区黄埔大道'),
    (113.35, 23.1, '广州市海珠区新港中路'),
    (113.5, 23.3, '广州市黄埔区开创大道');
