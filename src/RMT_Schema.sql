-- SelleVik's own tables in the branch's database.
CREATE TABLE RMT_Orders_In (Id INT AUTO_INCREMENT PRIMARY KEY, Branch INT, UserId INT, OrderId NVARCHAR(50), O_Desc TEXT,
  O_Date DATETIME, O_State INT, O_Command INT, O_BDate DATETIME);
CREATE TABLE RMT_Orders_Out (Id INT AUTO_INCREMENT PRIMARY KEY, Branch INT, UserId INT, OrderId NVARCHAR(50), O_Desc TEXT,
  O_Date DATETIME, O_State INT, O_Command INT, O_BDate DATETIME);
CREATE TABLE RMT_Users (Us_Id INT, Br_Id INT, Name NVARCHAR(100), Active INT);
CREATE TABLE RMT_Trans_Jornal (Id INT AUTO_INCREMENT PRIMARY KEY, Func INT, Brn INT, L_Trans_Id BIGINT, R_Trans_Id BIGINT,
  Bu_Date DATETIME, User_Id INT, State INT, Side CHAR(1), R_AccId INT, Amount DECIMAL(18,3), IsChq INT, Chq BIGINT);
CREATE TABLE RMT_Master (BrId INT, AccId INT, AccNum NVARCHAR(30), CCY INT, AccName NVARCHAR(100), Format NVARCHAR(30), Power INT);
