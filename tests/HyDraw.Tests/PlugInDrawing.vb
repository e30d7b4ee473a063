Imports System.Collections.Generic
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' A test drawing for the plug-in: a data folder, a .lin file on the support path, and an open document
''' holding two VALVE symbols (a 10 x 10 box with PORT blocks at its left and right middles) at (0,0) and
''' (40,20). Editor.Input answers from Answers; Output collects the command line.
''' </summary>
Public Class PlugInDrawing
    Implements IDisposable

    ''' <summary>
    ''' Made first; its path becomes the plug-in's data folder in New, and it is disposed last in
    ''' Dispose.
    ''' </summary>
    Public ReadOnly Data As New DataFolder()
    ''' <summary>
    ''' Editor.Input takes one answer per prompt from here and gets Nothing once it is empty.
    ''' </summary>
    Public ReadOnly Answers As New Queue(Of String)
    Public ReadOnly Output As New IO.StringWriter()
    Public ReadOnly Doc As Document
    Public ReadOnly Plugin As ObdeVex.ConnectionsManager
    Public SymbolA, SymbolB As ObjectId

    ''' <summary>
    ''' Field initializers run before the constructor body, so this keeps the path in force before
    ''' New replaces it; Dispose puts it back.
    ''' </summary>
    Private ReadOnly mvarOldDataPath As String = HyDrawDataManagerForApp.MiscFunctions.DataFodlerPath

    ''' <summary>
    ''' The data path is set before the plug-in object is built, and Initialize is called last, once
    ''' the linetype file, support path, editor hooks, document and both symbols exist.
    ''' </summary>
    Public Sub New()
        HyDrawDataManagerForApp.MiscFunctions.DataFodlerPath = Data.Path
        Plugin = New ObdeVex.ConnectionsManager()
        ' HIDDEN and DASHED linetype definitions the plug-in can load from the support path; the
        ' Drain test expects HIDDEN on its line.
        IO.File.WriteAllLines(IO.Path.Combine(Data.Path, "HyDraw.lin"), {"*HIDDEN,Hidden __ __", "A,.25,-.125", "*DASHED,Dashed __ __", "A,.5,-.25"})
        HostApplicationServices.SupportPath = Data.Path
        Editor.Input = Function() If(Answers.Count > 0, Answers.Dequeue(), Nothing)
        Editor.Output = Output
        Doc = Application.DocumentManager.Open(Nothing)
        Using tr As Transaction = Doc.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(Doc.Database.BlockTableId, OpenMode.ForWrite)
            ' PORT is a radius 0.5 circle round its origin; VALVE places two PORTs at (0,5) and
            ' (10,5), so SymbolA's ports lie at (0,5) and (10,5) and SymbolB's at (40,25) and
            ' (50,25).
            Dim port As New BlockTableRecord With {.Name = "PORT"}
            bt.Add(port) : tr.AddNewlyCreatedDBObject(port, True)
            port.AppendEntity(New Circle(Point3d.Origin, Vector3d.ZAxis, 0.5))
            Dim valve As New BlockTableRecord With {.Name = "VALVE"}
            bt.Add(valve) : tr.AddNewlyCreatedDBObject(valve, True)
            valve.AppendEntity(Box(0, 0, 10, 10))
            valve.AppendEntity(New BlockReference(New Point3d(0, 5, 0), port.ObjectId))
            valve.AppendEntity(New BlockReference(New Point3d(10, 5, 0), port.ObjectId))
            tr.Commit()
        End Using
        SymbolA = Insert("VALVE", New Point3d(0, 0, 0))
        SymbolB = Insert("VALVE", New Point3d(40, 20, 0))
        Plugin.Initialize()
    End Sub

    ''' <summary>
    ''' Vertices go (x1,y1), (x2,y1), (x2,y2), (x1,y2), each appended at the current count with no
    ''' bulge or width, and the outline is closed back to the first.
    ''' </summary>
    Public Shared Function Box(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Polyline
        Dim pl As New Polyline()
        For Each p In {New Point2d(x1, y1), New Point2d(x2, y1), New Point2d(x2, y2), New Point2d(x1, y2)}
            pl.AddVertexAt(pl.NumberOfVertices, p, 0, 0, 0)
        Next
        pl.Closed = True
        Return pl
    End Function

    ''' <summary>Adds a model space entity (with VESTHyDraw XData when given) and returns its id.</summary>
    Public Function Add(ent As Entity, Optional xml As String = Nothing, Optional app As String = "VESTHyDraw") As ObjectId
        Using tr As Transaction = Doc.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(Doc.Database.BlockTableId, OpenMode.ForRead)
            Dim ms As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            ms.AppendEntity(ent) : tr.AddNewlyCreatedDBObject(ent, True)
            If xml IsNot Nothing Then
                ' The application name must be in the RegAppTable before XData naming it can be
                ' set; it is added once and reused after.
                Dim apps As RegAppTable = tr.GetObject(Doc.Database.RegAppTableId, OpenMode.ForWrite)
                If Not apps.Has(app) Then
                    Dim rec As New RegAppTableRecord With {.Name = app}
                    apps.Add(rec) : tr.AddNewlyCreatedDBObject(rec, True)
                End If
                ' The whole XML goes into a single binary chunk of UTF-8 bytes after the
                ' application name.
                ent.XData = New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, app), New TypedValue(DxfCode.ExtendedDataBinaryChunk, Text.Encoding.UTF8.GetBytes(xml)))
            End If
            tr.Commit()
        End Using
        ' The id stays valid after the transaction, so callers reopen the entity through it.
        Return ent.ObjectId
    End Function

    ''' <summary>A drawing setting, stored as the plug-in reads it (an xrecord of the named objects dictionary's extension dictionary).</summary>
    Public Sub SetSetting(name As String, value As Object)
        Using tr As Transaction = Doc.TransactionManager.StartTransaction()
            Dim nod As DBDictionary = tr.GetObject(Doc.Database.NamedObjectsDictionaryId, OpenMode.ForWrite)
            ' The extension dictionary is made on first use; SetAt then replaces any earlier
            ' xrecord of the same name.
            If nod.ExtensionDictionary.IsNull Then nod.CreateExtensionDictionary()
            Dim ext As DBDictionary = tr.GetObject(nod.ExtensionDictionary, OpenMode.ForWrite)
            ' The value is stored as a 16-bit integer; the tests pass 1 to switch a setting on.
            Dim xr As New Xrecord With {.Data = New ResultBuffer(New TypedValue(DxfCode.ExtendedDataInteger16, value))}
            ext.SetAt(name, xr) : tr.AddNewlyCreatedDBObject(xr, True)
            tr.Commit()
        End Using
    End Sub

    ''' <summary>Erases an entity inside an ERASE command, so that the plug-in's command handlers follow it up.</summary>
    Public Sub EraseByCommand(id As ObjectId)
        ' The erase commits in its own transaction inside the command's run.
        Doc.RunCommand("ERASE", Sub()
                                    Using tr As Transaction = Doc.TransactionManager.StartTransaction()
                                        tr.GetObject(id, OpenMode.ForWrite).Erase()
                                        tr.Commit()
                                    End Using
                                End Sub)
    End Sub

    Public Function Insert(block As String, at As Point3d) As ObjectId
        Dim bt As BlockTable
        Using tr As Transaction = Doc.TransactionManager.StartTransaction()
            bt = tr.GetObject(Doc.Database.BlockTableId, OpenMode.ForRead)
            tr.Commit()
        End Using
        ' Every symbol inserted here carries the same ItemID XData.
        Return Add(New BlockReference(at, bt(block)), "<HyDraw><ItemID>V</ItemID></HyDraw>")
    End Function

    ''' <summary>
    ''' The object is opened for read and returned after its transaction commits; callers read its
    ''' properties afterwards.
    ''' </summary>
    Public Function Open(Of T As DBObject)(id As ObjectId) As T
        Using tr As Transaction = Doc.TransactionManager.StartTransaction()
            Dim o As T = tr.GetObject(id, OpenMode.ForRead)
            tr.Commit()
            Return o
        End Using
    End Function

    ''' <summary>The connections (polylines carrying VESTHyDraw XData) of model space.</summary>
    Public Function Connections() As List(Of Polyline)
        Dim res As New List(Of Polyline)
        ' LWPOLYLINE is the DXF name of a Polyline; the second filter value keeps only those with
        ' VESTHyDraw XData, so plain polylines are left out.
        Dim r As PromptSelectionResult = Doc.Editor.SelectAll(New SelectionFilter({New TypedValue(DxfCode.Start, "LWPOLYLINE"), New TypedValue(DxfCode.ExtendedDataRegAppName, "VESTHyDraw")}))
        ' Value is Nothing when nothing matches, which gives an empty list.
        If r.Value IsNot Nothing Then
            For Each id As ObjectId In r.Value.GetObjectIds() : res.Add(Open(Of Polyline)(id)) : Next
        End If
        Return res
    End Function

    ''' <summary>
    ''' Coordinates use up to two decimals and a dot in every culture, e.g. 37.756 gives 37.76 and
    ''' 10.0 gives 10; bulges are not shown.
    ''' </summary>
    Public Shared Function Points(pl As Polyline) As String
        Dim coords As New List(Of String)
        For i As Integer = 0 To pl.NumberOfVertices - 1
            coords.Add(pl.GetPoint2dAt(i).X.ToString("0.##", Globalization.CultureInfo.InvariantCulture) & "," & pl.GetPoint2dAt(i).Y.ToString("0.##", Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(" ", coords)
    End Function

    ''' <summary>The text of an entity's VESTHyDraw XData chunks.</summary>
    Public Shared Function XText(ent As DBObject) As String
        ' All binary chunks are joined before decoding, so a character whose bytes span two chunks
        ' comes out whole; no XData gives an empty string.
        Dim bytes As New List(Of Byte)
        Dim rb As ResultBuffer = ent.GetXDataForApplication("VESTHyDraw")
        If rb Is Nothing Then Return ""
        For Each tv As TypedValue In rb.AsArray()
            If tv.TypeCode = DxfCode.ExtendedDataBinaryChunk Then bytes.AddRange(CType(tv.Value, Byte()))
        Next
        Return Text.Encoding.UTF8.GetString(bytes.ToArray())
    End Function

    ''' <summary>The text of the "VESTHyDraw" xrecord of an entity's extension dictionary (its properties XML).</summary>
    Public Shared Function Props(id As ObjectId) As String
        ' The transaction comes from the id's own database, so ids of a reopened drawing work as
        ' well as those of Doc.
        Using tr As Transaction = id.Database.TransactionManager.StartTransaction()
            Dim ent As DBObject = tr.GetObject(id, OpenMode.ForRead)
            ' No extension dictionary, or no VESTHyDraw entry in it, gives an empty string.
            If ent.ExtensionDictionary.IsNull Then Return ""
            Dim dict As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)
            If Not dict.Contains("VESTHyDraw") Then Return ""
            Dim xr As Xrecord = tr.GetObject(dict.GetAt("VESTHyDraw"), OpenMode.ForRead)
            Dim bytes As New List(Of Byte)
            For Each tv As TypedValue In xr.Data.AsArray()
                If tv.TypeCode = DxfCode.ExtendedDataBinaryChunk Then bytes.AddRange(CType(tv.Value, Byte()))
            Next
            Return Text.Encoding.UTF8.GetString(bytes.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' One row per model space entity: type, handle, layer, polyline points and XData text; tests
    ''' add it to failure messages.
    ''' </summary>
    Public Function Dump() As String
        Dim sb As New Text.StringBuilder()
        Using tr As Transaction = Doc.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(Doc.Database.BlockTableId, OpenMode.ForRead)
            For Each id As ObjectId In CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                Dim e As Entity = tr.GetObject(id, OpenMode.ForRead)
                sb.AppendLine(e.GetType().Name & " " & e.Handle.ToString() & " " & e.Layer & " " & If(TypeOf e Is Polyline, Points(e), "") & " " & XText(e))
            Next
        End Using
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Terminate runs while the document is still open, and the old data path is restored before
    ''' the data folder goes.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Plugin.Terminate()
        Application.DocumentManager.Close(Doc)
        HyDrawDataManagerForApp.MiscFunctions.DataFodlerPath = mvarOldDataPath
        Data.Dispose()
    End Sub
End Class
