-- Stand-in for the bank's SQL Server database, for MariaDB (see stubs/mariadb.sh): the bank's tables
-- that SelleVik's SQL and the MezanBank stand-in name, and stored functions for the T-SQL built-ins
-- that the given SQL calls. Amounts are signed: a credit is positive, a debit negative.
CREATE TABLE ECS_System_Values (SV_Name VARCHAR(50) PRIMARY KEY, SV_Value VARCHAR(255));
CREATE VIEW DORDANOR_System_Values AS SELECT SV_Name, SV_Value FROM ECS_System_Values;
CREATE TABLE ECS_Users (US_Id INT PRIMARY KEY, Us_Name VARCHAR(100), US_LoginName VARCHAR(50), US_Password VARCHAR(50),
  Us_New INT NOT NULL DEFAULT 0, Us_IsDeleted INT NOT NULL DEFAULT 0);
CREATE TABLE ECS_User_Permission (UP_User_Id INT, UP_Function_Id VARCHAR(50));
CREATE TABLE ECS_Currency (CCY_Id INT PRIMARY KEY, CCY_Short VARCHAR(10), CCY_Desc VARCHAR(50), CCY_Format VARCHAR(30), CCY_Power INT);
CREATE TABLE ECS_CustClass (Cc_Id INT PRIMARY KEY, Cc_Desc VARCHAR(50));
CREATE TABLE ECS_CustType (CT_Id INT PRIMARY KEY, CT_Desc VARCHAR(50));
CREATE TABLE ECS_AccountType (At_Id INT PRIMARY KEY, At_Desc VARCHAR(50));
CREATE TABLE ECS_Codes (Cd_Id INT, Cd_Type INT, Cd_Ar_Desc VARCHAR(50));
CREATE TABLE ECS_Master (Ma_AccId INT AUTO_INCREMENT PRIMARY KEY, Ma_AcNum VARCHAR(30) NOT NULL, Ma_Ccy INT NOT NULL, Ma_Name VARCHAR(100),
  Ma_AcState INT NOT NULL DEFAULT 0, Ma_ConfAcc TINYINT(1) NOT NULL DEFAULT 1, Ma_AccType INT NOT NULL DEFAULT 0, Ma_CustType INT NOT NULL DEFAULT 0,
  Ma_CustClass INT NOT NULL DEFAULT 0, Ma_Nat INT, Ma_Mobile VARCHAR(30), MA_National_Id VARCHAR(30), Ma_Tel1 VARCHAR(30), Ma_Tel2 VARCHAR(30),
  Ma_Fax VARCHAR(30), Ma_Email VARCHAR(100), Ma_AcOpenDate DATE, Ma_StateDate DATE, Ma_BDate DATE,
  MA_Renritix_Id VARCHAR(30), MA_Renritix_Pass VARCHAR(30), MA_Renritix_Code VARCHAR(10), MA_Renritix_Attrib VARCHAR(20),
  Ma_Faci DECIMAL(18,3) NOT NULL DEFAULT 0, Ma_Reserve DECIMAL(18,3) NOT NULL DEFAULT 0);
CREATE TABLE ECS_Master_Names (MN_Acc_Id INT PRIMARY KEY, MN_LatinName VARCHAR(100));
-- MA_SC39: first character 1 lets remote branches work on the account, second character 1 stops them.
CREATE TABLE ECS_Master_SC (MS_AccId INT PRIMARY KEY, Ma_Sc13 VARCHAR(20), MA_SC34 VARCHAR(20), MA_SC39 VARCHAR(20));
CREATE TABLE ECS_Notes (NT_Id INT AUTO_INCREMENT PRIMARY KEY, NT_AccId INT, NT_Text VARCHAR(255), NT_Active INT NOT NULL DEFAULT 1);
CREATE TABLE ECS_Signatures (SG_Id INT AUTO_INCREMENT PRIMARY KEY, SG_AccId INT, SG_Image LONGBLOB);
CREATE TABLE ECS_Cheques (CH_AccId INT, CH_Num BIGINT, CH_State INT, PRIMARY KEY (CH_AccId, CH_Num));
CREATE TABLE ECS_Clearance (CL_Id INT AUTO_INCREMENT PRIMARY KEY, CL_AccId INT, CL_Amount DECIMAL(18,3), CL_State INT NOT NULL DEFAULT 0);
CREATE TABLE ECS_TransCodes (TC_Id INT PRIMARY KEY, TC_Desc VARCHAR(50), TC_LatinDesc VARCHAR(50));
CREATE TABLE ECS_Transaction_Today (TR_Line INT AUTO_INCREMENT PRIMARY KEY, TR_Id BIGINT NOT NULL, TR_AccId INT NOT NULL,
  TR_Amount DECIMAL(18,3) NOT NULL, TR_Code INT, TR_Desc VARCHAR(255), TR_Chq BIGINT, TR_Branch INT, TR_EntryMode INT, TR_Func INT,
  TR_User BIGINT, TR_Date DATE, TR_Time DATETIME, TR_DF INT NOT NULL DEFAULT 0, KEY (TR_Id), KEY (TR_AccId));
CREATE TABLE ECS_Transaction_Group (TG_Id BIGINT AUTO_INCREMENT PRIMARY KEY, TG_TrId BIGINT NOT NULL, TG_Desc VARCHAR(255));

CREATE FUNCTION GETDATE() RETURNS DATETIME RETURN NOW();
CREATE FUNCTION SERVERPROPERTY(p VARCHAR(50)) RETURNS VARCHAR(100)
  RETURN CASE LOWER(p) WHEN 'productversion' THEN VERSION() WHEN 'productlevel' THEN 'MariaDB' WHEN 'edition' THEN @@version_comment END;
CREATE DATABASE IF NOT EXISTS dbo;
-- The same normalisation of Arabic names as the program's FixArabName.
CREATE OR REPLACE FUNCTION dbo.NetArabName(Nm VARCHAR(255)) RETURNS VARCHAR(255)
  RETURN REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(
    Nm, ' ', ''), 'أ', 'ا'), 'إ', 'ا'), 'آ', 'ا'), 'ى', 'ي'), 'ئ', 'ي'), 'ؤ', 'و'), 'ة', 'ه'),
    'َ', ''), 'ً', ''), 'ُ', ''), 'ِ', ''), 'ٍ', ''), '~', ''), 'ْ', ''), 'ّ', '');
