Imports System.Collections.Generic
Imports System.Reflection
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports ObdeVex

''' <summary>
''' The plug-in's jobs on a test drawing (PlugInDrawing), through its own classes as the host joins them.
''' The licence check always refuses, so a gated command is shown ending there, and its work is run
''' from behind the check: the steps MakeConnection takes after it.
''' </summary>
<Collection("CAD host")>
Public Class PlugInTests

    ''' <summary>Calls a (private) member of the plug-in; ByRef arguments come back in args.</summary>
    Private Shared Function Run(target As Object, name As String, ParamArray args As Object()) As Object
        ' Matches by name and argument count only, among instance methods public or not; the first
        ' match in GetMethods order is the one called.
        Dim m As MethodInfo = Array.Find(target.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic),
                                         Function(x) x.Name = name AndAlso x.GetParameters().Length = args.Length)
        Try
            ' Invoke writes ByRef results back into args, which is how callers read the outputs of
            ' GetConnectionPoints and the adjust step.
            Return m.Invoke(target, args)
        Catch ex As TargetInvocationException
            ' Rethrows the plug-in's own exception with its stack trace, so a test fails on it
            ' rather than on the reflection wrapper.
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
        End Try
        Return Nothing
    End Function

    ''' <summary>MakeConnection's auto-mode work after the licence check, answering the two point prompts.</summary>
    Friend Shared Sub DrawBehindCheck(dwg As PlugInDrawing, lineType As String, first As String, second As String)
        ' Both answers are queued first, and the two point prompts take them in order.
        dwg.Answers.Enqueue(first) : dwg.Answers.Enqueue(second)
        dwg.Doc.RunCommand("PRESLINE", Sub()
                                           Dim cc As New CreateConnection()
                                           ' The calls follow MakeConnection's order: variables
                                           ' set, the line type's properties, then the existing
                                           ' connections read.
                                           Run(cc, "initializeVars") : Run(cc, "SetLineProperties", lineType) : Run(cc, "ReadAllConnections")
                                           ' Eight slots, filled ByRef by GetConnectionPoints; the
                                           ' later calls pick them by position: points at 0 and 6,
                                           ' strings at 1 and 7, ids at 2 and 3, flags at 4 and 5.
                                           Dim pointArgs As Object() = {Point3d.Origin, "", ObjectId.Null, ObjectId.Null, False, False, Point3d.Origin, ""}
                                           ' The test requires a True result before anything is
                                           ' drawn.
                                           Assert.True(CBool(Run(cc, "GetConnectionPoints", pointArgs)))
                                           ' Thirteen slots: the flags, points, strings and ids
                                           ' from the pick step go in, slots 6, 7, 10, 11 and 12
                                           ' start empty for the adjust step to fill, and 0, 1 and
                                           ' 9 are read back afterwards too.
                                           Dim adjustArgs As Object() = {pointArgs(4), pointArgs(5), pointArgs(0), pointArgs(6), pointArgs(1), pointArgs(2), Point3d.Origin, Nothing, pointArgs(7), pointArgs(3), Point3d.Origin, Nothing, Nothing}
                                           Dim isSlipInCartridge As Boolean = CBool(Run(cc, "AdjustPointsAccToSlipInCartridgeValve", adjustArgs))
                                           ' Drawing takes the adjusted values where the adjust
                                           ' step gives them and the picked ones elsewhere.
                                           Run(cc, "CreateConnectionBetweenPoints", adjustArgs(10), adjustArgs(11), pointArgs(6), pointArgs(7), adjustArgs(12), adjustArgs(0), adjustArgs(1), isSlipInCartridge, pointArgs(0), pointArgs(1), pointArgs(2), adjustArgs(9), adjustArgs(6), adjustArgs(7))
                                       End Sub)
    End Sub

    ''' <summary>
    ''' Each command runs with answers ready that it would consume if it passed the licence check;
    ''' none may be taken, and the hand-made line must stay as it was.
    ''' </summary>
    <Fact>
    Public Sub GatedCommandsEndAtTheLicenceCheck()
        Using dwg As New PlugInDrawing()
            Dim a = HandLine(dwg, 0, 60, 20, 60)
            ' The line is also preselected, so commands that take a pick-first selection would
            ' find one.
            dwg.Doc.Editor.SetImpliedSelection({a})
            For Each ans In {a.Handle.ToString(), a.Handle.ToString(), "10,5", "40,25"} : dwg.Answers.Enqueue(ans) : Next
            Assert.False(PublicFunctions.CheckLicense())
            ' Of ModifyConnection only these four commands are run; every command of
            ' CreateConnection is.
            Dim gated As New List(Of String) From {"RESETCON", "MATCHCONPROP", "MERGECONNECTIONS", "CONVERTTOHYDRAWCONNECTIONSANDJOIN"}
            Dim n As Integer = 0
            For Each t In {GetType(CreateConnection), GetType(ModifyConnection)}
                Dim o As Object = Activator.CreateInstance(t)
                For Each m In t.GetMethods()
                    Dim cmd = m.GetCustomAttribute(Of Autodesk.AutoCAD.Runtime.CommandMethodAttribute)()
                    ' Methods without a CommandMethod attribute are skipped; command names are
                    ' compared upper-cased.
                    If cmd Is Nothing OrElse (t Is GetType(ModifyConnection) AndAlso Not gated.Contains(cmd.GlobalName.ToUpperInvariant())) Then Continue For
                    ' Each is invoked with no arguments inside RunCommand, as the host would run
                    ' it.
                    dwg.Doc.RunCommand(cmd.GlobalName, Sub() m.Invoke(o, Nothing))
                    n += 1
                Next
            Next
            ' JoinConnections is called outside any command, with the line given twice.
            Call New ModifyConnection().JoinConnections(Ids(a, a))
            ' 16 is the number of command methods run: all of CreateConnection's plus the gated
            ' ones found on ModifyConnection.
            Assert.Equal(16, n)
            ' All four queued answers remain, so no command got as far as a prompt.
            Assert.Equal(4, dwg.Answers.Count)
            Assert.Equal("0,60 20,60", PlugInDrawing.Points(dwg.Connections().Single()))
        End Using
    End Sub

    ''' <summary>
    ''' With IsManualConnection set, a line is drawn through each picked point until an empty answer
    ''' ends the picking.
    ''' </summary>
    <Fact>
    Public Sub ManualLineRunsThroughPickedPoints()
        Using dwg As New PlugInDrawing()
            dwg.SetSetting("IsManualConnection", 1)
            For Each ans In {"0,60", "20,60", "20,80", ""} : dwg.Answers.Enqueue(ans) : Next
            dwg.Doc.RunCommand("WORKINGLINE", Sub()
                                                  Dim cc As New CreateConnection()
                                                  Run(cc, "initializeVars") : Run(cc, "SetLineProperties", "Working") : Run(cc, "ReadAllConnections")
                                                  ' The setting must be read back as 1 before the
                                                  ' manual drawing starts.
                                                  Assert.Equal(1, HyDrawCAD2024_Utility.CUtility.ReadData(dwg.Doc).IsManualConnection)
                                                  ' Monitoring is started before DrawManualLine and
                                                  ' stopped after it, around the picking.
                                                  Run(cc, "StartMonitoring", True) : Run(cc, "DrawManualLine") : Run(cc, "StopMonitoring")
                                              End Sub)
            Dim pl = dwg.Connections().Single()
            ' Exactly the three picked points; the empty answer adds no vertex.
            Assert.Equal("0,60 20,60 20,80", PlugInDrawing.Points(pl))
            ' The Working type puts the line on HYD_WORKING.
            Assert.Equal("HYD_WORKING", pl.Layer)
        End Using
    End Sub

    ''' <summary>
    ''' Picks 0.2 off the ports at (10,5) and (40,25) must give a line on their centres, styled by
    ''' its Drain type and routed round both valves.
    ''' </summary>
    <Fact>
    Public Sub AutoLineIsRoutedBetweenTwoPortsWithItsTypeStyle()
        Using dwg As New PlugInDrawing()
            DrawBehindCheck(dwg, "Drain", "10.2,5", "39.8,25")
            Dim cons = dwg.Connections()
            ' On failure the message holds the command output and the drawing's dump.
            Assert.True(cons.Count = 1, dwg.Output.ToString() & dwg.Dump())
            Dim pl As Polyline = cons(0)
            Assert.Equal("HYD_DRAIN", pl.Layer)
            ' HIDDEN is one of the two linetypes the test drawing's .lin file defines.
            Assert.Equal("HIDDEN", pl.Linetype.ToUpperInvariant())
            Assert.Equal(3, CInt(pl.Color.ColorIndex))
            Assert.Equal(LineWeight.LineWeight025, pl.LineWeight)
            Assert.Equal(New Point3d(10, 5, 0), pl.StartPoint)
            Assert.Equal(New Point3d(40, 25, 0), pl.EndPoint)
            Assert.Contains("<HyDrawConnection>", PlugInDrawing.XText(pl))
            Assert.Contains("Drain", PlugInDrawing.Props(pl.ObjectId))
            ' Orthogonal segments, none inside either symbol box.
            For i As Integer = 0 To pl.NumberOfVertices - 2
                ' Each segment must be horizontal or vertical, and its first vertex must not lie
                ' strictly inside either box, A's 0..10 square or B's 40..50 by 20..30; a vertex
                ' on a box edge passes.
                Dim p = pl.GetPoint2dAt(i), q = pl.GetPoint2dAt(i + 1)
                Assert.True(p.X = q.X OrElse p.Y = q.Y, PlugInDrawing.Points(pl))
                Assert.False((p.X > 0 AndAlso p.X < 10 AndAlso p.Y > 0 AndAlso p.Y < 10) OrElse (p.X > 40 AndAlso p.X < 50 AndAlso p.Y > 20 AndAlso p.Y < 30), PlugInDrawing.Points(pl))
            Next
        End Using
    End Sub

    ''' <summary>The lines and nested blocks (name, position, attribute text) of a symbol's definition.</summary>
    Private Shared Function Definition(dwg As PlugInDrawing, symbol As ObjectId) As String
        ' Walks the block definition behind the reference: lines become "Line start end", block
        ' references their name, position and joined attribute texts, and other entities, such as
        ' the box outline, are left out; Point3d prints as (x,y,z).
        Dim parts As New List(Of String)
        For Each id As ObjectId In dwg.Open(Of BlockTableRecord)(dwg.Open(Of BlockReference)(symbol).BlockTableRecord)
            Dim e As Entity = dwg.Open(Of Entity)(id), ln = TryCast(e, Line), br = TryCast(e, BlockReference)
            If ln IsNot Nothing Then parts.Add("Line " & ln.StartPoint.ToString() & ln.EndPoint.ToString())
            If br IsNot Nothing Then parts.Add(br.Name & " " & br.Position.ToString() & String.Concat(From a As ObjectId In br.AttributeCollection Select dwg.Open(Of AttributeReference)(a).TextString))
        Next
        Return String.Join(vbLf, parts)
    End Function

    ''' <summary>
    ''' Auto mode at the secondary B port of a slip-in cartridge insert (ComponentTypeGroup SlipinCartridgeInsert):
    ''' port A on the bottom edge, port B at the end of a stub line on the right; the secondary B port mirrors it.
    ''' </summary>
    <Fact>
    Public Sub SecondaryBPortOfACartridgeInsertGetsAnExtensionLineThatGoesWithItsConnection()
        Using dwg As New PlugInDrawing()
            Dim sym As ObjectId
            Using tr As Transaction = dwg.Doc.TransactionManager.StartTransaction()
                Dim bt As BlockTable = tr.GetObject(dwg.Doc.Database.BlockTableId, OpenMode.ForWrite)
                Dim port As BlockTableRecord = tr.GetObject(bt("PORT"), OpenMode.ForWrite)
                ' The test's PORT becomes Port with a PORT_NAME attribute, which the references
                ' below fill in.
                port.Name = "Port" : port.AppendEntity(New AttributeDefinition With {.Tag = "PORT_NAME"}) ' as Port.dwg brings it
                Dim sicv As New BlockTableRecord With {.Name = "SICV"}
                bt.Add(sicv) : tr.AddNewlyCreatedDBObject(sicv, True)
                sicv.AppendEntity(PlugInDrawing.Box(0, 0, 10, 10))
                ' SICV is the 10 x 10 box with a stub line from its right middle (10,5) out to
                ' (13,5).
                sicv.AppendEntity(New Line(New Point3d(10, 5, 0), New Point3d(13, 5, 0)))
                For Each p In {New Point3d(5, 0, 0), New Point3d(13, 5, 0)}
                    ' Half-size ports: A at the bottom middle (5,0), B at the stub's end (13,5);
                    ' the attribute text names each by its X.
                    Dim r As New BlockReference(p, port.ObjectId) With {.ScaleFactors = New Scale3d(0.5)}
                    sicv.AppendEntity(r)
                    r.AttributeCollection.AppendAttribute(New AttributeReference With {.Tag = "PORT_NAME", .TextString = If(p.X = 5, "A", "B"), .Position = p})
                Next
                sym = sicv.ObjectId
                tr.Commit()
            End Using
            ' Inserted at (20,40) as a slip-in cartridge insert, its B port lies at (33,45) and
            ' its left middle, where the secondary B port sits, at (20,45).
            sym = dwg.Add(New BlockReference(New Point3d(20, 40, 0), sym), "<HyDraw><Property InternalName=""ComponentTypeGroup"" Value=""SlipinCartridgeInsert"" /></HyDraw>")
            DrawBehindCheck(dwg, "Pressure", "33.2,45", "39.8,25")     ' B port (33,45) to the other valve
            DrawBehindCheck(dwg, "Pressure", "19.8,45", "10.2,5")      ' secondary B port (20,45) to the first valve
            ' The second line, ending on A's right port, must start at (17,45): 3 left of the
            ' secondary port, mirroring the stub's 3 units to the right.
            Dim con = dwg.Connections().Find(Function(c) c.EndPoint = New Point3d(10, 5, 0))
            Assert.True(con IsNot Nothing AndAlso con.StartPoint = New Point3d(17, 45, 0), dwg.Output.ToString() & dwg.Dump())
            Dim def As String = Definition(dwg, sym)
            ' In block coordinates the definition now also holds a line from (0,5) to (-3,5) with
            ' a B port at its end; 20 + (-3) gives the line's start at X 17.
            Assert.True(def.EndsWith("Port (13,5,0)B" & vbLf & "Line (0,5,0)(-3,5,0)" & vbLf & "Port (-3,5,0)B"), def)
            ' Erasing the line through ERASE lets the plug-in follow up on the symbol.
            dwg.EraseByCommand(con.ObjectId)
            ' The extension line and its port go with the connection, leaving the stub, A and B as
            ' first built.
            Assert.Equal("Line (10,5,0)(13,5,0)" & vbLf & "Port (5,0,0)A" & vbLf & "Port (13,5,0)B", Definition(dwg, sym))
        End Using
    End Sub

    ''' <summary>
    ''' With AutoInsert set, a line from A's right port to a point on no symbol gets a jumping
    ''' reference on that free end.
    ''' </summary>
    <Fact>
    Public Sub AutoInsertPutsAJumpingReferenceOnTheFreeEnd()
        Using dwg As New PlugInDrawing()
            dwg.SetSetting("AutoInsert", 1)
            DrawBehindCheck(dwg, "Pressure", "10.2,5", "30,-20")
            Dim pl = dwg.Connections().Single()
            ' References are found by their JumpingReference XData, and exactly one must exist.
            Dim refs = dwg.Doc.Editor.SelectAll(New Autodesk.AutoCAD.EditorInput.SelectionFilter({New TypedValue(DxfCode.ExtendedDataRegAppName, "JumpingReference")})).Value.GetObjectIds()
            Dim jr = dwg.Open(Of BlockReference)(refs.Single())
            Assert.Equal(pl.EndPoint, jr.Position)
            Dim xd = jr.GetXDataForApplication("JumpingReference").AsArray()
            ' Items 1, 2 and 6 of its XData must be A, EndPoint and the line's handle as a decimal
            ' string.
            Assert.Equal({"A", "EndPoint", pl.Handle.Value.ToString()}, {xd(1).Value, xd(2).Value, xd(6).Value})
        End Using
    End Sub

    ''' <summary>A connection of the plug-in's own kind (its XData), made by hand, known to the plug-in.</summary>
    Private Shared Function HandLine(dwg As PlugInDrawing, ParamArray xy As Double()) As ObjectId
        Return HandLine("Pressure", dwg, xy)
    End Function
    ''' <summary>
    ''' Pairs of xy become vertices in order, so xy needs an even count; the XData marks the
    ''' polyline as a connection, AddConnection registers it by its ends, and its properties are
    ''' written for the given type.
    ''' </summary>
    Private Shared Function HandLine(type As String, dwg As PlugInDrawing, ParamArray xy As Double()) As ObjectId
        Dim pl As New Polyline()
        For i As Integer = 0 To xy.Length - 1 Step 2 : pl.AddVertexAt(pl.NumberOfVertices, New Point2d(xy(i), xy(i + 1)), 0, 0, 0) : Next
        Dim id As ObjectId = dwg.Add(pl, "<HyDrawConnection><AppVersion>R1</AppVersion><DisplayText /></HyDrawConnection>")
        ConnectionsManager.AddConnection(dwg.Doc, id, pl.StartPoint, pl.EndPoint)
        Using tr As Transaction = dwg.Doc.TransactionManager.StartTransaction()
            ' Properties go in through the same transaction that opens the line for write.
            Call New ConnectionProperties(dwg.Doc).AddConnectionProperties(tr, tr.GetObject(id, OpenMode.ForWrite), "Hydraulic", type & " Line", type, HyDrawCAD2024_Utility.CUtility.ReadData(dwg.Doc), type)
            tr.Commit()
        End Using
        Return id
    End Function

    Private Shared Function Ids(ParamArray items As ObjectId()) As ObjectIdCollection
        Dim c As New ObjectIdCollection()
        For Each id In items : c.Add(id) : Next
        Return c
    End Function

    ''' <summary>
    ''' Three hand lines: a vertical at X 20 from -10 to 30, b horizontal at Y 15 crossing a at
    ''' (20,15), and c vertical at X 40 starting on b at (40,15).
    ''' </summary>
    <Fact>
    Public Sub RegenDrawsConnectionsSegmentBySegmentWithJumpersAndDots()
        Using dwg As New PlugInDrawing()
            Dim a = HandLine(dwg, 20, -10, 20, 30)
            Dim b = HandLine(dwg, 0, 15, 60, 15)
            Dim c = HandLine(dwg, 40, 15, 40, 40)
            dwg.Doc.Editor.Regen()
            Dim recs As String = String.Join(vbLf, dwg.Doc.Editor.LastRegen.Records)
            ' The later line jumps the earlier one: split round the crossing, with a half circle over it.
            Assert.Contains("LINE (0,15,0) (18.5,15,0)", recs)
            ' The gap round the crossing is 1.5 either side of X 20, so b ends at 18.5 and resumes
            ' at 21.5, matching the arc's radius.
            Assert.Contains("LINE (21.5,15,0) (60,15,0)", recs)
            Assert.Contains("ARC (20,15,0) r=1.5", recs)
            ' A line that starts on another gets a dot there.
            Assert.Contains("CIRCLE (40,15,0) r=0.75 color=0 filled", recs)
        End Using
    End Sub

    ''' <summary>
    ''' Overrules are looked up by entity kind while the drawing is open, and must all be gone once
    ''' Dispose has called Terminate.
    ''' </summary>
    <Fact>
    Public Sub OverrulesApplyToConnectionsAndSymbolsOnlyUntilTerminate()
        ' Declared outside Using so the entities can still be checked after the drawing is
        ' disposed.
        Dim con, sym, dot, text As Entity
        Using dwg As New PlugInDrawing()
            con = dwg.Open(Of Entity)(HandLine(dwg, 0, 60, 20, 60))
            Dim plain As Entity = dwg.Open(Of Entity)(dwg.Add(PlugInDrawing.Box(0, 70, 5, 75)))
            sym = dwg.Open(Of Entity)(dwg.SymbolA)
            ' The dot and the text carry other applications' XData and are checked only after
            ' Terminate.
            dot = dwg.Open(Of Entity)(dwg.Add(PlugInDrawing.Box(0, 80, 5, 85), "<Dot />", "HyDrawConDot"))
            text = dwg.Open(Of Entity)(dwg.Add(New DBText With {.TextString = "E1"}, "<Item />", "HyDrawEnvelopeItem"))
            ' Overrule type name, or an empty string when none is found.
            Dim name = Function(o As Object) If(o Is Nothing, "", o.GetType().Name)
            Assert.Equal("ConDrawOverrule", name(Autodesk.AutoCAD.Runtime.Overrule.FindOverrule(Of Autodesk.AutoCAD.GraphicsInterface.DrawableOverrule)(con)))
            Assert.Equal("ConGripOverrule", name(Autodesk.AutoCAD.Runtime.Overrule.FindOverrule(Of GripOverrule)(con)))
            Assert.Equal("ConOsnapOverrule", name(Autodesk.AutoCAD.Runtime.Overrule.FindOverrule(Of OsnapOverrule)(con)))
            Assert.Equal("ConTransformOverrule", name(Autodesk.AutoCAD.Runtime.Overrule.FindOverrule(Of TransformOverrule)(con)))
            Assert.Equal("SymbolDrawOverrule", name(Autodesk.AutoCAD.Runtime.Overrule.FindOverrule(Of Autodesk.AutoCAD.GraphicsInterface.DrawableOverrule)(sym)))
            Assert.Equal("HydSymbolGripOverrule", name(Autodesk.AutoCAD.Runtime.Overrule.FindOverrule(Of GripOverrule)(sym)))
            ' A polyline with no XData gets no grip overrule.
            Assert.Equal("", name(Autodesk.AutoCAD.Runtime.Overrule.FindOverrule(Of GripOverrule)(plain)))
        End Using
        ' Terminate (ending the drawing) takes every overrule of the plug-in off again.
        Autodesk.AutoCAD.Runtime.Overrule.Overruling = True
        ' Overruling is switched on so FindOverrule would report any overrule still registered,
        ' and switched off again in Finally for later tests.
        Try
            For Each ent In {con, sym, dot, text}
                Assert.Null(Autodesk.AutoCAD.Runtime.Overrule.FindOverrule(Of Autodesk.AutoCAD.Runtime.Overrule)(ent))
            Next
        Finally
            Autodesk.AutoCAD.Runtime.Overrule.Overruling = False
        End Try
    End Sub

    <Fact>
    Public Sub GripAndSnapOverrulesHideLabelGripsAndSnapSegments()
        Using dwg As New PlugInDrawing()
            Using tr As Transaction = dwg.Doc.TransactionManager.StartTransaction()
                ' Two labels on SymbolB: ITEM# at (41,31) and SIZE at (44,31) with its alignment
                ' point at (45,31).
                Dim sym As BlockReference = tr.GetObject(dwg.SymbolB, OpenMode.ForWrite)
                For Each att In {New AttributeReference With {.Tag = "ITEM#", .TextString = "V1", .Position = New Point3d(41, 31, 0)},
                                 New AttributeReference With {.Tag = "SIZE", .TextString = "10", .Position = New Point3d(44, 31, 0), .AlignmentPoint = New Point3d(45, 31, 0)}}
                    sym.AttributeCollection.AppendAttribute(att) : tr.AddNewlyCreatedDBObject(att, True)
                Next
                tr.Commit()
            End Using
            ' A symbol keeps its own grips and those of ordinary labels, not those of its item number.
            Dim grips As New GripDataCollection()
            dwg.Open(Of Entity)(dwg.SymbolB).GetGripPoints(grips, 1, 1, Vector3d.ZAxis, GetGripPointsFlags.GripPointsOnly)
            ' Grips are the insertion point (40,20) and the SIZE label's position (44,31), not its
            ' alignment point; ITEM# gives none.
            Assert.Equal("(40,20,0) (44,31,0)", String.Join(" ", grips.Cast(Of GripData)().Select(Function(g) g.GripPoint.ToString())))
            ' A balloon shows no grips.
            grips = New GripDataCollection()
            ' A circle with HyDrawBalloon XData.
            dwg.Open(Of Entity)(dwg.Add(New Circle(New Point3d(0, 80, 0), Vector3d.ZAxis, 2), "<Balloon />", "HyDrawBalloon")).GetGripPoints(grips, 1, 1, Vector3d.ZAxis, GetGripPointsFlags.GripPointsOnly)
            Assert.Equal(0, grips.Count)
            ' A connection snaps segment by segment as straight lines: the middle of a bulged segment is its chord's.
            Dim con = HandLine(dwg, 0, 60, 20, 60, 20, 70)
            Using tr As Transaction = dwg.Doc.TransactionManager.StartTransaction()
                ' Bulge 1 makes the first segment a half circle.
                CType(tr.GetObject(con, OpenMode.ForWrite), Polyline).SetBulgeAt(0, 1)
                tr.Commit()
            End Using
            Dim snaps As New Point3dCollection()
            dwg.Open(Of Entity)(con).GetObjectSnapPoints(ObjectSnapModes.ModeMid, IntPtr.Zero, Point3d.Origin, Point3d.Origin, Matrix3d.Identity, snaps, New Autodesk.AutoCAD.Geometry.IntegerCollection())
            ' Midpoints are the chord's (10,60) for the arc and (20,65) for the straight segment
            ' up to (20,70).
            Assert.Equal("(10,60,0) (20,65,0)", String.Join(" ", snaps.Cast(Of Point3d)().Select(Function(p) p.ToString())))
        End Using
    End Sub

    <Fact>
    Public Sub ResetConSquaresAConnection()
        Using dwg As New PlugInDrawing()
            ' The second segment runs diagonally from (10,20) to (20,27).
            Dim id = HandLine(dwg, 0, 20, 10, 20, 20, 27, 30, 27)
            dwg.Answers.Enqueue(id.Handle.ToString())
            dwg.Doc.RunCommand("RESETCON", AddressOf New ModifyConnection().ChangeToRightAngleConnection)
            ' The parameterless command ends at the licence check, leaving the queued handle
            ' unread; the overload taking the id runs the squaring.
            Assert.Equal(1, dwg.Answers.Count)
            dwg.Doc.RunCommand("RESETCON", Sub() Call New ModifyConnection().ChangeToRightAngleConnection(id))
            ' The diagonal becomes horizontal then vertical: (10,20) drops out and the elbow sits
            ' at (20,20).
            Assert.Equal("0,20 20,20 20,27 30,27", PlugInDrawing.Points(dwg.Open(Of Polyline)(id)))
            ' A diagonal behind the elbow that squares the first one is squared too.
            Dim two = HandLine(dwg, 0, 40, 10, 45, 20, 45, 30, 55)
            dwg.Doc.RunCommand("RESETCON", Sub() Call New ModifyConnection().ChangeToRightAngleConnection(two))
            ' Both diagonals, (0,40)-(10,45) and (20,45)-(30,55), get elbows at (10,40) and
            ' (30,45); (20,45) merges into the run from (10,45) to (30,45).
            Assert.Equal("0,40 10,40 10,45 30,45 30,55", PlugInDrawing.Points(dwg.Open(Of Polyline)(two)))
            ' An arc at the start keeps the line's start point.
            Dim arc = HandLine(dwg, 0, 80, 10, 80, 10, 90, 20, 90)
            Using tr As Transaction = dwg.Doc.TransactionManager.StartTransaction()
                CType(tr.GetObject(arc, OpenMode.ForWrite), Polyline).SetBulgeAt(0, 1)
                tr.Commit()
            End Using
            dwg.Doc.RunCommand("RESETCON", Sub() Call New ModifyConnection().ChangeToRightAngleConnection(arc))
            ' With a half-circle first segment, no vertex moves.
            Assert.Equal("0,80 10,80 10,90 20,90", PlugInDrawing.Points(dwg.Open(Of Polyline)(arc)))
        End Using
    End Sub

    <Fact>
    Public Sub SmartConCutsASelfCrossingLoop()
        Using dwg As New PlugInDrawing()
            ' The segment down from (30,40) to (30,20) crosses the one from (10,30) to (40,30) at
            ' (30,30).
            Dim id = HandLine(dwg, 0, 30, 10, 30, 40, 30, 40, 40, 30, 40, 30, 20, 20, 20)
            dwg.Answers.Enqueue(id.Handle.ToString())
            dwg.Doc.RunCommand("SMARTCON", AddressOf New ModifyConnection().SmartConBackUP)
            ' The line is cut at (30,30), dropping the loop through (40,30), (40,40) and (30,40).
            Assert.Equal("0,30 10,30 30,30 30,20 20,20", PlugInDrawing.Points(dwg.Open(Of Polyline)(id)))
            ' A loop that crosses the first segment is cut there too.
            Dim first = HandLine(dwg, 0, 60, 40, 60, 40, 70, 30, 70, 30, 50, 20, 50)
            dwg.Answers.Enqueue(first.Handle.ToString())
            dwg.Doc.RunCommand("SMARTCON", AddressOf New ModifyConnection().SmartConBackUP)
            ' The crossing (30,60) lies on the first segment, which is shortened to end there.
            Assert.Equal("0,60 30,60 30,50 20,50", PlugInDrawing.Points(dwg.Open(Of Polyline)(first)))
        End Using
    End Sub

    <Fact>
    Public Sub StretchConDragsASegmentSideways()
        Using dwg As New PlugInDrawing()
            Dim id = HandLine(dwg, 0, 30, 10, 30, 10, 50, 30, 50)
            ' The first answer gives the line's handle and picks its vertical segment at (10,40);
            ' the second drags that segment to X 16.
            dwg.Answers.Enqueue(id.Handle.ToString() & " 10,40") : dwg.Answers.Enqueue("16,40")
            dwg.Doc.RunCommand("STRETCHCON", AddressOf New ModifyConnection().StretchConnection)
            ' Both horizontal neighbours follow: they now end and start at X 16.
            Assert.Equal("0,30 16,30 16,50 30,50", PlugInDrawing.Points(dwg.Open(Of Polyline)(id)))
            ' A segment dragged off a line between two ports leaves both ends on their ports.
            Using tr As Transaction = dwg.Doc.TransactionManager.StartTransaction()
                ' B moved down 20 puts its left port at (40,5), level with A's right port (10,5).
                CType(tr.GetObject(dwg.SymbolB, OpenMode.ForWrite), Entity).TransformBy(Matrix3d.Displacement(New Vector3d(0, -20, 0)))
                tr.Commit()
            End Using
            Dim line = HandLine(dwg, 10, 5, 40, 5)
            dwg.Answers.Enqueue(line.Handle.ToString() & " 25,5") : dwg.Answers.Enqueue("25,20")
            dwg.Doc.RunCommand("STRETCHCON", AddressOf New ModifyConnection().StretchConnection)
            ' The ends stay on the ports, each doubled, with the dragged segment at Y 20 joined to
            ' them by two verticals.
            Assert.Equal("10,5 10,5 10,20 40,20 40,5 40,5", PlugInDrawing.Points(dwg.Open(Of Polyline)(line)))
        End Using
    End Sub

    <Fact>
    Public Sub MatchConPropCopiesTheSourceOntoTheDestination()
        Using dwg As New PlugInDrawing()
            DrawBehindCheck(dwg, "Pressure", "10.2,5", "39.8,25")
            ' The Drain line runs between the outer ports, A's left (0,5) and B's right (50,25).
            DrawBehindCheck(dwg, "Drain", "-0.2,5", "50.2,25")
            Dim src = dwg.Connections().Find(Function(c) c.Layer = "HYD_PRESSURE"), dst = dwg.Connections().Find(Function(c) c.Layer = "HYD_DRAIN")
            dwg.Answers.Enqueue(src.Handle.ToString()) : dwg.Answers.Enqueue(dst.Handle.ToString())
            dwg.Doc.RunCommand("MATCHCONPROP", AddressOf New ModifyConnection().MatchConnectionProps)
            ' Both handles remain queued: the command ends at the licence check, so the test
            ' applies the match by hand, entity settings first, then CopyProperties.
            Assert.Equal(2, dwg.Answers.Count)
            Dim cp As New ConnectionProperties(dwg.Doc)
            Using tr As Transaction = dwg.Doc.TransactionManager.StartTransaction()
                Dim srcLine As Polyline = tr.GetObject(src.ObjectId, OpenMode.ForRead), dstLine As Polyline = tr.GetObject(dst.ObjectId, OpenMode.ForWrite)
                dstLine.ColorIndex = srcLine.ColorIndex : dstLine.Layer = srcLine.Layer : dstLine.Linetype = srcLine.Linetype : dstLine.LineWeight = srcLine.LineWeight
                cp.CopyProperties(tr, srcLine, dstLine)
                tr.Commit()
            End Using
            Assert.Equal("HYD_PRESSURE", dwg.Open(Of Polyline)(dst.ObjectId).Layer)
            Assert.Contains("Pressure", PlugInDrawing.Props(dst.ObjectId))
            ' The destination now holds only the source's Pressure properties.
            Assert.DoesNotContain("Drain", PlugInDrawing.Props(dst.ObjectId))
        End Using
    End Sub

    <Fact>
    Public Sub MergeJoinsTouchingLinesIntoOneConnection()
        Using dwg As New PlugInDrawing()
            Dim a = HandLine(dwg, 0, 60, 20, 60), b = HandLine(dwg, 20, 60, 20, 80)
            Dim mc As New ModifyConnection()
            ' a and b meet at (20,60); merging gives one connection whose points run in order.
            dwg.Doc.RunCommand("MERGECONNECTIONS", Sub() Run(mc, "MergeConnections", dwg.Doc, Ids(a, b), False, True))
            Dim cons = dwg.Connections()
            Assert.True(cons.Count = 1, dwg.Dump() & dwg.Output.ToString())
            Assert.Equal("0,60 20,60 20,80", PlugInDrawing.Points(cons(0)))
            ' A line of another type is not joined on; the user is told so in a box.
            Dim c = HandLine("Tank", dwg, 20, 80, 40, 80)
            ' A Tank line continuing from (20,80) is not merged: exactly one box titled ObdeVex
            ' shows and is answered, and both connections remain.
            Assert.Equal(1, AnsweringBoxes("ObdeVex", Sub() dwg.Doc.RunCommand("MERGECONNECTIONS", Sub() Run(mc, "MergeConnections", dwg.Doc, Ids(cons(0).ObjectId, c), False, True))))
            Assert.Equal(2, dwg.Connections().Count)
            ' ConvertToHydrawConnectionsAndJoin's work: a plain polyline and a Line picked are converted, and
            ' joined where their ends meet, with no box.
            Dim plain As New Polyline()
            plain.AddVertexAt(0, New Point2d(60, 0), 0, 0, 0) : plain.AddVertexAt(1, New Point2d(60, -20), 0, 0, 0)
            ' A plain polyline from (60,0) to (60,-20) and a Line from there to (80,-20), neither
            ' with XData, meet at (60,-20).
            Dim e = dwg.Add(plain), f = dwg.Add(New Line(New Point3d(60, -20, 0), New Point3d(80, -20, 0)))
            ' One answer selects both by handle; the empty one ends the selection.
            dwg.Answers.Enqueue(e.Handle.ToString() & " " & f.Handle.ToString()) : dwg.Answers.Enqueue("")
            dwg.Doc.RunCommand("CONVERTTOHYDRAWCONNECTIONSANDJOIN", Sub()
                                                                        Dim sel As ObjectIdCollection = Nothing
                                                                        Assert.True(PublicFunctions.SelectConnectionsWithArcs(dwg.Doc, sel))
                                                                        ' The picked ids go through FilterForJumper before
                                                                        ' merging; the last flag is False here and True in
                                                                        ' the two merges above.
                                                                        Run(mc, "MergeConnections", dwg.Doc, Run(mc, "FilterForJumper", sel, dwg.Doc), False, False)
                                                                    End Sub)
            ' Among the connections is one polyline running through both.
            Assert.Contains("60,0 60,-20 80,-20", dwg.Connections().Select(Function(p) PlugInDrawing.Points(p)))
        End Using
    End Sub

    <Fact>
    Public Sub MovingASymbolReRoutesItsLine()
        Using dwg As New PlugInDrawing()
            DrawBehindCheck(dwg, "Pressure", "10.2,5", "39.8,25")
            Dim line = dwg.Connections()(0).ObjectId
            ' Moves SymbolB up 10 inside a MOVE command, so the plug-in follows up.
            Dim moveB As Action = Sub()
                                      Using tr As Transaction = dwg.Doc.TransactionManager.StartTransaction()
                                          CType(tr.GetObject(dwg.SymbolB, OpenMode.ForWrite), Entity).TransformBy(Matrix3d.Displacement(New Vector3d(0, 10, 0)))
                                          tr.Commit()
                                      End Using
                                  End Sub
            dwg.Doc.RunCommand("MOVE", moveB)
            Dim pl = dwg.Open(Of Polyline)(line)
            ' The end follows B's left port from (40,25) to (40,35); the start stays on A.
            Assert.True(pl.EndPoint = New Point3d(40, 35, 0), PlugInDrawing.Points(pl) & dwg.Output.ToString())
            Assert.Equal(New Point3d(10, 5, 0), pl.StartPoint)
            ' A line end that meets the line it follows only at that line's own ends goes to the nearer one.
            Dim c = HandLine(dwg, 0, 100, 10, 100)
            ' t is a U from (20,100) up to Y 110 and down to (30,100); it meets c's line only at
            ' its own two ends.
            Dim t = HandLine(dwg, 20, 100, 20, 110, 30, 110, 30, 100)
            Using tr As Transaction = dwg.Doc.TransactionManager.StartTransaction()
                ' UpdateConnectionEnd is called on the object GetAllConnections returns, with c to
                ' change and t to follow.
                Run(ConnectionsManager.GetAllConnections(dwg.Doc), "UpdateConnectionEnd", tr.GetObject(c, OpenMode.ForWrite), tr.GetObject(t, OpenMode.ForRead), False)
                tr.Commit()
            End Using
            ' c's end goes to (20,100), the nearer of t's ends to (10,100).
            Assert.Equal("0,100 20,100", PlugInDrawing.Points(dwg.Open(Of Polyline)(c)))
            ' A moved symbol's line that loops across its first segment loses the loop.
            Dim looped = HandLine(dwg, 60, 5, 80, 5, 80, 15, 70, 15, 70, 0, 50, 0, 50, 35, 40, 35)
            dwg.Doc.RunCommand("MOVE", moveB)
            ' After the second move the loop is cut at (70,5).
            Assert.StartsWith("60,5 70,5 70,0 ", PlugInDrawing.Points(dwg.Open(Of Polyline)(looped)))
            ' The reroute's squaring step squares a diagonal that ends the line, and one behind a new elbow.
            Dim squared = Function(xy As Double()) As String
                              ' Builds a polyline from xy pairs and squares it with the rerouting
                              ' call, second argument 1.
                              Dim p As New Polyline()
                              For i As Integer = 0 To xy.Length - 1 Step 2 : p.AddVertexAt(p.NumberOfVertices, New Point2d(xy(i), xy(i + 1)), 0, 0, 0) : Next
                              PublicFunctions.ChangeConnectionToRightAngleFoRerouting(p, 1)
                              Return PlugInDrawing.Points(p)
                          End Function
            ' (0,0)-(10,3) ends the line and gets an elbow at (10,0).
            Assert.Equal("0,0 10,0 10,3", squared({0, 0, 10, 3}))
            ' The same first elbow, then (20,3)-(30,13) behind it gets an elbow at (30,3), and
            ' (20,3) merges into the run to it.
            Assert.Equal("0,0 10,0 10,3 30,3 30,13", squared({0, 0, 10, 3, 20, 3, 30, 13}))
        End Using
    End Sub

    <Fact>
    Public Sub ErasingALineTakesItsLabelWithIt()
        Using dwg As New PlugInDrawing()
            Dim a = HandLine(dwg, 0, 60, 20, 60)
            ' The label carries HyDrawConText XData naming a's handle as a decimal number; the
            ' second MText has no XData.
            Dim label = dwg.Add(New MText With {.Contents = "P1", .Location = New Point3d(5, 62, 0)}, "<HyDrawConnection><DisplayText LineHandle=""" & a.Handle.Value & """ /></HyDrawConnection>", "HyDrawConText")
            Dim other = dwg.Add(New MText With {.Contents = "note", .Location = New Point3d(5, 70, 0)})
            ' Erasing through ERASE lets the plug-in's handlers take the label along.
            dwg.EraseByCommand(a)
            Assert.True(label.IsErased)
            ' Text not linked to the line stays.
            Assert.False(other.IsErased)
        End Using
    End Sub

    <Fact>
    Public Sub ANewItemNumberReplacesTheOneTheLabelShows()
        Using dwg As New PlugInDrawing()
            Dim line = HandLine(dwg, 0, 60, 20, 60)
            Dim cp As New ConnectionProperties(dwg.Doc)
            ' Three values set in a row leave one label showing the last.
            For Each item In {"L12", "L13", "L14"}
                cp.ShowLabelValue(line, item)
            Next
            ' The label is found from the handle the line's data holds.
            Dim label = cp.ConvertHandleToObjectID(cp.GetHandleOfDisplayText(dwg.Open(Of Polyline)(line)))
            Assert.Equal("L14", dwg.Open(Of MText)(label).Contents)
            ' Hiding the item number is kept in the label's XData.
            Using tr As Transaction = dwg.Doc.TransactionManager.StartTransaction()
                ' Hiding ItemID is written to the label's XData and read back as not visible.
                Assert.True(PublicFunctions.UpdateVisibilityXDataInDisplayText(tr.GetObject(label, OpenMode.ForWrite), "ItemID", False, tr))
                tr.Commit()
            End Using
            Assert.False(PublicFunctions.ReadVisibilityXDataFromDisplayText(dwg.Open(Of MText)(label), "ItemID"))
        End Using
    End Sub

    <Fact>
    Public Sub ACopiedLinePointsToItsCopiedLabel()
        Using dwg As New PlugInDrawing()
            Dim line = HandLine(dwg, 0, 60, 20, 60)
            ' The label names the line by LineHandle; the line's XData is rewritten so its T1
            ' names the label, linking both ways.
            Dim label = dwg.Add(New MText With {.Contents = "P1"}, "<HyDrawConnection><DisplayText LineHandle=""" & line.Handle.Value & """ /></HyDrawConnection>", "HyDrawConText")
            Using tr As Transaction = dwg.Doc.TransactionManager.StartTransaction()
                tr.GetObject(line, OpenMode.ForWrite).XData = New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, "VESTHyDraw"),
                    New TypedValue(DxfCode.ExtendedDataBinaryChunk, Text.Encoding.UTF8.GetBytes("<HyDrawConnection><AppVersion>R1</AppVersion><DisplayText T1=""" & label.Handle.Value & """ /></HyDrawConnection>")))
                tr.Commit()
            End Using
            Dim map As New IdMapping()
            ' Both are deep-cloned into the current space inside a COPY command; the map gives
            ' each copy's id.
            dwg.Doc.RunCommand("COPY", Sub() dwg.Doc.Database.DeepCloneObjects(Ids(line, label), dwg.Doc.Database.CurrentSpaceId, map, False))
            Dim copy As ObjectId = map(line).Value, copyLabel As ObjectId = map(label).Value
            ' The copy's T1 names the copied label, while the source line keeps naming its own.
            Assert.Contains("T1=""" & copyLabel.Handle.Value & """", PlugInDrawing.XText(copy.GetObject(OpenMode.ForRead)))
            Assert.Contains("T1=""" & label.Handle.Value & """", PlugInDrawing.XText(line.GetObject(OpenMode.ForRead)))
            ' The copied label names the copied line, so erasing the source line leaves it.
            Assert.Equal(copy.Handle.Value.ToString(), PublicFunctions.GetLineHandleOfDisplayText(dwg.Open(Of MText)(copyLabel)))
            dwg.EraseByCommand(line)
            ' Only the source's label goes with it.
            Assert.True(label.IsErased)
            Assert.False(copyLabel.IsErased)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectionDataSurvivesSavingAndReopening()
        Dim file As String = IO.Path.GetTempFileName()
        Using dwg As New PlugInDrawing()
            DrawBehindCheck(dwg, "Pressure", "10.2,5", "39.8,25")
            Dim line = dwg.Connections()(0)
            ' The properties text is longer than 127 characters, the chunk size named below, so it
            ' cannot fit one chunk of that size.
            Assert.True(PlugInDrawing.Props(line.ObjectId).Length > 127)
            dwg.Doc.Database.SaveAs(file)
            Dim doc2 = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Open(file)
            Try
                ' The reopened drawing gives the same handle to the same line, and its XData
                ' matches.
                Dim again As ObjectId = doc2.Database.GetObjectId(False, line.Handle, 0)
                Assert.Equal(PlugInDrawing.XText(line), PlugInDrawing.XText(again.GetObject(OpenMode.ForRead)))
                ' The reopened drawing's connection list knows the line.
                Assert.True(ConnectionsManager.GetAllConnectionInfoForList(doc2).ContainsKey(again))
            Finally
                Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Close(doc2)
                IO.File.Delete(file)
            End Try
            ' Chunks of 127 bytes split a two-byte character; they are joined before decoding.
            Dim text As String = "<a>" & New String("x"c, 125) & "ÄÖÜ</a>"
            Dim pf As Type = GetType(PublicFunctions)
            Dim rb As ResultBuffer = pf.GetMethod("GetBufferFromString", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {text, "VESTHyDraw"})
            ' Splitting and joining through the private pair must give the same text back.
            Assert.Equal(text, pf.GetMethod("GetStrFromBuffer", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {rb}))
        End Using
    End Sub

    <Fact>
    Public Sub DualUnitTextConvertsWithTheLibraryFactors()
        Using dwg As New PlugInDrawing()
            ' Without the DisplayDualUnit setting only the value and its unit show.
            Assert.Equal("25.4 mm", Run(New ConnectionProperties(dwg.Doc), "DisplayDualUnit", "25.4", "mm", "in", "Millimetre", "Inch", True))
            dwg.SetSetting("DisplayDualUnit", 1)
            ' A new ConnectionProperties is built after the setting is stored.
            Dim cp As New ConnectionProperties(dwg.Doc)
            ' 25.4 mm is 1 in.
            Assert.Equal("25.4 mm (1 in)", Run(cp, "DisplayDualUnit", "25.4", "mm", "in", "Millimetre", "Inch", True))
            ' 100 bar comes out as 1450 psi, and with the last argument False neither unit is
            ' written.
            Assert.Equal("100 (1450)", Run(cp, "DisplayDualUnit", "100", "bar", "psi", "Bar", "Psi", False))
            ' With no second unit only the first is shown.
            Assert.Equal("10 bar", Run(cp, "DisplayDualUnit", "10", "bar", "", "Bar", "", True))
        End Using
    End Sub

    <Fact>
    Public Sub PublicCallsListAndRetypeAConnection()
        Using dwg As New PlugInDrawing()
            DrawBehindCheck(dwg, "Pressure", "10.2,5", "39.8,25")
            Dim line = dwg.Connections()(0).ObjectId
            ' Info is keyed by ObjectId; the full list gives each line's Type.
            Dim info = ConnectionsManager.GetConnectionInfoForList(dwg.Doc, Ids(line))
            Assert.True(info.ContainsKey(line), dwg.Output.ToString())
            Assert.Equal("Pressure", ConnectionsManager.GetAllConnectionInfoForList(dwg.Doc)(line)("Type"))
            Call New ConnectionProperties(dwg.Doc).ChangeConnectionType(line, New HyDrawSystem.PropertySpec("ConnectionType", "ConnectionType", "Tank Line"))
            ' Retyping to Tank Line moves the line to HYD_TANK and rewrites its properties.
            Assert.Equal("HYD_TANK", dwg.Open(Of Polyline)(line).Layer)
            Assert.Contains("Tank", PlugInDrawing.Props(line))
        End Using
    End Sub

End Class
