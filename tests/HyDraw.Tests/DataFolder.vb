Imports System.IO
Imports Mono.Data.Sqlite

''' <summary>
''' A data folder made as the README says: the schema scripts of 001's data/ run into the .mdb files (SQLite files
''' for the OleDb stand-in), with the settings and Migration files beside them.
''' </summary>
Public Class DataFolder
    Implements IDisposable

    Public ReadOnly Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "hydraw-data-" & Guid.NewGuid().ToString("N"))

    ''' <summary>The data/ folder that the build copies beside HyDrawDataManagerForApp.dll.</summary>
    Public Shared ReadOnly Property Source As String
        Get
            Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
        End Get
    End Property

    Public Sub New()
        Directory.CreateDirectory(Path)
        For Each item As String() In {({"HyDrawData.sql", "HyDrawData.mdb"}), ({"ComponentData.sql", "ComponentData.mdb"}),
                                      ({"GeometryData.sql", "GeometryData.mdb"}), ({"SymbolLibrary.sql", "HydraulicGenericData.mdb"})}
            RunScript(IO.Path.Combine(Source, item(0)), IO.Path.Combine(Path, item(1)))
        Next
        ' As the CAD host does: the symbol library by its full path, the Symbols folder copied beside the tests.
        Using c As New SqliteConnection("Data Source=" & IO.Path.Combine(Path, "HyDrawData.mdb"))
            c.Open()
            Using cmd As New SqliteCommand("UPDATE LibraryDetails SET SymbolLibraryPath = @path WHERE SymbolLibraryPath = 'Symbols'", c)
                cmd.Parameters.AddWithValue("@path", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Symbols"))
                cmd.ExecuteNonQuery()
            End Using
        End Using
        File.Copy(IO.Path.Combine(Source, "Settings.txt"), IO.Path.Combine(Path, "Settings.txt"))
        Directory.CreateDirectory(IO.Path.Combine(Path, "Migration"))
        For Each f In Directory.GetFiles(IO.Path.Combine(Source, "Migration"))
            File.Copy(f, IO.Path.Combine(Path, "Migration", IO.Path.GetFileName(f)))
        Next
        Environment.SetEnvironmentVariable("HYDRAW_SETTINGS", IO.Path.Combine(Path, "Settings.txt"))
    End Sub

    Public Shared Sub RunScript(script As String, database As String)
        Using c As New SqliteConnection("Data Source=" & database)
            c.Open()
            Using cmd As New SqliteCommand(File.ReadAllText(script), c)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>One value read straight from a database of the folder, to check what a job wrote.</summary>
    Public Function Scalar(database As String, sql As String) As Object
        Using c As New SqliteConnection("Data Source=" & IO.Path.Combine(Path, database))
            c.Open()
            Using cmd As New SqliteCommand(sql, c)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        HyDrawDataManagerForApp.MiscFunctions.ConnErrorMsgShown = False
        Try
            Directory.Delete(Path, True)
        Catch
        End Try
    End Sub
End Class
