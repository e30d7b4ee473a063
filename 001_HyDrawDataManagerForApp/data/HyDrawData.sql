-- HyDrawData.mdb: applications, symbol libraries, property data types, units and connection lines.
-- Written for the Access engine stand-in (stubs/OleDb): a SQLite database, Jet type names,
-- autonumbers as INTEGER PRIMARY KEY AUTOINCREMENT, text compared without case as in Access.
CREATE TABLE Applications (ApplicationID INTEGER PRIMARY KEY AUTOINCREMENT, Application TEXT(50) COLLATE NOCASE);
CREATE TABLE LibraryDetails (ID INTEGER PRIMARY KEY AUTOINCREMENT, LibraryName TEXT(100) COLLATE NOCASE, DatabaseName TEXT(255) COLLATE NOCASE, SymbolLibraryPath TEXT(255) COLLATE NOCASE,
  IsUserData YESNO DEFAULT 0, IsDefaultData YESNO DEFAULT 0, IsEvalVersion YESNO DEFAULT 0, ParentLibraryID LONG DEFAULT 0, IsSubSystem YESNO DEFAULT 0);
CREATE TABLE PropertyDataType (PropertyTypeID INTEGER PRIMARY KEY AUTOINCREMENT, PropertyType TEXT(50) COLLATE NOCASE, DisplayName TEXT(255) COLLATE NOCASE);
CREATE TABLE Unit (UnitID INTEGER PRIMARY KEY AUTOINCREMENT, Unit TEXT(50) COLLATE NOCASE, UnitPrecision LONG, Description TEXT(100) COLLATE NOCASE, InternalName TEXT(100) COLLATE NOCASE);
CREATE TABLE UnitCategory (UnitCategoryID INTEGER PRIMARY KEY AUTOINCREMENT, UnitCategory TEXT(100) COLLATE NOCASE, InternalName TEXT(100) COLLATE NOCASE,
  UnitIDMetric LONG, UnitIDImperial LONG, IsUserData YESNO DEFAULT 0);
CREATE TABLE Units (UnitID LONG, CategoryID LONG);
CREATE TABLE UnitConversion (FromUnitID LONG, ToUnitID LONG, MultiplicationFactor DOUBLE);
CREATE TABLE UnitSetting (CurrentUnitType LONG);
CREATE TABLE ConnectionType (ConnectionTypeID INTEGER PRIMARY KEY AUTOINCREMENT, ConnectionType TEXT(100) COLLATE NOCASE, InternalName TEXT(100) COLLATE NOCASE,
  Layer TEXT(100) COLLATE NOCASE, Color LONG, LinePattern TEXT(100) COLLATE NOCASE, LineWeight DOUBLE, ApplicationID LONG, AllowEdit YESNO DEFAULT 0);
CREATE TABLE ConnectionProperty (PropertyID INTEGER PRIMARY KEY AUTOINCREMENT, InternalName TEXT(100) COLLATE NOCASE, DisplayName TEXT(100) COLLATE NOCASE,
  PropertyDataType LONG, UnitCategory LONG, DisplayProperty YESNO DEFAULT 0, AllowEdit YESNO DEFAULT 0, MandatoryItem YESNO DEFAULT 0);
CREATE TABLE ConnectionDesignProperty (PropertyID INTEGER PRIMARY KEY AUTOINCREMENT, InternalName TEXT(100) COLLATE NOCASE, DisplayName TEXT(100) COLLATE NOCASE,
  PropertyDataType LONG, UnitCategory LONG, DisplayProperty YESNO DEFAULT 0, AllowEdit YESNO DEFAULT 0, MandatoryItem YESNO DEFAULT 0);
CREATE TABLE LinkConnectionProperty (ConnectionTypeID LONG, PropertyID LONG, SortKey LONG);
CREATE TABLE LinkConnectionDesignProperty (ConnectionTypeID LONG, PropertyID LONG, SortKey LONG);
CREATE TABLE LinkConnectionDisplayProperty (ConnectionTypeID LONG, PropertyID LONG, isVisible LOGICAL);
CREATE TABLE ConnectionDisplayProperties (PropertyID INTEGER CONSTRAINT PrimaryKey PRIMARY KEY AUTOINCREMENT, InternalName TEXT(100) UNIQUE COLLATE NOCASE, DisplayName TEXT(100) COLLATE NOCASE);
CREATE TABLE ConnectionDisplayPropertyInfo (DisplayPropID LONG, PropertyID LONG, isDesignProperty LOGICAL, Prefix TEXT(20) COLLATE NOCASE, Suffix TEXT(20) COLLATE NOCASE,
  ShowUnit LOGICAL, PropIndex INTEGER);
