-- Stand-in for the product's SQL Server database: its tables in MariaDB's form, loaded by mariadb.sh.
CREATE TABLE tblConfigure (
  Configure_strName varchar(50) NOT NULL PRIMARY KEY,
  Configure_strValue varchar(255)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE tblCinema (
  Cinema_strCode varchar(10) NOT NULL PRIMARY KEY,
  Cinema_strName varchar(50),
  Cinema_strBranchNo varchar(10),
  Cinema_strLicenceNo varchar(50)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE tblUser_Group (
  UserGroup_strCode varchar(10) NOT NULL PRIMARY KEY,
  UserGroup_strName varchar(50) NULL,
  UserGroup_intLevel int NULL,
  UserGroup_decRate decimal(10,2) NULL,
  UserGroup_dtmCreated datetime NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE tblUser_GroupMember (
  Member_strCode varchar(10) NOT NULL PRIMARY KEY,
  UserGroup_strCode varchar(10) NOT NULL,
  Member_strName varchar(50),
  FOREIGN KEY (UserGroup_strCode) REFERENCES tblUser_Group (UserGroup_strCode)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

INSERT INTO tblCinema VALUES ('0001', 'Calrevel Central', '01', 'LIC-0001');

-- Language, dialogs, view columns and form settings (issue 6).
CREATE TABLE tblLanguage (
  Lang_strCode varchar(10) NOT NULL PRIMARY KEY,
  Lang_strINIFile varchar(50),
  Lang_strIETF_Tag varchar(20)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE tblLookup (
  vcIdentifier varchar(50) NOT NULL,
  vcName varchar(50) NOT NULL,
  vcValue varchar(255),
  nValue_LCode int
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE tblProduct (
  Product_strCode varchar(20) NOT NULL PRIMARY KEY,
  Product_strVersion varchar(20),
  Product_strBuild varchar(20),
  Product_strBuildDate varchar(20),
  Product_strHotfixesApplied varchar(255),
  Product_dtmLastChange datetime
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE tblUser (
  User_intUserNo int NOT NULL PRIMARY KEY,
  User_strUserId varchar(20),
  User_strFirstName varchar(50),
  User_strLastName varchar(50),
  User_strPassword varchar(100),
  User_intPIN int,
  User_dtmPINDate datetime,
  User_dtmPasswordDate datetime,
  User_strEncrypted char(1),
  User_strCalrevelFlag char(1),
  User_strEnabled char(1),
  UserG_strCode varchar(10)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

ALTER TABLE tblUser_Group
  ADD UserG_strCode varchar(10),
  ADD UserG_strRestrictedStocktakeView char(1),
  ADD UserG_strRestrictedReorderView char(1),
  ADD UserG_strRestrictedClientOrder char(1);

CREATE TABLE tblCabinetView (
  nViewId int NOT NULL PRIMARY KEY,
  vcCabinetName varchar(100)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE tblViewColumn (
  nViewId int NOT NULL,
  vcFieldName varchar(100) NOT NULL,
  nPosition int,
  cVisible char(1),
  cRequired char(1),
  nDescription_LCode int
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE tblUserGroupViewColumn (
  nViewId int NOT NULL,
  UserG_strCode varchar(10) NOT NULL,
  Field_strName varchar(100) NOT NULL,
  Field_strVisible char(1)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE tblUserGroupRestrictedColumn (
  RestrictedCol_strCabinetName varchar(100) NOT NULL,
  RestrictedCol_strColumnName varchar(100) NOT NULL,
  RestrictedCol_intPosition int,
  RestrictedCol_strVisible char(1),
  RestrictedCol_intLangCode int,
  UserG_strCode varchar(10)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE tblModuleOption (
  ModOption_strAppId varchar(50) NOT NULL,
  ModOption_strModuleId varchar(255) NOT NULL,
  ModOption_intUserNo int NOT NULL,
  ModOption_txtData longtext,
  PRIMARY KEY (ModOption_strAppId, ModOption_strModuleId, ModOption_intUserNo)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DELIMITER //
CREATE PROCEDURE spSetModuleOptions(AppId varchar(50), ModuleId varchar(255), UserNo int, Data longtext)
BEGIN
  REPLACE INTO tblModuleOption VALUES (AppId, ModuleId, UserNo, Data);
END //
DELIMITER ;
