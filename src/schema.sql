-- Tables the CostClass jobs use, with the columns its SQL names. Loading it empties them.
DROP TABLE IF EXISTS ProductLevel, StaffAccess, StaffRoleAccessInventory, MaterialGroup, MaterialDept, Materials, UnitLarge, UnitRatio, MaterialCostGroup, MaterialCostTable;
CREATE TABLE ProductLevel (ProductLevelID int PRIMARY KEY, ProductLevelName varchar(100), ProductLevelOrder int NOT NULL DEFAULT 0, IsInv tinyint NOT NULL DEFAULT 0, IsShop tinyint NOT NULL DEFAULT 0, Deleted tinyint NOT NULL DEFAULT 0);
CREATE TABLE StaffAccess (StaffRoleID int, ProductLevelID int, PRIMARY KEY (StaffRoleID, ProductLevelID));
CREATE TABLE StaffRoleAccessInventory (StaffRoleID int, ProductLevelID int, PRIMARY KEY (StaffRoleID, ProductLevelID));
CREATE TABLE MaterialGroup (MaterialGroupID int PRIMARY KEY, Deleted tinyint NOT NULL DEFAULT 0);
CREATE TABLE MaterialDept (MaterialDeptID int PRIMARY KEY, MaterialGroupID int, Deleted tinyint NOT NULL DEFAULT 0);
CREATE TABLE Materials (MaterialID int PRIMARY KEY, MaterialDeptID int, MaterialCode varchar(50), MaterialName varchar(100), Deleted tinyint NOT NULL DEFAULT 0);
CREATE TABLE UnitLarge (UnitLargeID int PRIMARY KEY, UnitLargeName varchar(100));
CREATE TABLE UnitRatio (UnitLargeID int PRIMARY KEY, UnitSmallID int, UnitSmallRatio decimal(18,4));
CREATE TABLE MaterialCostGroup (MaterialCostGroupID int PRIMARY KEY, StartDate date, EndDate date, InsertStaffID int, UpdateStaffID int, InsertDate datetime, UpdateDate datetime);
CREATE TABLE MaterialCostTable (MaterialCostGroupID int, MaterialID int, SelectUnitLargeID int, MaterialPrice decimal(18,4), UnitSmallID int, UnitSmallRatio decimal(18,4), PRIMARY KEY (MaterialCostGroupID, MaterialID));
