CREATE TABLE d_stat (
    sec_name VARCHAR(20) NOT NULL,
    date DATE NOT NULL,
    pe DECIMAL(18,4),
    dividend_yield DECIMAL(18,4)
);
