CREATE TABLE daily_price (
    share VARCHAR(20) NOT NULL,
    timestamp DATE NOT NULL,
    symboltypeid INT NOT NULL
);

-- set50 and set100 hold index membership: 1 when the share is a member of the SET50 or SET100 index, else 0.
-- GetStartSymbolFromSU_SET50 and GetStartSymbolFromSU_SET100 (stubs/BizDLL.vb) start their lists from them.
CREATE TABLE SU (
    share VARCHAR(20) NOT NULL,
    secnum INT NOT NULL,
    ceiling DECIMAL(18,4),
    floor DECIMAL(18,4),
    ipoprice DECIMAL(18,4),
    delist VARCHAR(1),
    npg VARCHAR(10),
    sharetype VARCHAR(10),
    set50 INT,
    set100 INT
);

CREATE TABLE LE (
    share VARCHAR(20) NOT NULL,
    secnum INT NOT NULL,
    excprice DECIMAL(18,4),
    priorcloseprice DECIMAL(18,4),
    chg DECIMAL(18,4),
    percentchange DECIMAL(18,4),
    accvalue DECIMAL(20,4),
    avgval5 DECIMAL(20,4),
    accvolume BIGINT,
    accbuyvol BIGINT,
    accsellvol BIGINT
);
