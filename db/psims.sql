CREATE TABLE D_Sector (
    sector_no INT,
    date DATE,
    mk_type VARCHAR(2),
    no_sec_adv INT,
    no_sec_nochange INT,
    no_sec_decline INT
);

CREATE TABLE D_Set50 (
    index_no INT,
    date DATE,
    mk_type VARCHAR(2),
    no_sec_adv INT,
    no_sec_nochange INT,
    no_sec_decline INT
);

CREATE TABLE d_stat (
    sec_name VARCHAR(20) NOT NULL,
    date DATE NOT NULL,
    pe DECIMAL(18,4),
    dividend_yield DECIMAL(18,4)
);
