' Stand-in for the CAD host's text and block entities (Autodesk.AutoCAD.DatabaseServices): DBText,
' MText, AttributeDefinition/Reference, BlockReference and its AttributeCollection. A text's box
' is estimated from its height (characters 0.8 of the height wide).
Imports System.Collections.Generic
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.GraphicsInterface
Imports RtException = Autodesk.AutoCAD.Runtime.Exception

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>Shared base of the texts: an insertion point, height, rotation and a box.</summary>
    Public MustInherit Class TextEntity
        Inherits Entity
        Friend mvarPosition As Point3d
        Friend mvarHeight As Double = 2.5
        Friend mvarRotation As Double
        Friend mvarStyle As String = "Standard"
        Friend MustOverride ReadOnly Property Lines As String()
        ''' <summary>Lower-left corner offset (in text axes) and size of the box.</summary>
        Friend Overridable Sub Box(ByRef x0 As Double, ByRef y0 As Double, ByRef w As Double, ByRef h As Double)
            x0 = 0 : y0 = 0 : h = mvarHeight
            w = 0
            For Each l As String In Lines : w = Math.Max(w, l.Length * mvarHeight * 0.8) : Next
        End Sub
        Friend Function Corners() As List(Of Point3d)
            Dim x0, y0, w, h As Double
            Box(x0, y0, w, h)
            Dim c As Double = Math.Cos(mvarRotation), s As Double = Math.Sin(mvarRotation)
            Dim l As New List(Of Point3d)
            For Each xy As Double() In {New Double() {x0, y0}, New Double() {x0 + w, y0}, New Double() {x0 + w, y0 + h}, New Double() {x0, y0 + h}}
                l.Add(New Point3d(mvarPosition.X + xy(0) * c - xy(1) * s, mvarPosition.Y + xy(0) * s + xy(1) * c, mvarPosition.Z))
            Next
            Return l
        End Function
        Friend Overrides Function Segs() As List(Of Seg)
            Dim c As List(Of Point3d) = Corners()
            Return New List(Of Seg) From {Seg.Line(c(0), c(1)), Seg.Line(c(1), c(2)), Seg.Line(c(2), c(3)), Seg.Line(c(3), c(0))}
        End Function
        Friend Overrides Function GripPts() As List(Of Point3d)
            Return New List(Of Point3d) From {mvarPosition}
        End Function
        Friend Overrides Function SubWorldDraw(ByVal wd As WorldDraw) As Boolean
            wd.Geometry.Record("TEXT " & mvarPosition.ToString() & " " & String.Join("\P", Lines))
            Return True
        End Function
        Friend Overrides Sub SubTransformBy(ByVal m As Matrix3d)
            Dim x As Vector3d = New Vector3d(Math.Cos(mvarRotation), Math.Sin(mvarRotation), 0).TransformBy(m)
            mvarHeight *= x.Length
            mvarRotation = Seg.Norm(Math.Atan2(x.Y, x.X))
            mvarPosition = mvarPosition.TransformBy(m)
        End Sub
        Public Property Rotation As Double
            Get
                Return mvarRotation
            End Get
            Set(value As Double)
                mvarRotation = value
            End Set
        End Property
        Public Property TextStyleId As ObjectId
            Get
                Dim db As Database = If(mvarDatabase, HostApplicationServices.WorkingDatabase)
                Dim t As TextStyleTable = CType(db.TextStyleTableId.mvarObject, TextStyleTable)
                Return If(t.Has(mvarStyle), t.Item(mvarStyle), ObjectId.Null)
            End Get
            Set(value As ObjectId)
                mvarStyle = CType(value.mvarObject, TextStyleTableRecord).Name
            End Set
        End Property
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            MyBase.WriteFields(w)
            w.Field("position", mvarPosition) : w.Field("height", mvarHeight) : w.Field("rotation", mvarRotation) : w.Field("style", mvarStyle)
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            Select Case key
                Case "position" : mvarPosition = r.Pt(value)
                Case "height" : mvarHeight = r.Dbl(value)
                Case "rotation" : mvarRotation = r.Dbl(value)
                Case "style" : mvarStyle = value
                Case Else : Return MyBase.ReadField(key, value, r)
            End Select
            Return True
        End Function
    End Class

    Public Class DBText
        Inherits TextEntity
        Friend mvarText As String = ""
        Friend mvarAlignment As Point3d
        Friend mvarAligned As Boolean
        Friend Overrides ReadOnly Property Lines As String()
            Get
                Return New String() {mvarText}
            End Get
        End Property
        Public Property TextString As String
            Get
                Return mvarText
            End Get
            Set(value As String)
                mvarText = If(value, "")
            End Set
        End Property
        Public Property Position As Point3d
            Get
                Return mvarPosition
            End Get
            Set(value As Point3d)
                mvarPosition = value
            End Set
        End Property
        ''' <summary>The justification point; a left-justified text aligns at its position.</summary>
        Public Property AlignmentPoint As Point3d
            Get
                Return If(mvarAligned, mvarAlignment, mvarPosition)
            End Get
            Set(value As Point3d)
                mvarAlignment = value : mvarAligned = True
            End Set
        End Property
        ''' <summary>Keeps the alignment point where the justification puts it relative to the position.</summary>
        Public Sub AdjustAlignment(ByVal alignmentDb As Database)
            If Not mvarAligned Then mvarAlignment = mvarPosition
        End Sub
        Friend Overrides Sub SubTransformBy(ByVal m As Matrix3d)
            If mvarAligned Then mvarAlignment = mvarAlignment.TransformBy(m)
            MyBase.SubTransformBy(m)
        End Sub
        Friend Overrides Function GripPts() As List(Of Point3d)
            Dim l As New List(Of Point3d) From {mvarPosition}
            If mvarAligned AndAlso Not mvarAlignment.IsEqualTo(mvarPosition) Then l.Add(mvarAlignment)
            Return l
        End Function
        Friend Overrides Sub MoveGrip(ByVal index As Integer, ByVal offset As Vector3d)
            If index = 0 Then mvarPosition += offset Else mvarAlignment += offset
        End Sub
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            MyBase.WriteFields(w)
            w.Field("text", mvarText)
            If mvarAligned Then w.Field("alignment", mvarAlignment)
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            Select Case key
                Case "text" : mvarText = value
                Case "alignment" : mvarAlignment = r.Pt(value) : mvarAligned = True
                Case Else : Return MyBase.ReadField(key, value, r)
            End Select
            Return True
        End Function
    End Class

    Public Class AttributeDefinition
        Inherits DBText
        Friend mvarTag As String = ""
        Friend mvarIsMText As Boolean
        Public Property Tag As String
            Get
                Return mvarTag
            End Get
            Set(value As String)
                mvarTag = value
            End Set
        End Property
        ''' <summary>A definition is not drawn; a reference draws as text when visible.</summary>
        Friend Overrides Function SubWorldDraw(ByVal wd As WorldDraw) As Boolean
            ' In this stub an attribute definition draws nothing, even one standing on its own in
            ' a block table record such as model space. AutoCAD shows such a definition by its
            ' tag.
            If TypeOf Me Is AttributeReference AndAlso mvarVisible Then Return MyBase.SubWorldDraw(wd)
            Return True
        End Function
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            MyBase.WriteFields(w)
            w.Field("tag", mvarTag)
            If mvarIsMText Then w.Field("mtextattr", True)
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            Select Case key
                Case "tag" : mvarTag = value
                Case "mtextattr" : mvarIsMText = True
                Case Else : Return MyBase.ReadField(key, value, r)
            End Select
            Return True
        End Function
    End Class

    Public Class AttributeReference
        Inherits AttributeDefinition
        Public Sub New()
        End Sub
        Public ReadOnly Property IsMTextAttribute As Boolean
            Get
                Return mvarIsMText
            End Get
        End Property
        ''' <summary>Takes tag, text and placement from the definition, placed by the block transform.</summary>
        Public Sub SetAttributeFromBlock(ByVal attDef As AttributeDefinition, ByVal blockTransform As Matrix3d)
            mvarTag = attDef.mvarTag : mvarText = attDef.mvarText : mvarIsMText = attDef.mvarIsMText
            mvarPosition = attDef.mvarPosition : mvarHeight = attDef.mvarHeight : mvarRotation = attDef.mvarRotation
            mvarAligned = attDef.mvarAligned : mvarAlignment = attDef.mvarAlignment
            mvarLayer = attDef.mvarLayer : mvarColor = attDef.mvarColor : mvarStyle = attDef.mvarStyle
            SubTransformBy(blockTransform)
        End Sub
    End Class

    Public Class MText
        Inherits TextEntity
        Friend mvarContents As String = ""
        Friend mvarAttachment As AttachmentPoint = AttachmentPoint.TopLeft
        Friend mvarWidth As Double
        Friend mvarBackgroundFill, mvarUseBackgroundColor As Boolean
        Friend mvarBackgroundScale As Double = 1.5
        ''' <summary>Contents without format codes, lines split at \P.</summary>
        Friend Overrides ReadOnly Property Lines As String()
            Get
                Return Text.Split(New String() {vbCrLf}, StringSplitOptions.None)
            End Get
        End Property
        ''' <summary>
        ''' In this stub, contents never wrap at the MText width, and the stored width takes no part
        ''' in the box. The box has one row per line and the width of the longest line's estimate.
        ''' AutoCAD wraps the contents at the set width and measures them with the style's font.
        ''' </summary>
        Friend Overrides Sub Box(ByRef x0 As Double, ByRef y0 As Double, ByRef w As Double, ByRef h As Double)
            MyBase.Box(x0, y0, w, h)
            h = mvarHeight * (Lines.Length * 1.666 - 0.666)
            Dim col As Integer = (mvarAttachment - 1) Mod 3, row As Integer = (mvarAttachment - 1) \ 3
            x0 = -col * w / 2
            y0 = row * h / 2 - h
        End Sub
        Public Property Contents As String
            Get
                Return mvarContents
            End Get
            Set(value As String)
                mvarContents = If(value, "")
            End Set
        End Property
        Public ReadOnly Property Text As String
            Get
                Dim s As String = mvarContents.Replace("\P", vbCrLf)
                s = System.Text.RegularExpressions.Regex.Replace(s, "\\[A-OQ-Za-oq-z][^;\\{}]*;", "")
                Return s.Replace("{", "").Replace("}", "")
            End Get
        End Property
        Public Property Location As Point3d
            Get
                Return mvarPosition
            End Get
            Set(value As Point3d)
                mvarPosition = value
            End Set
        End Property
        Public Property TextHeight As Double
            Get
                Return mvarHeight
            End Get
            Set(value As Double)
                mvarHeight = value
            End Set
        End Property
        Public Property Attachment As AttachmentPoint
            Get
                Return mvarAttachment
            End Get
            Set(value As AttachmentPoint)
                mvarAttachment = value
            End Set
        End Property
        Public ReadOnly Property ActualWidth As Double
            Get
                Dim x0, y0, w, h As Double
                Box(x0, y0, w, h)
                Return w
            End Get
        End Property
        Public Property BackgroundFill As Boolean
            Get
                Return mvarBackgroundFill
            End Get
            Set(value As Boolean)
                mvarBackgroundFill = value
            End Set
        End Property
        Public Property UseBackgroundColor As Boolean
            Get
                Return mvarUseBackgroundColor
            End Get
            Set(value As Boolean)
                mvarUseBackgroundColor = value
            End Set
        End Property
        Public Property BackgroundScaleFactor As Double
            Get
                Return mvarBackgroundScale
            End Get
            Set(value As Double)
                mvarBackgroundScale = value
            End Set
        End Property
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            MyBase.WriteFields(w)
            w.Field("contents", mvarContents) : w.Field("attachment", CInt(mvarAttachment)) : w.Field("width", mvarWidth)
            If mvarBackgroundFill Then w.Field("bgfill", mvarBackgroundScale)
            If mvarUseBackgroundColor Then w.Field("bgcolor", True)
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            Select Case key
                Case "contents" : mvarContents = value
                Case "attachment" : mvarAttachment = CType(CInt(value), AttachmentPoint)
                Case "width" : mvarWidth = r.Dbl(value)
                Case "bgfill" : mvarBackgroundFill = True : mvarBackgroundScale = r.Dbl(value)
                Case "bgcolor" : mvarUseBackgroundColor = True
                Case Else : Return MyBase.ReadField(key, value, r)
            End Select
            Return True
        End Function
    End Class

    ''' <summary>The attributes of a block reference, as ids.</summary>
    Public Class AttributeCollection
        Implements IEnumerable
        Friend mvarOwner As BlockReference
        Friend mvarItems As New List(Of AttributeReference)
        Public ReadOnly Property Count As Integer
            Get
                Return mvarItems.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As ObjectId
            Get
                Return mvarItems(index).ObjectId
            End Get
        End Property
        ''' <summary>Adds the attribute; it joins the database with (or as soon as) its block reference.</summary>
        Public Function AppendAttribute(ByVal attRef As AttributeReference) As ObjectId
            mvarItems.Add(attRef)
            If mvarOwner.mvarDatabase IsNot Nothing AndAlso attRef.mvarDatabase Is Nothing Then mvarOwner.mvarDatabase.AddObject(attRef, mvarOwner.ObjectId)
            Return attRef.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim l As New List(Of ObjectId)
            For Each a As AttributeReference In mvarItems : l.Add(a.ObjectId) : Next
            Return l.GetEnumerator()
        End Function
    End Class

    ''' <summary>An insertion of a block: position, rotation, scale and its own attributes.</summary>
    Public Class BlockReference
        Inherits Entity
        Friend mvarPosition As Point3d
        Friend mvarBlock As ObjectId
        Friend mvarRotation As Double
        Friend mvarScale As New Scale3d(1)
        Friend mvarAttributes As New AttributeCollection()

        Public Sub New(ByVal position As Point3d, ByVal blockTableRecord As ObjectId)
            mvarPosition = position : mvarBlock = blockTableRecord
            mvarAttributes.mvarOwner = Me
        End Sub
        Friend Sub New()
            mvarAttributes.mvarOwner = Me
        End Sub
        Friend Overrides Sub DeepenCopy()
            MyBase.DeepenCopy()
            Dim atts As New AttributeCollection()
            atts.mvarOwner = Me
            For Each a As AttributeReference In mvarAttributes.mvarItems : atts.mvarItems.Add(CType(a.Clone(), AttributeReference)) : Next
            mvarAttributes = atts
        End Sub
        ''' <summary>Puts attributes that are not yet in the database there (after AppendEntity).</summary>
        Friend Sub AddAttributesToDatabase()
            For Each a As AttributeReference In mvarAttributes.mvarItems
                If a.mvarDatabase Is Nothing Then mvarDatabase.AddObject(a, ObjectId) Else a.mvarOwnerId = ObjectId
            Next
        End Sub
        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return mvarAttributes
            End Get
        End Property
        Public Property BlockTableRecord As ObjectId
            Get
                Return mvarBlock
            End Get
            Set(value As ObjectId)
                mvarBlock = value
            End Set
        End Property
        ''' <summary>
        ''' This stub returns the same id as BlockTableRecord. AutoCAD gives the dynamic block's own
        ''' definition here, which differs from BlockTableRecord when the reference points to an
        ''' anonymous block made from a dynamic block.
        ''' </summary>
        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                Return mvarBlock
            End Get
        End Property
        ''' <summary>
        ''' This stub always gives False, so no block reference counts as dynamic. AutoCAD returns
        ''' True for a reference to a dynamic block.
        ''' </summary>
        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Dim btr As BlockTableRecord = TryCast(mvarBlock.mvarObject, BlockTableRecord)
                Return If(btr Is Nothing, "", btr.Name)
            End Get
        End Property
        Public Property Position As Point3d
            Get
                Return mvarPosition
            End Get
            Set(value As Point3d)
                mvarPosition = value
            End Set
        End Property
        Public Property Rotation As Double
            Get
                Return mvarRotation
            End Get
            Set(value As Double)
                mvarRotation = value
            End Set
        End Property
        Public Property ScaleFactors As Scale3d
            Get
                Return mvarScale
            End Get
            Set(value As Scale3d)
                mvarScale = value
            End Set
        End Property
        ''' <summary>Block coordinates to world: scale about the block origin, rotate, move to Position.</summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim origin As Point3d = Point3d.Origin
                Dim btr As BlockTableRecord = TryCast(mvarBlock.mvarObject, BlockTableRecord)
                If btr IsNot Nothing Then origin = btr.Origin
                Return Matrix3d.Displacement(Point3d.Origin.GetVectorTo(mvarPosition)) *
                       Matrix3d.Rotation(mvarRotation, Vector3d.ZAxis, Point3d.Origin) *
                       Matrix3d.Scaling3(mvarScale.X, mvarScale.Y, mvarScale.Z) *
                       Matrix3d.Displacement(origin.GetVectorTo(Point3d.Origin))
            End Get
        End Property
        ''' <summary>The block's entities placed by BlockTransform (attribute definitions left out).</summary>
        Friend Function PlacedEntities() As List(Of Entity)
            Dim l As New List(Of Entity)
            Dim btr As BlockTableRecord = TryCast(mvarBlock.mvarObject, BlockTableRecord)
            If btr Is Nothing Then Return l
            Dim m As Matrix3d = BlockTransform
            For Each id As ObjectId In btr
                Dim e As Entity = CType(id.mvarObject, Entity)
                If TypeOf e Is AttributeDefinition OrElse Not e.Visible Then Continue For
                l.Add(e.OwnTransformedCopy(m))
            Next
            Return l
        End Function
        Friend Overrides Function Segs() As List(Of Seg)
            Dim l As New List(Of Seg)
            For Each e As Entity In PlacedEntities() : l.AddRange(e.Segs()) : Next
            For Each a As AttributeReference In mvarAttributes.mvarItems
                If Not a.IsErased AndAlso a.Visible AndAlso a.TextString <> "" Then l.AddRange(a.Segs())
            Next
            Return l
        End Function
        Friend Overrides Function GripPts() As List(Of Point3d)
            Dim l As New List(Of Point3d) From {mvarPosition}
            For Each a As AttributeReference In mvarAttributes.mvarItems
                If Not a.IsErased Then l.AddRange(a.GripPts())
            Next
            Return l
        End Function
        Friend Overrides Sub MoveGrip(ByVal index As Integer, ByVal offset As Vector3d)
            If index = 0 Then
                SubTransformBy(Matrix3d.Displacement(offset))
                Return
            End If
            Dim k As Integer = 1
            For Each a As AttributeReference In mvarAttributes.mvarItems
                If a.IsErased Then Continue For
                Dim n As Integer = a.GripPts().Count
                If index < k + n Then a.MoveGrip(index - k, offset) : Return
                k += n
            Next
        End Sub
        Friend Overrides Sub SubTransformBy(ByVal m As Matrix3d)
            Dim x As Vector3d = New Vector3d(Math.Cos(mvarRotation), Math.Sin(mvarRotation), 0).TransformBy(m)
            Dim f As Double = x.Length
            Dim mirrored As Boolean = Vector3d.XAxis.TransformBy(m).CrossProduct(Vector3d.YAxis.TransformBy(m)).Z < 0
            mvarRotation = Seg.Norm(Math.Atan2(x.Y, x.X))
            mvarScale = New Scale3d(mvarScale.X * f, mvarScale.Y * f * If(mirrored, -1, 1), mvarScale.Z * f)
            mvarPosition = mvarPosition.TransformBy(m)
            For Each a As AttributeReference In mvarAttributes.mvarItems : a.SubTransformBy(m) : Next
        End Sub
        Friend Overrides Sub SubExplode(ByVal entitySet As DBObjectCollection)
            For Each e As Entity In PlacedEntities() : entitySet.Add(e) : Next
        End Sub
        ''' <summary>Draws the block's entities (each through the draw overrules) and the attributes.</summary>
        Friend Overrides Function SubWorldDraw(ByVal wd As WorldDraw) As Boolean
            For Each e As Entity In PlacedEntities() : wd.Geometry.Draw(e) : Next
            For Each a As AttributeReference In mvarAttributes.mvarItems
                If Not a.IsErased Then wd.Geometry.Draw(a)
            Next
            Return True
        End Function
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            MyBase.WriteFields(w)
            w.Field("block", mvarBlock) : w.Field("position", mvarPosition) : w.Field("rotation", mvarRotation)
            w.Field("scale", New Point3d(mvarScale.X, mvarScale.Y, mvarScale.Z))
            For Each a As AttributeReference In mvarAttributes.mvarItems
                If Not a.IsErased Then w.Field("attribute", a.ObjectId)
            Next
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            Select Case key
                Case "block" : mvarBlock = r.IdOf(value)
                Case "position" : mvarPosition = r.Pt(value)
                Case "rotation" : mvarRotation = r.Dbl(value)
                Case "scale" : Dim p As Point3d = r.Pt(value) : mvarScale = New Scale3d(p.X, p.Y, p.Z)
                Case "attribute" : mvarAttributes.mvarItems.Add(CType(r.IdOf(value).mvarObject, AttributeReference))
                Case Else : Return MyBase.ReadField(key, value, r)
            End Select
            Return True
        End Function
    End Class

End Namespace
