-- A symbol library database (HydraulicGenericData.mdb, as LibraryDetails in HyDrawData.sql names it):
-- menu tree, symbol pages and update dates. Written for the Access engine stand-in (stubs/OleDb), as HyDrawData.sql.
CREATE TABLE MenuData (NodeID INTEGER PRIMARY KEY AUTOINCREMENT, NodeName TEXT(255) COLLATE NOCASE, ParentID LONG DEFAULT 0, IsStackable YESNO DEFAULT 0,
  SortOrder LONG DEFAULT 0, FolderID TEXT(50) COLLATE NOCASE, ComponentTypeID LONG);
CREATE TABLE GN_PAGEDATA (DrawingName TEXT(255) COLLATE NOCASE, NodeID LONG DEFAULT 0, Path TEXT(255) COLLATE NOCASE, ComponentTypeID LONG, ApplicationID LONG,
  IsStackable YESNO DEFAULT 0, DateCreated DATE, DateModified DATE, DisplayOrder INTEGER, VESTModified DATE, ModifiedBy TEXT COLLATE NOCASE);
CREATE TABLE Last_Update_Info (Item_Name CHAR(25) COLLATE NOCASE, Update_Date DATE);
CREATE TABLE Last_Import_Info (Item_Name CHAR(25) COLLATE NOCASE, Update_Date DATE);
CREATE TABLE LibraryName (Library TEXT(100) COLLATE NOCASE);

INSERT INTO LibraryName (Library) VALUES ('Hydraulic Generic');
-- The four date rows that LibrariesData's fallback seeds when it creates these tables.
INSERT INTO Last_Update_Info (Item_Name, Update_Date) VALUES ('Server_Time', '2000-01-01 00:00:00'), ('Update_Client_Time', '2000-01-01 00:00:00'),
  ('Server_Time_DWG', '2000-01-01 00:00:00'), ('Update_Client_Time_DWG', '2000-01-01 00:00:00');
INSERT INTO Last_Import_Info SELECT * FROM Last_Update_Info;
