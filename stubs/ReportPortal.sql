-- Stand-in for the portal's SQL Server database (ReportPortal), for MariaDB: only the tables, columns and
-- procedures that the SQL in src/ names, the login of src/xmla.udl, and a few sample rows.
CREATE DATABASE ReportPortal;
USE ReportPortal;

CREATE TABLE Language (LanguageId INT PRIMARY KEY);
CREATE TABLE AppUser (UserId INT AUTO_INCREMENT PRIMARY KEY, UserName VARCHAR(100) NOT NULL,
  Password VARCHAR(200), LanguageId INT);
CREATE TABLE AppSettings (Param VARCHAR(100) PRIMARY KEY, ParamValue VARCHAR(1000));
CREATE TABLE ReportType (ReportType INT PRIMARY KEY, DesignImg VARCHAR(100));
CREATE TABLE Report (ReportId INT AUTO_INCREMENT PRIMARY KEY, ReportName VARCHAR(200) NOT NULL,
  ReportType INT NOT NULL, FolderId INT);

CREATE PROCEDURE GetSecurityTokenForUser(IN UserName VARCHAR(100))
  SELECT UUID() AS Token FROM AppUser u WHERE u.UserName = UserName;
CREATE PROCEDURE GetSecurityToken(IN SecurityLevel INT)
  SELECT UUID() AS Token;

CREATE USER 'reportportal'@'localhost' IDENTIFIED BY 'rp-site-pass';
GRANT SELECT, INSERT, UPDATE, DELETE, EXECUTE ON ReportPortal.* TO 'reportportal'@'localhost';

INSERT INTO Language VALUES (1);
-- Passwords in the hex form that LoginTest.Decrypt reads: admin123 and guest.
INSERT INTO AppUser (UserName, Password, LanguageId) VALUES ('admin', 'C6C7DFCEE2849796', 1), ('guest', 'CCD8D7D8E8', 1);
INSERT INTO AppSettings VALUES ('URLIntegration', 'True'), ('SecurityTokenMode', '1');
INSERT INTO ReportType VALUES (1, 'table.gif'), (2, 'chart.gif');
INSERT INTO Report (ReportName, ReportType, FolderId) VALUES
  ('Sales by Region', 1, 1), ('Monthly Revenue', 2, 1), ('Customer List', 1, 2);
