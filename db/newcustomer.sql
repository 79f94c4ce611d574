CREATE TABLE tbl_trans_feature_config (
    feature_id VARCHAR(20),
    name VARCHAR(100),
    value TEXT
);