CREATE TABLE ConnectionLineType (LineTypeID INTEGER CONSTRAINT PrimaryKey PRIMARY KEY AUTOINCREMENT, LineType TEXT(20) COLLATE NOCASE, LineTypeInternalName VARCHAR(50) COLLATE NOCASE);
CREATE TABLE PipeNTubeMaterial (MaterialID INTEGER CONSTRAINT PrimaryKey PRIMARY KEY AUTOINCREMENT, Material TEXT(50) COLLATE NOCASE);
CREATE TABLE PipesNTubes (LineID INTEGER CONSTRAINT PrimaryKey PRIMARY KEY AUTOINCREMENT, LineTypeID LONG, MaterialID LONG, RatedPressure DOUBLE, NominalSize TEXT(20) COLLATE NOCASE);
CREATE TABLE LinkedPhysicalConnectionModelProperties (PropertyID NUMBER, LineTypeID NUMBER, SortKey NUMBER);
CREATE TABLE LinkedPhysicalConnectionDesignProperties (PropertyID NUMBER, LineTypeID NUMBER, SortKey NUMBER);
CREATE TABLE LinkedPhysicalConnectionDisplayProperties (PropertyID NUMBER, LineTypeID NUMBER, isVisible YESNO);
CREATE TABLE LinkedConnectionLineWithLineType (ConnectionTypeID LONG, LineTypeID LONG);
CREATE TABLE TableNameID (LineID NUMBER, ID NUMBER);
CREATE TABLE TableNameOD (LineID NUMBER, OD NUMBER);
CREATE TABLE TableNameWallThickness (LineID NUMBER, WallThickness NUMBER);

INSERT INTO Applications (ApplicationID, Application) VALUES (1, 'Hydraulic'), (2, 'Pneumatic'), (3, 'Electrical');
INSERT INTO PropertyDataType (PropertyTypeID, PropertyType, DisplayName) VALUES (1, 'Text', 'Text'), (2, 'Number', 'Number'), (3, 'Currency', 'Currency'), (4, 'Yes/No', 'Yes/No');
INSERT INTO UnitSetting (CurrentUnitType) VALUES (0);
INSERT INTO ConnectionLineType (LineTypeID, LineType, LineTypeInternalName) VALUES (1, 'Pipe', 'Pipe'), (2, 'Tube', 'Tube'), (3, 'Hose', 'Hose');
INSERT INTO LibraryDetails (LibraryName, DatabaseName, SymbolLibraryPath, IsUserData, IsDefaultData, IsEvalVersion, ParentLibraryID, IsSubSystem)
  VALUES ('Hydraulic Generic', 'HydraulicGenericData.mdb', 'Symbols', 0, 1, 0, 0, 0);
INSERT INTO Unit (UnitID, Unit, UnitPrecision, Description, InternalName) VALUES
  (1, 'bar', 1, 'Bar', 'Bar'), (2, 'psi', 0, 'Pound per square inch', 'Psi'),
  (3, 'l/min', 1, 'Litre per minute', 'LitrePerMinute'), (4, 'gpm', 1, 'US gallon per minute', 'GallonPerMinute'),
  (5, 'mm', 1, 'Millimetre', 'Millimetre'), (6, 'in', 2, 'Inch', 'Inch'),
  (7, 'cm3', 1, 'Cubic centimetre', 'CubicCentimetre'), (8, 'in3', 2, 'Cubic inch', 'CubicInch'),
  (9, 'kW', 1, 'Kilowatt', 'Kilowatt'), (10, 'hp', 1, 'Horsepower', 'Horsepower'),
  (11, 'N', 0, 'Newton', 'Newton'), (12, 'lbf', 0, 'Pound-force', 'PoundForce'),
  (13, 'Nm', 1, 'Newton metre', 'NewtonMetre'), (14, 'lbf ft', 1, 'Pound-force foot', 'PoundForceFoot'),
  (15, 'kg', 1, 'Kilogram', 'Kilogram'), (16, 'lb', 1, 'Pound', 'Pound'),
  (17, 'l', 1, 'Litre', 'Litre'), (18, 'gal', 1, 'US gallon', 'Gallon'),
  (19, 'rpm', 0, 'Revolutions per minute', 'RevolutionsPerMinute'),
  (20, 'm/s', 2, 'Metre per second', 'MetrePerSecond'), (21, 'ft/s', 2, 'Foot per second', 'FootPerSecond');
