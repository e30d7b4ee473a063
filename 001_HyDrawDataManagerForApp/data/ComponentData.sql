-- ComponentData.mdb: component models, their types and groups, property definitions, manufacturers,
-- documents, symbol links, empty cavities and external ports. Per-property tables (Component<Prop>
-- and master lists <Prop>) are made by the library as properties are added.
-- Written for the Access engine stand-in (stubs/OleDb), as HyDrawData.sql.
CREATE TABLE Components (ModelCodeID INTEGER PRIMARY KEY AUTOINCREMENT, ModelCode TEXT(255) COLLATE NOCASE, ManufacturerID LONG, Description TEXT(255) COLLATE NOCASE,
  ComponentTypeID LONG, BaseModel TEXT(255) COLLATE NOCASE, ApplicationID LONG);
CREATE TABLE ComponentTypes (ComponentTypeID INTEGER PRIMARY KEY AUTOINCREMENT, ComponentType TEXT(100) COLLATE NOCASE, ComponentCode TEXT(50) COLLATE NOCASE,
  HasSymbol YESNO DEFAULT 0, ApplicationID LONG, ComponentTypeGroupID NUMBER, IsSubSystems YESNO DEFAULT 0);
CREATE TABLE ComponentTypeGroup (ID INTEGER CONSTRAINT PrimaryKey PRIMARY KEY AUTOINCREMENT, GroupInternalName TEXT(100) UNIQUE COLLATE NOCASE, GroupDisplayName TEXT(100) COLLATE NOCASE,
  IsHydraulic YESNO DEFAULT 0, IsPneumatic YESNO DEFAULT 0, IsElectrical YESNO DEFAULT 0, IsAccessory YESNO DEFAULT 0, IsSubSystems YESNO DEFAULT 0, MediumCode VARCHAR COLLATE NOCASE);
CREATE TABLE Manufacturer (ManufacturerID INTEGER PRIMARY KEY AUTOINCREMENT, Manufacturer TEXT(100) COLLATE NOCASE);
CREATE TABLE Properties (PropertyID INTEGER PRIMARY KEY AUTOINCREMENT, InternalName TEXT(100) COLLATE NOCASE, DisplayName TEXT(100) COLLATE NOCASE, PropertyDataType LONG,
  UnitCategory LONG, AllowEdit YESNO DEFAULT 0, DisplayProperty YESNO DEFAULT 0, UserData YESNO DEFAULT 0, InternalFieldName TEXT(100) COLLATE NOCASE,
  ExternalFieldName TEXT(100) COLLATE NOCASE, TableName TEXT(100) COLLATE NOCASE, LinkedTableName TEXT(100) COLLATE NOCASE, UseMasterList YESNO DEFAULT 0,
  MandatoryItem YESNO DEFAULT 0);
CREATE TABLE DesignProperties (PropertyID INTEGER PRIMARY KEY AUTOINCREMENT, InternalName TEXT(100) COLLATE NOCASE, DisplayName TEXT(100) COLLATE NOCASE, PropertyDataType LONG,
  UnitCategory LONG, AllowEdit YESNO DEFAULT 0, DisplayProperty YESNO DEFAULT 0, ModelPropertyID LONG, SearchOperator TEXT(20) COLLATE NOCASE, SearchLimit DOUBLE);
CREATE TABLE ComponentProperties (ComponentTypeID LONG, PropertyID LONG, SortKey LONG, IsVisible YESNO DEFAULT 1);
CREATE TABLE ComponentDesignProperties (ComponentTypeID LONG, PropertyID LONG, SortKey LONG, IsVisible YESNO DEFAULT 1);
CREATE TABLE DisplayProperties (PropertyID INTEGER CONSTRAINT PrimaryKey PRIMARY KEY AUTOINCREMENT, InternalName TEXT(100) UNIQUE COLLATE NOCASE, DisplayName TEXT(100) COLLATE NOCASE);
CREATE TABLE DisplayPropertyInfo (DisplayPropID LONG, PropertyID LONG, isDesignProperty LOGICAL, Prefix TEXT(20) COLLATE NOCASE, Suffix TEXT(20) COLLATE NOCASE,
  ShowUnit LOGICAL, PropIndex INTEGER);
