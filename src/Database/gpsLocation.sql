-- Catalog gpsLocation: the addresses that GPS positions are named by.
CREATE TABLE AddrInfo (
    Lng DECIMAL(10, 6) NOT NULL,
    Lat DECIMAL(10, 6) NOT NULL,
    Addr NVARCHAR(200) NOT NULL
);
