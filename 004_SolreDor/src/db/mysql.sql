-- Audit DB of the program's "mySQL" option (MariaDB): the tables and columns that the code's SQL uses.
CREATE TABLE IF NOT EXISTS DocsProcessed (ID INT AUTO_INCREMENT PRIMARY KEY, FileName VARCHAR(1024), SourceFile VARCHAR(1024),
  UserEmail VARCHAR(255), ProfileName VARCHAR(255), UniqueID VARCHAR(64), ParentID VARCHAR(64), PagesProcessedCount INT DEFAULT 0,
  WorkFlow VARCHAR(255), DocType VARCHAR(255), LastStep VARCHAR(1024), Status VARCHAR(64), Description TEXT, ItemCount INT DEFAULT 0,
  ExtractedText TEXT, OCRConfidence TEXT, ExtractedBarcodes TEXT, BarcodeConfidence TEXT, FileRename VARCHAR(1024),
  FolderName VARCHAR(1024), CreatedDate DATETIME, KEY (UniqueID));
CREATE TABLE IF NOT EXISTS FileInfractions (ID INT AUTO_INCREMENT PRIMARY KEY, SourcePath VARCHAR(1024), DestPath VARCHAR(1024),
  UserEmail VARCHAR(255), InfractionCount INT DEFAULT 0, InfractionTypes TEXT, UniqueID VARCHAR(64), Status VARCHAR(64),
  CreatedDate DATETIME, QCDate DATETIME, KEY (UniqueID));
CREATE TABLE IF NOT EXISTS DetailedINfractions (ID INT AUTO_INCREMENT PRIMARY KEY, UserEmail VARCHAR(255), PrivScript VARCHAR(255),
  InfractionText TEXT, PageNumber INT, ItemCount INT, Location VARCHAR(255), FilePath VARCHAR(1024), UniqueID VARCHAR(64),
  InspectionDate DATETIME, KEY (UniqueID));
