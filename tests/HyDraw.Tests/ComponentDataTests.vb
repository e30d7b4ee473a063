Imports System.IO
Imports HyDrawDataManagerForApp
Imports HyDrawSystem
Imports HyDrawSystem.Utilities

''' <summary>
''' ComponentData's jobs as a caller uses them: on a data folder made from data/, through the OleDb stand-in.
''' </summary>
Public Class ComponentDataTests

    ''' <summary>A "Gear Pump" type (group Pump) with a number property Displacement and a master-list text property Seal.</summary>
    Private Shared Function NewPumpType(cd As ComponentData) As Integer
        ' Group 7 is the one named "Pumps" in the data folder's library, as
        ' MissingTablesAndColumns shows, and the type belongs to application 1, the ID every later
        ' lookup passes.
        Assert.True(cd.InsertComponentType("Gear Pump", 7, "GP", True, 1, False))
        Dim typeID As Integer = cd.GetCompTypeIDFromCompType("Gear Pump", 1)
        ' InsertModelProperty returns the internal name it created; the third argument is True
        ' only for Seal, which makes Seal the master-list property with its own value table.
        Assert.Equal("Displacement", cd.InsertModelProperty("Number", 0, False, "Displacement"))
        Assert.Equal("Seal", cd.InsertModelProperty("Text", 0, True, "Seal"))
        ' Positions 4 and 5 place the two properties after the four base properties:
        ' GetComponentModelProperties later lists ModelCode, BaseModel, Manufacturer, Description,
        ' Displacement, Seal.
        Assert.True(cd.LinkPropertytoComponentType(typeID, cd.GetPropertyIDByInternalName("Displacement"), 4))
        Assert.True(cd.LinkPropertytoComponentType(typeID, cd.GetPropertyIDByInternalName("Seal"), 5))
        Return typeID
    End Function

    ''' <summary>
    ''' Pairs the values with names by index and gives index 3 (Displacement) the Number type.
    ''' Model("GP-10", "10.5", "NBR") yields ModelCode GP-10, Manufacturer Acme, Description "Pump
    ''' GP-10", Displacement 10.5 and Seal NBR. Model("GP-10") yields only the first three
    ''' properties, and more than two extra values would overrun names.
    ''' </summary>
    Private Shared Function Model(code As String, ParamArray values As String()) As Properties
        Dim p As New Properties
        Dim names = {"ModelCode", "Manufacturer", "Description", "Displacement", "Seal"}
        Dim all = {code, "Acme", "Pump " & code}.Concat(values).ToArray()
        For i As Integer = 0 To all.Length - 1
            p.AddProperty(New PropertySpec With {.InternalName = names(i), .Name = names(i), .Value = all(i), .Datatype = If(i = 3, PropertySpec.EnumDataType.Number, PropertySpec.EnumDataType.Text)})
        Next
        Return p
    End Function

    ''' <summary>
    ''' A DBNull cell becomes "" through ToString, so an empty column still yields one entry per
    ''' row.
    ''' </summary>
    Private Shared Function Col(dt As DataTable, name As String) As String()
        Return dt.Rows.Cast(Of DataRow)().Select(Function(r) r(name).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub ModelIsSavedFoundUpdatedAndDeleted()
        ' Using disposes cd before df, so the library is closed before its folder is disposed.
        Using df As New DataFolder(), cd As New ComponentData(df.Path)
            Dim typeID = NewPumpType(cd)
            ' Saves the model under the type, application 1 and metric units; the lookups below
            ' pass the same unit type.
            Assert.True(cd.InsertCompData(Model("GP-10", "10.5", "NBR"), typeID, 1, EnumUnitType.Metric))
            Dim id As Integer = cd.getModelCodeIDbyModelCode("GP-10")
            Dim dt = cd.GetModelData(typeID, "GP-10", EnumUnitType.Metric)
            Assert.Equal("Acme", dt.Rows(0)("Manufacturer"))
            ' CDbl compares the value as a number, whatever type the row holds it as.
            Assert.Equal(10.5, CDbl(dt.Rows(0)("Displacement")))
            Assert.Equal("NBR", dt.Rows(0)("Seal").ToString())
            Dim props = cd.GetModelProperties("GP-10", EnumUnitType.Metric)
            Assert.Equal("NBR", props.Item("Seal").Value)
            Assert.Equal("Acme", props.Item("Manufacturer").Value)
            ' A single row comes back for application 1, this type and the code "GP".
            Assert.Equal(1, cd.GetModelList(1, typeID, "", "GP", False, False).Rows.Count)
            Dim msg As String = ""
            ' The update is keyed by the ModelCodeID read above, not by the model code; msg
            ' receives any failure text.
            Assert.True(cd.UpdateComponentData(Model("GP-10", "12", "FKM"), id, msg, EnumUnitType.Metric))
            Assert.Equal("FKM", cd.GetModelData(typeID, "GP-10", EnumUnitType.Metric).Rows(0)("Seal").ToString())
            Assert.True(cd.DeleteCompData(id, msg))
            ' 0 is what the lookup gives for a code that no longer exists.
            Assert.Equal(0, cd.getModelCodeIDbyModelCode("GP-10"))
            ' 0L rather than 0, because a boxed Long only equals a boxed Long. No ComponentSeal
            ' row survives the delete, so deleting a model also removes its master-list link.
            Assert.Equal(0L, df.Scalar("ComponentData.mdb", "SELECT COUNT(*) FROM ComponentSeal"))
            ' A master-list value with an apostrophe is stored as typed.
            Assert.True(cd.InsertCompData(Model("GP-12", "12", "O'Ring"), typeID, 1, EnumUnitType.Metric))
            Assert.Equal("O'Ring", cd.GetModelData(typeID, "GP-12", EnumUnitType.Metric).Rows(0)("Seal").ToString())
            ' A property search: "=" on a number matches its start, and a bound that is no number finds nothing.
            Dim multi As Boolean
            ' Searches on the Displacement property with the "=" operator. Only GP-12 exists at
            ' this point (GP-10 was deleted), so "12" finds it, "10" finds nothing, and the
            ' non-numeric bound "abc" finds nothing even though 12 lies below 20.
            Dim found = Function(criteria As String()) Col(cd.GetSearchDataBaseModel(typeID, "", "GP", criteria, "Model Code", 1, EnumUnitType.Metric, {"="}, multi), "ModelCode")
            Assert.Equal({"GP-12"}, found({"Displacement", "12", ""}))
            Assert.Empty(found({"Displacement", "10", ""}))
            Assert.Empty(found({"Displacement", "abc", "20"}))
        End Using
    End Sub

    <Fact>
    Public Sub ComponentTypesAndGroups()
        Using df As New DataFolder(), cd As New ComponentData(df.Path)
            ' The group's ID is read back with raw SQL, because InsertComponentGroup returns only
            ' a Boolean.
            Assert.True(cd.InsertComponentGroup("Adapters", "MotorPumpAdapter", True, True, False, True))
            Dim groupID As Integer = CInt(df.Scalar("ComponentData.mdb", "SELECT ID FROM ComponentTypeGroup WHERE GroupInternalName='MotorPumpAdapter'"))
            Assert.True(cd.InsertComponentType("Bell Housing", groupID, "BH", True, 1, False))
            ' Rows(0) is Bell Housing, and after the delete the count is 0, so the library starts
            ' with no types for application 1.
            Dim types = cd.GetComponentType(1, False)
            Assert.Equal("Bell Housing", types.Rows(0)("ComponentType"))
            Assert.Contains("Adapters", Col(cd.GetComponentTypeGroup(1, True, False), "GroupDisplayName"))
            Assert.True(cd.GetComponentTypeGroup().Rows.Count > 0)
            Assert.Equal(1, cd.GetApplicationIDFromComponentType("Bell Housing"))
            ' Renames by old name within application 1; the ComponentTypeID is unchanged, which is
            ' why the ID taken from types before the rename still deletes it.
            Assert.True(cd.UpdateComponentType("Pump Adapter", "Bell Housing", 1))
            Dim msg As String = ""
            Assert.True(cd.DeleteCompType(CInt(types.Rows(0)("ComponentTypeID")), msg))
            Assert.Equal(0, cd.GetComponentType(1, False).Rows.Count)
            ' A manifold type gets the fixed ten-property list below, not the four base properties
            ' that InsertComponentType gives an ordinary type.
            Assert.True(cd.InsertComponentTypeManifold("Manifold Block", cd.GetCompGroupId("ManifoldAssembly"), "MB", True, 1))
            Assert.Equal({"ModelCode", "BaseModel", "PartNumber", "Description", "Manufacturer", "Cost", "AssemblyCost", "ListPrice", "ItemType", "CatalogNumber"},
                         Col(cd.GetComponentModelProperties(cd.GetCompTypeIDFromCompType("Manifold Block", 1)), "InternalName"))
        End Using
    End Sub

    <Fact>
    Public Sub PropertyDefinitionsMakeAndDropTheirTables()
        Using df As New DataFolder(), cd As New ComponentData(df.Path)
            Dim typeID = NewPumpType(cd)
            ' The master-list table Seal is made together with the property and starts empty.
            Assert.Equal(0L, df.Scalar("ComponentData.mdb", "SELECT COUNT(*) FROM Seal"))
            Assert.Equal({"ModelCode", "BaseModel", "Manufacturer", "Description", "Displacement", "Seal"}, Col(cd.GetComponentModelProperties(typeID), "InternalName"))
            ' InsertDesignProperty takes no name and returns one it generated; an empty return
            ' would mean failure.
            Dim name As String = cd.InsertDesignProperty("Text", 0)
            Assert.NotEqual("", name)
            Assert.True(cd.LinkDesignPropertytoComponentType(typeID, cd.GetDesignPropertyID(name), 1))
            ' This call takes the type ID as a String.
            Assert.Equal(1, cd.GetComponentDesignProperties(CStr(typeID)).Rows.Count)
            Assert.Equal("Stroke", cd.InsertModelProperty("Number", 3, False, "Stroke"))
            ' The unit category passed to InsertModelProperty (3) is stored and read back by
            ' internal name.
            Assert.Equal(3, cd.GetPropertyUnitCategoryID("Stroke"))
            Dim msg As String = ""
            ' msg is passed as the assertion's message, so a failure shows the library's own
            ' reason.
            Assert.True(cd.DeleteModelProperty("Seal", msg), msg)
            ' Deleting Seal drops both its value table Seal and its link table ComponentSeal.
            Assert.Equal(0L, df.Scalar("ComponentData.mdb", "SELECT COUNT(*) FROM sqlite_master WHERE name IN ('Seal','ComponentSeal')"))
        End Using
    End Sub

    <Fact>
    Public Sub ManufacturersCavitiesAndEmptyCavities()
        Using df As New DataFolder(), cd As New ComponentData(df.Path)
            Assert.True(cd.InsertManufacturer("Acme"))
            Assert.True(cd.UpdateManufacturer("Acme", "Acme Hydraulics"))
            ' Rows(0) holds the renamed maker, and the count after the delete is 0, so the library
            ' starts with no manufacturers.
            Assert.Equal("Acme Hydraulics", cd.GetManufacturers().Rows(0)("Manufacturer"))
            Assert.True(cd.InsertCavity("C-10-2", ""))
            ' A cavity inserted with an empty category is listed under "Undefined".
            Assert.Equal("Undefined", cd.GetCavities().Rows(0)("Category"))
            Assert.True(cd.AddEmptyCavityCategory("Cartridge", 1))
            Dim catID = cd.GetEmptyCavityCategoryID("Cartridge", 1)
            Assert.True(cd.AddEmptyCavityName("C-10-2", catID, "EC10", "Undefined"))
            Assert.NotEqual(0, cd.GetInterfaceCavityID("C-10-2"))
            cd.InsertModelProperty("Number", 3, False, "Depth")
            Dim msg As String = ""
            ' The same property is written twice, 41.5 and then 42.
            For Each depth In {"41.5", "42"}
                Dim p As New Properties
                p.AddProperty(New PropertySpec With {.InternalName = "Depth", .Value = depth})
                Assert.True(cd.UpdateEmptyCavitiesProperties(p, "C-10-2", msg, EnumUnitType.Metric), msg)
            Next
            ' group_concat gives "42", not "41.5,42", so the second update replaced the stored
            ' value instead of adding a row.
            Assert.Equal("42", df.Scalar("ComponentData.mdb", "SELECT group_concat(PropertyValue) FROM InterfaceCavityPropertyValue"))
            Assert.True(cd.DeleteManufacturer("Acme Hydraulics"))
            Assert.Equal(0, cd.GetManufacturers().Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub DocumentsAreFiledAndLinked()
        Using df As New DataFolder(), cd As New ComponentData(df.Path)
            Dim typeID = NewPumpType(cd)
            cd.InsertCompData(Model("GP-10"), typeID, 1, EnumUnitType.Metric)
            Dim id As Integer = cd.getModelCodeIDbyModelCode("GP-10")
            ' The arguments are file name, category, subfolder, root folder and a flag; GetDocPath
            ' later joins root, subfolder and file.
            Assert.True(cd.InsertDocuments("pumps.pdf", "Catalogue", "Pumps", "C:\Docs", False))
            Assert.True(cd.InsertDocuments("valves.pdf", "Catalogue", "Valves", "C:\Docs", False))
            ' The lookup by category "Catalogue" and "valves" returns the valves.pdf row, whose
            ' subfolder is Valves.
            Dim doc = cd.GetDocuments("Catalogue", "valves")
            Assert.Equal("Valves", doc.Rows(0)("FolderName"))
            ' Linking a document again adds no row and is no failure.
            For Each pass In {1, 2}
                ' The DocumentID cell is passed as read from the DataRow; the second pass must
                ' also return True.
                Assert.True(cd.InsertDocsLink(id, doc.Rows(0)("DocumentID")))
            Next
            ' Single() fails unless exactly one link exists after the two passes.
            Assert.Equal("valves.pdf", cd.GetLinkDocs(id).Rows.Cast(Of DataRow).Single()("FileName"))
            Assert.Equal({"C:\Docs\Valves\valves.pdf"}, cd.GetDocPath(CInt(doc.Rows(0)("DocumentID"))))
            Assert.True(cd.InsertDocuments("a.pdf", "Manual", "O'Neil", "C:\Users\O'Neil", False))
            ' Apostrophes survive in both root and subfolder: C:\Users\O'Neil + O'Neil + a.pdf.
            Assert.Equal({"C:\Users\O'Neil\O'Neil\a.pdf"}, cd.GetDocPath(CInt(cd.GetDocuments("Manual", "a").Rows(0)("DocumentID"))))
            ' A changed root moves each subfolder alone and merges one that the new root holds too.
            Assert.True(cd.InsertDocuments("a.pdf", "Catalogue", "A", "C:\Old", False))
            Assert.True(cd.InsertDocuments("b.pdf", "Catalogue", "B", "C:\Old", False))
            Assert.True(cd.InsertDocuments("c.pdf", "Catalogue", "B", "C:\New", False))
            Assert.True(cd.ChangeRootFolder("C:\Old", "C:\New"))
            ' Before the change, Catalogue has subfolder B under both C:\Old and C:\New; after
            ' moving C:\Old to C:\New only one B row remains, while A moves on its own.
            Assert.Equal(1L, df.Scalar("ComponentData.mdb", "SELECT COUNT(*) FROM DocumentSubFolders WHERE FolderName = 'B'"))
        End Using
    End Sub

    <Fact>
    Public Sub SymbolLinksAndAccessories()
        Using df As New DataFolder(), cd As New ComponentData(df.Path)
            Dim typeID = NewPumpType(cd)
            cd.InsertCompData(Model("GP-10"), typeID, 1, EnumUnitType.Metric)
            cd.InsertCompData(Model("FLANGE-1"), typeID, 1, EnumUnitType.Metric)
            Dim id As Integer = cd.getModelCodeIDbyModelCode("GP-10")
            Dim acc As Integer = cd.getModelCodeIDbyModelCode("FLANGE-1")
            ' Links model GP-10 to the symbol name GearPump for application 1; the lookups below
            ' go both from symbol to model and from model to symbol.
            Assert.True(cd.LinkComponentToSymbol("GearPump", id, 1))
            Assert.Equal("GP-10", cd.GetModelDataLinkedToSymbol("GearPump", 1).Rows(0)("ModelCode"))
            Assert.Equal("GearPump", cd.GetSymbolName(id).Rows(0)("SymbolName"))
            Assert.True(cd.InsertAccessoryLink(id, acc, 2))
            ' Linking the same accessory again with quantity 3 updates the existing link: one row,
            ' Qty 3, not two rows.
            Assert.True(cd.InsertAccessoryLink(id, acc, 3))
            Dim links = cd.GetLinkAccessoryData(id)
            Assert.Equal(1, links.Rows.Count)
            Assert.Equal(3, CInt(links.Rows(0)("Qty")))
            ' Removes the model's symbol link; GetSymbolName then returns no rows.
            Assert.True(cd.DeleteModelCodeSymbolLink(id))
            Assert.Equal(0, cd.GetSymbolName(id).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub PumpMotorAdaptorIsSelectedByLengthFrameAndMount()
        Using df As New DataFolder(), cd As New ComponentData(df.Path)
            cd.InsertComponentGroup("Adapters", "MotorPumpAdapter", True, True, False, True)
            Dim groupID As Integer = CInt(df.Scalar("ComponentData.mdb", "SELECT ID FROM ComponentTypeGroup WHERE GroupInternalName='MotorPumpAdapter'"))
            cd.InsertComponentType("Bell Housing", groupID, "BH", True, 1, False)
            Dim typeID As Integer = cd.GetCompTypeIDFromCompType("Bell Housing", 1)
            Dim names = {"Length", "FrameSize", "Pumpmount"}
            cd.InsertModelProperty("Number", 3, False, "Length")
            cd.InsertModelProperty("Text", 0, False, "FrameSize")
            cd.InsertModelProperty("Text", 0, True, "Pumpmount")
            For i As Integer = 0 To 2
                ' Positions 4, 5 and 6 put Length, FrameSize and Pumpmount after the four base
                ' properties.
                cd.LinkPropertytoComponentType(typeID, cd.GetPropertyIDByInternalName(names(i)), 4 + i)
            Next
            ' Each array holds model code, Length, FrameSize and Pumpmount: BH-1 120/IEC90, BH-2
            ' 80/IEC90, BH-3 150/IEC100, all SAE A.
            For Each m In {({"BH-1", "120", "IEC90", "SAE A"}), ({"BH-2", "80", "IEC90", "SAE A"}), ({"BH-3", "150", "IEC100", "SAE A"})}
                Dim p As New Properties
                For Each n In {"ModelCode", "Manufacturer", "Description"}
                    p.AddProperty(New PropertySpec With {.InternalName = n, .Value = If(n = "ModelCode", m(0), "x")})
                Next
                For i As Integer = 0 To 2
                    p.AddProperty(New PropertySpec With {.InternalName = names(i), .Value = m(i + 1), .Datatype = If(i = 0, PropertySpec.EnumDataType.Number, PropertySpec.EnumDataType.Text)})
                Next
                Assert.True(cd.InsertCompData(p, typeID, 1, EnumUnitType.Metric))
            Next
            ' Three models share "SAE A", yet the master list holds it once.
            Assert.Equal({"SAE A"}, Col(cd.GetPumpMount(), "Pumpmount"))
            ' With length 100, frame IEC90 and mount SAE A, BH-2 drops out because 80 is below 100
            ' and BH-3 because its frame is IEC100, leaving BH-1.
            Dim dt = cd.SelectPumpMotorAdaptor(100, "IEC90", "SAE A", 1)
            Assert.Equal({"BH-1"}, Col(dt, "ModelCode"))
            ' SelectOrificeData returns the lengths in the order 150, 80, 120, which is neither
            ' insertion order nor numeric order.
            Assert.Equal({"150", "80", "120"}, Col(cd.SelectOrificeData(1, typeID, EnumUnitType.Metric), "Length"))
        End Using
    End Sub

    <Fact>
    Public Sub OldLibraryIsMigrated()
        Using df As New DataFolder()
            ' Scalar runs several statements in one call. They drop the display-property tables,
            ' rebuild ComponentAccessories without an ID column, drop IsSubSystems and MediumCode,
            ' and insert a type with no group, giving the older layout the calls below must
            ' upgrade.
            df.Scalar("ComponentData.mdb", "DROP TABLE DisplayProperties; DROP TABLE DisplayPropertyInfo; DROP TABLE ComponentDisplayProperties; " &
                      "DROP TABLE ComponentAccessories; CREATE TABLE ComponentAccessories (ModelCodeID LONG, AccessoryModelCodeID LONG, Qty LONG); " &
                      "ALTER TABLE ComponentTypes DROP COLUMN IsSubSystems; ALTER TABLE ComponentTypeGroup DROP COLUMN IsSubSystems; " &
                      "ALTER TABLE ComponentTypeGroup DROP COLUMN MediumCode; INSERT INTO ComponentTypes (ComponentType, ApplicationID) VALUES ('Gear Pump', 1)")
            Using cd As New ComponentData(df.Path)
                ' The library reports itself unmigrated before UpdateDatabaseForDisplayProperties
                ' runs.
                Assert.False(cd.isDataAlreadyMigrated)
                cd.InsertModelProperty("Text", 0, False, "Colour")
                ' In SQLite the comparison evaluates to 1 for the Colour row and 0 for every
                ' other, so only Colour is flagged.
                df.Scalar("ComponentData.mdb", "UPDATE Properties SET DisplayProperty = (InternalName = 'Colour')")
                Assert.True(cd.UpdateDatabaseForDisplayProperties())
                Assert.True(cd.isDataAlreadyMigrated)
                ' Migration copied the one flagged property into the rebuilt DisplayProperties
                ' table.
                Assert.Equal("Colour", df.Scalar("ComponentData.mdb", "SELECT InternalName FROM DisplayProperties"))
                Assert.False(cd.CheckIfColumnExists("ComponentAccessories", "ID"))
                Assert.True(cd.AddColumnInTableCompAccessories())
                Assert.True(cd.CheckIfColumnExists("ComponentAccessories", "ID"))
                ' ConnectionType is not among the dropped tables, so this check expects True on
                ' the older layout too.
                Assert.True(cd.CheckIfTableExists("ConnectionType"))
                cd.UpdateTablesToComponentDataForHyDrawCAD2018()
                cd.UpdateTablesToComponentDataForHyDrawCAD2018ComponentTypeGroup()
                cd.UpdateComponentTypeGroupTableForHyDrawCAD2019()
                ' The type inserted with raw SQL and no group is still listed after the three
                ' table updates.
                Assert.Equal({"Gear Pump"}, Col(cd.GetComponentType(1, False), "ComponentType"))
                ' The upgrade calls leave a group named CylinderP in place.
                Assert.True(cd.GetCompGroupId("CylinderP") > 0)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ModelIsImportedFromAnotherLibrary()
        Using other As New DataFolder()
            Dim srcType As Integer
            ' The source library is built and closed in its own folder before the import reads its
            ' file.
            Using src As New ComponentData(other.Path)
                srcType = NewPumpType(src)
                src.InsertCompData(Model("GP-10", "10.5", "NBR"), srcType, 1, EnumUnitType.Metric)
            End Using
            Using df As New DataFolder(), cd As New ComponentData(df.Path)
                Dim typeID = NewPumpType(cd)
                ' Components holds one row in the source, so this scalar is GP-10's ModelCodeID
                ' there.
                Dim srcID As Integer = CInt(other.Scalar("ComponentData.mdb", "SELECT ModelCodeID FROM Components"))
                ' Reads GP-10's properties from the other library's file by its source ID and
                ' type, including the master-list value NBR.
                Dim props = cd.GetModelPropertiesImport("GP-10", EnumUnitType.Metric, srcID, srcType, Path.Combine(other.Path, "ComponentData.mdb"))
                Assert.Equal("NBR", props.Item("Seal").Value)
                ' A second ComponentData opens the same folder while cd is still open; the
                ' imported properties are saved through it.
                Using target As New ComponentData(df.Path)
                    Assert.True(target.InsertCompData(props, typeID, 1, EnumUnitType.Metric))
                    Dim id As Integer = target.getModelCodeIDbyModelCode("GP-10")
                    ' Changes the master-list value by internal name and ModelCodeID; GetModelData
                    ' shows the new value FKM.
                    Assert.True(target.UpdatePropertyValueImport("Seal", id, "FKM"))
                    Assert.Equal("FKM", target.GetModelData(typeID, "GP-10", EnumUnitType.Metric).Rows(0)("Seal").ToString())
                    Assert.True(target.InsertDocumentsCopy("gp.pdf", "Catalogue", "Pumps", "C:\Docs", False))
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub MasterListValuesAreSharedAndAnEmptyValueUnlinks()
        Using df As New DataFolder(), cd As New ComponentData(df.Path)
            Dim typeID = NewPumpType(cd)
            cd.InsertCompData(Model("GP-10", "10", "NBR"), typeID, 1, EnumUnitType.Metric)
            ' "NBR" and "nbr" share one Seal row, so master-list values match regardless of letter
            ' case.
            cd.InsertCompData(Model("GP-20", "20", "nbr"), typeID, 1, EnumUnitType.Metric)
            Assert.Equal(1L, df.Scalar("ComponentData.mdb", "SELECT COUNT(*) FROM Seal"))
            ' A value of a single space unlinks GP-20 from Seal, leaving only GP-10's
            ' ComponentSeal row.
            Assert.True(cd.UpdatePropertyValue("Seal", cd.getModelCodeIDbyModelCode("GP-20"), " "))
            Assert.Equal(1L, df.Scalar("ComponentData.mdb", "SELECT COUNT(*) FROM ComponentSeal"))
        End Using
    End Sub

    <Fact>
    Public Sub FailedStepsRollBackOrRefuse()
        Using df As New DataFolder(), cd As New ComponentData(df.Path)
            Dim typeID = NewPumpType(cd)
            ' The table exists already: CREATE TABLE fails and the Properties row is rolled back.
            Assert.Equal("", cd.InsertModelProperty("Text", 0, True, "Seal"))
            Assert.Equal(1L, df.Scalar("ComponentData.mdb", "SELECT COUNT(*) FROM Properties WHERE InternalName='Seal'"))
            ' A dropped property leaves nothing behind, so it can be made again.
            Dim msg As String = ""
            Assert.True(cd.DeleteModelProperty("Seal", msg))
            Assert.Equal("Seal", cd.InsertModelProperty("Text", 0, True, "Seal"))
            ' A type in use is not deleted.
            cd.InsertCompData(Model("GP-10"), typeID, 1, EnumUnitType.Metric)
            ' A type that a model uses is refused, with the reason in msg, and the type count
            ' stays 1.
            Assert.False(cd.DeleteCompType(typeID, msg))
            Assert.NotEqual("", msg)
            Assert.Equal(1, cd.GetComponentType(1).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub MissingTablesAndColumns()
        Using df As New DataFolder()
            ' The rebuilt ComponentTypes lacks a column that InsertComponentType names, until
            ' AddColumnToTableComponentTypes adds it.
            df.Scalar("ComponentData.mdb", "DROP TABLE ComponentTypes; CREATE TABLE ComponentTypes (ComponentTypeID INTEGER PRIMARY KEY AUTOINCREMENT, ComponentType TEXT(100), " &
                      "ComponentCode TEXT(50), HasSymbol YESNO, ApplicationID LONG, IsSubSystems YESNO)")
            Using cd As New ComponentData(df.Path)
                ' A query on a missing table gives an empty table; a probe of one throws OleDbException.
                Assert.Equal(0, cd.GetPumpMount().Rows.Count)
                ' The exception is checked by type name; if nothing were thrown, Record.Exception
                ' would return Nothing and GetType would raise NullReferenceException, failing the
                ' check.
                Assert.Equal("OleDbException", Record.Exception(Sub() cd.CheckIfColumnExists("Pumpmount", "Pumpmount")).GetType().Name)
                ' An insert naming a missing column fails without a message and adds no row.
                Assert.False(cd.InsertComponentType("Gear Pump", 7, "GP", True, 1, False))
                Assert.True(cd.AddColumnToTableComponentTypes())
                Assert.True(cd.InsertComponentType("Gear Pump", 7, "GP", True, 1, False))
                ' After the column is added, the type's group 7 resolves to the group name
                ' "Pumps".
                Assert.Equal("Pumps", cd.GetComponentTypeGroupName("Gear Pump"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DocumentRootFolderIsDeletedByPath()
        Using df As New DataFolder(), cd As New ComponentData(df.Path)
            ' InsertDocsMainFolder returns a number that is not 0 when the root is added.
            Assert.NotEqual(0, cd.InsertDocsMainFolder("C:\Old", False))
            cd.DeleteDocsRootFolder("C:\Old")
            ' Deleting the root by its path leaves no root folders, so the library starts with
            ' none.
            Assert.Equal(0, cd.GetDocumentRootFolders().Rows.Count)
        End Using
    End Sub

End Class
