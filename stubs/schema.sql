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

-- Collections, DataPack, auditing and the data helpers (issue 5)
CREATE TABLE tblAuditLog (
  Aud_dtmDateTime datetime,
  User_intUserNo int,
  Workstation_strCode varchar(50),
  Aud_strProgramDesc varchar(40),
  Aud_strProgramCode varchar(40),
  Aud_strDBAction varchar(2),
  Aud_strDBObject varchar(40),
  Aud_strWhereClause varchar(200),
  Aud_strSQL text
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE tblLanguage (
  Lang_strINIFile varchar(50) NOT NULL PRIMARY KEY,
  Lang_strIETF_Tag varchar(20)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE tblCollItem (
  Item_strCode varchar(10) NOT NULL PRIMARY KEY,
  Item_strName varchar(20),
  Item_strActive char(1),
  Item_intQty int
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE tblCollLog (
  Log_intId int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Log_strText varchar(50)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;
