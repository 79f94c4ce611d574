CREATE TABLE tblTemplateHotkey (
    iHotKeyCode INT NOT NULL,
    sHotkeys VARCHAR(100) NOT NULL,
    PRIMARY KEY (iHotKeyCode)
);

CREATE TABLE tblStandardTemplate (
    sName VARBINARY(200) NOT NULL,
    sDescription VARCHAR(500),
    iPrivilagePackage INT NOT NULL,
    bIsDefault INT NOT NULL,
    iHotKeysCode INT,
    bEnabled INT NOT NULL
);

CREATE TABLE tblCustomStdTemplate (
    sUserId VARCHAR(100) NOT NULL,
    sName VARBINARY(200) NOT NULL,
    iHotKeysCode INT
);

CREATE TABLE tblCustomTemplate (
    sUserId VARCHAR(100) NOT NULL,
    iBrokerId INT NOT NULL,
    sName VARBINARY(200) NOT NULL,
    sDescription VARCHAR(500),
    iHotKeysCode INT
);

CREATE TABLE tblGroupTemplate (
    id INT NOT NULL,
    sName VARBINARY(200) NOT NULL,
    sDescription VARCHAR(500),
    bEnabled INT NOT NULL,
    PRIMARY KEY (id)
);

CREATE TABLE tblGroupByTemplate (
    iGroupId INT NOT NULL,
    sTemplateName VARCHAR(200) NOT NULL
);

CREATE TABLE tblFavoriteTemplate (
    sUserId VARCHAR(100) NOT NULL,
    iBrokerId INT NOT NULL,
    sFavoriteCustomTemplateNames TEXT,
    sFavoriteTemplateIds TEXT,
    tCreatedDate DATETIME,
    tLastUpdate DATETIME
);
