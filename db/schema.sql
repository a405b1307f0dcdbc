-- Tables and procedure that InteropUserControl reads, in their plainest form (MariaDB).
CREATE TABLE tblFoodBank (
  FoodBankID INT PRIMARY KEY,
  FoodBankName VARCHAR(100),
  CreditApplyPrompt VARCHAR(10) NOT NULL DEFAULT '0'
);
CREATE TABLE tblRClickMenuGroup (
  RClickMenuGroupID INT PRIMARY KEY,
  RClickMenuGroupName VARCHAR(100) NOT NULL
);
CREATE TABLE tblRClickMenuDet (
  RClickMenuDetID INT PRIMARY KEY,
  RClickMenuGroupID INT NOT NULL,
  Priority INT NOT NULL,
  RClickMenuText VARCHAR(100) NOT NULL,
  RClickMenuTag VARCHAR(100) NOT NULL,
  ReportName VARCHAR(100),
  FromTable VARCHAR(100)
);
CREATE TABLE tblQueryTemplate (
  QueryTemplateID INT PRIMARY KEY,
  QueryDisplayName VARCHAR(100) NOT NULL
);
CREATE TABLE tblUserQuery (
  UserQueryID INT PRIMARY KEY,
  QueryTemplateID INT NOT NULL
);
-- Who may use which menu function; procGetPermission returns a row when the user may.
CREATE TABLE tblPermission (
  MenuName VARCHAR(100) NOT NULL,
  UserName VARCHAR(100) NOT NULL,
  PRIMARY KEY (MenuName, UserName)
);
CREATE PROCEDURE procGetPermission(IN pMenu VARCHAR(100), IN pUser VARCHAR(100))
  SELECT MenuName, UserName FROM tblPermission WHERE MenuName = pMenu AND UserName = pUser;
