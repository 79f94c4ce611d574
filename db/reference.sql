CREATE TABLE f_score_g_score_detail (
    symbol VARCHAR(20) NOT NULL,
    type_id INT NOT NULL,
    compare_value DECIMAL(18,4),
    value VARCHAR(10)
);

CREATE TABLE tbl_trans_daily_pattern (
    share VARCHAR(20) NOT NULL,
    pattern_id INT NOT NULL,
    symboltypeid INT NOT NULL,
    value DECIMAL(18,4)
);
