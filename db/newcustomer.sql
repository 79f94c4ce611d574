CREATE TABLE customer_user (
    user_id VARCHAR(100) NOT NULL,
    group_id VARCHAR(50)
);

CREATE TABLE tbl_trans_customer_package (
    group_id VARCHAR(50) NOT NULL,
    package_id INT NOT NULL
);

CREATE TABLE tbl_trans_package_feature (
    package_id INT NOT NULL,
    feature_id INT NOT NULL
);

CREATE TABLE tbl_trans_package_config (
    package_id INT NOT NULL,
    feature_id INT NOT NULL,
    name VARCHAR(100) NOT NULL,
    value VARCHAR(200)
);

CREATE TABLE tbl_trans_feature_config (
    feature_id INT NOT NULL,
    name VARCHAR(100) NOT NULL,
    value VARCHAR(200)
);
