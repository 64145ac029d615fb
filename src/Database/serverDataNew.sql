-- Catalog serverDataNew: accounts, their vehicles and the vehicles' GPS records.
CREATE TABLE UserInfo (
    UserName NVARCHAR(50) NOT NULL PRIMARY KEY,
    CenterSN INT NOT NULL
);

CREATE TABLE VehicleInfo (
    Vsn INT NOT NULL PRIMARY KEY,
    VehicleNO NVARCHAR(50) NOT NULL,
    TId NVARCHAR(50) NULL,
    groupName NVARCHAR(50) NULL,
    fullCostOil DECIMAL(18, 4) NOT NULL,
    UserName NVARCHAR(50) NOT NULL
);

CREATE TABLE SendMsg (
    SendInfoSeq INT NOT NULL PRIMARY KEY,
    Vsn INT NOT NULL,
    TerminalID NVARCHAR(50) NULL,
    RecTime DATETIME NOT NULL,
    Longitude DECIMAL(10, 6) NOT NULL,
    Latitude DECIMAL(10, 6) NOT NULL,
    Oil DECIMAL(18, 4) NOT NULL,
    Distance DECIMAL(18, 3) NOT NULL
);

CREATE INDEX IX_SendMsg_Vsn_RecTime ON SendMsg (Vsn, RecTime);
