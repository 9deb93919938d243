-- The point-of-sale database that the report page reads; loading it again keeps existing rows.
CREATE DATABASE IF NOT EXISTS pos CHARACTER SET utf8mb4;
USE pos;

CREATE TABLE IF NOT EXISTS Language (LangID INT PRIMARY KEY, CultureString VARCHAR(20) NOT NULL);
-- DisplayShopByMasterShop: non-zero picks shops under their master shops.
CREATE TABLE IF NOT EXISTS BackOfficeSetting (DisplayShopByMasterShop INT NOT NULL);
-- Shops and master shops; a shop names its master shop.
CREATE TABLE IF NOT EXISTS ProductLevel (ProductLevelID INT PRIMARY KEY, ProductLevelName VARCHAR(100) NOT NULL,
  IsMasterShop TINYINT NOT NULL DEFAULT 0, MasterShopID INT NULL);
CREATE TABLE IF NOT EXISTS StaffRoleAccess (StaffRoleID INT NOT NULL, ProductLevelID INT NOT NULL, PRIMARY KEY (StaffRoleID, ProductLevelID));
CREATE TABLE IF NOT EXISTS SaleMode (SaleModeID INT PRIMARY KEY, SaleModeName VARCHAR(50) NOT NULL);
CREATE TABLE IF NOT EXISTS Product (ProductID INT PRIMARY KEY, ProductName VARCHAR(100) NOT NULL, IsFlexibleSet TINYINT NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS OrderTransaction (TransactionID INT PRIMARY KEY, ShopID INT NOT NULL, SaleDate DATETIME NOT NULL, SaleModeID INT NOT NULL);
-- A component line chosen in a flexible set points at the set's line.
CREATE TABLE IF NOT EXISTS OrderDetail (OrderDetailID INT PRIMARY KEY, TransactionID INT NOT NULL, ProductID INT NOT NULL,
  Amount DECIMAL(10,2) NOT NULL, TotalPrice DECIMAL(12,2) NOT NULL, ParentOrderDetailID INT NULL);

INSERT IGNORE INTO Language VALUES (1, 'en-US');
INSERT INTO BackOfficeSetting SELECT 0 FROM DUAL WHERE NOT EXISTS (SELECT * FROM BackOfficeSetting);
INSERT IGNORE INTO SaleMode VALUES (1, 'Dine In'), (2, 'Take Away');
INSERT IGNORE INTO ProductLevel VALUES (1, 'North', 1, NULL), (2, 'South', 1, NULL),
  (11, 'North Shop A', 0, 1), (12, 'North Shop B', 0, 1), (21, 'South Shop', 0, 2);
INSERT IGNORE INTO StaffRoleAccess VALUES (1, 11), (1, 12), (1, 21);
