CREATE TABLE daily_indicator (
    symbol VARCHAR(20) NOT NULL,
    symboltypeid INT NOT NULL,
    timestamp DATE NOT NULL,
    sma5 DECIMAL(18,4),
    sma10 DECIMAL(18,4),
    sma20 DECIMAL(18,4),
    sma30 DECIMAL(18,4),
    sma50 DECIMAL(18,4)
);
