-- GeometryData.mdb: CAD files, their categories and folders, and their links to component models.
-- Written for the Access engine stand-in (stubs/OleDb), as HyDrawData.sql.
CREATE TABLE CADFiles (ID INTEGER PRIMARY KEY AUTOINCREMENT, FileName TEXT(255) COLLATE NOCASE, CategoryID LONG, SubFolderID LONG);
CREATE TABLE Category (CategoryID INTEGER PRIMARY KEY AUTOINCREMENT, CategoryName TEXT(100) COLLATE NOCASE);
CREATE TABLE FolderPath (ID INTEGER PRIMARY KEY AUTOINCREMENT, FolderPath TEXT(255) COLLATE NOCASE, isWebFolder YESNO DEFAULT 0);
CREATE TABLE SubFolders (SubFolderID INTEGER PRIMARY KEY AUTOINCREMENT, FolderName TEXT(255) COLLATE NOCASE, FolderID LONG);
CREATE TABLE ComponentCADFile (ID INTEGER PRIMARY KEY AUTOINCREMENT, FileID LONG, CompID LONG);
