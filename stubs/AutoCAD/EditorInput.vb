' Stand-in for the CAD host's command line input (Autodesk.AutoCAD.EditorInput): the Editor with
' its prompts, selections, jigs and the PointMonitor event. Answers come from the host's input,
' one line per answer (Editor.Input; standard input by default):
'   "x,y" or "x,y,z"   a point ("@dx,dy" relative to the last point)
'   "1A3F"             an entity by (hex) handle; "1A3F x,y" with the picked point
'   "1A3F 2B ..."      a selection (handles or points; "all"; "c x1,y1 x2,y2" crossing window)
'   ""                 Enter (PromptStatus.None)      "*cancel*" or end of input: Esc (Cancel)
' A point picks the nearest entity within Editor.PickBox. Messages go to Editor.Output.
Imports System.Collections.Generic
Imports System.Globalization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        [Error] = -5001
        Cancel = -5002
        Keyword = -5005
        None = 5000
        OK = 5100
    End Enum

    Public Enum SamplerStatus
        OK = 0
        NoChange = 1
        Cancel = 2
    End Enum

    <Flags>
    Public Enum UserInputControls
        GovernedByUCSDetect = 1
        GovernedByOrthoMode = 2
        NullResponseAccepted = 8
        DoNotEchoCancelForCtrlC = 4
        Accept3dCoordinates = 128
    End Enum

    Public Class PromptOptions
        Private mvarMessage As String = ""
        Public Property Message As String
            Get
                Return mvarMessage
            End Get
            Set(value As String)
                mvarMessage = value
            End Set
        End Property
    End Class

    Public Class PromptPointOptions
        Inherits PromptOptions
        Private mvarBase As Point3d
        Private mvarUseBase, mvarAllowNone As Boolean
        Public Sub New(ByVal message As String)
            Me.Message = message
        End Sub
        Public Property BasePoint As Point3d
            Get
                Return mvarBase
            End Get
            Set(value As Point3d)
                mvarBase = value
            End Set
        End Property
        Public Property UseBasePoint As Boolean
            Get
                Return mvarUseBase
            End Get
            Set(value As Boolean)
                mvarUseBase = value
            End Set
        End Property
    End Class

    Public Class PromptEntityOptions
        Inherits PromptOptions
        Friend mvarReject As String = "Invalid selection."
        Friend mvarAllowed As New List(Of KeyValuePair(Of Type, Boolean))
        Public Sub New(ByVal message As String)
            Me.Message = message
        End Sub
        Public Sub SetRejectMessage(ByVal message As String)
            mvarReject = message
        End Sub
        ''' <summary>
        ''' AutoCAD throws here unless SetRejectMessage was called first; this stub accepts
        ''' AddAllowedClass in any order and falls back to its default reject message.
        ''' </summary>
        Public Sub AddAllowedClass(ByVal type As Type, ByVal exactMatch As Boolean)
            mvarAllowed.Add(New KeyValuePair(Of Type, Boolean)(type, exactMatch))
        End Sub
        Friend Function Allows(ByVal obj As DBObject) As Boolean
            If mvarAllowed.Count = 0 Then Return True
            Return mvarAllowed.Exists(Function(kv) If(kv.Value, obj.GetType() Is kv.Key, kv.Key.IsInstanceOfType(obj)))
        End Function
    End Class

    Public Class PromptSelectionOptions
        Private mvarMessage As String = "Select objects: "
        Public Property MessageForAdding As String
            Get
                Return mvarMessage
            End Get
            Set(value As String)
                mvarMessage = value
            End Set
        End Property
        Public Property AllowDuplicates As Boolean
    End Class

    Public Class JigPromptPointOptions
        Inherits PromptOptions
        Private mvarBase As Point3d
        Private mvarUseBase As Boolean
        Public Sub New()
        End Sub
        Public Property BasePoint As Point3d
            Get
                Return mvarBase
            End Get
            Set(value As Point3d)
                mvarBase = value
            End Set
        End Property
        Public Property UseBasePoint As Boolean
            Get
                Return mvarUseBase
            End Get
            Set(value As Boolean)
                mvarUseBase = value
            End Set
        End Property
        Public Property UserInputControls As UserInputControls
    End Class

    Public Class PromptResult
        Friend mvarStatus As PromptStatus
        Friend Sub New(ByVal status As PromptStatus)
            mvarStatus = status
        End Sub
        Public ReadOnly Property Status As PromptStatus
            Get
                Return mvarStatus
            End Get
        End Property
    End Class

    Public Class PromptPointResult
        Inherits PromptResult
        Private mvarValue As Point3d
        Friend Sub New(ByVal status As PromptStatus, ByVal value As Point3d)
            MyBase.New(status)
            mvarValue = value
        End Sub
        Public ReadOnly Property Value As Point3d
            Get
                Return mvarValue
            End Get
        End Property
    End Class

    Public Class PromptEntityResult
        Inherits PromptResult
        Private mvarId As ObjectId
        Private mvarPicked As Point3d
        Friend Sub New(ByVal status As PromptStatus, ByVal id As ObjectId, ByVal picked As Point3d)
            MyBase.New(status)
            mvarId = id : mvarPicked = picked
        End Sub
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return mvarId
            End Get
        End Property
        Public ReadOnly Property PickedPoint As Point3d
            Get
                Return mvarPicked
            End Get
        End Property
    End Class

    Public Class SelectionSet
        Private mvarIds As ObjectId()
        Friend Sub New(ByVal ids As List(Of ObjectId))
            mvarIds = ids.ToArray()
        End Sub
        Public Function GetObjectIds() As ObjectId()
            Return CType(mvarIds.Clone(), ObjectId())
        End Function
    End Class

    Public Class PromptSelectionResult
        Inherits PromptResult
        Private mvarValue As SelectionSet
        Friend Sub New(ByVal ids As List(Of ObjectId))
            MyBase.New(If(ids.Count > 0, PromptStatus.OK, PromptStatus.Error))
            If ids.Count > 0 Then mvarValue = New SelectionSet(ids)
        End Sub
        Friend Sub New(ByVal status As PromptStatus)
            MyBase.New(status)
        End Sub
        ''' <summary>The selection, or Nothing when nothing was selected.</summary>
        Public ReadOnly Property Value As SelectionSet
            Get
                Return mvarValue
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Selection filter: group 0 (object type, wildcards and comma lists), 8 (layer), 1001 (has
    ''' XData of the application) and 1000 (an XData string) must all match; other groups are ignored.
    ''' </summary>
    Public Class SelectionFilter
        Private mvarValues As TypedValue()
        Public Sub New(ByVal value As TypedValue())
            mvarValues = If(value, New TypedValue() {})
        End Sub
        Friend Function Matches(ByVal ent As Entity) As Boolean
            For Each tv As TypedValue In mvarValues
                Dim pattern As String = Convert.ToString(tv.Value, CultureInfo.InvariantCulture)
                ' Unlike AutoCAD, codes such as 62 (colour) or -4 (logical grouping) do not narrow
                ' the selection here, so a filter that relies on them matches more entities than
                ' AutoCAD would.
                Select Case tv.TypeCode
                    Case DxfCode.Start : If Not Wild(RXObject.GetClass(ent.GetType()).DxfName, pattern) Then Return False
                    Case DxfCode.LayerName : If Not Wild(ent.Layer, pattern) Then Return False
                    Case DxfCode.ExtendedDataRegAppName : If Not ent.HasXDataFor(pattern) Then Return False
                    Case DxfCode.ExtendedDataAsciiString
                        Dim xd As ResultBuffer = ent.XData
                        If xd Is Nothing Then Return False
                        If Not Array.Exists(xd.AsArray(), Function(x) x.TypeCode = DxfCode.ExtendedDataAsciiString AndAlso Wild(CStr(x.Value), pattern)) Then Return False
                End Select
            Next
            Return True
        End Function
        ''' <summary>
        ''' Only * and ? act as wildcards here, case-insensitively, with commas separating
        ''' alternatives; AutoCAD's wildcard matching also treats #, @, brackets, ~ and the
        ''' backquote escape specially, while this stub matches them as literal characters.
        ''' </summary>
        Private Shared Function Wild(ByVal s As String, ByVal pattern As String) As Boolean
            For Each p As String In pattern.Split(","c)
                Dim rx As String = "^" & Text.RegularExpressions.Regex.Escape(p.Trim()).Replace("\*", ".*").Replace("\?", ".") & "$"
                If Text.RegularExpressions.Regex.IsMatch(If(s, ""), rx, Text.RegularExpressions.RegexOptions.IgnoreCase) Then Return True
            Next
            Return False
        End Function
    End Class

    Public Class InputPointContext
        Private mvarRaw, mvarComputed As Point3d
        Private mvarPicked As FullSubentityPath()
        Private mvarDraw As New ViewportDraw()
        Friend Sub New(ByVal raw As Point3d, ByVal computed As Point3d, ByVal picked As FullSubentityPath())
            mvarRaw = raw : mvarComputed = computed : mvarPicked = picked
        End Sub
        Public ReadOnly Property RawPoint As Point3d
            Get
                Return mvarRaw
            End Get
        End Property
        Public ReadOnly Property ComputedPoint As Point3d
            Get
                Return mvarComputed
            End Get
        End Property
        Public Function GetPickedEntities() As FullSubentityPath()
            Return mvarPicked
        End Function
        ''' <summary>What monitors draw (cursor markers); the Editor keeps it as LastPointMonitorDraw.</summary>
        Public ReadOnly Property DrawContext As ViewportDraw
            Get
                Return mvarDraw
            End Get
        End Property
    End Class

    Public Class PointMonitorEventArgs
        Inherits EventArgs
        Private mvarContext As InputPointContext
        Friend Sub New(ByVal context As InputPointContext)
            mvarContext = context
        End Sub
        Public ReadOnly Property Context As InputPointContext
            Get
                Return mvarContext
            End Get
        End Property
    End Class

    Public Delegate Sub PointMonitorEventHandler(ByVal sender As Object, ByVal e As PointMonitorEventArgs)

    ''' <summary>Hands a jig's point requests to the Editor.</summary>
    Public Class JigPrompts
        Private mvarEditor As Editor
        Friend mvarStatus As PromptStatus = PromptStatus.OK
        Friend Sub New(ByVal ed As Editor)
            mvarEditor = ed
        End Sub
        Public Function AcquirePoint(ByVal options As JigPromptPointOptions) As PromptPointResult
            Dim allowNone As Boolean = (options.UserInputControls And UserInputControls.NullResponseAccepted) <> 0
            Dim ortho As Boolean = (options.UserInputControls And UserInputControls.GovernedByOrthoMode) <> 0
            Dim r As PromptPointResult = mvarEditor.AskPoint(options.Message, options.UseBasePoint, options.BasePoint, allowNone, ortho)
            mvarStatus = r.Status
            Return r
        End Function
    End Class

    Public MustInherit Class Jig
        Protected Friend MustOverride Function Sampler(ByVal prompts As JigPrompts) As SamplerStatus
    End Class

    Public MustInherit Class DrawJig
        Inherits Jig
        Protected Friend MustOverride Function WorldDraw(ByVal draw As WorldDraw) As Boolean
    End Class

    ''' <summary>The command line of a document.</summary>
    Public Class Editor
        Private Shared mvarInput As Func(Of String) = Function() Console.In.ReadLine()
        Private Shared mvarOutput As IO.TextWriter = Console.Out
        Private Shared mvarPickBox As Double = 0.5
        Private Shared mvarSnapAperture As Double = 0
        Private mvarDocument As Document
        Private mvarImplied As New List(Of ObjectId)
        Private mvarView As New ViewTableRecord()
        Private mvarLastPoint As Point3d
        Private mvarLastRegen, mvarLastDrag, mvarLastMonitorDraw As WorldDraw

        Public Event PointMonitor As PointMonitorEventHandler

        Friend Sub New(ByVal doc As Document)
            mvarDocument = doc
        End Sub

        ''' <summary>Host side: where prompt answers come from (one line each; Nothing = end of input).</summary>
        Public Shared Property Input As Func(Of String)
            Get
                Return mvarInput
            End Get
            Set(value As Func(Of String))
                mvarInput = value
            End Set
        End Property
        ''' <summary>Host side: where prompts and messages go.</summary>
        Public Shared Property Output As IO.TextWriter
            Get
                Return mvarOutput
            End Get
            Set(value As IO.TextWriter)
                mvarOutput = value
            End Set
        End Property
        ''' <summary>Host side: how far (drawing units) a picked point may be from the entity it picks.</summary>
        Public Shared Property PickBox As Double
            Get
                Return mvarPickBox
            End Get
            Set(value As Double)
                mvarPickBox = value
            End Set
        End Property
        ''' <summary>Host side: object snap distance for OSMODE (0 = answers are taken exactly).</summary>
        Public Shared Property SnapAperture As Double
            Get
                Return mvarSnapAperture
            End Get
            Set(value As Double)
                mvarSnapAperture = value
            End Set
        End Property
        Friend ReadOnly Property Document As Document
            Get
                Return mvarDocument
            End Get
        End Property
        ''' <summary>Host side: what the last Regen, Drag and PointMonitor drew.</summary>
        Public ReadOnly Property LastRegen As WorldDraw
            Get
                Return mvarLastRegen
            End Get
        End Property
        Public ReadOnly Property LastDragDraw As WorldDraw
            Get
                Return mvarLastDrag
            End Get
        End Property
        Public ReadOnly Property LastPointMonitorDraw As WorldDraw
            Get
                Return mvarLastMonitorDraw
            End Get
        End Property

        Public Sub WriteMessage(ByVal message As String, ByVal ParamArray parameter As Object())
            If parameter IsNot Nothing AndAlso parameter.Length > 0 Then message = String.Format(message, parameter)
            mvarOutput.Write(message)
            mvarOutput.Flush()
        End Sub

        ''' <summary>One answer line; Nothing for Esc (the "*cancel*" line or end of input).</summary>
        Private Function Ask(ByVal message As String) As String
            WriteMessage(message)
            Dim line As String = mvarInput()
            mvarOutput.WriteLine(If(line, ""))
            If line Is Nothing OrElse line.Trim().Equals("*cancel*", StringComparison.OrdinalIgnoreCase) Then
                mvarDocument.mvarCancelled = True
                WriteMessage("*Cancel*" & vbLf)
                Return Nothing
            End If
            Return line.Trim()
        End Function
        Private Function TryPoint(ByVal s As String, ByRef p As Point3d) As Boolean
            Dim rel As Boolean = s.StartsWith("@")
            Dim parts As String() = s.TrimStart("@"c).Split(","c)
            If parts.Length < 2 OrElse parts.Length > 3 Then Return False
            Dim v(2) As Double
            For i As Integer = 0 To parts.Length - 1
                If Not Double.TryParse(parts(i), NumberStyles.Float, CultureInfo.InvariantCulture, v(i)) Then Return False
            Next
            p = New Point3d(v(0), v(1), v(2))
            If rel Then p = mvarLastPoint + Point3d.Origin.GetVectorTo(p)
            Return True
        End Function
        Private Function TryHandle(ByVal s As String, ByRef id As ObjectId) As Boolean
            Dim h As Long
            If Not Long.TryParse(s, NumberStyles.HexNumber, CultureInfo.InvariantCulture, h) Then Return False
            id = mvarDocument.Database.GetObjectId(False, New Handle(h), 0)
            Return Not id.IsNull AndAlso Not id.IsErased AndAlso TypeOf id.mvarObject Is Entity
        End Function
        ''' <summary>Visible model space entities, in order.</summary>
        Private Function SpaceEntities() As List(Of Entity)
            Dim l As New List(Of Entity)
            For Each id As ObjectId In CType(mvarDocument.Database.CurrentSpaceId.mvarObject, BlockTableRecord)
                Dim e As Entity = CType(id.mvarObject, Entity)
                If e.Visible Then l.Add(e)
            Next
            Return l
        End Function
        ''' <summary>The entity nearest to p within PickBox (optionally one that accept allows), or Nothing.</summary>
        Private Function PickAt(ByVal p As Point3d, ByVal accept As Func(Of Entity, Boolean)) As Entity
            Dim best As Entity = Nothing
            Dim bestD As Double = mvarPickBox
            For Each e As Entity In SpaceEntities()
                If accept IsNot Nothing AndAlso Not accept(e) Then Continue For
                For Each s As Seg In e.Segs()
                    Dim d As Double = s.Closest(p).DistanceTo(p)
                    If d <= bestD Then bestD = d : best = e
                Next
            Next
            Return best
        End Function
        Private Function ClosestOn(ByVal e As Entity, ByVal p As Point3d) As Point3d
            Dim best As Point3d = p
            Dim bestD As Double = Double.MaxValue
            For Each s As Seg In e.Segs()
                Dim q As Point3d = s.Closest(p)
                If q.DistanceTo(p) < bestD Then bestD = q.DistanceTo(p) : best = q
            Next
            Return best
        End Function

        ''' <summary>Ortho and object snap applied to a raw point, then PointMonitor raised.</summary>
        Private Function ComputePoint(ByVal raw As Point3d, ByVal useBase As Boolean, ByVal base As Point3d, ByVal ortho As Boolean) As Point3d
            Dim p As Point3d = raw
            ' Ortho here locks the point to the world X or Y axis through the base point; AutoCAD
            ' aligns ortho with the current UCS and snap angle instead.
            If ortho AndAlso useBase AndAlso CInt(Application.GetSystemVariable("ORTHOMODE")) = 1 Then
                If Math.Abs(raw.X - base.X) >= Math.Abs(raw.Y - base.Y) Then p = New Point3d(raw.X, base.Y, raw.Z) Else p = New Point3d(base.X, raw.Y, raw.Z)
            End If
            Dim osmode As Integer = CInt(Application.GetSystemVariable("OSMODE"))
            ' Only the endpoint, midpoint, centre, insertion, perpendicular and nearest bits snap
            ' here, and only when SnapAperture is positive; node, quadrant, intersection, tangent
            ' and the other AutoCAD snap bits are ignored. Bit 16384 turns running snaps off, as
            ' it does in AutoCAD.
            If mvarSnapAperture > 0 AndAlso osmode > 0 AndAlso (osmode And 16384) = 0 Then
                Dim modes As New Dictionary(Of Integer, ObjectSnapModes) From {{1, ObjectSnapModes.ModeEnd}, {2, ObjectSnapModes.ModeMid}, {4, ObjectSnapModes.ModeCenter},
                    {64, ObjectSnapModes.ModeIns}, {128, ObjectSnapModes.ModePerpendicular}, {512, ObjectSnapModes.ModeNear}}
                Dim bestD As Double = mvarSnapAperture
                Dim snapped As Point3d = p
                For Each e As Entity In SpaceEntities()
                    For Each kv As KeyValuePair(Of Integer, ObjectSnapModes) In modes
                        If (osmode And kv.Key) = 0 Then Continue For
                        Dim pts As New Point3dCollection()
                        e.GetObjectSnapPoints(kv.Value, IntPtr.Zero, raw, base, Matrix3d.Identity, pts, New IntegerCollection())
                        For Each q As Point3d In pts
                            If q.DistanceTo(raw) <= bestD Then bestD = q.DistanceTo(raw) : snapped = q
                        Next
                    Next
                Next
                p = snapped
            End If
            Dim picked As New List(Of FullSubentityPath)
            For Each e As Entity In SpaceEntities()
                If ClosestOn(e, raw).DistanceTo(raw) <= mvarPickBox Then picked.Add(New FullSubentityPath(New ObjectId() {e.ObjectId}, Nothing))
            Next
            Dim ctx As New InputPointContext(raw, p, picked.ToArray())
            ' PointMonitor fires once per answered point prompt here (GetPoint or a jig), never
            ' during GetEntity or GetSelection; AutoCAD raises it on every cursor move during any
            ' input.
            RaiseEvent PointMonitor(Me, New PointMonitorEventArgs(ctx))
            mvarLastMonitorDraw = ctx.DrawContext
            Return p
        End Function
        Friend Function AskPoint(ByVal message As String, ByVal useBase As Boolean, ByVal base As Point3d, ByVal allowNone As Boolean, ByVal ortho As Boolean) As PromptPointResult
            Do
                Dim line As String = Ask(message)
                If line Is Nothing Then Return New PromptPointResult(PromptStatus.Cancel, Point3d.Origin)
                If line = "" Then
                    ' A jig that does not accept a null response asks again.
                    If allowNone Then Return New PromptPointResult(PromptStatus.None, Point3d.Origin)
                    Continue Do
                End If
                Dim p As Point3d
                If TryPoint(line, p) Then
                    p = ComputePoint(p, useBase, base, ortho)
                    mvarLastPoint = p
                    Return New PromptPointResult(PromptStatus.OK, p)
                End If
                WriteMessage("Invalid point." & vbLf)
            Loop
        End Function

        Public Function GetPoint(ByVal options As PromptPointOptions) As PromptPointResult
            ' Enter always gives PromptStatus.None here, because a null response is passed as
            ' allowed; AutoCAD re-prompts on Enter unless the options allow a null response.
            Return AskPoint(options.Message, options.UseBasePoint, options.BasePoint, True, True)
        End Function

        Public Function GetEntity(ByVal options As PromptEntityOptions) As PromptEntityResult
            Do
                Dim line As String = Ask(options.Message)
                If line Is Nothing Then Return New PromptEntityResult(PromptStatus.Cancel, ObjectId.Null, Point3d.Origin)
                If line = "" Then Return New PromptEntityResult(PromptStatus.None, ObjectId.Null, Point3d.Origin)
                Dim parts As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim id As ObjectId
                Dim p As Point3d
                Dim ent As Entity = Nothing
                If TryHandle(parts(0), id) Then
                    ent = CType(id.mvarObject, Entity)
                    If parts.Length > 1 AndAlso TryPoint(parts(1), p) Then p = ClosestOn(ent, p) Else p = ent.GripPts()(0)
                ElseIf TryPoint(parts(0), p) Then
                    ent = PickAt(p, Nothing)
                    If ent IsNot Nothing Then p = ClosestOn(ent, p)
                End If
                If ent Is Nothing Then
                    WriteMessage("Nothing selected." & vbLf)
                ElseIf Not options.Allows(ent) Then
                    WriteMessage(options.mvarReject & vbLf)
                Else
                    Return New PromptEntityResult(PromptStatus.OK, ent.ObjectId, p)
                End If
            Loop
        End Function

        Public Function GetSelection(ByVal options As PromptSelectionOptions, ByVal filter As SelectionFilter) As PromptSelectionResult
            Dim ids As New List(Of ObjectId)
            Dim allowDup As Boolean = options IsNot Nothing AndAlso options.AllowDuplicates
            Do
                Dim line As String = Ask(If(options Is Nothing, "Select objects: ", options.MessageForAdding))
                If line Is Nothing Then Return New PromptSelectionResult(PromptStatus.Cancel)
                If line = "" Then Return New PromptSelectionResult(ids)
                Dim found As New List(Of Entity)
                Dim tokens As String() = line.Split(New Char() {" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
                Dim i As Integer = 0
                While i < tokens.Length
                    Dim id As ObjectId
                    Dim p, q As Point3d
                    If tokens(i).Equals("all", StringComparison.OrdinalIgnoreCase) Then
                        found.AddRange(SpaceEntities())
                    ElseIf tokens(i).Equals("c", StringComparison.OrdinalIgnoreCase) AndAlso i + 2 < tokens.Length AndAlso TryPoint(tokens(i + 1), p) AndAlso TryPoint(tokens(i + 2), q) Then
                        found.AddRange(Crossing(Rectangle(p, q)))
                        i += 2
                    ElseIf TryHandle(tokens(i), id) Then
                        found.Add(CType(id.mvarObject, Entity))
                    ElseIf TryPoint(tokens(i), p) Then
                        Dim e As Entity = PickAt(p, If(filter Is Nothing, Nothing, New Func(Of Entity, Boolean)(AddressOf filter.Matches)))
                        If e IsNot Nothing Then found.Add(e)
                    Else
                        WriteMessage("Invalid selection: " & tokens(i) & vbLf)
                    End If
                    i += 1
                End While
                Dim added As Integer = 0
                For Each e As Entity In found
                    If filter IsNot Nothing AndAlso Not filter.Matches(e) Then Continue For
                    If Not allowDup AndAlso ids.Contains(e.ObjectId) Then Continue For
                    ids.Add(e.ObjectId) : added += 1
                Next
                WriteMessage(added & " found" & vbLf)
            Loop
        End Function
        Public Function GetSelection(ByVal options As PromptSelectionOptions) As PromptSelectionResult
            Return GetSelection(options, Nothing)
        End Function

        ''' <summary>The pick-first selection (set by the host or SetImpliedSelection).</summary>
        Public Function SelectImplied() As PromptSelectionResult
            Return New PromptSelectionResult(mvarImplied.FindAll(Function(id) Not id.IsErased))
        End Function
        Public Sub SetImpliedSelection(ByVal selectedObjects As ObjectId())
            mvarImplied = New List(Of ObjectId)(If(selectedObjects, New ObjectId() {}))
        End Sub
        Public Function SelectAll(ByVal filter As SelectionFilter) As PromptSelectionResult
            Return New PromptSelectionResult(Filtered(SpaceEntities(), filter))
        End Function
        Public Function SelectCrossingWindow(ByVal pt1 As Point3d, ByVal pt2 As Point3d, ByVal filter As SelectionFilter) As PromptSelectionResult
            Return New PromptSelectionResult(Filtered(Crossing(Rectangle(pt1, pt2)), filter))
        End Function
        Public Function SelectCrossingWindow(ByVal pt1 As Point3d, ByVal pt2 As Point3d) As PromptSelectionResult
            Return SelectCrossingWindow(pt1, pt2, Nothing)
        End Function
        Public Function SelectCrossingPolygon(ByVal polygon As Point3dCollection, ByVal filter As SelectionFilter) As PromptSelectionResult
            Return New PromptSelectionResult(Filtered(Crossing(New List(Of Point3d)(polygon.ToArray())), filter))
        End Function
        Public Function SelectCrossingPolygon(ByVal polygon As Point3dCollection) As PromptSelectionResult
            Return SelectCrossingPolygon(polygon, Nothing)
        End Function
        Private Shared Function Filtered(ByVal ents As List(Of Entity), ByVal filter As SelectionFilter) As List(Of ObjectId)
            Dim ids As New List(Of ObjectId)
            For Each e As Entity In ents
                If (filter Is Nothing OrElse filter.Matches(e)) AndAlso Not ids.Contains(e.ObjectId) Then ids.Add(e.ObjectId)
            Next
            Return ids
        End Function
        Private Shared Function Rectangle(ByVal a As Point3d, ByVal b As Point3d) As List(Of Point3d)
            Return New List(Of Point3d) From {New Point3d(a.X, a.Y, 0), New Point3d(b.X, a.Y, 0), New Point3d(b.X, b.Y, 0), New Point3d(a.X, b.Y, 0)}
        End Function
        ''' <summary>Entities with a piece inside the polygon or crossing its edges.</summary>
        Private Function Crossing(ByVal poly As List(Of Point3d)) As List(Of Entity)
            Dim edges As New List(Of Seg)
            For i As Integer = 0 To poly.Count - 1 : edges.Add(Seg.Line(poly(i), poly((i + 1) Mod poly.Count))) : Next
            Dim res As New List(Of Entity)
            For Each e As Entity In SpaceEntities()
                Dim hit As Boolean = False
                For Each s As Seg In e.Segs()
                    If Inside(s.P1, poly) OrElse Inside(s.P2, poly) Then hit = True
                    For Each ed As Seg In edges
                        If Not hit AndAlso Seg.Intersections(s, ed).Count > 0 Then hit = True
                    Next
                    If hit Then Exit For
                Next
                If hit Then res.Add(e)
            Next
            Return res
        End Function
        Private Shared Function Inside(ByVal p As Point3d, ByVal poly As List(Of Point3d)) As Boolean
            Dim c As Boolean = False
            Dim j As Integer = poly.Count - 1
            For i As Integer = 0 To poly.Count - 1
                If (poly(i).Y > p.Y) <> (poly(j).Y > p.Y) AndAlso p.X < (poly(j).X - poly(i).X) * (p.Y - poly(i).Y) / (poly(j).Y - poly(i).Y) + poly(i).X Then c = Not c
                j = i
            Next
            Return c
        End Function

        ''' <summary>One jig step: the sampler takes a point from the input, then the jig draws.</summary>
        Public Function Drag(ByVal jig As Jig) As PromptResult
            ' AutoCAD keeps calling Sampler and redrawing as the cursor moves until a point is
            ' accepted; here Sampler runs once per Drag call, one answer line at a time, and a
            ' NoChange status is returned as OK.
            Dim prompts As New JigPrompts(Me)
            Dim st As SamplerStatus = jig.Sampler(prompts)
            If prompts.mvarStatus <> PromptStatus.OK Then Return New PromptResult(prompts.mvarStatus)
            If st = SamplerStatus.Cancel Then Return New PromptResult(PromptStatus.Cancel)
            Dim dj As DrawJig = TryCast(jig, DrawJig)
            If dj IsNot Nothing Then
                Dim wd As New WorldDraw()
                dj.WorldDraw(wd)
                mvarLastDrag = wd
            End If
            Return New PromptResult(PromptStatus.OK)
        End Function

        ''' <summary>Draws every visible model space entity through the draw overrules (see LastRegen).</summary>
        Public Sub Regen()
            Dim wd As New WorldDraw()
            For Each e As Entity In SpaceEntities() : wd.Geometry.Draw(e) : Next
            mvarLastRegen = wd
        End Sub
        ''' <summary>
        ''' Empty in this stub, so nothing is redrawn and LastRegen keeps whatever the last Regen
        ''' drew, whereas AutoCAD refreshes the display.
        ''' </summary>
        Public Sub UpdateScreen()
        End Sub
        Public Property CurrentUserCoordinateSystem As Matrix3d = Matrix3d.Identity
        ''' <summary>
        ''' Returns the same record on every call, and nothing here updates it, so it never reflects
        ''' a changed view; AutoCAD returns a new record built from the current viewport.
        ''' </summary>
        Public Function GetCurrentView() As ViewTableRecord
            Return mvarView
        End Function
    End Class

End Namespace
