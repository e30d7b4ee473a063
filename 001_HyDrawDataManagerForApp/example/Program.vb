Imports System.IO
Imports Mono.Data.Sqlite
Imports HyDrawDataManagerForApp
Imports HyDrawSystem
Imports HyDrawSystem.Utilities

''' <summary>
''' The data library as a caller uses it: makes a data folder from data/ (in the folder given, else a temporary one)
''' and prints the results of a few calls.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        ' With no argument each run gets a fresh temporary folder named by a GUID in "N" format,
        ' so its .mdb files are always built new; a given path is resolved against the current
        ' directory.
        Dim folder As String = If(args.Length > 0, Path.GetFullPath(args(0)), Path.Combine(Path.GetTempPath(), "hydraw-example-" & Guid.NewGuid().ToString("N")))
        ' This runs before any data class is opened on folder, so the files and HYDRAW_SETTINGS
        ' are already in place.
        MakeDataFolder(folder)
        Console.WriteLine("Data folder: " & folder)

        Using gen As New HyDrawGenData(folder)
            Console.WriteLine("Applications: " & String.Join(", ", gen.GetApplicationList()))
            Console.WriteLine("Pressure unit, metric / imperial: " & gen.GetDefaultUnit("Pressure", EnumUnitType.Metric) & " / " & gen.GetDefaultUnit("Pressure", EnumUnitType.Imperial))
            ' The unit IDs are looked up by symbol, and the factor for the in-to-mm pair is
            ' printed as returned.
            Console.WriteLine("1 in = " & gen.GetUnitConversionFactor(gen.GetUnitID("in"), gen.GetUnitID("mm")) & " mm")
        End Using

        Using cld As New ConnectionLineData(folder)
            Dim id As Integer = cld.InsertConnectionType()
            ' Indexing the Select result with (0) assumes the new ID is found among the listed
            ' types.
            Dim row As DataRow = cld.GetConnectionTypes().Select("ConnectionTypeID = " & id)(0)
            Console.WriteLine("New connection type " & id & ": " & row("ConnectionType").ToString() & " (" & row("InternalName").ToString() & ") on layer " & row("Layer").ToString())
        End Using

        Using cd As New ComponentData(folder)
            cd.InsertComponentType("Gear Pump", 7, "GP", True, 1, False)
            ' The type is read back with application 1, the same one passed to InsertComponentType
            ' above.
            Dim typeID As Integer = cd.GetCompTypeIDFromCompType("Gear Pump", 1)
            Dim model As New Properties
            For Each p As String() In {({"ModelCode", "GP-10"}), ({"Manufacturer", "Acme"}), ({"Description", "Gear pump 10 cm3"})}
                model.AddProperty(New PropertySpec With {.InternalName = p(0), .Name = p(0), .Value = p(1), .Datatype = PropertySpec.EnumDataType.Text})
            Next
            Console.WriteLine("InsertCompData GP-10: " & cd.InsertCompData(model, typeID, 1, EnumUnitType.Metric))
            ' Rows(0) assumes the model just inserted is found again by type and model code.
            Dim found As DataRow = cd.GetModelData(typeID, "GP-10", EnumUnitType.Metric).Rows(0)
            Console.WriteLine("GetModelData GP-10: " & found("Manufacturer").ToString() & ", " & found("Description").ToString())
        End Using
    End Sub

    ''' <summary>The schema scripts of data/ (copied beside this program) run into the .mdb files, with the settings beside them.</summary>
    Private Sub MakeDataFolder(ByVal folder As String)
        Dim source As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
        Directory.CreateDirectory(folder)
        For Each item As String() In {({"HyDrawData.sql", "HyDrawData.mdb"}), ({"ComponentData.sql", "ComponentData.mdb"}),
                                      ({"GeometryData.sql", "GeometryData.mdb"}), ({"SymbolLibrary.sql", "HydraulicGenericData.mdb"})}
            ' An existing file is skipped, so reusing a folder keeps its earlier data and does not
            ' rerun that schema script.
            If File.Exists(Path.Combine(folder, item(1))) Then Continue For
            ' The .mdb files are SQLite databases, and opening the connection creates the file.
            Using c As New SqliteConnection("Data Source=" & Path.Combine(folder, item(1)))
                c.Open()
                Using cmd As New SqliteCommand(File.ReadAllText(Path.Combine(source, item(0))), c)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Next
        ' Unlike the databases, Settings.txt is overwritten on every run.
        File.Copy(Path.Combine(source, "Settings.txt"), Path.Combine(folder, "Settings.txt"), True)
        Environment.SetEnvironmentVariable("HYDRAW_SETTINGS", Path.Combine(folder, "Settings.txt"))
    End Sub

End Module
