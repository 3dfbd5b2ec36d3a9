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

CREATE TABLE tblBoGroup (
  UserGroup_strCode varchar(10) NOT NULL PRIMARY KEY,
  UserGroup_strName varchar(50) NULL,
  UserGroup_intLevel int NULL,
  UserGroup_decRate decimal(10,2) NULL,
  UserGroup_dtmCreated datetime NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE tblBoGroupMember (
  Member_strCode varchar(10) NOT NULL PRIMARY KEY,
  UserGroup_strCode varchar(10) NOT NULL,
  Member_strName varchar(50),
  FOREIGN KEY (UserGroup_strCode) REFERENCES tblBoGroup (UserGroup_strCode)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

INSERT INTO tblCinema VALUES ('0001', 'Calrevel Central', '01', 'LIC-0001');

-- BusinessObject key creation and stored procedures. A procedure's non-zero return code (SQL Server's
-- RETURN n) is the OUT parameter RETURN_VALUE, declared last; the stand-in reads it (see SqlServerStandInCommand).
CREATE TABLE tblBoKey (
  BoKey_strCode varchar(4) NOT NULL PRIMARY KEY,
  BoKey_strName varchar(20)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE tblBoIdent (
  BoIdent_intId int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  BoIdent_strName varchar(20),
  BoIdent_intQty int
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- The last key that spGetNextUniqueKey served for each table and column.
CREATE TABLE tblUniqueKey (
  UniqueKey_strTable varchar(128) NOT NULL,
  UniqueKey_strColumn varchar(128) NOT NULL,
  UniqueKey_intLast bigint NOT NULL,
  PRIMARY KEY (UniqueKey_strTable, UniqueKey_strColumn)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

DELIMITER ;;

-- The first keysRequested free codes of a varchar key column, counting from 1 in the given base (10 or 36) and
-- zero-padded to the column's length; codes in servedKeys ('|'-separated) count as taken. One row per code.
CREATE PROCEDURE spGetNextVarcharId(IN `table` varchar(128), IN `column` varchar(128), IN base int,
                                    IN servedKeys varchar(4000), IN keysRequested int)
BEGIN
  DECLARE n bigint DEFAULT 1;
  DECLARE width int;
  SELECT CHARACTER_MAXIMUM_LENGTH INTO width FROM INFORMATION_SCHEMA.COLUMNS
   WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = `table` AND COLUMN_NAME = `column`;
  CREATE TEMPORARY TABLE tmpNextVarcharId (Id varchar(128));
  SET @sqlFound = CONCAT('SELECT COUNT(*) INTO @found FROM `', `table`, '` WHERE `', `column`, '` = ?');
  PREPARE stmtFound FROM @sqlFound;
  WHILE (SELECT COUNT(*) FROM tmpNextVarcharId) < keysRequested AND CHAR_LENGTH(CONV(n, 10, base)) <= width DO
    SET @code = LPAD(CONV(n, 10, base), width, '0');
    EXECUTE stmtFound USING @code;
    IF @found = 0 AND FIND_IN_SET(@code, REPLACE(servedKeys, '|', ',')) = 0 THEN
      INSERT INTO tmpNextVarcharId VALUES (@code);
    END IF;
    SET n = n + 1;
  END WHILE;
  DEALLOCATE PREPARE stmtFound;
  SELECT Id FROM tmpNextVarcharId ORDER BY Id;
  DROP TEMPORARY TABLE tmpNextVarcharId;
END;;

-- Reserves numberRequired numeric keys after the highest numeric code of the column and the keys served before;
-- returns the first one, zero-padded to the column's length.
CREATE PROCEDURE spGetNextUniqueKey(IN tableName varchar(128), IN columnName varchar(128), IN numberRequired int)
BEGIN
  DECLARE width int;
  SELECT CHARACTER_MAXIMUM_LENGTH INTO width FROM INFORMATION_SCHEMA.COLUMNS
   WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = tableName AND COLUMN_NAME = columnName;
  SET @sqlMax = CONCAT('SELECT IFNULL(MAX(CAST(`', columnName, '` AS UNSIGNED)), 0) INTO @maxKey FROM `', tableName,
                       '` WHERE `', columnName, '` NOT REGEXP ''[^0-9]''');
  PREPARE stmtMax FROM @sqlMax;
  EXECUTE stmtMax;
  DEALLOCATE PREPARE stmtMax;
  INSERT INTO tblUniqueKey VALUES (tableName, columnName, @maxKey + numberRequired)
    ON DUPLICATE KEY UPDATE UniqueKey_intLast = GREATEST(UniqueKey_intLast, @maxKey) + numberRequired;
  SELECT LPAD(UniqueKey_intLast - numberRequired + 1, width, '0') AS NextKey FROM tblUniqueKey
   WHERE UniqueKey_strTable = tableName AND UniqueKey_strColumn = columnName;
END;;

-- The stored procedure set of tblBoIdent; a negative quantity is refused with return code 1, a delete that finds
-- no row returns 2.
CREATE PROCEDURE spBoIdentRead(IN id int)
BEGIN
  SELECT * FROM tblBoIdent WHERE BoIdent_intId = id;
END;;

CREATE PROCEDURE spBoIdentInsert(INOUT BoIdent_intId int, IN BoIdent_strName varchar(20), IN BoIdent_intQty int,
                                 OUT RETURN_VALUE int)
BEGIN
  SET RETURN_VALUE = IF(BoIdent_intQty < 0, 1, 0);
  IF RETURN_VALUE = 0 THEN
    INSERT INTO tblBoIdent (BoIdent_strName, BoIdent_intQty) VALUES (BoIdent_strName, BoIdent_intQty);
    SET BoIdent_intId = LAST_INSERT_ID();
  END IF;
END;;

CREATE PROCEDURE spBoIdentUpdate(IN id int, IN BoIdent_strName varchar(20), IN BoIdent_intQty int, OUT RETURN_VALUE int)
BEGIN
  SET RETURN_VALUE = IF(BoIdent_intQty < 0, 1, 0);
  IF RETURN_VALUE = 0 THEN
    UPDATE tblBoIdent t SET t.BoIdent_strName = BoIdent_strName, t.BoIdent_intQty = BoIdent_intQty WHERE t.BoIdent_intId = id;
  END IF;
END;;

CREATE PROCEDURE spBoIdentDelete(IN BoIdent_intId int, OUT RETURN_VALUE int)
BEGIN
  DELETE FROM tblBoIdent WHERE tblBoIdent.BoIdent_intId = BoIdent_intId;
  SET RETURN_VALUE = IF(ROW_COUNT() = 0, 2, 0);
END;;

-- An insert procedure that does not hand back the new identity value (BusinessObject then asks @@IDENTITY).
CREATE PROCEDURE spBoIdentAdd(IN BoIdent_strName varchar(20))
BEGIN
  INSERT INTO tblBoIdent (BoIdent_strName) VALUES (BoIdent_strName);
END;;

DELIMITER ;

-- Collections, DataPack, auditing and the data helpers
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

-- Language, dialogs, view columns and form settings.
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

CREATE TABLE tblUser_Group (
  UserG_strCode varchar(10) NOT NULL PRIMARY KEY,
  UserG_strRestrictedStocktakeView char(1),
  UserG_strRestrictedReorderView char(1),
  UserG_strRestrictedClientOrder char(1)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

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
