-- The bundled database in its plainest working form, for MariaDB.
CREATE TABLE t_Employee (FID int PRIMARY KEY, FName varchar(50), FName_Spell varchar(50), FSFZH varchar(18),
  FBirthDay date, FSex varchar(2), FWorkCardID varchar(20), FParentID int);
CREATE TABLE chk_Emp_WorkCard_Data (FDate date, FCardID varchar(20), FEmpID int, FDeptID int, FDateTime datetime);
-- Rows of an employee (FID of t_Employee) or of a product.
CREATE TABLE Emp_ManStory (FID int, FText varchar(200));
CREATE TABLE Emp_CommunityConnection (FID int, FText varchar(200));
CREATE TABLE Emp_Certificate (FID int, FText varchar(200));
CREATE TABLE Prod_WorkingProcedure (FID int, FText varchar(200));
CREATE TABLE Base_gz_Materiel (FID int PRIMARY KEY, FName varchar(50), FName_Spell varchar(50));
-- The users of the sign-in stand-in; FEmployeeID links one to t_Employee, 0 to none.
CREATE TABLE t_User (FID int AUTO_INCREMENT PRIMARY KEY, FName varchar(50) UNIQUE, FEmployeeID int NOT NULL DEFAULT 0);
INSERT INTO t_User (FName) VALUES ('admin');
