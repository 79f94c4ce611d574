CREATE TABLE ref_3i (
    marketstatus VARCHAR(10),
    status_desc VARCHAR(200)
);

CREATE TABLE sc_3i (
    productid VARCHAR(30),
    marketstatus VARCHAR(10)
);

CREATE TABLE tbl_master_instrumentgrouptype_ref (
    instrumentgrouptype VARCHAR(10),
    instrumentgrouptype_name VARCHAR(100)
);

CREATE TABLE tbl_trans_market_grouptype_ref (
    market_grouptype_id INT,
    instrumentgrouptype VARCHAR(10),
    instrumentclassid VARCHAR(30),
    instrumenttype_name VARCHAR(100),
    special VARCHAR(1),
    ref_market_status VARCHAR(30)
);

CREATE TABLE su_3m (
    symbol VARCHAR(30),
    instrumentclassid VARCHAR(30),
    instrumentgrouptype VARCHAR(10),
    instrumenttypeid INT,
    underlyingid INT,
    marketcode VARCHAR(30),
    lasttradingdate VARCHAR(8)
);

CREATE TABLE ts_3n (
    symbol VARCHAR(30),
    status VARCHAR(10),
    priorsettle DECIMAL(18,2),
    settle DECIMAL(18,2),
    ceiling DECIMAL(18,2),
    floor DECIMAL(18,2),
    totalvolume DECIMAL(20,0),
    openinterest DECIMAL(20,0)
);

CREATE TABLE tbl_trans_sub_market_grouptype_ref (
    sub_market_grouptype_id VARCHAR(30),
    market_grouptype_id INT,
    sub_market_grouptype_name VARCHAR(100),
    ref_market_status VARCHAR(30)
);

CREATE TABLE le_3s (
    symbol VARCHAR(30),
    timestamp DATETIME,
    last DECIMAL(18,2),
    chg DECIMAL(18,2),
    accumvolume DECIMAL(20,0)
);

CREATE TABLE oi_37 (
    instrumentclassid VARCHAR(30),
    timestamp DATETIME,
    openinterest DECIMAL(20,0)
);

CREATE TABLE ms_38 (
    instrumentclassid VARCHAR(30),
    totaldeal DECIMAL(20,0),
    totalvolume DECIMAL(20,0)
);
