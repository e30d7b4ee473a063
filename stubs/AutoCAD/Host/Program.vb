' Stand-in for the CAD host program (the part of the CAD application that runs a plug-in): it loads
' the plug-in assembly as NETLOAD does, opens a drawing, then reads command lines from standard input.
' A plug-in <CommandMethod> runs by its name; DUMP, REGEN, MOVE, COPY, ERASE, BREAKATPOINT, SAVE and
' PICKFIRST are the host's own; QUIT or the end of input ends the session. Prompt answers are read by the Editor.
'   AcadHost <plug-in.dll> [drawing]
Imports System.Globalization
Imports System.Runtime.ExceptionServices
Imports Mono.Data.Sqlite

Module Program
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private mvarCommands As New Dictionary(Of String, KeyValuePair(Of MethodInfo, CommandMethodAttribute))(StringComparer.OrdinalIgnoreCase)
    Private mvarCommandObjects As New Dictionary(Of Type, Object)
    Private mvarFileName As String

    Public Function Main(ByVal args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("Usage: AcadHost <plug-in.dll> [drawing]")
            Return 2
        End If
        Dim strPlugin As String = Path.GetFullPath(args(0))
        If args.Length > 1 Then mvarFileName = Path.GetFullPath(args(1))
        ' As in the CAD program, the working folder is the program's folder, which holds the support
        ' files (.lin) and the Symbols folder.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        HostApplicationServices.SupportPath = AppDomain.CurrentDomain.BaseDirectory
        MakeDatabases(Path.Combine(Path.GetDirectoryName(strPlugin), "data"))

        Dim oDoc As Document = Application.DocumentManager.Open(mvarFileName)
        Dim oApp As IExtensionApplication = NetLoad(strPlugin)
        Dim bOK As Boolean = oApp Is Nothing OrElse CallApp(oApp, "Initialize", AddressOf oApp.Initialize)
        ' The drawing is shown: each entity is drawn once.
        Regen(oDoc, False)

        Do
            Editor.Output.Write(vbLf & "Command: ")
            Dim strLine As String = Editor.Input()()
            Editor.Output.WriteLine(If(strLine, "QUIT"))
            If strLine Is Nothing OrElse strLine.Trim().Equals("QUIT", StringComparison.OrdinalIgnoreCase) Then Exit Do
            If strLine.Trim() <> "" Then RunLine(oDoc, strLine.Trim().ToUpperInvariant())
        Loop

        ' QUIT: the command starts (the plug-in saves its data), the drawing closes, the plug-in unloads.
        oDoc.RunCommand("QUIT", Sub() Application.DocumentManager.Close(oDoc))
        If oApp IsNot Nothing Then bOK = CallApp(oApp, "Terminate", AddressOf oApp.Terminate) AndAlso bOK
        Return If(bOK, 0, 1)
    End Function

    ''' <summary>
    ''' Loads the plug-in: finds its IExtensionApplication class and its command methods.
    ''' </summary>
    Private Function NetLoad(ByVal strPlugin As String) As IExtensionApplication
        Dim oAssembly As Assembly = Assembly.LoadFrom(strPlugin)
        Dim oTypes As Type()
        Try
            oTypes = oAssembly.GetTypes()
        Catch ex As ReflectionTypeLoadException
            oTypes = Array.FindAll(ex.Types, Function(t) t IsNot Nothing)
        End Try
        Dim oApp As IExtensionApplication = Nothing
        For Each oType As Type In oTypes
            If oApp Is Nothing AndAlso GetType(IExtensionApplication).IsAssignableFrom(oType) AndAlso Not oType.IsAbstract Then
                oApp = CType(Activator.CreateInstance(oType), IExtensionApplication)
            End If
            For Each oMethod As MethodInfo In oType.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
                For Each oAttr As CommandMethodAttribute In oMethod.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                    mvarCommands(oAttr.GlobalName) = New KeyValuePair(Of MethodInfo, CommandMethodAttribute)(oMethod, oAttr)
                Next
            Next
        Next
        Console.WriteLine("Loaded " & Path.GetFileName(strPlugin) & ": " & mvarCommands.Count & " commands (" & String.Join(" ", mvarCommands.Keys) & ")")
        Return oApp
    End Function

    Private Function CallApp(ByVal oApp As IExtensionApplication, ByVal strWhat As String, ByVal oCall As Action) As Boolean
        Try
            oCall()
            Console.WriteLine(strWhat & " " & oApp.GetType().FullName & ": done (overruling " & If(Overrule.Overruling, "on", "off") & ")")
            Return True
        Catch ex As System.Exception
            Console.WriteLine(strWhat & " " & oApp.GetType().FullName & ": failed: " & ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes the databases (SQLite files) of the data folder from the .sql scripts of 001's data/
    ''' beside them, when they are missing: the folder of HYDRAW_SETTINGS, else the plug-in's data\.
    ''' </summary>
    Private Sub MakeDatabases(ByVal strFolder As String)
        Dim strSettings As String = Environment.GetEnvironmentVariable("HYDRAW_SETTINGS")
        If Not String.IsNullOrEmpty(strSettings) Then strFolder = Path.GetDirectoryName(Path.GetFullPath(strSettings))
        For Each oPair As String() In {({"HyDrawData.sql", "HyDrawData.mdb"}), ({"ComponentData.sql", "ComponentData.mdb"}),
                                       ({"GeometryData.sql", "GeometryData.mdb"}), ({"SymbolLibrary.sql", "HydraulicGenericData.mdb"})}
            Dim strScript As String = Path.Combine(strFolder, oPair(0))
            Dim strDb As String = Path.Combine(strFolder, oPair(1))
            If File.Exists(strDb) OrElse Not File.Exists(strScript) Then Continue For
            Using oConn As New SqliteConnection("Data Source=" & strDb)
                oConn.Open()
                Using oCmd As New SqliteCommand(File.ReadAllText(strScript), oConn)
                    oCmd.ExecuteNonQuery()
                End Using
            End Using
        Next
        ' As an install does, the symbol library is recorded by its full path, the host's Symbols folder
        ' (MONO_IOMAP maps the code's backslashes in full paths only).
        Using oConn As New SqliteConnection("Data Source=" & Path.Combine(strFolder, "HyDrawData.mdb"))
            oConn.Open()
            Using oCmd As New SqliteCommand("UPDATE LibraryDetails SET SymbolLibraryPath = @path WHERE SymbolLibraryPath = 'Symbols'", oConn)
                oCmd.Parameters.AddWithValue("@path", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Symbols"))
                oCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs one command line: a host command, or the plug-in's command of that name.
    ''' </summary>
    Private Sub RunLine(ByVal oDoc As Document, ByVal strName As String)
        Dim oEd As Editor = oDoc.Editor
        Select Case strName
            Case "DUMP" : oDoc.RunCommand(strName, Sub() Dump(oDoc))
            Case "REGEN" : oDoc.RunCommand(strName, Sub() Regen(oDoc))
            Case "MOVE", "COPY" : oDoc.RunCommand(strName, Sub() MoveOrCopy(oDoc, strName = "COPY"))
            Case "ERASE" : oDoc.RunCommand(strName, Sub() ForEachSelected(oDoc, Sub(oEnt) oEnt.Erase()))
            Case "BREAKATPOINT" : oDoc.RunCommand(strName, Sub() BreakAtPoint(oDoc))
            Case "SAVE" : oDoc.RunCommand(strName, Sub() Save(oDoc))
            Case "PICKFIRST"
                ' Objects picked at the Command: prompt, before a command starts.
                Dim oSel As PromptSelectionResult = oEd.GetSelection(New PromptSelectionOptions With {.MessageForAdding = "Select objects: "})
                If oSel.Status = PromptStatus.OK Then oEd.SetImpliedSelection(oSel.Value.GetObjectIds())
                Exit Sub
            Case Else
                If Not mvarCommands.ContainsKey(strName) Then
                    oEd.WriteMessage("Unknown command """ & strName & """." & vbLf)
                    Exit Sub
                End If
                Dim oMethod As MethodInfo = mvarCommands(strName).Key
                If (mvarCommands(strName).Value.Flags And CommandFlags.UsePickSet) = 0 Then oEd.SetImpliedSelection(Nothing)
                Dim oTarget As Object = Nothing
                If Not oMethod.IsStatic AndAlso Not mvarCommandObjects.TryGetValue(oMethod.DeclaringType, oTarget) Then
                    oTarget = Activator.CreateInstance(oMethod.DeclaringType)
                    mvarCommandObjects(oMethod.DeclaringType) = oTarget
                End If
                oDoc.RunCommand(strName, Sub()
                                             Try
                                                 oMethod.Invoke(oTarget, Nothing)
                                             Catch ex As TargetInvocationException
                                                 ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                                             End Try
                                         End Sub)
        End Select
        oEd.SetImpliedSelection(Nothing)
    End Sub

    Private Function ModelSpace(ByVal oDoc As Document, ByVal oTrans As Transaction) As BlockTableRecord
        Return oTrans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(oDoc.Database), OpenMode.ForRead)
    End Function

    Private Function Pt(ByVal p As Point3d) As String
        Return p.X.ToString("0.###", Inv) & "," & p.Y.ToString("0.###", Inv)
    End Function

    ''' <summary>
    ''' DUMP: each model space entity with its properties, geometry, attributes and XData (the binary
    ''' chunks of an application shown as the text they hold).
    ''' </summary>
    Private Sub Dump(ByVal oDoc As Document)
        Dim oEd As Editor = oDoc.Editor
        Using oTrans As Transaction = oDoc.TransactionManager.StartTransaction()
            For Each oId As ObjectId In ModelSpace(oDoc, oTrans)
                If oId.IsErased Then Continue For
                Dim oEnt As Entity = oTrans.GetObject(oId, OpenMode.ForRead)
                Dim strGeom As String = ""
                If TypeOf oEnt Is Polyline Then
                    Dim oPline As Polyline = oEnt
                    For i As Integer = 0 To oPline.NumberOfVertices - 1 : strGeom &= " " & Pt(oPline.GetPoint3dAt(i)) : Next
                ElseIf TypeOf oEnt Is Line Then
                    strGeom = " " & Pt(CType(oEnt, Line).StartPoint) & " " & Pt(CType(oEnt, Line).EndPoint)
                ElseIf TypeOf oEnt Is BlockReference Then
                    Dim oRef As BlockReference = oEnt
                    strGeom = " block=" & oRef.Name & " at=" & Pt(oRef.Position) & " rotation=" & oRef.Rotation.ToString("0.###", Inv)
                ElseIf TypeOf oEnt Is DBText Then
                    strGeom = " at=" & Pt(CType(oEnt, DBText).Position) & " text=""" & CType(oEnt, DBText).TextString & """"
                ElseIf TypeOf oEnt Is MText Then
                    strGeom = " at=" & Pt(CType(oEnt, MText).Location) & " text=""" & CType(oEnt, MText).Contents & """"
                End If
                oEd.WriteMessage(oEnt.Handle.ToString() & " " & oEnt.GetType().Name & " layer=" & oEnt.Layer & " color=" & oEnt.Color.ToString() &
                                 " linetype=" & oEnt.Linetype & strGeom & vbLf)
                If TypeOf oEnt Is BlockReference Then
                    For Each oAttId As ObjectId In CType(oEnt, BlockReference).AttributeCollection
                        Dim oAtt As AttributeReference = oTrans.GetObject(oAttId, OpenMode.ForRead)
                        oEd.WriteMessage("  attribute " & oAtt.Tag & "=" & oAtt.TextString & vbLf)
                    Next
                End If
                If oEnt.XData Is Nothing Then Continue For
                Dim strXData As String = Nothing
                Dim oBytes As New List(Of Byte)
                For Each oValue As TypedValue In oEnt.XData.AsArray()
                    If oValue.TypeCode = DxfCode.ExtendedDataRegAppName Then
                        If strXData IsNot Nothing Then oEd.WriteMessage(strXData & " " & Text.Encoding.UTF8.GetString(oBytes.ToArray()) & vbLf)
                        strXData = "  xdata " & oValue.Value.ToString() & ":"
                        oBytes.Clear()
                    ElseIf oValue.TypeCode = DxfCode.ExtendedDataBinaryChunk Then
                        oBytes.AddRange(CType(oValue.Value, Byte()))
                    Else
                        strXData &= " " & oValue.TypeCode & "=" & Convert.ToString(oValue.Value, Inv)
                    End If
                Next
                oEd.WriteMessage(strXData & " " & Text.Encoding.UTF8.GetString(oBytes.ToArray()) & vbLf)
            Next
            oTrans.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' REGEN: draws each model space entity (through the draw overrule that applies to it) and lists
    ''' the primitives drawn (when bList).
    ''' </summary>
    Private Sub Regen(ByVal oDoc As Document, Optional ByVal bList As Boolean = True)
        Using oTrans As Transaction = oDoc.TransactionManager.StartTransaction()
            For Each oId As ObjectId In ModelSpace(oDoc, oTrans)
                If oId.IsErased Then Continue For
                Dim oEnt As Entity = oTrans.GetObject(oId, OpenMode.ForRead)
                Dim oOverrule As DrawableOverrule = Overrule.FindOverrule(Of DrawableOverrule)(oEnt)
                Dim oDraw As New WorldDraw()
                oDraw.Geometry.Draw(oEnt)
                If Not bList Then Continue For
                oDoc.Editor.WriteMessage(oEnt.Handle.ToString() & " " & oEnt.GetType().Name & " drawn by " & If(oOverrule Is Nothing, "itself", oOverrule.GetType().Name) & ":" & vbLf)
                For Each strRecord As String In oDraw.Records : oDoc.Editor.WriteMessage("  " & strRecord & vbLf) : Next
            Next
            oTrans.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Asks for objects and runs oAction on each, opened for write, in one transaction.
    ''' </summary>
    Private Function ForEachSelected(ByVal oDoc As Document, ByVal oAction As Action(Of Entity)) As Boolean
        Dim oSel As PromptSelectionResult = oDoc.Editor.GetSelection(New PromptSelectionOptions With {.MessageForAdding = "Select objects: "})
        If oSel.Status <> PromptStatus.OK Then Return False
        Using oTrans As Transaction = oDoc.TransactionManager.StartTransaction()
            For Each oId As ObjectId In oSel.Value.GetObjectIds()
                oAction(CType(oTrans.GetObject(oId, OpenMode.ForWrite), Entity))
            Next
            oTrans.Commit()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' MOVE and COPY: objects, base point, second point. COPY deep-clones the objects into model
    ''' space and moves the copies.
    ''' </summary>
    Private Sub MoveOrCopy(ByVal oDoc As Document, ByVal bCopy As Boolean)
        Dim oEd As Editor = oDoc.Editor
        Dim oSel As PromptSelectionResult = oEd.GetSelection(New PromptSelectionOptions With {.MessageForAdding = "Select objects: "})
        If oSel.Status <> PromptStatus.OK Then Exit Sub
        Dim oBase As PromptPointResult = oEd.GetPoint(New PromptPointOptions("Specify base point: "))
        If oBase.Status <> PromptStatus.OK Then Exit Sub
        Dim oTo As PromptPointResult = oEd.GetPoint(New PromptPointOptions("Specify second point: ") With {.BasePoint = oBase.Value, .UseBasePoint = True})
        If oTo.Status <> PromptStatus.OK Then Exit Sub
        Dim oMove As Matrix3d = Matrix3d.Displacement(oBase.Value.GetVectorTo(oTo.Value))
        Dim oIds As New ObjectIdCollection()
        For Each oId As ObjectId In oSel.Value.GetObjectIds() : oIds.Add(oId) : Next
        Using oTrans As Transaction = oDoc.TransactionManager.StartTransaction()
            If bCopy Then
                Dim oMap As New IdMapping()
                oDoc.Database.DeepCloneObjects(oIds, SymbolUtilityServices.GetBlockModelSpaceId(oDoc.Database), oMap, False)
                Dim oCopies As New ObjectIdCollection()
                For Each oId As ObjectId In oIds : oCopies.Add(oMap(oId).Value) : Next
                oIds = oCopies
            End If
            For Each oId As ObjectId In oIds
                CType(oTrans.GetObject(oId, OpenMode.ForWrite), Entity).TransformBy(oMove)
            Next
            oTrans.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' BREAKATPOINT: a polyline and a point on it. The polyline ends at the point; a copy of it (with
    ''' no extension dictionary) starts there and takes the vertices after it.
    ''' </summary>
    Private Sub BreakAtPoint(ByVal oDoc As Document)
        Dim oEd As Editor = oDoc.Editor
        Dim oPick As PromptEntityResult = oEd.GetEntity(New PromptEntityOptions("Select object: "))
        If oPick.Status <> PromptStatus.OK Then Exit Sub
        Dim oAt As PromptPointResult = oEd.GetPoint(New PromptPointOptions("Specify break point: "))
        If oAt.Status <> PromptStatus.OK Then Exit Sub
        Using oTrans As Transaction = oDoc.TransactionManager.StartTransaction()
            Dim oPline As Polyline = TryCast(oTrans.GetObject(oPick.ObjectId, OpenMode.ForWrite), Polyline)
            If oPline Is Nothing Then Exit Sub
            Dim oPoint As Point3d = oPline.GetClosestPointTo(oAt.Value, False)
            Dim oPoint2d As New Point2d(oPoint.X, oPoint.Y)
            ' The first segment (from vertex i) that holds the point.
            Dim i As Integer = 0
            While i < oPline.NumberOfVertices - 2 AndAlso Math.Abs(oPline.GetPoint3dAt(i).DistanceTo(oPoint) + oPoint.DistanceTo(oPline.GetPoint3dAt(i + 1)) -
                                                                   oPline.GetPoint3dAt(i).DistanceTo(oPline.GetPoint3dAt(i + 1))) > 0.000001
                i += 1
            End While
            Dim oPiece As Polyline = oPline.Clone()
            For j As Integer = i To 0 Step -1 : oPiece.RemoveVertexAt(j) : Next
            If oPiece.GetPoint2dAt(0) <> oPoint2d Then oPiece.AddVertexAt(0, oPoint2d, 0, 0, 0)
            For j As Integer = oPline.NumberOfVertices - 1 To i + 1 Step -1 : oPline.RemoveVertexAt(j) : Next
            oPline.AddVertexAt(i + 1, oPoint2d, 0, 0, 0)
            Dim oSpace As BlockTableRecord = oTrans.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(oDoc.Database), OpenMode.ForWrite)
            oSpace.AppendEntity(oPiece)
            oTrans.AddNewlyCreatedDBObject(oPiece, True)
            oTrans.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' SAVE: writes the drawing to the file named on the next line (Enter: the file it was opened from).
    ''' </summary>
    Private Sub Save(ByVal oDoc As Document)
        Editor.Output.Write("Save drawing as <" & mvarFileName & ">: ")
        Dim strName As String = Editor.Input()()
        Editor.Output.WriteLine(If(strName, ""))
        If strName Is Nothing Then Exit Sub
        If strName.Trim() <> "" Then mvarFileName = Path.GetFullPath(strName.Trim())
        oDoc.Database.SaveAs(mvarFileName)
        oDoc.Editor.WriteMessage("Saved " & mvarFileName & vbLf)
    End Sub
End Module
