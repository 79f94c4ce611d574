CREATE TABLE tbl_trans_authentication (
    user_id VARCHAR(100) NOT NULL,
    session_web_id VARCHAR(200) NOT NULL,
    PRIMARY KEY (user_id, session_web_id)
);

CREATE TABLE norlania_user_favorite_symbol (
    user_id VARCHAR(100) NOT NULL,
    symbol VARCHAR(20) NOT NULL
);

CREATE TABLE tbl_trans_efintrade_type (
    group_id VARCHAR(10) NOT NULL,
    broker_id_set VARCHAR(20) NOT NULL,
    broker_id_efintrade VARCHAR(20) NOT NULL,
    url_path VARCHAR(500) NOT NULL
);

CREATE TABLE norlania_buy_sell_permission (
    tordano_broker_id VARCHAR(20) NOT NULL,
    send_order_ios VARCHAR(1) NOT NULL,
    send_order_android VARCHAR(1) NOT NULL
);
