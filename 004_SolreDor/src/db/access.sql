-- Schema of the program's Access (.mdb) databases, as the Jet stand-in (stubs/JetOleDb, SQLite) creates a
-- new one: settings/profiles, index profiles and index, and the Access audit DB. Empty tables, but for the
-- Composer doc type and the starter privacy patterns.
CREATE TABLE DocType (ID INTEGER PRIMARY KEY AUTOINCREMENT, DocClassName TEXT, SampleFile TEXT, SourceFolder TEXT,
  DestinationFolder TEXT, BackupFolder TEXT, FileRenameString TEXT, FolderString TEXT, WorkflowName TEXT,
  MineBarcodes BIT DEFAULT 0, MineText BIT DEFAULT 0, SearchablePDF BIT DEFAULT 0, SplitFiles BIT DEFAULT 0,
  SaveXML BIT DEFAULT 0, SaveCSV BIT DEFAULT 0, MoveToBackup BIT DEFAULT 0, RejectOnQAIssues BIT DEFAULT 0,
  SaveToDITClouds BIT DEFAULT 0, WatchDITC BIT DEFAULT 0, EmailFile BIT DEFAULT 0, QAConfidence INTEGER DEFAULT 0,
  SplitCount INTEGER DEFAULT 0, AnchorString TEXT, AnchorLeft INTEGER, AnchorTop INTEGER, AnchorX INTEGER,
  AnchorY INTEGER, AnchorWidth INTEGER, AnchorHeight INTEGER);
-- The Composer's own document type, which its main window loads at start; its texts are empty, as a saved type's.
INSERT INTO DocType (DocClassName, SampleFile, SourceFolder, DestinationFolder) VALUES ('Composer', '', '', '');
CREATE TABLE DocTypeZones (ID INTEGER PRIMARY KEY AUTOINCREMENT, DocClassName TEXT, ZoneNumber INTEGER,
  FieldName TEXT, ZoneLocation TEXT, RegexRule TEXT, OCRChars TEXT, OCRRegion TEXT, Page INTEGER);
CREATE TABLE PrivacyScripts (ID INTEGER PRIMARY KEY AUTOINCREMENT, PatternName TEXT, WorkflowName TEXT,
  Description TEXT, RedactionScript TEXT, Active BIT DEFAULT 1, Visible BIT DEFAULT 1, Masking TEXT,
  Replacement TEXT, Tasktype TEXT DEFAULT 'regex');
CREATE TABLE AuditSettings (AuditInfractions INTEGER, AuditDetails INTEGER, PrivacyMethod INTEGER);
CREATE TABLE CloudStorage (ID INTEGER PRIMARY KEY AUTOINCREMENT, CloudName TEXT, CloudType TEXT, IOType TEXT,
  Field1 TEXT, Field2 TEXT, Field3 TEXT, Field4 TEXT);
CREATE TABLE dbindex (ID INTEGER PRIMARY KEY AUTOINCREMENT, IndexName TEXT, FieldName TEXT, DataType TEXT,
  DefaultValue TEXT, ShowUI BIT DEFAULT 0, DisplayName TEXT, InputBoxType TEXT, Required BIT DEFAULT 0,
  AllowModify BIT DEFAULT 0, DisplayOrder INTEGER DEFAULT 0, DropDownSourceTable TEXT, DropDownTextField TEXT,
  DropDownValueField TEXT, DropDownAllowAddNew BIT DEFAULT 0, AllowedCharacters TEXT, RegexRule TEXT);
-- The index profiles: one per IndexName of dbindex (the profile editor saves its fields there, the
-- profile delete removes them), each indexing into the Documents table of this same file.
CREATE VIEW Connections AS SELECT DISTINCT IndexName AS ConnectionName, 'Access' AS DBType,
  (SELECT file FROM pragma_database_list WHERE name = 'main') AS AccessDB FROM dbindex;
CREATE TABLE SearchFilters (ID INTEGER PRIMARY KEY AUTOINCREMENT, FilterName TEXT, SQLString TEXT, DBName TEXT);
CREATE TABLE Documents (ID INTEGER PRIMARY KEY AUTOINCREMENT, Title TEXT, DocType TEXT, FilePath TEXT, UniqueID TEXT);
CREATE TABLE dbLanguage (ID TEXT PRIMARY KEY, FormObj TEXT, English TEXT, Dutch TEXT, German TEXT, French TEXT,
  Spanish TEXT, Russian TEXT, Norwegian TEXT, Greek TEXT);
CREATE TABLE DocsProcessed (ID INTEGER PRIMARY KEY AUTOINCREMENT, FileName TEXT, SourceFile TEXT, UserEmail TEXT,
  ProfileName TEXT, UniqueID TEXT, ParentID TEXT, PagesProcessedCount INTEGER DEFAULT 0, WorkFlow TEXT, DocType TEXT,
  LastStep TEXT, Status TEXT, Description TEXT, ItemCount INTEGER DEFAULT 0, ExtractedText TEXT, OCRConfidence TEXT,
  ExtractedBarcodes TEXT, BarcodeConfidence TEXT, FileRename TEXT, FolderName TEXT, CreatedDate DATETIME);
CREATE TABLE FileInfractions (ID INTEGER PRIMARY KEY AUTOINCREMENT, SourcePath TEXT, DestPath TEXT, UserEmail TEXT,
  InfractionCount INTEGER DEFAULT 0, InfractionTypes TEXT, UniqueID TEXT, Status TEXT, CreatedDate DATETIME, QCDate DATETIME);
CREATE TABLE DetailedINfractions (ID INTEGER PRIMARY KEY AUTOINCREMENT, UserEmail TEXT, PrivScript TEXT,
  InfractionText TEXT, PageNumber INTEGER, ItemCount INTEGER, Location TEXT, FilePath TEXT, UniqueID TEXT,
  InspectionDate DATETIME);
-- The starter privacy patterns of the "Default" workflow (pattern search, privacy inspection).
INSERT INTO PrivacyScripts (PatternName, WorkflowName, Description, RedactionScript, Masking) VALUES
  ('SSN', 'Default', 'Social security number', '\b\d{3}-\d{2}-\d{4}\b', 'Blackout'),
  ('Email', 'Default', 'E-mail address', '\b[A-Za-z0-9._%+-]+@[A-Za-z0-9.-]+\.[A-Za-z]{2,}\b', 'Blackout'),
  ('Credit Card', 'Default', 'Credit card number', '\b\d{4}[ -]?\d{4}[ -]?\d{4}[ -]?\d{4}\b', 'Blackout');
