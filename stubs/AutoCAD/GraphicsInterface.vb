' Stand-in for the CAD host's graphics interface (Autodesk.AutoCAD.GraphicsInterface). Nothing is
' shown on a screen: WorldDraw records what is drawn as text lines (Records), so the host can print
' or compare them. Geometry.Draw(entity) draws through the DrawableOverrule that applies.
Imports System.Collections.Generic
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.GraphicsInterface

    Public Enum ArcType
        ArcSimple = 0
        ArcSector = 1
        ArcChord = 2
    End Enum

    Public Enum FillType
        FillAlways = 1
        FillNever = 2
    End Enum

    Public MustInherit Class Drawable
        Inherits RXObject
        Public Overridable ReadOnly Property Id As ObjectId
            Get
                Return ObjectId.Null
            End Get
        End Property
    End Class

    Public Structure FontDescriptor
        Private mvarTypeFace As String
        ''' <summary>
        ''' The bold, italic, character set and pitch arguments are dropped and only the typeface is
        ''' kept, while the library's FontDescriptor keeps all five.
        ''' </summary>
        Public Sub New(ByVal typeFace As String, ByVal bold As Boolean, ByVal italic As Boolean, ByVal characterSet As Integer, ByVal pitchAndFamily As Integer)
            mvarTypeFace = typeFace
        End Sub
        Public ReadOnly Property TypeFace As String
            Get
                Return mvarTypeFace
            End Get
        End Property
    End Structure

    Public Class SubEntityTraits
        Private mvarColor As Short = 256
        Public Property Color As Short
            Get
                Return mvarColor
            End Get
            Set(value As Short)
                mvarColor = value
            End Set
        End Property
        Public Property FillType As FillType = FillType.FillNever
        Public Property LineType As ObjectId
    End Class

    ''' <summary>Records each primitive (with the current colour and fill) in its WorldDraw.</summary>
    Public Class WorldGeometry
        Private mvarOwner As WorldDraw
        Friend Sub New(ByVal owner As WorldDraw)
            mvarOwner = owner
        End Sub
        Friend Sub Record(ByVal text As String)
            Dim t As SubEntityTraits = mvarOwner.SubEntityTraits
            mvarOwner.Records.Add(text & " color=" & t.Color & If(t.FillType = FillType.FillAlways, " filled", ""))
        End Sub
        ''' <summary>Draws an entity, through the DrawableOverrule that applies to it, if any.</summary>
        Public Function Draw(ByVal value As Drawable) As Boolean
            Dim ent As Entity = TryCast(value, Entity)
            If ent Is Nothing OrElse Not ent.Visible Then Return True
            Dim o As DrawableOverrule = Overrule.FindOverrule(Of DrawableOverrule)(ent)
            If o IsNot Nothing Then Return o.WorldDraw(ent, mvarOwner)
            Return ent.SubWorldDraw(mvarOwner)
        End Function
        Public Function WorldLine(ByVal startPoint As Point3d, ByVal endPoint As Point3d) As Boolean
            Record("LINE " & startPoint.ToString() & " " & endPoint.ToString())
            Return False
        End Function
        Public Function Circle(ByVal center As Point3d, ByVal radius As Double, ByVal normal As Vector3d) As Boolean
            Record("CIRCLE " & center.ToString() & " r=" & radius.ToString(Globalization.CultureInfo.InvariantCulture))
            Return False
        End Function
        ''' <summary>
        ''' The normal and arcType are not recorded, and the start angle is Atan2 of the start
        ''' vector's X and Y only: a start vector (0,1,0) gives start=1.5708.
        ''' </summary>
        Public Function CircularArc(ByVal center As Point3d, ByVal radius As Double, ByVal normal As Vector3d, ByVal startVector As Vector3d, ByVal sweepAngle As Double, ByVal arcType As ArcType) As Boolean
            Dim startAngle As Double = Math.Atan2(startVector.Y, startVector.X)
            Record(String.Format(Globalization.CultureInfo.InvariantCulture, "ARC {0} r={1} start={2} sweep={3}", center, radius, startAngle, sweepAngle))
            Return False
        End Function
        ''' <summary>
        ''' This is always the identity here, whereas the library gives the current model-to-world
        ''' transform, which is not the identity while drawing inside a block reference.
        ''' </summary>
        Public ReadOnly Property ModelToWorldTransform As Matrix3d
            Get
                Return Matrix3d.Identity
            End Get
        End Property
    End Class

    ''' <summary>A drawing pass; Records lists what was drawn, one primitive a line.</summary>
    Public Class WorldDraw
        Private mvarGeometry As WorldGeometry
        Private mvarTraits As New SubEntityTraits()
        Private mvarRecords As New List(Of String)
        Public Sub New()
            mvarGeometry = New WorldGeometry(Me)
        End Sub
        Public ReadOnly Property Geometry As WorldGeometry
            Get
                Return mvarGeometry
            End Get
        End Property
        Public ReadOnly Property SubEntityTraits As SubEntityTraits
            Get
                Return mvarTraits
            End Get
        End Property
        Public ReadOnly Property Records As List(Of String)
            Get
                Return mvarRecords
            End Get
        End Property
    End Class

    ''' <summary>The view's scale: pixels per drawing unit (host side: Shared PixelsPerUnit).</summary>
    Public Class Viewport
        Private Shared mvarPixelsPerUnit As Double = 10
        Public Shared Property PixelsPerUnit As Double
            Get
                Return mvarPixelsPerUnit
            End Get
            Set(value As Double)
                mvarPixelsPerUnit = value
            End Set
        End Property
        ''' <summary>
        ''' The given point is ignored, and both axes get the shared PixelsPerUnit, which is 10 by
        ''' default.
        ''' </summary>
        Public Function GetNumPixelsInUnitSquare(ByVal givenWorldpoint As Point3d) As Point2d
            Return New Point2d(mvarPixelsPerUnit, mvarPixelsPerUnit)
        End Function
    End Class

    Public Class ViewportDraw
        Inherits WorldDraw
        Private mvarViewport As New Viewport()
        Public ReadOnly Property Viewport As Viewport
            Get
                Return mvarViewport
            End Get
        End Property
    End Class

    Public MustInherit Class DrawableOverrule
        Inherits Overrule
        ''' <summary>Base: the drawable's own drawing.</summary>
        Public Overridable Function WorldDraw(ByVal drawable As Drawable, ByVal wd As WorldDraw) As Boolean
            Dim ent As Entity = TryCast(drawable, Entity)
            If ent Is Nothing Then Return True
            Return ent.SubWorldDraw(wd)
        End Function
    End Class

End Namespace
