CREATE TABLE tblDatabaseConnection (
    sId VARCHAR(20) NOT NULL,
    sHost VARCHAR(100) NOT NULL,
    iPort INT NOT NULL,
    sDatabase VARCHAR(100) NOT NULL,
    sUserId VARCHAR(100) NOT NULL,
    sPassword VARCHAR(100) NOT NULL,
    PRIMARY KEY (sId)
);
