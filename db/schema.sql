-- The back office database that the Value Design log report reads. Safe to load again: keeps what is there.
CREATE DATABASE IF NOT EXISTS backoffice CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'backoffice'@'localhost' IDENTIFIED BY 'backoffice';
GRANT ALL ON backoffice.* TO 'backoffice'@'localhost';
USE backoffice;
CREATE TABLE IF NOT EXISTS Languages (LangID INT PRIMARY KEY, LangName VARCHAR(50), CultureString VARCHAR(10));
CREATE TABLE IF NOT EXISTS ProductLevel (ProductLevelID INT PRIMARY KEY, ProductLevelName VARCHAR(100));
CREATE TABLE IF NOT EXISTS StaffRoleAccess (StaffRoleID INT, ProductLevelID INT, PRIMARY KEY (StaffRoleID, ProductLevelID));
CREATE TABLE IF NOT EXISTS ValueDesignFunctionType (FunctionType INT PRIMARY KEY, Description VARCHAR(100));
CREATE TABLE IF NOT EXISTS ValueDesignLog (LogID INT AUTO_INCREMENT PRIMARY KEY, LogTime DATETIME, ProductLevelID INT,
  FunctionType INT, CardNo VARCHAR(30), Response VARCHAR(255));
INSERT IGNORE INTO Languages VALUES (1, 'English', 'en-US'), (2, 'Thai', 'th-TH');
INSERT IGNORE INTO ProductLevel VALUES (1, 'Head Office'), (2, 'Siam Branch'), (3, 'Chiang Mai Branch');
-- Staff role 1 may access shops 1 and 2, role 2 shop 3 alone, role 3 none.
INSERT IGNORE INTO StaffRoleAccess VALUES (1, 1), (1, 2), (2, 3);
INSERT IGNORE INTO ValueDesignFunctionType VALUES (1, 'Balance Inquiry'), (2, 'Top Up'), (3, 'Payment'), (4, 'Cancel Payment');