CREATE TABLE ComponentDisplayProperties (ComponentTypeID LONG, PropertyID LONG, isVisible LOGICAL);
CREATE TABLE LastUsedPropertyID (LastModelPropId LONG, LastDesignPropId LONG);
CREATE TABLE ComponentPartNumber (ModelCodeID LONG, PartNumber TEXT(255) COLLATE NOCASE);
CREATE TABLE ComponentCost (ModelCodeID LONG, Cost CURRENCY);
CREATE TABLE ComponentAssemblyCost (ModelCodeID LONG, AssemblyCost CURRENCY);
CREATE TABLE ComponentListPrice (ModelCodeID LONG, ListPrice CURRENCY);
CREATE TABLE ComponentItemType (ModelCodeID LONG, ItemType TEXT(100) COLLATE NOCASE);
CREATE TABLE ComponentCatalogNumber (ModelCodeID LONG, CatalogNumber TEXT(100) COLLATE NOCASE);
CREATE TABLE ComponentAccessories (ID INTEGER PRIMARY KEY AUTOINCREMENT, ModelCodeID LONG, AccessoryModelCodeID LONG, Qty LONG);
CREATE TABLE ComponentCategories (CategoryName TEXT(100) COLLATE NOCASE);
CREATE TABLE SymbolComponentLink (SymbolName TEXT(255) COLLATE NOCASE, ModelCodeID LONG, LibraryID LONG);
CREATE TABLE Document (DocumentID INTEGER PRIMARY KEY AUTOINCREMENT, FileName TEXT(255) COLLATE NOCASE, DescriptionID LONG, SubFolderID LONG);
CREATE TABLE DocumentDescription (DescriptionID INTEGER PRIMARY KEY AUTOINCREMENT, Description TEXT(255) COLLATE NOCASE);
CREATE TABLE DocumentMainFolders (FolderID INTEGER PRIMARY KEY AUTOINCREMENT, FolderPath TEXT(255) COLLATE NOCASE, IsWebFolder YESNO DEFAULT 0);
CREATE TABLE DocumentSubFolders (SubFolderID INTEGER PRIMARY KEY AUTOINCREMENT, FolderName TEXT(255) COLLATE NOCASE, FolderID LONG);
CREATE TABLE ComponentDocuments (ModelCodeID LONG, DocumentID LONG);
CREATE TABLE CavityName (CavityNameID INTEGER PRIMARY KEY AUTOINCREMENT, CavityName TEXT(100) COLLATE NOCASE, DefinedBy TEXT(100) COLLATE NOCASE);
CREATE TABLE InterfaceEmptyCavityType (TypeID INTEGER PRIMARY KEY AUTOINCREMENT, TypeName TEXT(100) COLLATE NOCASE, InternalName TEXT(100) COLLATE NOCASE, ApplicationID LONG,
  SymbolPath TEXT(255) COLLATE NOCASE);
CREATE TABLE InterfaceEmptyCategory (CategoryID INTEGER PRIMARY KEY AUTOINCREMENT, Category TEXT(100) COLLATE NOCASE, TypeID LONG, Description TEXT(255) COLLATE NOCASE);
CREATE TABLE InterfaceEmptyCavity (InterfaceCavityID INTEGER PRIMARY KEY AUTOINCREMENT, Name TEXT(100) COLLATE NOCASE, CategoryID LONG, Description TEXT(255) COLLATE NOCASE,
  CavityNameID LONG, SymbolName TEXT(255) COLLATE NOCASE);
CREATE TABLE InterfaceEmptyCavityProperties (TypeID LONG, PropID LONG, SortKey LONG);
CREATE TABLE InterfaceCavityPropertyValue (InterfaceCavityID LONG, PropertyID LONG, PropertyValue TEXT(255) COLLATE NOCASE);
CREATE TABLE PortType (PortTypeID INTEGER PRIMARY KEY AUTOINCREMENT, PortType TEXT(50) COLLATE NOCASE);
CREATE TABLE PortSize (PortSizeID INTEGER PRIMARY KEY AUTOINCREMENT, PortSize TEXT(50) COLLATE NOCASE, PortTypeID LONG, Description TEXT(255) COLLATE NOCASE, RatedPressure DOUBLE,
  PressureLineMaxFlow DOUBLE, ReturnLineMaxFlow DOUBLE, CavityFootprintName TEXT(100) COLLATE NOCASE, Mounting TEXT(50) COLLATE NOCASE, NominalID DOUBLE,
  WithOring LOGICAL, WithThroughBoltHoles LOGICAL);
CREATE TABLE PortProperty (PropertyID INTEGER PRIMARY KEY AUTOINCREMENT, InternalName TEXT(100) COLLATE NOCASE, DisplayName TEXT(100) COLLATE NOCASE, PropertyDataType LONG,
  UnitCategory LONG, DisplayProperty YESNO DEFAULT 0, MandatoryItem YESNO DEFAULT 0, SortKey LONG);
