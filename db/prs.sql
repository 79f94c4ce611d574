CREATE TABLE SC (
    SysCtrlCode VARCHAR(10),
    TimeStamp DATETIME
);

CREATE TABLE ref_sc (
    marketstatus VARCHAR(10),
    status_desc VARCHAR(200)
);

CREATE TABLE daily_price (
    share VARCHAR(30),
    symboltypeid INT,
    timestamp DATE,
    openprice DECIMAL(18,2),
    high DECIMAL(18,2),
    low DECIMAL(18,2),
    closeprice DECIMAL(18,2),
    volumetrade DECIMAL(20,0),
    valuetrade DECIMAL(22,2)
);

-- set50 and set100 hold index membership: 1 when the share is a member of the SET50 or SET100 index, else 0.
-- GetStartSymbolFromSU_SET50 and GetStartSymbolFromSU_SET100 (stubs/BizDLL.vb) start their lists from them.
CREATE TABLE SU (
    secnum INT,
    share VARCHAR(30),
    sharename VARCHAR(200),
    sharetype VARCHAR(10),
    delist VARCHAR(2),
    npg VARCHAR(2),
    boardlot INT,
    ceiling DECIMAL(18,2),
    floor DECIMAL(18,2),
    ipoprice DECIMAL(18,2),
    set50 INT,
    set100 INT
);

CREATE TABLE LE (
    secnum INT,
    share VARCHAR(30),
    excprice DECIMAL(18,2),
    priorcloseprice DECIMAL(18,2),
    chg DECIMAL(18,2),
    ceiling DECIMAL(18,2),
    floor DECIMAL(18,2),
    accvolume DECIMAL(20,0),
    accvalue DECIMAL(22,2),
    accbuyvol DECIMAL(20,0),
    accsellvol DECIMAL(20,0),
    avgvol5 DECIMAL(20,0),
    avgval5 DECIMAL(22,2),
    comp_vol DECIMAL(18,2),
    avgprice DECIMAL(18,2),
    percentchange DECIMAL(18,2),
    highestprice DECIMAL(18,2),
    lowerestprice DECIMAL(18,2)
);

CREATE TABLE IU (
    timestamp DATETIME,
    realindex DECIMAL(18,2),
    highestindex DECIMAL(18,2),
    lowestindex DECIMAL(18,2),
    indexchange DECIMAL(18,2),
    totvalue DECIMAL(22,2),
    totshare DECIMAL(20,0),
    advances INT,
    declines INT,
    nochg INT
);

CREATE TABLE IU_MAI (
    timestamp DATETIME,
    realindex DECIMAL(18,2),
    highestindex DECIMAL(18,2),
    lowestindex DECIMAL(18,2),
    indexchange DECIMAL(18,2),
    totvalue DECIMAL(22,2),
    totshare DECIMAL(20,0),
    advances INT,
    declines INT,
    nochg INT
);

CREATE TABLE is_set50 (
    timestamp DATETIME,
    realindex DECIMAL(18,2),
    highestindex DECIMAL(18,2),
    lowestindex DECIMAL(18,2),
    indexchange DECIMAL(18,2),
    totvalue DECIMAL(22,2),
    totshare DECIMAL(20,0),
    advances INT,
    declines INT,
    nochg INT
);

CREATE TABLE is_set100 (
    timestamp DATETIME,
    realindex DECIMAL(18,2),
    highestindex DECIMAL(18,2),
    lowestindex DECIMAL(18,2),
    indexchange DECIMAL(18,2),
    totvalue DECIMAL(22,2),
    totshare DECIMAL(20,0),
    advances INT,
    declines INT,
    nochg INT
);

CREATE TABLE is_sset (
    timestamp DATETIME,
    realindex DECIMAL(18,2),
    highestindex DECIMAL(18,2),
    lowestindex DECIMAL(18,2),
    indexchange DECIMAL(18,2),
    totvalue DECIMAL(22,2),
    totshare DECIMAL(20,0),
    advances INT,
    declines INT,
    nochg INT
);

CREATE TABLE is_setwb (
    timestamp DATETIME,
    realindex DECIMAL(18,2),
    highestindex DECIMAL(18,2),
    lowestindex DECIMAL(18,2),
    indexchange DECIMAL(18,2),
    totvalue DECIMAL(22,2),
    totshare DECIMAL(20,0),
    advances INT,
    declines INT,
    nochg INT
);

CREATE TABLE is_setclmv (
    timestamp DATETIME,
    realindex DECIMAL(18,2),
    highestindex DECIMAL(18,2),
    lowestindex DECIMAL(18,2),
    indexchange DECIMAL(18,2),
    totvalue DECIMAL(22,2),
    totshare DECIMAL(20,0),
    advances INT,
    declines INT,
    nochg INT
);

CREATE TABLE is_sethd (
    timestamp DATETIME,
    realindex DECIMAL(18,2),
    highestindex DECIMAL(18,2),
    lowestindex DECIMAL(18,2),
    indexchange DECIMAL(18,2),
    totvalue DECIMAL(22,2),
    totshare DECIMAL(20,0),
    advances INT,
    declines INT,
    nochg INT
);

CREATE TABLE is_setthsi (
    timestamp DATETIME,
    realindex DECIMAL(18,2),
    highestindex DECIMAL(18,2),
    lowestindex DECIMAL(18,2),
    indexchange DECIMAL(18,2),
    totvalue DECIMAL(22,2),
    totshare DECIMAL(20,0),
    advances INT,
    declines INT,
    nochg INT
);

CREATE TABLE m1_price (
    share VARCHAR(30),
    symboltypeid INT,
    timestamp DATETIME,
    closeprice DECIMAL(18,2),
    volumetrade DECIMAL(20,0)
);

CREATE TABLE tbl_trans_accumulate_nvdr (
    symbol VARCHAR(30),
    period INT,
    timestamp DATETIME,
    closeprice_before DECIMAL(18,2),
    summary_acc_nvdr DECIMAL(22,2)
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
