CREATE TABLE SU (
    share VARCHAR(20),
    secnum INT,
    sharename VARCHAR(200),
    ipoprice DECIMAL(18,2),
    ceiling DECIMAL(18,2),
    floor DECIMAL(18,2),
    boardlot INT,
    delist VARCHAR(10),
    npg VARCHAR(10)
);

CREATE TABLE LE (
    share VARCHAR(20),
    secnum INT,
    priorcloseprice DECIMAL(18,2),
    excprice DECIMAL(18,2),
    avgprice DECIMAL(18,2),
    percentchange DECIMAL(18,2),
    highestprice DECIMAL(18,2),
    lowerestprice DECIMAL(18,2)
);

CREATE TABLE TP (
    secnum INT,
    bid1 DECIMAL(18,2),
    bid2 DECIMAL(18,2),
    bid3 DECIMAL(18,2),
    bid4 DECIMAL(18,2),
    bid5 DECIMAL(18,2),
    bidvol1 BIGINT,
    bidvol2 BIGINT,
    bidvol3 BIGINT,
    bidvol4 BIGINT,
    bidvol5 BIGINT,
    off1 DECIMAL(18,2),
    off2 DECIMAL(18,2),
    off3 DECIMAL(18,2),
    off4 DECIMAL(18,2),
    off5 DECIMAL(18,2),
    offvol1 BIGINT,
    offvol2 BIGINT,
    offvol3 BIGINT,
    offvol4 BIGINT,
    offvol5 BIGINT
);

CREATE TABLE PO (
    secnum INT,
    POPrice DECIMAL(18,2),
    LastUpdated DATETIME
);

CREATE TABLE SC (
    SysCtrlCode VARCHAR(10),
    TimeStamp DATETIME
);

CREATE TABLE ref_sc (
    marketstatus VARCHAR(10),
    status_desc VARCHAR(200)
);