CREATE TABLE PortDesignProperty (PropertyID INTEGER PRIMARY KEY AUTOINCREMENT, InternalName TEXT(100) COLLATE NOCASE, DisplayName TEXT(100) COLLATE NOCASE, PropertyDataType LONG,
  UnitCategory LONG, DisplayProperty YESNO DEFAULT 0, MandatoryItem YESNO DEFAULT 0, SortKey LONG);
CREATE TABLE PortDisplayProperties (PropertyID INTEGER CONSTRAINT PrimaryKey PRIMARY KEY AUTOINCREMENT, InternalName TEXT(100) UNIQUE COLLATE NOCASE, DisplayName TEXT(100) COLLATE NOCASE);
CREATE TABLE PortDisplayPropertyInfo (DisplayPropID LONG, PropertyID LONG, isDesignProperty LOGICAL, Prefix TEXT(20) COLLATE NOCASE, Suffix TEXT(20) COLLATE NOCASE,
  ShowUnit LOGICAL, PropIndex INTEGER);

INSERT INTO Properties (InternalName, DisplayName, PropertyDataType, UnitCategory, AllowEdit, DisplayProperty, UserData, InternalFieldName, ExternalFieldName,
  TableName, LinkedTableName, UseMasterList, MandatoryItem) VALUES ('ModelCode', 'Model Code', 1, 0, 1, 1, 0, 'ModelCode', 'ModelCode', 'Components', 'Components', 0, 1),
  ('BaseModel', 'Base Model', 1, 0, 1, 0, 0, 'BaseModel', 'BaseModel', 'Components', 'Components', 0, 1),
  ('Manufacturer', 'Manufacturer', 1, 0, 1, 1, 0, 'Manufacturer', 'Manufacturer', 'Manufacturer', 'Components', 1, 1),
  ('Description', 'Description', 1, 0, 1, 0, 0, 'Description', 'Description', 'Components', 'Components', 0, 1),
  ('PartNumber', 'Part Number', 1, 0, 1, 0, 0, 'PartNumber', 'PartNumber', 'PartNumber', 'ComponentPartNumber', 0, 0),
  ('Cost', 'Cost', 3, 0, 1, 0, 0, 'Cost', 'Cost', 'Cost', 'ComponentCost', 0, 0),
  ('AssemblyCost', 'Assembly Cost', 3, 0, 1, 0, 0, 'AssemblyCost', 'AssemblyCost', 'AssemblyCost', 'ComponentAssemblyCost', 0, 0),
  ('ListPrice', 'List Price', 3, 0, 1, 0, 0, 'ListPrice', 'ListPrice', 'ListPrice', 'ComponentListPrice', 0, 0),
  ('ItemType', 'Item Type', 1, 0, 1, 0, 0, 'ItemType', 'ItemType', 'ItemType', 'ComponentItemType', 0, 0),
  ('CatalogNumber', 'Catalog Number', 1, 0, 1, 0, 0, 'CatalogNumber', 'CatalogNumber', 'CatalogNumber', 'ComponentCatalogNumber', 0, 0);
INSERT INTO LastUsedPropertyID (LastModelPropId, LastDesignPropId) VALUES (0, 0);
INSERT INTO ComponentTypeGroup (GroupInternalName, GroupDisplayName, IsHydraulic, IsPneumatic, IsElectrical, IsAccessory, IsSubSystems) VALUES
  ('Accumulator', 'Accumulators', 1, 0, 0, 0, 0), ('Cylinder', 'Cylinders', 1, 1, 0, 0, 0), ('Filter', 'Filters', 1, 1, 0, 0, 0),
  ('Fitting', 'Fittings', 1, 1, 0, 1, 0), ('Instrument', 'Instruments', 1, 1, 0, 0, 0), ('Motor', 'Motors', 1, 1, 1, 0, 0),
  ('Pump', 'Pumps', 1, 0, 0, 0, 0), ('Sensor', 'Sensors', 1, 1, 1, 0, 0), ('Switch', 'Switches', 0, 0, 1, 0, 0), ('Valve', 'Valves', 1, 1, 0, 0, 0),
  ('ManifoldAssembly', 'Manifold Assembly', 1, 1, 0, 0, 1), ('PowerUnit', 'Power Unit', 1, 1, 0, 0, 1), ('PumpMotorAssembly', 'Pump Motor Assembly', 1, 1, 0, 0, 1),
  ('SectionalValveAssembly', 'Sectional Valve Assembly', 1, 1, 0, 0, 1), ('ValveStackAssembly', 'Valve Stack Assembly', 1, 1, 0, 0, 1);
