Imports System.IO
Imports HyDrawDataManagerForApp
Imports HyDrawSystem.Utilities

''' <summary>
''' The other jobs of the data library as a caller runs them on a data
''' folder made from data/, then the rules, branches and error paths they rest on.
''' </summary>
Public Class DataLibraryTests

    ''' <summary>Points the settings of the folder at the stand-in's SQL Server: the folder itself is the server.</summary>
    Private Shared Sub UseSqlServer(df As DataFolder)
        ' The leading vbLf keeps UseSQLLibrary off the last line of the copied Settings.txt even
        ' when that file has no final newline. Call this only after the DataFolder constructor has
        ' copied Settings.txt and before any data class is built on the folder, as the tests at
        ' 274 and 294 do.
        File.AppendAllText(Path.Combine(df.Path, "Settings.txt"), vbLf & "UseSQLLibrary=True" & vbLf & "SQLServerName=" & df.Path & vbLf)
    End Sub

    ''' <summary>
    ''' In a Using with two resources, cld is disposed before df, so its connection is closed before
    ''' DataFolder.Dispose deletes the folder.
    ''' </summary>
    <Fact>
    Public Sub ConnectionTypesPipesAndMaterials()
        Using df As New DataFolder(), cld As New ConnectionLineData(df.Path)
            ' The ID from the insert is matched with a DataTable.Select filter, which proves that
            ' exactly one returned row carries it.
            Dim id As Integer = cld.InsertConnectionType()
            Assert.True(id > 0)
            Assert.Equal(1, cld.GetConnectionTypes().Select("ConnectionTypeID = " & id).Length)
            Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            ' it-IT writes 0.7 as "0,7". The update under this culture followed by the check at 99
            ' shows that the stored weight still reads back as 0.7.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
            Try
                Assert.True(cld.UpdateLineWeightForAll(0.7))
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = culture
            End Try
            Assert.Equal(0.7, CDbl(cld.GetConnectionTypes().Select("ConnectionTypeID = " & id)(0)("LineWeight")))
            Assert.True(cld.AddPTMaterial("Steel"))
            Assert.True(cld.AddPipeOrTubeMandatory("Pipe", "Steel", "210", "1/2"))
            ' The size and pressure go in the opposite order from the add at 101; the returned
            ' line ID is then used to attach the "12.5" ID property.
            Dim lineID As Integer = cld.GetPipeOrTubeLineIDMandatory("Pipe", "Steel", "1/2", "210")
            Assert.True(cld.AddPipeOrTubeOtherProperties(lineID, "12.5", "ID"))
            Assert.True(cld.AddHoseMandatory("Hose", "350", "DN10"))
            Assert.Equal("DN10", cld.GetHoses("Hose", {"ID", "OD"}).Rows(0)("NominalSize"))
            ' GetHoses is asked for "Pipe", and the ID column holds the 12.5 stored at 103 as a
            ' number.
            Assert.Equal(12.5, CDbl(cld.GetHoses("Pipe", {"ID", "OD"}).Rows(0)("ID")))
            Assert.Equal("Steel", cld.GetPipeOrTubeMaterials("Pipe").Rows(0)("Material"))
            ' Steel counts as in use because the pipe added at 101 refers to it.
            Assert.True(cld.IsMaterialInuse("Steel"))
            Assert.True(cld.DeleteConnectionType(id))
            ' SQLite returns count(*) as a Long. Assert.Equal then compares two Objects, and a
            ' boxed Integer 0 is not equal to a boxed Long 0, so 0L is required.
            Assert.Equal(0L, df.Scalar("HyDrawData.mdb", "select count(*) from ConnectionType where ConnectionTypeID = " & id))
        End Using
    End Sub

    <Fact>
    Public Sub ExternalPorts()
        Using df As New DataFolder()
            ' epd is not in the Using, so its connection is closed by the explicit CloseConnection
            ' at 145, before df removes the folder.
            Dim epd As New ExternalPortData(df.Path)
            Assert.True(epd.InsertPortType("SAE"))
            Assert.True(epd.Insertcavity("SAE-8", "Port"))
            ' The cavity "SAE-8" exists from 119. The reads at 122–123 show that the port row is
            ' returned with that cavity name.
            Assert.True(epd.InsertPortData("3/4", "SAE 3/4", "SAE", "350", "60", "120", "Flange", "19", True, False, EnumUnitType.Metric, "SAE-8"))
            Dim dt As DataTable = epd.GetPortSizeData("SAE")
            Assert.Equal("3/4", dt.Rows(0)("PortSize"))
            Assert.Equal("SAE-8", dt.Rows(0)("CavityName"))
            ' Looking up the ID by name and the name by ID must give back the same cavity.
            Assert.Equal("SAE-8", epd.GetCavityByID(epd.GetCavityID("SAE-8", "Port")))
            ' An update that names another cavity stores it.
            Dim port As New HyDrawSystem.ModelData
            ' Each "Name=Value" string is split at every "=". Index 0 becomes the internal name
            ' and index 1 the value, so a value that itself contained "=" would keep only its
            ' first part.
            For Each item In {"PortSize=3/4", "Description=SAE 3/4", "PortType=SAE", "RatedPressure=350", "PressureLineMaxFlow=60", "ReturnLineMaxFlow=120", "CavityName=SAE-10"}
                port.AddProperty(New HyDrawSystem.PropertySpec With {.InternalName = item.Split("="c)(0), .Value = item.Split("="c)(1)})
            Next
            ' SAE-10 was never added through Insertcavity, yet 131 finds it on the port after the
            ' update.
            Assert.True(epd.UpdatePortData(port, EnumUnitType.Metric))
            Assert.Equal("SAE-10", epd.GetPortSizeData("SAE").Rows(0)("CavityName"))
            ' A design property may share its name with a port property, not with another design property.
            Assert.True(epd.InsertPortProperty("Weight", 1, 0, False))
            Assert.True(epd.InsertPortDesignProperty("Weight", 1, 0, False))
            ' The duplicate design property is refused with False, not an exception.
            Assert.False(epd.InsertPortDesignProperty("Weight", 1, 0, False))
            ' A port label format reads and deletes its own rows; a component format with the same ID keeps its rows.
            Assert.True(CBool(epd.AddDisplayProperty("Port label", "PortLabel")))
            Dim labelID As Integer = epd.GetDisplayPropertyID("Port label")
            ' This raw row puts a component format under the port label's DisplayPropID. Scalar is
            ' used only to execute it; its Nothing result is ignored.
            df.Scalar("ComponentData.mdb", "INSERT INTO DisplayPropertyInfo (DisplayPropID, PropertyID) VALUES (" & labelID & ", 1)")
            ' The property ID is read straight from PortProperty, so it is the port property
            ' "Weight" added at 133 that is linked to the label.
            Assert.True(CBool(epd.AddDisplayPropertyInfo(labelID, CInt(df.Scalar("ComponentData.mdb", "SELECT PropertyID FROM PortProperty WHERE DisplayName = 'Weight'")), False, "", "", False, 0)))
            ' Single() throws unless exactly one row comes back, so the component row from 139
            ' must not appear in this result.
            Assert.Equal("Weight", epd.GetDisplayProperty("0").Rows.Cast(Of DataRow).Single()("DisplayName"))
            Assert.True(epd.DeleteDisplayProperty("Port label"))
            ' After the delete, the component row from 139 is still there while the port label's
            ' own rows are gone.
            Assert.Equal(1L, df.Scalar("ComponentData.mdb", "SELECT COUNT(*) FROM DisplayPropertyInfo WHERE DisplayPropID = " & labelID))
            Assert.Equal(0L, df.Scalar("ComponentData.mdb", "SELECT COUNT(*) FROM PortDisplayPropertyInfo"))
            epd.CloseConnection()
        End Using
    End Sub

    <Fact>
    Public Sub GeometryFilesAndLinks()
        Using df As New DataFolder(), geo As New GeometryData(df.Path)
            Assert.True(geo.InsertCategory("Valves"))
            Assert.True(geo.InsertGeometry("valve.dwg", "Valves", "/cad", "iso", False))
            ' The geometry is found by its category and by "valve" without the .dwg extension;
            ' FolderName holds the value passed fourth at 153.
            Dim dt As DataTable = geo.GetGeometry("Valves", "valve")
            Assert.Equal("iso", dt.Rows(0)("FolderName"))
            Assert.True(geo.InsertLinkData("valve.dwg", 7))
            Assert.Equal("valve.dwg", geo.GetLinkedFileName(7))
            ' Linking a file again leaves the component's other files linked.
            Assert.True(geo.InsertGeometry("pump.dwg", "Valves", "/cad", "iso", False))
            Assert.True(geo.InsertLinkData("pump.dwg", 7))
            ' valve.dwg is linked to model 7 a second time. Distinct is applied to FileID so that
            ' repeated rows do not raise the count; 2 means pump.dwg stayed linked.
            Assert.True(geo.InsertLinkData("valve.dwg", 7))
            Assert.Equal(2, geo.GetCADFileIDFromModelID("7").Rows.Cast(Of DataRow)().Select(Function(r) r("FileID")).Distinct().Count())
            ' The model link is removed first, and the geometry is then deleted by file name.
            Assert.True(geo.DeleteModelCodeLink("valve.dwg", 7))
            Assert.True(geo.DeleteGeometry("valve.dwg"))
            Assert.False(geo.isGeometryExists("valve.dwg"))
        End Using
    End Sub

    <Fact>
    Public Sub SymbolLibraryMenuSymbolsAndDates()
        ' The library is opened on the HydraulicGenericData.mdb file built by the DataFolder, with
        ' the data folder passed beside it.
        Using df As New DataFolder(), ld As New LibrariesData(Path.Combine(df.Path, "HydraulicGenericData.mdb"), df.Path)
            Assert.True(ld.AddMenuItem(0, "Valves", False, 1, Guid.NewGuid().ToString()))
            Dim node As Integer = ld.GetMenuItemID(0, "Valves")
            Assert.True(node > 0)
            ' The node ID from 173 ties the symbol to the menu item; Now fills each date argument.
            Assert.True(ld.AddNewSymbolDataNew("CheckValve", node, "Valves\CheckValve.dwg", 1, 3, False, Now, Now, 1, Now, "me"))
            Assert.Equal("CheckValve", ld.GetSymbolListForNodeID(node).Rows(0)("DrawingName"))
            Dim day As New Date(2024, 3, 5)
            ' The date is written and then read back through GetLastUpdateServerDate, which must
            ' return it unchanged.
            ld.UpdateDateInLastUpdateInfoForDWG(day)
            Assert.Equal(day, ld.GetLastUpdateServerDate(False))
            ' While the node still has a symbol, the recursive delete keeps the menu row, so one
            ' row remains. Once DeleteSymbolNames has cleared the symbols, the second call at 183
            ' removes it.
            ld.DeleteNodeRecursively(node)
            Assert.Equal(1, ld.GetMenuData().Rows.Count)
            Assert.True(ld.DeleteSymbolNames(node))
            ld.DeleteNodeRecursively(node)
            Assert.Equal(0, ld.GetMenuData().Rows.Count)
            Dim target As String = Path.Combine(df.Path, "Target.mdb")
            ' RunScript opens a new SQLite file at the target path and builds the same
            ' symbol-library schema in it as in the folder's own library.
            DataFolder.RunScript(Path.Combine(DataFolder.Source, "SymbolLibrary.sql"), target)
            Assert.True(ld.AddMenuItemImport(0, "Imported", False, 1, Guid.NewGuid().ToString(), target))
            ' NodeID 1 is passed in here, and the read at 189 finds the drawing under that NodeID
            ' in the target file.
            Assert.True(ld.AddNewSymbolDataNewImport("Relief", 1, "Relief.dwg", 1, 3, False, Now, Now, 1, Now, "me", target))
            Assert.Equal("Relief", df.Scalar("Target.mdb", "select DrawingName from GN_PAGEDATA where NodeID = 1"))
            ' The import methods hand the library's own connection back, also when the import file does not open.
            Assert.Equal(0, ld.GetNumberOfUpdatesForImportLibrary(Path.Combine(df.Path, "missing", "Target.mdb")).Rows.Count)
            Assert.Equal(0, ld.GetMenuData().Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ApplicationsLibrariesAndUnits()
        Using df As New DataFolder(), gen As New HyDrawGenData(df.Path)
            Assert.Equal(1, gen.GetApplicationID("Hydraulic"))
            Assert.Equal("HydraulicGenericData.mdb", gen.GetLibraryDetails().Rows(0)("DatabaseName"))
            Assert.Equal("bar", gen.GetDefaultUnit("Pressure", EnumUnitType.Metric))
            Assert.Equal("psi", gen.GetDefaultUnit("Pressure", EnumUnitType.Imperial))
            ' The factor is compared to 25.4 to six decimal places.
            Assert.Equal(25.4, gen.GetUnitConversionFactor(6, 5), 6)
            Assert.True(gen.SetCurrentUnit(EnumUnitType.Imperial))
            ' The unit type set just before is read back as the current data unit type.
            Assert.Equal(EnumUnitType.Imperial, gen.GetCurrentDataUnitType())
            ' A unit table of an old release: the migration reads Unit.xml from ProgramData (README).
            Dim migration As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "VEST", "HyDraw Library Manager 2022", "Migration")
            Directory.CreateDirectory(migration)
            If Not File.Exists(Path.Combine(migration, "Unit.xml")) Then File.Copy(Path.Combine(DataFolder.Source, "Migration", "Unit.xml"), Path.Combine(migration, "Unit.xml"))
            ' Dropping the two columns gives Unit the layout that AddColumnToTableUnit restores;
            ' both statements go in one command text.
            df.Scalar("HyDrawData.mdb", "alter table Unit drop column Description; alter table Unit drop column InternalName")
            ' A new instance is opened after the schema change and disposed before the read at
            ' 215. The columns are added first, then filled.
            Using oldGen As New HyDrawGenData(df.Path)
                Assert.True(oldGen.AddColumnToTableUnit())
                Assert.True(oldGen.InsertValuesInTableUnit())
            End Using
            ' The capitalised InternalName for the unit 'bar' comes from the values inserted at
            ' 213.
            Assert.Equal("Bar", df.Scalar("HyDrawData.mdb", "select InternalName from Unit where Unit = 'bar'"))
        End Using
    End Sub

    <Fact>
    Public Sub ErpWorkbookRead()
        Using df As New DataFolder()
            ' A minimal .xlsx is built by hand from three parts: workbook, relationships and
            ' sheet. Cells use inline strings, so no shared-strings part is written.
            Dim parts As String = Path.Combine(df.Path, "xlsx")
            Dim sheet As String = "<worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>" &
                "<row r=""1""><c r=""A1"" t=""inlineStr""><is><t>ModelCode</t></is></c><c r=""B1"" t=""inlineStr""><is><t>Pressure</t></is></c></row>" &
                "<row r=""2""><c r=""A2"" t=""inlineStr""><is><t>V-100</t></is></c><c r=""B2""><v>250</v></c></row></sheetData></worksheet>"
            For Each part In {({"xl/workbook.xml", "<workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets><sheet name=""Models"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>"}),
                                  ({"xl/_rels/workbook.xml.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>"}),
                                  ({"xl/worksheets/sheet1.xml", sheet})}
                ' Each part name includes subfolders such as xl/_rels, and these are created
                ' before the file is written.
                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(parts, part(0))))
                File.WriteAllText(Path.Combine(parts, part(0)), part(1))
            Next
            Dim book As String = Path.Combine(df.Path, "erp.xlsx")
            ' The zip entry names are taken relative to the parts folder, so the entries keep
            ' their xl/... paths.
            IO.Compression.ZipFile.CreateFromDirectory(parts, book)
            Using erp As New ERPInterface(book)
                ' [Models$] names the sheet declared in workbook.xml. Pressure 250 passes the
                ' filter > 200, so V-100 is returned.
                Dim dt As DataTable = erp.ReadExcel("Select * from [Models$] where Pressure > 200")
                ' The result table is named ModelProperties, not after the sheet.
                Assert.Equal("ModelProperties", dt.TableName)
                Assert.Equal("V-100", dt.Rows(0)("ModelCode"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UpdateDialogBacksUpAndMigrates()
        ' DISPLAY is set only when absent, so the form has a display to show on; an existing value
        ' is left unchanged.
        If Environment.GetEnvironmentVariable("DISPLAY") Is Nothing Then Environment.SetEnvironmentVariable("DISPLAY", ":99")
        Using df As New DataFolder()
            For Each stmt As String In {"drop table LinkedPhysicalConnectionModelProperties", "drop table LinkedPhysicalConnectionDesignProperties",
                             "drop table LinkedPhysicalConnectionDisplayProperties", "drop table TableNameID", "drop table TableNameOD", "drop table TableNameWallThickness",
                             "alter table ConnectionLineType drop column LineTypeInternalName", "delete from ConnectionLineType where LineTypeID = 3",
                             "alter table PipesNTubes add column ID DOUBLE", "alter table PipesNTubes add column OD DOUBLE", "alter table PipesNTubes add column WallThickness DOUBLE",
                             "insert into PipesNTubes values (1, 1, 1, 210, '1/2', 12.5, 21.3, 4.4)", "alter table LibraryDetails drop column IsSubSystem"}
                df.Scalar("HyDrawData.mdb", stmt) ' HyDrawData.mdb of release 2017
            Next
            Directory.CreateDirectory(df.Path & "\MenuData")
            Dim backup As String = Path.Combine(df.Path, "backup")
            ' Controls are found by name with a search through child controls; Find(...)(0) throws
            ' if a control name is missing.
            Using dlg As New FUpdateData(df.Path)
                dlg.Show()
                CType(dlg.Controls.Find("chkBackupFiles", True)(0), Windows.Forms.CheckBox).Checked = True
                dlg.Controls.Find("txtbackupPath", True)(0).Text = backup
                CType(dlg.Controls.Find("butOK", True)(0), Windows.Forms.Button).PerformClick()
                Assert.Equal(Windows.Forms.DialogResult.OK, dlg.DialogResult)
            End Using
            ' The backup keeps the data files under a data subfolder of the chosen path.
            Assert.True(File.Exists(backup & "\data" & "\HyDrawData.mdb"))
            Assert.Equal(1L, df.Scalar("HyDrawData.mdb", "select count(*) from ConnectionType where InternalName = 'Working'"))
            Assert.Equal(12.5, df.Scalar("HyDrawData.mdb", "select ID from TableNameID where LineID = 1"))
            ' The column dropped at 246 is back, and line type 1 has the internal name "Pipe".
            Assert.Equal("Pipe", df.Scalar("HyDrawData.mdb", "select LineTypeInternalName from ConnectionLineType where LineTypeID = 1"))
            Assert.Equal(1L, df.Scalar("HyDrawData.mdb", "select count(*) from LibraryDetails where IsSubSystem <> 0"))
            Assert.Equal(1L, df.Scalar("ComponentData.mdb", "select count(*) from ComponentTypeGroup where GroupInternalName = 'PowerUnit'"))
        End Using
    End Sub

    <Fact>
    Public Sub SqlServerDatabases()
        Using df As New DataFolder()
            ' This must run before HyDrawGenData is built, so the appended settings are in place
            ' when 276 reads the flag.
            UseSqlServer(df)
            Using gen As New HyDrawGenData(df.Path)
                Assert.True(MiscFunctions.UseSQLLibrary)
                Assert.True(gen.CreateNewSQLDatabase("Pumps"))
                ' Existence is checked by database name, with empty strings for the last two
                ' arguments.
                Assert.True(CheckDBExistence("Pumps", "", ""))
                gen.CopyParentSchema("Pumps", "HydraulicGenericData.mdb")
                gen.RenameDatabase("Pumps", "Motors")
                ' After the rename, the database file in the folder is Motors.mdb. Its MenuData
                ' table exists after the schema copy at 279, and it is empty.
                Assert.True(File.Exists(Path.Combine(df.Path, "Motors.mdb")))
                Assert.Equal(0L, df.Scalar("Motors.mdb", "select count(*) from MenuData"))
                Assert.True(gen.DeleteDatabase("Motors"))
                Assert.False(File.Exists(Path.Combine(df.Path, "Motors.mdb")))
            End Using
        End Using
    End Sub

    ''' <summary>The same calls give the same results on the Access files and on the SQL Server catalogs.</summary>
    <Fact>
    Public Sub AccessAndSqlModeAgree()
        ' Each mode gets a new DataFolder. The Access pass runs first, and 299 checks that the
        ' shared UseSQLLibrary flag matches the current folder's settings.
        For Each sqlServerMode As Boolean In {False, True}
            Using df As New DataFolder()
                If sqlServerMode Then UseSqlServer(df)
                Using cld As New ConnectionLineData(df.Path), gen As New HyDrawGenData(df.Path),
                      ld As New LibrariesData(Path.Combine(df.Path, "HydraulicGenericData.mdb"), df.Path)
                    Assert.True(ld.AddMenuItem(0, "Valves", True, 1, Guid.NewGuid().ToString()))
                    Assert.True(ld.IsMenuItemExist(0, "Valves"))
                    Assert.Equal(sqlServerMode, MiscFunctions.UseSQLLibrary)
                    ' The apostrophe in "Copper's" checks that both modes quote the value when
                    ' adding it and when looking it up.
                    Assert.True(cld.AddPTMaterial("Copper's"))
                    Assert.True(cld.PTMaterialExists("Copper's"))
                    Assert.Equal("l/min", gen.GetDefaultUnit("Flow", EnumUnitType.Metric))
                    Assert.Equal(3, gen.GetApplicationList().Length)
                End Using
            End Using
        Next
    End Sub

    ''' <summary>A library of an older release: the upgrade moves type names to IDs and adds the columns it lacks.</summary>
    <Fact>
    Public Sub OldLibraryIsUpgraded()
        Using df As New DataFolder()
            Dim oldLib As String = Path.Combine(df.Path, "OldLib.mdb"), script As String = Path.Combine(df.Path, "old.sql")
            ' The old script uses Access type names such as LONG and YESNO, which SQLite accepts.
            ' The row carries its type names as text: 'Cylinder' and 'Pneumatic'.
            File.WriteAllText(script, "CREATE TABLE GN_PAGEDATA (DrawingName TEXT, NodeID LONG, Path TEXT, MenuItems TEXT, ComponentName TEXT, Description TEXT," &
                              " ComponentType TEXT, SymbolType TEXT, IsStackable YESNO, DateCreated DATE, DateModified DATE, DisplayOrder INTEGER);" &
                              " INSERT INTO GN_PAGEDATA VALUES ('Cyl', 1, 'p', 'm', 'c', 'd', 'Cylinder', 'Pneumatic', 0, NULL, NULL, 1);")
            DataFolder.RunScript(script, oldLib)
            Using ld As New LibrariesData(oldLib, df.Path)
                ' UpdateDataBase runs before CheckMissingColumnAndInsertNew, and the dated update
                ' at 321 follows both.
                ld.UpdateDataBase()
                ld.CheckMissingColumnAndInsertNew()
                Assert.True(ld.UpdateDateModified("Cyl", False))
                Dim cols As DataColumnCollection = ld.GetPageDataColumns().Columns
                Assert.False(cols.Contains("SymbolType") OrElse cols.Contains("MenuItems"))
            End Using
            ' For the row whose SymbolType was 'Pneumatic', the upgrade stores ApplicationID 2; it
            ' reads back as a Long.
            Assert.Equal(2L, df.Scalar("OldLib.mdb", "select ApplicationID from GN_PAGEDATA"))
            ' UpdateDateModified records the current user name in ModifiedBy.
            Assert.Equal(Environment.UserName, df.Scalar("OldLib.mdb", "select ModifiedBy from GN_PAGEDATA"))
        End Using
    End Sub

    ''' <summary>A missing table surfaces inside as an OleDbException; the caller gets Nothing or False, not an error.</summary>
    <Fact>
    Public Sub MissingTableGivesNoResult()
        Using df As New DataFolder()
            ' The table is dropped before the class is built, so every call on it fails inside the
            ' class.
            df.Scalar("HyDrawData.mdb", "drop table PipeNTubeMaterial")
            Using cld As New ConnectionLineData(df.Path)
                Assert.Null(cld.GetPTMaterials())
                Assert.False(cld.AddPTMaterial("Steel"))
                ' A failed ID lookup returns 0.
                Assert.Equal(0, cld.GetPTMaterialID("Steel"))
            End Using
        End Using
    End Sub

    ''' <summary>A data folder that cannot be opened shows one message per process, however many classes try.</summary>
    <Fact>
    Public Sub MissingDataFolderShowsOneMessage()
        Using df As New DataFolder()
            Dim missing As String = Path.Combine(df.Path, "gone")
            Assert.Equal(1, AnsweringBoxes("HyDraw Data Manager", Sub()
                                                                      ' Three classes open the same missing folder, and
                                                                      ' 348 expects a single box from them.
                                                                      ' DataFolder.Dispose resets ConnErrorMsgShown, so
                                                                      ' the next folder can show the message again.
                                                                      Using gen As New HyDrawGenData(missing), cld As New ConnectionLineData(missing), geo As New GeometryData(missing)
                                                                          Assert.True(MiscFunctions.ConnErrorMsgShown)
                                                                          Assert.Null(gen.GetApplications())
                                                                      End Using
                                                                  End Sub))
        End Using
    End Sub

End Class