INSERT INTO UnitCategory (UnitCategoryID, UnitCategory, InternalName, UnitIDMetric, UnitIDImperial, IsUserData) VALUES
  (1, 'Pressure', 'Pressure', 1, 2, 0), (2, 'Flow', 'Flow', 3, 4, 0), (3, 'Length', 'Length', 5, 6, 0),
  (4, 'Displacement', 'Displacement', 7, 8, 0), (5, 'Power', 'Power', 9, 10, 0), (6, 'Force', 'Force', 11, 12, 0),
  (7, 'Torque', 'Torque', 13, 14, 0), (8, 'Mass', 'Mass', 15, 16, 0), (9, 'Volume', 'Volume', 17, 18, 0),
  (10, 'Rotational Speed', 'RotationalSpeed', 19, 19, 0), (11, 'Velocity', 'Velocity', 20, 21, 0);
INSERT INTO Units (UnitID, CategoryID) VALUES (1, 1), (2, 1), (3, 2), (4, 2), (5, 3), (6, 3), (7, 4), (8, 4), (9, 5), (10, 5),
  (11, 6), (12, 6), (13, 7), (14, 7), (15, 8), (16, 8), (17, 9), (18, 9), (19, 10), (20, 11), (21, 11);
INSERT INTO UnitConversion (FromUnitID, ToUnitID, MultiplicationFactor) VALUES
  (1, 2, 14.503773773), (2, 1, 0.0689475729), (3, 4, 0.264172052), (4, 3, 3.785411784), (5, 6, 0.0393700787), (6, 5, 25.4),
  (7, 8, 0.0610237441), (8, 7, 16.387064), (9, 10, 1.341022090), (10, 9, 0.745699872), (11, 12, 0.224808943), (12, 11, 4.448221615),
  (13, 14, 0.737562149), (14, 13, 1.355817948), (15, 16, 2.204622622), (16, 15, 0.45359237), (17, 18, 0.264172052), (18, 17, 3.785411784),
  (20, 21, 3.280839895), (21, 20, 0.3048);
-- Connection line types the plug-in's line commands draw (003 CreateConnection.vb: PresLine ... CustomLine); plain lines
-- are converted to the type named 'Pressure' (ModifyConnection.vb FilterForJumper).
INSERT INTO ConnectionType (ConnectionTypeID, ConnectionType, InternalName, Layer, Color, LinePattern, LineWeight, ApplicationID, AllowEdit) VALUES
  (1, 'Pressure', 'Pressure', 'HYD_PRESSURE', 1, 'CONTINUOUS', 0.5, 1, 0), (2, 'Tank Line', 'Tank', 'HYD_TANK', 5, 'CONTINUOUS', 0.35, 1, 0),
  (3, 'Drain Line', 'Drain', 'HYD_DRAIN', 3, 'HIDDEN', 0.25, 1, 0), (4, 'Suction Line', 'Suction', 'HYD_SUCTION', 4, 'CONTINUOUS', 0.5, 1, 0),
  (5, 'Pilot Line', 'Pilot', 'HYD_PILOT', 2, 'DASHED', 0.25, 1, 0), (6, 'Working Line', 'Working', 'HYD_WORKING', 6, 'CONTINUOUS', 0.35, 1, 0),
  (7, 'Custom Line 1', 'Line1', 'HYD_LINE1', 7, 'CONTINUOUS', 9999, 1, 1), (8, 'Custom Line 2', 'Line2', 'HYD_LINE2', 8, 'CONTINUOUS', 9999, 1, 1),
  (9, 'Custom Line 3', 'Line3', 'HYD_LINE3', 9, 'CONTINUOUS', 9999, 1, 1), (10, 'Custom Line 4', 'Line4', 'HYD_LINE4', 10, 'CONTINUOUS', 9999, 1, 1),
  (11, 'Custom Line 5', 'Line5', 'HYD_LINE5', 11, 'CONTINUOUS', 9999, 1, 1), (12, 'Custom Line', 'lINE7', 'HYD_LINE7', 12, 'CONTINUOUS', 9999, 1, 1);
-- The pipe, tube and hose properties: the mandatory three and the sizes kept in TableName<Property>.
INSERT INTO ConnectionProperty (PropertyID, InternalName, DisplayName, PropertyDataType, UnitCategory, DisplayProperty, AllowEdit, MandatoryItem) VALUES
  (1, 'Material', 'Material', 1, 0, 1, 0, 1), (2, 'NominalSize', 'Nominal Size', 1, 0, 1, 0, 1), (3, 'RatedPressure', 'Rated Pressure', 2, 1, 1, 0, 1),
  (4, 'ID', 'ID', 2, 3, 1, 0, 0), (5, 'OD', 'OD', 2, 3, 1, 0, 0), (6, 'WallThickness', 'Wall Thickness', 2, 3, 1, 0, 0);
INSERT INTO LinkedPhysicalConnectionModelProperties (PropertyID, LineTypeID, SortKey)
  SELECT PropertyID, LineTypeID, PropertyID FROM ConnectionProperty, ConnectionLineType WHERE LineTypeID IN (1, 2, 3);
