CREATE TABLE tbl_trans_authentication (
    user_id VARCHAR(100) NOT NULL,
    session_web_id VARCHAR(200) NOT NULL,
    PRIMARY KEY (user_id, session_web_id)
);

CREATE TABLE norlania_user_favorite_symbol (
    user_id VARCHAR(100) NOT NULL,
    symbol VARCHAR(20) NOT NULL
);
