CREATE TABLE tbl_trans_subscribe (
    username VARCHAR(100) NOT NULL,
    service_id INT NOT NULL,
    product_id INT NOT NULL,
    status_code VARCHAR(5) NOT NULL,
    start_date DATE NOT NULL,
    end_date DATE NOT NULL
);
