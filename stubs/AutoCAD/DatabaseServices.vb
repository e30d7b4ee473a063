' Stand-in for the CAD host's drawing database (Autodesk.AutoCAD.DatabaseServices): an in-memory
' Database of objects reached by ObjectId and Handle, transactions, XData, symbol tables,
' dictionaries, deep cloning, events, and a plain text drawing file (see DrawingFile.vb).
Imports System.Collections.Generic
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.GraphicsInterface
Imports RtException = Autodesk.AutoCAD.Runtime.Exception

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' Emulates the host's drawing database in memory: an ObjectId is a direct reference to its
    ''' DBObject, and every open goes through TransactionManager.Open, which marks the object
    ''' write-enabled on its first write open and gives the active transaction a snapshot of it.
    ''' Finish uses that state when a transaction ends. An abort restores each snapshot by
    ''' reflection and removes the objects the transaction added. A nested commit passes its
    ''' snapshots and new objects to the enclosing transaction. The outermost commit clears write
    ''' access, raises ObjectModified for changed objects that are not erased, and redraws the model
    ''' space entities it added or changed.
    ''' </summary>
    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Enum DxfCode
        Start = 0
        Text = 1
        LayerName = 8
        ExtendedDataAsciiString = 1000
        ExtendedDataRegAppName = 1001
        ExtendedDataControlString = 1002
        ExtendedDataLayerName = 1003
        ExtendedDataBinaryChunk = 1004
        ExtendedDataHandle = 1005
        ExtendedDataXCoordinate = 1010
        ExtendedDataReal = 1040
        ExtendedDataDist = 1041
        ExtendedDataScale = 1042
        ExtendedDataInteger16 = 1070
        ExtendedDataInteger32 = 1071
    End Enum

    Public Structure Handle
        Private mvarValue As Long
        Public Sub New(ByVal value As Long)
            mvarValue = value
        End Sub
        Public ReadOnly Property Value As Long
            Get
                Return mvarValue
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return mvarValue.ToString("X")
        End Function
        Public Shared Operator =(ByVal a As Handle, ByVal b As Handle) As Boolean
            Return a.Value = b.Value
        End Operator
        Public Shared Operator <>(ByVal a As Handle, ByVal b As Handle) As Boolean
            Return a.Value <> b.Value
        End Operator
    End Structure

    ''' <summary>Reference to one object of a database (Null when it refers to none).</summary>
    Public Structure ObjectId
        Friend mvarObject As DBObject
        Friend Sub New(ByVal obj As DBObject)
            mvarObject = obj
        End Sub
        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property
        Public ReadOnly Property IsNull As Boolean
            Get
                Return mvarObject Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return mvarObject IsNot Nothing AndAlso mvarObject.IsErased
            End Get
        End Property
        ''' <summary>Erased, or owned by an erased object.</summary>
        Public ReadOnly Property IsEffectivelyErased As Boolean
            Get
                If mvarObject Is Nothing Then Return False
                Return mvarObject.IsErased OrElse mvarObject.OwnerId.IsEffectivelyErased
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                If mvarObject Is Nothing Then Return New Handle(0)
                Return mvarObject.Handle
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                If mvarObject Is Nothing Then Return Nothing
                Return mvarObject.Database
            End Get
        End Property
        Public ReadOnly Property ObjectClass As RXClass
            Get
                If mvarObject Is Nothing Then Return Nothing
                Return RXObject.GetClass(mvarObject.GetType())
            End Get
        End Property
        Public Function GetObject(ByVal mode As OpenMode) As DBObject
            Return GetObject(mode, False)
        End Function
        Public Function GetObject(ByVal mode As OpenMode, ByVal openErased As Boolean) As DBObject
            Dim db As Database = Database
            If db Is Nothing Then Throw New RtException(ErrorStatus.NullObjectId, "eNullObjectId")
            Return db.TransactionManager.Open(Me, mode, openErased, Nothing)
        End Function
        Public Shared Operator =(ByVal a As ObjectId, ByVal b As ObjectId) As Boolean
            Return a.mvarObject Is b.mvarObject
        End Operator
        Public Shared Operator <>(ByVal a As ObjectId, ByVal b As ObjectId) As Boolean
            Return a.mvarObject IsNot b.mvarObject
        End Operator
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso CType(obj, ObjectId) = Me
        End Function
        Public Overrides Function GetHashCode() As Integer
            If mvarObject Is Nothing Then Return 0
            Return mvarObject.GetHashCode()
        End Function
        Public Overrides Function ToString() As String
            Return "(" & Handle.ToString() & ")"
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits GeCollection(Of ObjectId)
        Public Sub New()
        End Sub
    End Class

    Public Class DBObjectCollection
        Inherits GeCollection(Of DBObject)
    End Class

    Public Structure TypedValue
        Private mvarCode As Short
        Private mvarValue As Object
        Public Sub New(ByVal typeCode As Integer, ByVal value As Object)
            mvarCode = CShort(typeCode)
            mvarValue = value
        End Sub
                Public ReadOnly Property TypeCode As Short
            Get
                Return mvarCode
            End Get
        End Property
        Public ReadOnly Property Value As Object
            Get
                Return mvarValue
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return "(" & mvarCode & "," & Convert.ToString(mvarValue, Globalization.CultureInfo.InvariantCulture) & ")"
        End Function
    End Structure

    ''' <summary>A list of TypedValues (XData, Xrecord data, filters).</summary>
    Public Class ResultBuffer
        Implements IEnumerable, IDisposable
        Private mvarItems As New List(Of TypedValue)
        Public Sub New()
        End Sub
        Public Sub New(ByVal ParamArray values As TypedValue())
            If values IsNot Nothing Then mvarItems.AddRange(values)
        End Sub
        ''' <summary>Adds the value; a binary chunk is copied, so the caller may reuse its array.</summary>
        Public Sub Add(ByVal value As TypedValue)
            If TypeOf value.Value Is Byte() Then value = New TypedValue(value.TypeCode, CType(value.Value, Byte()).Clone())
            mvarItems.Add(value)
        End Sub
        Public Function AsArray() As TypedValue()
            Return mvarItems.ToArray()
        End Function
        Default Public ReadOnly Property Item(ByVal index As Integer) As TypedValue
            Get
                Return mvarItems(index)
            End Get
        End Property
        Public Function GetEnumerator() As ResultBufferEnumerator
            Return New ResultBufferEnumerator(mvarItems.ToArray())
        End Function
        Private Function GetEnumeratorO() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mvarItems.GetEnumerator()
        End Function
        ''' <summary>The values as the host writes them: "((1001,VESTHyDraw)(1004,...))".</summary>
        Public Overrides Function ToString() As String
            Return "(" & String.Concat(mvarItems.ConvertAll(Function(tv) tv.ToString())) & ")"
        End Function
        ''' <summary>
        ''' The AutoCAD class releases its native result buffer here; this stub holds only a managed
        ''' list, so Dispose does nothing and the buffer stays usable afterwards.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
        Public Shared Operator =(ByVal a As ResultBuffer, ByVal b As ResultBuffer) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(ByVal a As ResultBuffer, ByVal b As ResultBuffer) As Boolean
            Return a IsNot b
        End Operator
    End Class

    Public Class ResultBufferEnumerator
        Inherits ListEnumerator(Of TypedValue)
        Friend Sub New(ByVal items As TypedValue())
            MyBase.New(items)
        End Sub
    End Class

    Public Structure Extents3d
        Private mvarMin, mvarMax As Point3d
        Public Sub New(ByVal minPoint As Point3d, ByVal maxPoint As Point3d)
            mvarMin = minPoint : mvarMax = maxPoint
        End Sub
        Public ReadOnly Property MinPoint As Point3d
            Get
                Return mvarMin
            End Get
        End Property
        Public ReadOnly Property MaxPoint As Point3d
            Get
                Return mvarMax
            End Get
        End Property
        Public Function IsEqualTo(ByVal e As Extents3d) As Boolean
            Return mvarMin.IsEqualTo(e.MinPoint) AndAlso mvarMax.IsEqualTo(e.MaxPoint)
        End Function
        Public Function IsEqualTo(ByVal e As Extents3d, ByVal tol As Tolerance) As Boolean
            Return mvarMin.IsEqualTo(e.MinPoint, tol) AndAlso mvarMax.IsEqualTo(e.MaxPoint, tol)
        End Function
        Friend Shared Function FromPoints(ByVal pts As IEnumerable(Of Point3d)) As Extents3d
            Dim first As Boolean = True
            Dim lo, hi As Point3d
            For Each p As Point3d In pts
                If first Then
                    lo = p : hi = p : first = False
                Else
                    lo = New Point3d(Math.Min(lo.X, p.X), Math.Min(lo.Y, p.Y), Math.Min(lo.Z, p.Z))
                    hi = New Point3d(Math.Max(hi.X, p.X), Math.Max(hi.Y, p.Y), Math.Max(hi.Z, p.Z))
                End If
            Next
            If first Then Throw New RtException(ErrorStatus.InvalidInput, "eInvalidExtents")
            Return New Extents3d(lo, hi)
        End Function
    End Structure

    ''' <summary>
    ''' Base of every database object: identity, owner, erase state, XData and extension dictionary.
    ''' </summary>
    Public MustInherit Class DBObject
        Inherits Drawable
        Friend mvarDatabase As Database
        Friend mvarHandle As Long
        Friend mvarOwnerId As ObjectId
        Friend mvarErased As Boolean
        Friend mvarWriteEnabled As Boolean
        Friend mvarXData As New List(Of KeyValuePair(Of String, List(Of TypedValue)))
        Friend mvarExtDict As ObjectId

        Public ReadOnly Property ObjectId As ObjectId
            Get
                If mvarDatabase Is Nothing Then Return ObjectId.Null
                Return New ObjectId(Me)
            End Get
        End Property
        Public Overrides ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(mvarHandle)
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return mvarDatabase
            End Get
        End Property
        Public Property OwnerId As ObjectId
            Get
                Return mvarOwnerId
            End Get
            Set(value As ObjectId)
                mvarOwnerId = value
            End Set
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return mvarErased
            End Get
        End Property
        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return mvarWriteEnabled OrElse mvarDatabase Is Nothing
            End Get
        End Property
        Public Sub UpgradeOpen()
            If mvarDatabase IsNot Nothing AndAlso Not mvarWriteEnabled Then mvarDatabase.TransactionManager.Open(ObjectId, OpenMode.ForWrite, True, Nothing)
        End Sub
        ''' <summary>
        ''' Empty in this stub: the object keeps write access until its transaction ends. In
        ''' AutoCAD, DowngradeOpen returns an object opened for write to read-only access.
        ''' </summary>
        Public Sub DowngradeOpen()
        End Sub
        Public Sub [Erase]()
            [Erase](True)
        End Sub
        ''' <summary>Erases (or restores) the object and raises the database's ObjectErased.</summary>
        Public Sub [Erase](ByVal eraseIt As Boolean)
            If mvarErased = eraseIt Then
                If eraseIt Then Throw New RtException(ErrorStatus.WasErased, "eWasErased")
                Return
            End If
            mvarErased = eraseIt
            If TypeOf Me Is BlockReference Then
                For Each a As AttributeReference In CType(Me, BlockReference).mvarAttributes.mvarItems : a.mvarErased = eraseIt : Next
            End If
            If mvarDatabase IsNot Nothing Then mvarDatabase.OnObjectErased(Me, eraseIt)
        End Sub

        ''' <summary>All XData as one buffer (1001 app name, then its values), or Nothing.</summary>
        Public Property XData As ResultBuffer
            Get
                If mvarXData.Count = 0 Then Return Nothing
                Dim rb As New ResultBuffer()
                For Each kv As KeyValuePair(Of String, List(Of TypedValue)) In mvarXData
                    rb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, kv.Key))
                    For Each tv As TypedValue In kv.Value : rb.Add(tv) : Next
                Next
                Return rb
            End Get
            Set(value As ResultBuffer)
                ' Each application in the buffer replaces its own data; an application given with no
                ' values loses its data.
                If value Is Nothing Then Return
                Dim app As String = Nothing
                Dim vals As List(Of TypedValue) = Nothing
                For Each tv As TypedValue In value.AsArray()
                    If tv.TypeCode = DxfCode.ExtendedDataRegAppName Then
                        If app IsNot Nothing Then SetXDataFor(app, vals)
                        app = CStr(tv.Value) : vals = New List(Of TypedValue)
                    ElseIf app IsNot Nothing Then
                        vals.Add(tv)
                    End If
                Next
                If app IsNot Nothing Then SetXDataFor(app, vals)
            End Set
        End Property
        Private Sub SetXDataFor(ByVal app As String, ByVal vals As List(Of TypedValue))
            Dim i As Integer = mvarXData.FindIndex(Function(kv) String.Equals(kv.Key, app, StringComparison.OrdinalIgnoreCase))
            If vals.Count = 0 Then
                If i >= 0 Then mvarXData.RemoveAt(i)
            ElseIf i >= 0 Then
                mvarXData(i) = New KeyValuePair(Of String, List(Of TypedValue))(mvarXData(i).Key, vals)
            Else
                mvarXData.Add(New KeyValuePair(Of String, List(Of TypedValue))(app, vals))
            End If
        End Sub
        Public Function GetXDataForApplication(ByVal appName As String) As ResultBuffer
            For Each kv As KeyValuePair(Of String, List(Of TypedValue)) In mvarXData
                If String.Equals(kv.Key, appName, StringComparison.OrdinalIgnoreCase) Then
                    Dim rb As New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, kv.Key))
                    For Each tv As TypedValue In kv.Value : rb.Add(tv) : Next
                    Return rb
                End If
            Next
            Return Nothing
        End Function
        Friend Function HasXDataFor(ByVal appName As String) As Boolean
            Return mvarXData.Exists(Function(kv) String.Equals(kv.Key, appName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property ExtensionDictionary As ObjectId
            Get
                Return mvarExtDict
            End Get
        End Property
        Public Sub CreateExtensionDictionary()
            If Not mvarExtDict.IsNull Then Return
            If mvarDatabase Is Nothing Then Throw New RtException(ErrorStatus.NotApplicable, "eNoDatabase")
            Dim d As New DBDictionary()
            mvarDatabase.AddObject(d, ObjectId)
            mvarExtDict = d.ObjectId
        End Sub

        ''' <summary>A copy that belongs to no database.</summary>
        Public Overridable Function Clone() As Object
            Dim c As DBObject = CType(MemberwiseClone(), DBObject)
            c.mvarDatabase = Nothing : c.mvarHandle = 0 : c.mvarOwnerId = ObjectId.Null
            c.mvarExtDict = ObjectId.Null : c.mvarErased = False : c.mvarWriteEnabled = False
            c.DeepenCopy()
            Return c
        End Function
        ''' <summary>Gives a memberwise copy its own lists.</summary>
        Friend Overridable Sub DeepenCopy()
            Dim xd As New List(Of KeyValuePair(Of String, List(Of TypedValue)))
            For Each kv As KeyValuePair(Of String, List(Of TypedValue)) In mvarXData
                xd.Add(New KeyValuePair(Of String, List(Of TypedValue))(kv.Key, New List(Of TypedValue)(kv.Value)))
            Next
            mvarXData = xd
        End Sub
        ''' <summary>Snapshot and restore of all fields, for Transaction.Abort.</summary>
        Friend Function Snapshot() As DBObject
            Dim c As DBObject = CType(MemberwiseClone(), DBObject)
            c.DeepenCopy()
            Return c
        End Function
        Friend Sub RestoreFrom(ByVal snap As DBObject)
            Dim t As Type = Me.GetType()
            While t IsNot Nothing AndAlso t IsNot GetType(Object)
                For Each f As Reflection.FieldInfo In t.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.DeclaredOnly)
                    f.SetValue(Me, f.GetValue(snap))
                Next
                t = t.BaseType
            End While
        End Sub

        Public Overridable ReadOnly Property Bounds As Extents3d?
            Get
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Empty in this stub, so nothing is flagged for regeneration. In AutoCAD, this call
        ''' records that the object's graphics changed.
        ''' </summary>
        Public Sub RecordGraphicsModified(ByVal setModified As Boolean)
        End Sub

        Public Shared Operator =(ByVal a As DBObject, ByVal b As DBObject) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(ByVal a As DBObject, ByVal b As DBObject) As Boolean
            Return a IsNot b
        End Operator

        ''' <summary>Drawing file: writes this object's own fields (see DrawingFile.vb).</summary>
        Friend Overridable Sub WriteFields(ByVal w As DrawingFileWriter)
            For Each kv As KeyValuePair(Of String, List(Of TypedValue)) In mvarXData
                w.Field("xdata", kv.Key)
                For Each tv As TypedValue In kv.Value : w.Value("xd", tv) : Next
            Next
            If Not mvarExtDict.IsNull Then w.Field("extdict", mvarExtDict)
            If mvarErased Then w.Field("erased", True)
        End Sub
        ''' <summary>Drawing file: reads one field of this object; False when the key is unknown.</summary>
        Friend Overridable Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            Select Case key
                Case "xdata" : mvarXData.Add(New KeyValuePair(Of String, List(Of TypedValue))(value, New List(Of TypedValue)))
                Case "xd" : mvarXData(mvarXData.Count - 1).Value.Add(r.TypedValueOf(value))
                Case "extdict" : mvarExtDict = r.IdOf(value)
                Case "erased" : mvarErased = True
                Case Else : Return False
            End Select
            Return True
        End Function
    End Class

    Public Class Xrecord
        Inherits DBObject
        Private mvarData As New List(Of TypedValue)
        Public Property Data As ResultBuffer
            Get
                Return New ResultBuffer(mvarData.ToArray())
            End Get
            Set(value As ResultBuffer)
                mvarData = If(value Is Nothing, New List(Of TypedValue), New List(Of TypedValue)(value.AsArray()))
            End Set
        End Property
        Friend Overrides Sub DeepenCopy()
            MyBase.DeepenCopy()
            mvarData = New List(Of TypedValue)(mvarData)
        End Sub
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            MyBase.WriteFields(w)
            For Each tv As TypedValue In mvarData : w.Value("data", tv) : Next
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            If key = "data" Then mvarData.Add(r.TypedValueOf(value)) : Return True
            Return MyBase.ReadField(key, value, r)
        End Function
    End Class

    ''' <summary>Named entries that own other objects (named objects dictionary, extension dictionaries).</summary>
    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable
        Friend mvarEntries As New List(Of KeyValuePair(Of String, ObjectId))
        Private Function IndexOf(ByVal key As String) As Integer
            Return mvarEntries.FindIndex(Function(kv) String.Equals(kv.Key, key, StringComparison.OrdinalIgnoreCase) AndAlso Not kv.Value.IsErased)
        End Function
        Public Function Contains(ByVal key As String) As Boolean
            Return IndexOf(key) >= 0
        End Function
        Public Function GetAt(ByVal key As String) As ObjectId
            Dim i As Integer = IndexOf(key)
            If i < 0 Then Throw New RtException(ErrorStatus.KeyNotFound, "eKeyNotFound")
            Return mvarEntries(i).Value
        End Function
        ''' <summary>Adds obj under key (replacing an entry of that name); obj joins the database.</summary>
        Public Function SetAt(ByVal key As String, ByVal obj As DBObject) As ObjectId
            If mvarDatabase Is Nothing Then Throw New RtException(ErrorStatus.NotApplicable, "eNoDatabase")
            If obj.mvarDatabase Is Nothing Then mvarDatabase.AddObject(obj, ObjectId) Else obj.mvarOwnerId = ObjectId
            Dim i As Integer = IndexOf(key)
            Dim entry As New KeyValuePair(Of String, ObjectId)(key, obj.ObjectId)
            If i >= 0 Then
                If mvarEntries(i).Value <> obj.ObjectId Then mvarEntries(i).Value.mvarObject.Erase()
                mvarEntries(i) = entry
            Else
                mvarEntries.Add(entry)
            End If
            Return obj.ObjectId
        End Function
        Friend Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim l As New List(Of DBDictionaryEntry)
            For Each kv As KeyValuePair(Of String, ObjectId) In mvarEntries
                If Not kv.Value.IsErased Then l.Add(New DBDictionaryEntry(kv.Key, kv.Value))
            Next
            Return l.GetEnumerator()
        End Function
        Friend Overrides Sub DeepenCopy()
            MyBase.DeepenCopy()
            mvarEntries = New List(Of KeyValuePair(Of String, ObjectId))(mvarEntries)
        End Sub
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            MyBase.WriteFields(w)
            For Each kv As KeyValuePair(Of String, ObjectId) In mvarEntries
                If Not kv.Value.IsErased Then w.Field("entry", kv.Value.Handle.ToString() & "|" & kv.Key)
            Next
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            If key <> "entry" Then Return MyBase.ReadField(key, value, r)
            Dim bar As Integer = value.IndexOf("|"c)
            mvarEntries.Add(New KeyValuePair(Of String, ObjectId)(value.Substring(bar + 1), r.IdOf(value.Substring(0, bar))))
            Return True
        End Function
    End Class

    Public Structure DBDictionaryEntry
        Private mvarKey As String
        Private mvarValue As ObjectId
        Public Sub New(ByVal key As String, ByVal value As ObjectId)
            mvarKey = key : mvarValue = value
        End Sub
        Public ReadOnly Property Key As String
            Get
                Return mvarKey
            End Get
        End Property
        Public ReadOnly Property Value As ObjectId
            Get
                Return mvarValue
            End Get
        End Property
    End Structure

    ''' <summary>Draw order of a block's entities: a list of ids, first drawn first.</summary>
    Public Class DrawOrderTable
        Inherits DBObject
        Friend mvarOrder As New List(Of ObjectId)
        Private Function Sorted() As List(Of ObjectId)
            Dim btr As BlockTableRecord = TryCast(mvarOwnerId.mvarObject, BlockTableRecord)
            Dim l As New List(Of ObjectId)(mvarOrder)
            If btr IsNot Nothing Then
                For Each id As ObjectId In btr.mvarEntities
                    If Not l.Contains(id) Then l.Add(id)
                Next
            End If
            Return l
        End Function
        ''' <summary>
        ''' Always the entity's own handle in this stub, whatever the draw order. In AutoCAD, a sort
        ''' handle can differ from the entity's handle once the draw order has been changed.
        ''' </summary>
        Public Function GetSortHandle(ByVal id As ObjectId) As Handle
            Return id.Handle
        End Function
        Public Sub MoveToTop(ByVal ids As ObjectIdCollection)
            Dim l As List(Of ObjectId) = Sorted()
            For Each id As ObjectId In ids : l.Remove(id) : l.Add(id) : Next
            mvarOrder = l
        End Sub
        Public Sub MoveToBottom(ByVal ids As ObjectIdCollection)
            Dim l As List(Of ObjectId) = Sorted()
            Dim front As New List(Of ObjectId)
            For Each id As ObjectId In ids : l.Remove(id) : front.Add(id) : Next
            front.AddRange(l)
            mvarOrder = front
        End Sub
        Friend Overrides Sub DeepenCopy()
            MyBase.DeepenCopy()
            mvarOrder = New List(Of ObjectId)(mvarOrder)
        End Sub
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            MyBase.WriteFields(w)
            For Each id As ObjectId In mvarOrder : w.Field("order", id) : Next
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            If key = "order" Then mvarOrder.Add(r.IdOf(value)) : Return True
            Return MyBase.ReadField(key, value, r)
        End Function
    End Class

    Public Class ObjectEventArgs
        Inherits EventArgs
        Private mvarObject As DBObject
        Public Sub New(ByVal obj As DBObject)
            mvarObject = obj
        End Sub
        Public ReadOnly Property DBObject As DBObject
            Get
                Return mvarObject
            End Get
        End Property
    End Class

    Public Class ObjectErasedEventArgs
        Inherits ObjectEventArgs
        Private mvarErased As Boolean
        Public Sub New(ByVal obj As DBObject, ByVal erased As Boolean)
            MyBase.New(obj)
            mvarErased = erased
        End Sub
        Public ReadOnly Property Erased As Boolean
            Get
                Return mvarErased
            End Get
        End Property
    End Class

    Public Class IdMappingEventArgs
        Inherits EventArgs
        Private mvarMapping As IdMapping
        Public Sub New(ByVal mapping As IdMapping)
            mvarMapping = mapping
        End Sub
        Public ReadOnly Property IdMapping As IdMapping
            Get
                Return mvarMapping
            End Get
        End Property
    End Class

    Public Delegate Sub ObjectEventHandler(ByVal sender As Object, ByVal e As ObjectEventArgs)
    Public Delegate Sub ObjectErasedEventHandler(ByVal sender As Object, ByVal e As ObjectErasedEventArgs)
    Public Delegate Sub IdMappingEventHandler(ByVal sender As Object, ByVal e As IdMappingEventArgs)

    Public Structure IdPair
        Private mvarKey, mvarValue As ObjectId
        ''' <summary>
        ''' isCloned is ignored here, and the pair keeps only the key and value. The AutoCAD IdPair
        ''' stores this flag and exposes it as IsCloned.
        ''' </summary>
        Public Sub New(ByVal key As ObjectId, ByVal value As ObjectId, ByVal isCloned As Boolean)
            mvarKey = key : mvarValue = value
        End Sub
        Public ReadOnly Property Key As ObjectId
            Get
                Return mvarKey
            End Get
        End Property
        Public ReadOnly Property Value As ObjectId
            Get
                Return mvarValue
            End Get
        End Property
    End Structure

    ''' <summary>Source id to clone id, filled by DeepCloneObjects.</summary>
    Public Class IdMapping
        Implements IEnumerable, IDisposable
        Private mvarPairs As New List(Of IdPair)
        Friend mvarOriginal, mvarDestination As Database
        Public Sub Add(ByVal pair As IdPair)
            mvarPairs.Add(pair)
        End Sub
        Default Public ReadOnly Property Item(ByVal key As ObjectId) As IdPair
            Get
                Dim i As Integer = mvarPairs.FindIndex(Function(p) p.Key = key)
                If i < 0 Then Throw New RtException(ErrorStatus.KeyNotFound, "eKeyNotFound")
                Return mvarPairs(i)
            End Get
        End Property
        Public ReadOnly Property OriginalDatabase As Database
            Get
                Return mvarOriginal
            End Get
        End Property
        Public ReadOnly Property DestinationDatabase As Database
            Get
                Return mvarDestination
            End Get
        End Property
        Friend Function Lookup(ByVal key As ObjectId) As ObjectId
            Dim i As Integer = mvarPairs.FindIndex(Function(p) p.Key = key)
            Return If(i < 0, ObjectId.Null, mvarPairs(i).Value)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mvarPairs.GetEnumerator()
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' A transaction: objects opened for write are snapshotted so Abort (or Dispose without Commit)
    ''' restores them and drops newly added ones; the top transaction's Commit raises ObjectModified and
    ''' draws what changed.
    ''' </summary>
    Public Class Transaction
        Inherits RXObject
        Friend mvarManager As TransactionManager
        Friend mvarSnapshots As New Dictionary(Of DBObject, DBObject)
        Friend mvarNew As New List(Of DBObject)
        Private mvarDone As Boolean

        Friend Sub New(ByVal manager As TransactionManager)
            mvarManager = manager
        End Sub
        Public Overridable Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode) As DBObject
            Return mvarManager.Open(id, mode, False, Me)
        End Function
        Public Overridable Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode, ByVal openErased As Boolean) As DBObject
            Return mvarManager.Open(id, mode, openErased, Me)
        End Function
        Public Sub AddNewlyCreatedDBObject(ByVal obj As DBObject, ByVal add As Boolean)
            If add Then
                If Not mvarNew.Contains(obj) Then mvarNew.Add(obj)
                obj.mvarWriteEnabled = True
            Else
                mvarNew.Remove(obj)
            End If
        End Sub
        Public Sub Commit()
            If mvarDone Then Return
            mvarDone = True
            mvarManager.Finish(Me, True)
        End Sub
        Public Sub Abort()
            If mvarDone Then Return
            mvarDone = True
            mvarManager.Finish(Me, False)
        End Sub
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Abort()
        End Sub
    End Class

    Public Class OpenCloseTransaction
        Inherits Transaction
        Friend Sub New(ByVal manager As TransactionManager)
            MyBase.New(manager)
        End Sub
    End Class

    Public Class TransactionManager
        Private mvarDatabase As Database
        Private mvarStack As New List(Of Transaction)
        Private Shared mvarDrawing As Boolean
        Friend Sub New(ByVal db As Database)
            mvarDatabase = db
        End Sub
        Public Function StartTransaction() As Transaction
            Dim t As New Transaction(Me)
            mvarStack.Add(t)
            Return t
        End Function
        ''' <summary>
        ''' Unlike AutoCAD, where an open-close transaction stays outside the transaction stack,
        ''' this stub pushes it onto the stack like StartTransaction. It then becomes
        ''' TopTransaction, and later opens without an explicit transaction fall into it.
        ''' </summary>
        Public Function StartOpenCloseTransaction() As OpenCloseTransaction
            Dim t As New OpenCloseTransaction(Me)
            mvarStack.Add(t)
            Return t
        End Function
        Friend ReadOnly Property TopTransaction As Transaction
            Get
                Return If(mvarStack.Count = 0, Nothing, mvarStack(mvarStack.Count - 1))
            End Get
        End Property

        ''' <summary>Opens an object in transaction t (the top one when Nothing).</summary>
        Friend Function Open(ByVal id As ObjectId, ByVal mode As OpenMode, ByVal openErased As Boolean, ByVal t As Transaction) As DBObject
            If id.IsNull Then Throw New RtException(ErrorStatus.NullObjectId, "eNullObjectId")
            Dim obj As DBObject = id.mvarObject
            If obj.mvarErased AndAlso Not openErased Then Throw New RtException(ErrorStatus.WasErased, "eWasErased")
            If t Is Nothing Then t = TopTransaction
            If mode = OpenMode.ForWrite AndAlso Not obj.mvarWriteEnabled Then
                obj.mvarWriteEnabled = True
                If t IsNot Nothing AndAlso Not t.mvarNew.Contains(obj) AndAlso Not t.mvarSnapshots.ContainsKey(obj) Then t.mvarSnapshots(obj) = obj.Snapshot()
                obj.mvarDatabase.OnObjectOpenedForModify(obj)
            End If
            Return obj
        End Function

        Friend Sub Finish(ByVal t As Transaction, ByVal commit As Boolean)
            mvarStack.Remove(t)
            If Not commit Then
                For Each kv As KeyValuePair(Of DBObject, DBObject) In t.mvarSnapshots
                    kv.Key.RestoreFrom(kv.Value)
                    kv.Key.mvarWriteEnabled = False
                Next
                For Each obj As DBObject In t.mvarNew
                    If obj.mvarDatabase IsNot Nothing Then obj.mvarDatabase.RemoveObject(obj)
                Next
                Return
            End If
            Dim parent As Transaction = TopTransaction
            If parent IsNot Nothing Then
                ' A nested commit hands its changes to the outer transaction.
                For Each kv As KeyValuePair(Of DBObject, DBObject) In t.mvarSnapshots
                    If Not parent.mvarSnapshots.ContainsKey(kv.Key) AndAlso Not parent.mvarNew.Contains(kv.Key) Then parent.mvarSnapshots(kv.Key) = kv.Value
                Next
                parent.mvarNew.AddRange(t.mvarNew)
                Return
            End If
            For Each obj As DBObject In t.mvarNew : obj.mvarWriteEnabled = False : Next
            For Each obj As DBObject In t.mvarSnapshots.Keys
                obj.mvarWriteEnabled = False
                If Not obj.mvarErased AndAlso obj.mvarDatabase IsNot Nothing Then obj.mvarDatabase.OnObjectModified(obj)
            Next
            ' As the display does, the model space entities that the transaction added or changed are
            ' drawn again (once: what their drawing changes is not drawn in turn).
            If mvarDrawing Then Return
            mvarDrawing = True
            Try
                For Each obj As DBObject In t.mvarNew.Concat(t.mvarSnapshots.Keys).ToList()
                    If TypeOf obj Is Entity AndAlso Not obj.mvarErased AndAlso obj.mvarDatabase IsNot Nothing AndAlso
                       obj.mvarOwnerId = SymbolUtilityServices.GetBlockModelSpaceId(obj.mvarDatabase) Then Call New WorldDraw().Geometry.Draw(obj)
                Next
            Finally
                mvarDrawing = False
            End Try
        End Sub
    End Class

    Public NotInheritable Class HostApplicationServices
        Private Shared mvarWorking As Database
        Private Shared mvarSupportPath As String = "."
        Public Shared Property WorkingDatabase As Database
            Get
                Return mvarWorking
            End Get
            Set(value As Database)
                mvarWorking = value
            End Set
        End Property
        ''' <summary>Host side: folders (";"-separated) searched for support files such as .lin files.</summary>
        Public Shared Property SupportPath As String
            Get
                Return mvarSupportPath
            End Get
            Set(value As String)
                mvarSupportPath = value
            End Set
        End Property
        Friend Shared Function FindFile(ByVal fileName As String) As String
            If IO.File.Exists(fileName) Then Return fileName
            For Each folder As String In mvarSupportPath.Split(";"c)
                Dim p As String = IO.Path.Combine(folder.Trim(), fileName)
                If folder.Trim() <> "" AndAlso IO.File.Exists(p) Then Return p
            Next
            Throw New RtException(ErrorStatus.FileNotFound, "eFileNotFound: " & fileName)
        End Function
    End Class

    Public NotInheritable Class SymbolUtilityServices
        Public Shared Function GetBlockModelSpaceId(ByVal db As Database) As ObjectId
            Return CType(db.BlockTableId.mvarObject, BlockTable).Item(BlockTableRecord.ModelSpace)
        End Function
        Public Shared Function GetBlockPaperSpaceId(ByVal db As Database) As ObjectId
            Return CType(db.BlockTableId.mvarObject, BlockTable).Item(BlockTableRecord.PaperSpace)
        End Function
    End Class

    ''' <summary>Reference edit state; this host never starts one, so there is no origin block.</summary>
    Public Class LongTransaction
        Inherits DBObject
        Friend mvarOrigin As ObjectId
        Public ReadOnly Property OriginBlock As ObjectId
            Get
                Return mvarOrigin
            End Get
        End Property
    End Class

    Friend Class Layout
        Inherits DBObject
        Friend mvarName As String
        Friend mvarBlock As ObjectId
    End Class

    ''' <summary>Layouts of the working database: "Model" (model space) and "Layout1" (paper space).</summary>
    Public Class LayoutManager
        Private Shared mvarCurrent As New LayoutManager()
        Public Shared ReadOnly Property Current As LayoutManager
            Get
                Return mvarCurrent
            End Get
        End Property
        ''' <summary>
        ''' In this stub the setter stores any string and activates nothing. In AutoCAD, setting
        ''' CurrentLayout switches the active layout and rejects a name with no matching layout.
        ''' </summary>
        Public Property CurrentLayout As String = "Model"
        Public Function GetLayoutId(ByVal name As String) As ObjectId
            Dim db As Database = HostApplicationServices.WorkingDatabase
            Dim nod As DBDictionary = CType(db.NamedObjectsDictionaryId.mvarObject, DBDictionary)
            Dim layouts As DBDictionary = CType(nod.GetAt("ACAD_LAYOUT").mvarObject, DBDictionary)
            Return If(layouts.Contains(name), layouts.GetAt(name), ObjectId.Null)
        End Function
    End Class

End Namespace
