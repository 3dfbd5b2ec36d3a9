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
