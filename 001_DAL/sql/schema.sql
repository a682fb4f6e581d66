-- Schema, seed data and stored procedures of the boots database, in MariaDB's dialect.
-- Inside a procedure a parameter shadows a column of the same name, so columns are qualified.
CREATE DATABASE IF NOT EXISTS boots;
USE boots;

CREATE TABLE Vessel (ID INT PRIMARY KEY, Name VARCHAR(100) NOT NULL);
CREATE TABLE MaterialCompositionType (ID INT AUTO_INCREMENT PRIMARY KEY, Name VARCHAR(100) NOT NULL,
  Description VARCHAR(255), Comments VARCHAR(255));
CREATE TABLE BootFunctionType (ID INT AUTO_INCREMENT PRIMARY KEY, Name VARCHAR(100) NOT NULL);
CREATE TABLE LocationOnObjectType (ID INT AUTO_INCREMENT PRIMARY KEY, Name VARCHAR(100) NOT NULL);
CREATE TABLE HeadType (ID INT AUTO_INCREMENT PRIMARY KEY, Name VARCHAR(100) NOT NULL);
CREATE TABLE Head (ID INT AUTO_INCREMENT PRIMARY KEY, VesselId INT REFERENCES Vessel (ID),
  UpdatedAt DATETIME);
CREATE TABLE Shell (ID INT AUTO_INCREMENT PRIMARY KEY, VesselId INT REFERENCES Vessel (ID),
  CreatedBy VARCHAR(256), UpdatedBy VARCHAR(256), UpdatedAt DATETIME);
CREATE TABLE Boot (ID INT AUTO_INCREMENT PRIMARY KEY, HeadId INT REFERENCES Head (ID),
  ShellId INT REFERENCES Shell (ID));

INSERT INTO Vessel VALUES (30, 'Vessel 30'), (31, 'Vessel 31');
INSERT INTO MaterialCompositionType (Name) VALUES ('CARBON STEEL'), ('STAINLESS STEEL'), ('RUBBER');
INSERT INTO BootFunctionType (Name) VALUES ('Support'), ('Seal'), ('Drain');
INSERT INTO LocationOnObjectType (Name) VALUES ('Top'), ('Bottom'), ('Side');
INSERT INTO HeadType (Name) VALUES ('Elliptical'), ('Hemispherical'), ('Flat');
INSERT INTO Head (ID, VesselId) VALUES (1, 30), (2, 30), (3, 31);
INSERT INTO Shell (ID, VesselId) VALUES (1, 30), (2, 30), (3, 31);
INSERT INTO Boot (ID, HeadId, ShellId) VALUES (1, 1, 1), (2, 2, 2), (3, 3, 3);

DELIMITER //
CREATE PROCEDURE usp_UIBootOutputFullByVesselId(IN VesselId INT, IN DataLevel INT)
BEGIN
  SELECT b.ID AS BootID FROM Boot b JOIN Head h ON h.ID = b.HeadId WHERE h.VesselId = VesselId ORDER BY b.ID;
  SELECT b.HeadId, b.ShellId FROM Boot b JOIN Head h ON h.ID = b.HeadId WHERE h.VesselId = VesselId ORDER BY b.ID;
END //
CREATE PROCEDURE usp_UIBootOutputFullByBootId(IN BootId INT, IN DataLevel INT)
BEGIN
  SELECT b.ID AS BootID FROM Boot b WHERE b.ID = BootId;
  SELECT b.HeadId, b.ShellId FROM Boot b WHERE b.ID = BootId;
END //
CREATE PROCEDURE usp_UIBootCreate(IN HeadID INT, IN ShellID INT, OUT NewBootId INT)
BEGIN
  INSERT INTO Boot (HeadId, ShellId) VALUES (HeadID, ShellID);
  SET NewBootId = LAST_INSERT_ID();
END //
CREATE PROCEDURE usp_UIBootUpdate(IN HeadID INT, IN ShellID INT, IN BootID INT, IN DataLevel INT)
  UPDATE Boot b SET b.HeadId = HeadID, b.ShellId = ShellID WHERE b.ID = BootID //
CREATE PROCEDURE usp_UIHeadListByVesselId(IN VesselId INT)
  SELECT h.ID, h.VesselId FROM Head h WHERE h.VesselId = VesselId ORDER BY h.ID //
CREATE PROCEDURE usp_UIReturnHeadListByHeadId(IN HeadId INT)
  SELECT h.ID, h.VesselId FROM Head h WHERE h.ID = HeadId //
CREATE PROCEDURE usp_UIHeadAddByVesselID(OUT NewHeadId INT)
BEGIN
  INSERT INTO Head () VALUES ();
  SET NewHeadId = LAST_INSERT_ID();
END //
CREATE PROCEDURE usp_UIHeadUpdateByHeadId(IN HeadId INT)
  UPDATE Head h SET h.UpdatedAt = NOW() WHERE h.ID = HeadId //
CREATE PROCEDURE usp_UIVesselShellListByVesselId(IN VesselId INT)
  SELECT s.ID, s.VesselId FROM Shell s WHERE s.VesselId = VesselId ORDER BY s.ID //
CREATE PROCEDURE usp_UIVesselShellListByShellId(IN ShellId INT)
  SELECT s.ID, s.VesselId FROM Shell s WHERE s.ID = ShellId //
CREATE PROCEDURE usp_UIVesselShellAdd(IN UserId VARCHAR(256), OUT NewShellId INT)
BEGIN
  INSERT INTO Shell (CreatedBy) VALUES (UserId);
  SET NewShellId = LAST_INSERT_ID();
END //
CREATE PROCEDURE usp_UIVesselShellUpdate(IN ShellId INT, IN UserId VARCHAR(256))
  UPDATE Shell s SET s.UpdatedBy = UserId, s.UpdatedAt = NOW() WHERE s.ID = ShellId //
CREATE PROCEDURE usp_UIReturnMaterialCompositionTypeList()
  SELECT m.ID, m.Name, m.Description, m.Comments FROM MaterialCompositionType m ORDER BY m.ID //
CREATE PROCEDURE usp_UIReturnBootFunctionTypeList()
  SELECT t.ID, t.Name FROM BootFunctionType t ORDER BY t.ID //
CREATE PROCEDURE usp_UIReturnLocationOnObjectTypeList()
  SELECT t.ID, t.Name FROM LocationOnObjectType t ORDER BY t.ID //
CREATE PROCEDURE usp_UIReturnHeadTypeList()
  SELECT t.ID, t.Name FROM HeadType t ORDER BY t.ID //
CREATE PROCEDURE usp_UIMaterialCompositionTypeAdd(IN NewMaterialName VARCHAR(100), IN NewDescription VARCHAR(255),
  IN NewComments VARCHAR(255), OUT NewMaterialTypeId INT)
BEGIN
  INSERT INTO MaterialCompositionType (Name, Description, Comments) VALUES (NewMaterialName, NewDescription, NewComments);
  SET NewMaterialTypeId = LAST_INSERT_ID();
END //
DELIMITER ;
