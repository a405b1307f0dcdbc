-- Sample data for the example host and the tests: agencies to show, the food bank row and the menus.
CREATE TABLE tblAgency (
  AgencyID INT PRIMARY KEY,
  AgencyName VARCHAR(100) NOT NULL,
  ParentAgencyID INT NOT NULL DEFAULT 0,
  Balance DECIMAL(10,2),
  JoinDate DATETIME,
  Selected CHAR(1) NOT NULL DEFAULT 'N',
  ExtraColumn TINYINT
);
INSERT INTO tblAgency VALUES
  (1, 'Abbot Pantry', 0, 120.50, '2020-01-15', 'Y', 0),
  (2, 'Baker Shelter', 0, 0.00, '2021-03-02', 'N', 0),
  (3, 'Abner Kitchen', 0, 35.25, '2019-11-30', 'N', 0),
  (4, 'Carter Mission', 0, 10.00, '2022-07-09', 'Y', 0);
INSERT INTO tblFoodBank VALUES (1, 'Sample Food Bank', '1');
INSERT INTO tblRClickMenuGroup VALUES (1, 'mnuAgency'), (2, 'mnuQuery7');
INSERT INTO tblRClickMenuDet VALUES
  (11, 1, 1, 'Open Agency', 'OpenAgency', NULL, NULL),
  (12, 1, 2, 'Confirm Order', 'Order1Confirm', NULL, NULL),
  (13, 1, 3, 'Apply Credits', 'Order1ApplyCredits', NULL, NULL),
  (14, 1, 4, 'Print Agency List', 'PrintReports14', 'AgencyList.rpt', 'tblAgency'),
  (15, 1, 5, 'Show Complete', 'ShowComplete', NULL, NULL),
  (21, 2, 1, 'Print Agency List', 'PrintReports14', 'AgencyList.rpt', 'tblAgency');
INSERT INTO tblQueryTemplate VALUES (3, 'Agency Membership Fee');
INSERT INTO tblUserQuery VALUES (7, 3);
INSERT INTO tblPermission VALUES ('mnuActionsOPConfirm', 'manager');
