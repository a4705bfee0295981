-- The program's tables, created by DatabaseTools.CreateDatabase when they are missing.
IF OBJECT_ID(N'Readers', N'U') IS NULL
CREATE TABLE Readers (
    SerialNumber varchar(14)   NOT NULL PRIMARY KEY,
    ReaderName   nvarchar(50)  NULL,
    IPAddress    varchar(15)   NULL,
    MACAddress   varchar(17)   NULL,
    License      nvarchar(max) NULL,
    Enabled      bit           NOT NULL
);
IF OBJECT_ID(N'AntennaConfigurations', N'U') IS NULL
CREATE TABLE AntennaConfigurations (
    ReaderId      varchar(14)   NOT NULL REFERENCES Readers (SerialNumber),
    AntennaNumber int           NOT NULL,
    TxPower_dBm   float         NOT NULL,
    RxSens_dBm    int           NOT NULL,
    LocationName  nvarchar(100) NULL,
    Enabled       bit           NOT NULL,
    PRIMARY KEY (ReaderId, AntennaNumber)
);
IF OBJECT_ID(N'CurrentTagLocation', N'U') IS NULL
CREATE TABLE CurrentTagLocation (
    ContainerId      varchar(28)  NOT NULL,
    UpdatedTimestamp datetime     NOT NULL,
    Location1        varchar(100) NOT NULL,
    Location2        varchar(100) NULL,
    Location3        varchar(100) NULL,
    TagId            varchar(65)  NOT NULL PRIMARY KEY
);
