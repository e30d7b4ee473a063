' Stand-in for the CAD host's Database and symbol tables (Autodesk.AutoCAD.DatabaseServices):
' block, layer, linetype, regapp, text style and viewport tables, the named objects dictionary,
' handles, events, deep cloning, Wblock/Insert, .lin loading and the text drawing file.
Imports System.Collections.Generic
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports RtException = Autodesk.AutoCAD.Runtime.Exception

Namespace Autodesk.AutoCAD.DatabaseServices

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Friend mvarName As String = ""
        Public Overridable Property Name As String
            Get
                Return mvarName
            End Get
            Set(value As String)
                Dim table As SymbolTable = TryCast(mvarOwnerId.mvarObject, SymbolTable)
                If table IsNot Nothing AndAlso Not String.Equals(value, mvarName, StringComparison.OrdinalIgnoreCase) AndAlso table.Has(value) Then
                    Throw New RtException(ErrorStatus.DuplicateKey, "eDuplicateRecordName")
                End If
                mvarName = value
            End Set
        End Property
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            w.Field("name", mvarName)
            MyBase.WriteFields(w)
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            If key = "name" Then mvarName = value : Return True
            Return MyBase.ReadField(key, value, r)
        End Function
    End Class

    ''' <summary>Records by name (case-insensitive), in the order they were added.</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable
        Friend mvarRecords As New List(Of ObjectId)
        Private Function Find(ByVal name As String) As ObjectId
            For Each id As ObjectId In mvarRecords
                ' Erased records are skipped, so Has and Item ignore them here, whereas in AutoCAD
                ' both can still find an erased record by its name.
                If Not id.IsErased AndAlso String.Equals(CType(id.mvarObject, SymbolTableRecord).mvarName, name, StringComparison.OrdinalIgnoreCase) Then Return id
            Next
            Return ObjectId.Null
        End Function
        Public Function Has(ByVal name As String) As Boolean
            Return Not Find(name).IsNull
        End Function
        Public Function Has(ByVal id As ObjectId) As Boolean
            Return mvarRecords.Contains(id) AndAlso Not id.IsErased
        End Function
        Default Public ReadOnly Property Item(ByVal name As String) As ObjectId
            Get
                Dim id As ObjectId = Find(name)
                If id.IsNull Then Throw New RtException(ErrorStatus.KeyNotFound, "eKeyNotFound: " & name)
                Return id
            End Get
        End Property
        Public Function Add(ByVal record As SymbolTableRecord) As ObjectId
            If mvarDatabase Is Nothing Then Throw New RtException(ErrorStatus.NotApplicable, "eNoDatabase")
            ' This throws with ErrorStatus.DuplicateKey, whereas the library reports a duplicate
            ' name as ErrorStatus.DuplicateRecordName, so code that tests the status sees
            ' different values.
            If Has(record.mvarName) Then Throw New RtException(ErrorStatus.DuplicateKey, "eDuplicateRecordName: " & record.mvarName)
            mvarDatabase.AddObject(record, ObjectId)
            mvarRecords.Add(record.ObjectId)
            Return record.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mvarRecords.FindAll(Function(id) Not id.IsErased).GetEnumerator()
        End Function
        Friend Overrides Sub DeepenCopy()
            MyBase.DeepenCopy()
            mvarRecords = New List(Of ObjectId)(mvarRecords)
        End Sub
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            MyBase.WriteFields(w)
            For Each id As ObjectId In mvarRecords
                If Not id.IsErased Then w.Field("rec", id)
            Next
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            If key = "rec" Then mvarRecords.Add(r.IdOf(value)) : Return True
            Return MyBase.ReadField(key, value, r)
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class
    Public Class LayerTable
        Inherits SymbolTable
    End Class
    Public Class LinetypeTable
        Inherits SymbolTable
    End Class
    Public Class RegAppTable
        Inherits SymbolTable
    End Class
    Public Class TextStyleTable
        Inherits SymbolTable
    End Class
    Public Class ViewportTable
        Inherits SymbolTable
    End Class

    Public Class RegAppTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Private mvarColor As Colors.Color = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 7)
        Private mvarLineWeight As LineWeight = LineWeight.LineWeight025
        Private mvarLinetype As String = "Continuous"
        ''' <summary>
        ''' The library record exposes IsOff, IsFrozen, IsLocked and LinetypeObjectId, but here
        ''' these flags are only kept for the drawing file and the linetype is held as a plain name
        ''' string.
        ''' </summary>
        Private mvarIsOff, mvarIsFrozen, mvarIsLocked As Boolean
        Public Property Color As Colors.Color
            Get
                Return mvarColor
            End Get
            Set(value As Colors.Color)
                mvarColor = value
            End Set
        End Property
        Public Property LineWeight As LineWeight
            Get
                Return mvarLineWeight
            End Get
            Set(value As LineWeight)
                mvarLineWeight = value
            End Set
        End Property
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            MyBase.WriteFields(w)
            w.Field("color", mvarColor.ToString()) : w.Field("lweight", CInt(mvarLineWeight)) : w.Field("linetype", mvarLinetype)
            If mvarIsOff Then w.Field("off", True)
            If mvarIsFrozen Then w.Field("frozen", True)
            If mvarIsLocked Then w.Field("locked", True)
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            Select Case key
                Case "color" : mvarColor = Colors.Color.Parse(value)
                Case "lweight" : mvarLineWeight = CType(CInt(value), LineWeight)
                Case "linetype" : mvarLinetype = value
                Case "off" : mvarIsOff = True
                Case "frozen" : mvarIsFrozen = True
                Case "locked" : mvarIsLocked = True
                Case Else : Return MyBase.ReadField(key, value, r)
            End Select
            Return True
        End Function
    End Class

    Public Class LinetypeTableRecord
        Inherits SymbolTableRecord
        Private mvarDescription As String = ""
        Private mvarPattern As String = ""
        ''' <summary>
        ''' AsciiDescription is Public in the library but Friend here, so code outside this assembly
        ''' cannot read or set it.
        ''' </summary>
        Friend Property AsciiDescription As String
            Get
                Return mvarDescription
            End Get
            Set(value As String)
                mvarDescription = value
            End Set
        End Property
        ''' <summary>The .lin pattern line ("A,.5,-.25").</summary>
        Friend Property Pattern As String
            Get
                Return mvarPattern
            End Get
            Set(value As String)
                mvarPattern = value
            End Set
        End Property
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            MyBase.WriteFields(w)
            w.Field("description", mvarDescription) : w.Field("pattern", mvarPattern)
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            Select Case key
                Case "description" : mvarDescription = value
                Case "pattern" : mvarPattern = value
                Case Else : Return MyBase.ReadField(key, value, r)
            End Select
            Return True
        End Function
    End Class

    Public Class TextStyleTableRecord
        Inherits SymbolTableRecord
        Private mvarFont As New GraphicsInterface.FontDescriptor("txt", False, False, 0, 0)
        Public Property Font As GraphicsInterface.FontDescriptor
            Get
                Return mvarFont
            End Get
            Set(value As GraphicsInterface.FontDescriptor)
                mvarFont = value
            End Set
        End Property
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            MyBase.WriteFields(w)
            w.Field("font", mvarFont.TypeFace)
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            If key = "font" Then mvarFont = New GraphicsInterface.FontDescriptor(value, False, False, 0, 0) : Return True
            Return MyBase.ReadField(key, value, r)
        End Function
    End Class

    Public Class ViewTableRecord
        Inherits SymbolTableRecord
        ''' <summary>
        ''' Width and CenterPoint are public properties of the library's view records, but here they
        ''' are Friend fields with no property.
        ''' </summary>
        Friend mvarHeight As Double = 20
        Friend mvarWidth As Double = 30
        Friend mvarCenter As Point2d
        Public Property Height As Double
            Get
                Return mvarHeight
            End Get
            Set(value As Double)
                mvarHeight = value
            End Set
        End Property
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            MyBase.WriteFields(w)
            w.Field("height", mvarHeight) : w.Field("width", mvarWidth) : w.Field("center", New Point3d(mvarCenter.X, mvarCenter.Y, 0))
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            Select Case key
                Case "height" : mvarHeight = r.Dbl(value)
                Case "width" : mvarWidth = r.Dbl(value)
                Case "center" : Dim p As Point3d = r.Pt(value) : mvarCenter = New Point2d(p.X, p.Y)
                Case Else : Return MyBase.ReadField(key, value, r)
            End Select
            Return True
        End Function
    End Class

    Public Class ViewportTableRecord
        Inherits ViewTableRecord
    End Class

    ''' <summary>A block definition: an ordered list of entities.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable
        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"
        Friend mvarEntities As New List(Of ObjectId)
        Friend mvarDrawOrder As ObjectId
        Friend mvarPending As List(Of Entity)
        Private mvarOrigin As Point3d

        Public Function AppendEntity(ByVal ent As Entity) As ObjectId
            If mvarDatabase Is Nothing Then Throw New RtException(ErrorStatus.NotApplicable, "eNoDatabase")
            If ent.mvarDatabase IsNot Nothing Then Throw New RtException(ErrorStatus.InvalidInput, "eAlreadyInDb")
            mvarDatabase.AddObject(ent, ObjectId)
            mvarEntities.Add(ent.ObjectId)
            If TypeOf ent Is BlockReference Then CType(ent, BlockReference).AddAttributesToDatabase()
            Return ent.ObjectId
        End Function
        Friend Property Origin As Point3d
            Get
                Return mvarOrigin
            End Get
            Set(value As Point3d)
                mvarOrigin = value
            End Set
        End Property
        ''' <summary>Ids of the live entities, in order.</summary>
        Public Function GetEnumerator() As BlockTableRecordEnumerator
            Return New BlockTableRecordEnumerator(mvarEntities.FindAll(Function(id) Not id.IsErased))
        End Function
        Private Function GetEnumeratorO() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
        ''' <summary>Block references (in this database) that use this definition.</summary>
        Public Function GetBlockReferenceIds(ByVal directOnly As Boolean, ByVal forceValidity As Boolean) As ObjectIdCollection
            ' directOnly and forceValidity are ignored, so only direct references are returned,
            ' whereas AutoCAD with directOnly False also returns references nested through other
            ' blocks.
            Dim ids As New ObjectIdCollection()
            If mvarDatabase Is Nothing Then Return ids
            For Each obj As DBObject In mvarDatabase.AllObjects()
                Dim br As BlockReference = TryCast(obj, BlockReference)
                If br IsNot Nothing AndAlso Not br.IsErased AndAlso br.mvarBlock = ObjectId AndAlso Not br.mvarOwnerId.IsNull Then ids.Add(br.ObjectId)
            Next
            Return ids
        End Function
        Public ReadOnly Property DrawOrderTableId As ObjectId
            Get
                If mvarDrawOrder.IsNull AndAlso mvarDatabase IsNot Nothing Then
                    Dim t As New DrawOrderTable()
                    mvarDatabase.AddObject(t, ObjectId)
                    mvarDrawOrder = t.ObjectId
                End If
                Return mvarDrawOrder
            End Get
        End Property
        Friend Overrides Sub DeepenCopy()
            MyBase.DeepenCopy()
            mvarEntities = New List(Of ObjectId)(mvarEntities)
        End Sub
        Friend Overrides Sub WriteFields(ByVal w As DrawingFileWriter)
            MyBase.WriteFields(w)
            If mvarOrigin <> Point3d.Origin Then w.Field("origin", mvarOrigin)
            If Not mvarDrawOrder.IsNull Then w.Field("draworder", mvarDrawOrder)
            For Each id As ObjectId In mvarEntities
                If Not id.IsErased Then w.Field("ent", id)
            Next
        End Sub
        Friend Overrides Function ReadField(ByVal key As String, ByVal value As String, ByVal r As DrawingFileReader) As Boolean
            Select Case key
                Case "origin" : mvarOrigin = r.Pt(value)
                Case "draworder" : mvarDrawOrder = r.IdOf(value)
                Case "ent" : mvarEntities.Add(r.IdOf(value))
                Case Else : Return MyBase.ReadField(key, value, r)
            End Select
            Return True
        End Function
    End Class

    Public Class BlockTableRecordEnumerator
        Inherits ListEnumerator(Of ObjectId)
        Friend Sub New(ByVal ids As List(Of ObjectId))
            MyBase.New(ids)
        End Sub
    End Class

    ''' <summary>
    ''' A drawing held in memory. Objects are found by handle; tables, model space and the named
    ''' objects dictionary are built by New(True, ...) or read by ReadDwgFile.
    ''' </summary>
    Public Class Database
        Implements IDisposable
        Private mvarObjects As New Dictionary(Of Long, DBObject)
        Friend mvarNextHandle As Long = 1
        Private mvarTransactionManager As TransactionManager
        Friend mvarBlockTable, mvarLayerTable, mvarLinetypeTable, mvarRegAppTable, mvarTextStyleTable, mvarViewportTable, mvarNod As ObjectId
        Friend mvarClayer As ObjectId
        Friend mvarCecolor As Colors.Color = Colors.Color.FromColorIndex(Colors.ColorMethod.ByLayer, 256)
        Friend mvarUserr1 As Double
        Friend mvarFileName As String = ""

        Public Event ObjectModified As ObjectEventHandler
        Public Event ObjectOpenedForModify As ObjectEventHandler
        Public Event ObjectErased As ObjectErasedEventHandler
        Public Event BeginDeepCloneTranslation As IdMappingEventHandler

        Public Sub New(ByVal buildDefaultDrawing As Boolean, ByVal noDocument As Boolean)
            mvarTransactionManager = New TransactionManager(Me)
            If buildDefaultDrawing Then BuildDefault()
            ' Unlike the library, whose constructor leaves WorkingDatabase alone, this stub makes
            ' the new database the working one when none is set. Dispose undoes this.
            If HostApplicationServices.WorkingDatabase Is Nothing Then HostApplicationServices.WorkingDatabase = Me
        End Sub

        Friend Sub BuildDefault()
            mvarBlockTable = AddObject(New BlockTable(), ObjectId.Null).ObjectId
            mvarLayerTable = AddObject(New LayerTable(), ObjectId.Null).ObjectId
            mvarLinetypeTable = AddObject(New LinetypeTable(), ObjectId.Null).ObjectId
            mvarRegAppTable = AddObject(New RegAppTable(), ObjectId.Null).ObjectId
            mvarTextStyleTable = AddObject(New TextStyleTable(), ObjectId.Null).ObjectId
            mvarViewportTable = AddObject(New ViewportTable(), ObjectId.Null).ObjectId
            mvarNod = AddObject(New DBDictionary(), ObjectId.Null).ObjectId
            For Each n As String In {"ByBlock", "ByLayer", "Continuous"}
                AddRecord(mvarLinetypeTable, New LinetypeTableRecord(), n)
            Next
            mvarClayer = AddRecord(mvarLayerTable, New LayerTableRecord(), "0")
            AddRecord(mvarRegAppTable, New RegAppTableRecord(), "ACAD")
            AddRecord(mvarTextStyleTable, New TextStyleTableRecord(), "Standard")
            AddRecord(mvarViewportTable, New ViewportTableRecord(), "*Active")
            Dim layouts As New DBDictionary()
            CType(mvarNod.mvarObject, DBDictionary).SetAt("ACAD_LAYOUT", layouts)
            For Each pair As String() In {New String() {BlockTableRecord.ModelSpace, "Model"}, New String() {BlockTableRecord.PaperSpace, "Layout1"}}
                Dim btrId As ObjectId = AddRecord(mvarBlockTable, New BlockTableRecord(), pair(0))
                Dim lay As New Layout()
                lay.mvarName = pair(1) : lay.mvarBlock = btrId
                layouts.SetAt(pair(1), lay)
            Next
        End Sub
        Private Function AddRecord(ByVal tableId As ObjectId, ByVal rec As SymbolTableRecord, ByVal name As String) As ObjectId
            rec.mvarName = name
            Return CType(tableId.mvarObject, SymbolTable).Add(rec)
        End Function

        ''' <summary>Gives obj a handle in this database and sets its owner.</summary>
        Friend Function AddObject(ByVal obj As DBObject, ByVal ownerId As ObjectId) As DBObject
            obj.mvarDatabase = Me
            If obj.mvarHandle = 0 OrElse mvarObjects.ContainsKey(obj.mvarHandle) Then
                obj.mvarHandle = mvarNextHandle
            End If
            mvarNextHandle = Math.Max(mvarNextHandle, obj.mvarHandle + 1)
            obj.mvarOwnerId = ownerId
            mvarObjects(obj.mvarHandle) = obj
            Return obj
        End Function
        ''' <summary>Takes an object (added by an aborted transaction) out of the database again.</summary>
        Friend Sub RemoveObject(ByVal obj As DBObject)
            Dim owner As DBObject = obj.mvarOwnerId.mvarObject
            Dim id As ObjectId = obj.ObjectId
            If TypeOf owner Is BlockTableRecord Then CType(owner, BlockTableRecord).mvarEntities.Remove(id)
            If TypeOf owner Is SymbolTable Then CType(owner, SymbolTable).mvarRecords.Remove(id)
            If TypeOf owner Is DBDictionary Then CType(owner, DBDictionary).mvarEntries.RemoveAll(Function(kv) kv.Value = id)
            mvarObjects.Remove(obj.mvarHandle)
            obj.mvarErased = True
        End Sub
        Friend Function AllObjects() As List(Of DBObject)
            Dim l As New List(Of DBObject)(mvarObjects.Values)
            l.Sort(Function(a, b) a.mvarHandle.CompareTo(b.mvarHandle))
            Return l
        End Function
        Friend Function ObjectByHandle(ByVal h As Long) As DBObject
            Dim obj As DBObject = Nothing
            mvarObjects.TryGetValue(h, obj)
            Return obj
        End Function

        Friend Sub OnObjectModified(ByVal obj As DBObject)
            RaiseEvent ObjectModified(Me, New ObjectEventArgs(obj))
        End Sub
        Friend Sub OnObjectOpenedForModify(ByVal obj As DBObject)
            RaiseEvent ObjectOpenedForModify(Me, New ObjectEventArgs(obj))
        End Sub
        Friend Sub OnObjectErased(ByVal obj As DBObject, ByVal erased As Boolean)
            RaiseEvent ObjectErased(Me, New ObjectErasedEventArgs(obj, erased))
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return mvarTransactionManager
            End Get
        End Property
        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return mvarBlockTable
            End Get
        End Property
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return mvarLayerTable
            End Get
        End Property
        Public ReadOnly Property LinetypeTableId As ObjectId
            Get
                Return mvarLinetypeTable
            End Get
        End Property
        Public ReadOnly Property RegAppTableId As ObjectId
            Get
                Return mvarRegAppTable
            End Get
        End Property
        Public ReadOnly Property TextStyleTableId As ObjectId
            Get
                Return mvarTextStyleTable
            End Get
        End Property
        Public ReadOnly Property ViewportTableId As ObjectId
            Get
                Return mvarViewportTable
            End Get
        End Property
        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
            Get
                Return mvarNod
            End Get
        End Property
        ''' <summary>Model space of this drawing (the only space the host works in).</summary>
        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                ' This is always model space here, whereas in AutoCAD it follows the active space
                ' and can be a paper-space block.
                Return SymbolUtilityServices.GetBlockModelSpaceId(Me)
            End Get
        End Property
        Public Property Clayer As ObjectId
            Get
                Return mvarClayer
            End Get
            Set(value As ObjectId)
                mvarClayer = value
            End Set
        End Property
        Public Property Cecolor As Colors.Color
            Get
                Return mvarCecolor
            End Get
            Set(value As Colors.Color)
                mvarCecolor = value
            End Set
        End Property
        Public Property Userr1 As Double
            Get
                Return mvarUserr1
            End Get
            Set(value As Double)
                mvarUserr1 = value
            End Set
        End Property

        Public Function GetObjectId(ByVal createIfNotFound As Boolean, ByVal objHandle As Handle, ByVal identifier As Integer) As ObjectId
            ' createIfNotFound and identifier are ignored, and an unknown handle gives
            ' ObjectId.Null, whereas AutoCAD with createIfNotFound True returns a new id for the
            ' handle.
            Dim obj As DBObject = ObjectByHandle(objHandle.Value)
            If obj Is Nothing Then Return ObjectId.Null
            Return obj.ObjectId
        End Function

        ''' <summary>Reads a drawing written by SaveAs (the stand-in's text format) into this empty database.</summary>
        Public Sub ReadDwgFile(ByVal fileName As String, ByVal fileSharing As IO.FileShare, ByVal allowCPConversion As Boolean, ByVal password As String)
            If Not IO.File.Exists(fileName) Then Throw New RtException(ErrorStatus.FileNotFound, "eFileNotFound: " & fileName)
            mvarObjects.Clear()
            ' A real DWG file cannot be read here, and fileSharing, allowCPConversion and password
            ' are ignored.
            DrawingFileReader.Read(Me, fileName)
            mvarFileName = fileName
        End Sub
        ''' <summary>Host side: writes the drawing in the stand-in's text format.</summary>
        Public Sub SaveAs(ByVal fileName As String)
            DrawingFileWriter.Write(Me, fileName)
            mvarFileName = fileName
        End Sub

        ''' <summary>Loads a linetype (or all, for "*") from a .lin file found on the support path.</summary>
        Public Sub LoadLineTypeFile(ByVal ltypeName As String, ByVal fileName As String)
            Dim path As String = HostApplicationServices.FindFile(fileName)
            Dim table As LinetypeTable = CType(mvarLinetypeTable.mvarObject, LinetypeTable)
            Dim lines As String() = IO.File.ReadAllLines(path)
            Dim found As Boolean = False
            For i As Integer = 0 To lines.Length - 1
                Dim l As String = lines(i).Trim()
                If Not l.StartsWith("*") Then Continue For
                Dim comma As Integer = l.IndexOf(","c)
                Dim name As String = If(comma < 0, l.Substring(1), l.Substring(1, comma - 1)).Trim()
                If ltypeName <> "*" AndAlso Not String.Equals(name, ltypeName, StringComparison.OrdinalIgnoreCase) Then Continue For
                found = True
                If table.Has(name) Then
                    If ltypeName = "*" Then Continue For
                    ' The library reports these cases as eDuplicateRecordName and
                    ' eUndefinedLineType, but this stub throws ErrorStatus.DuplicateKey and
                    ' KeyNotFound with those names only in the message. It also stores just the
                    ' line after the header as the pattern.
                    Throw New RtException(ErrorStatus.DuplicateKey, "eDuplicateRecordName: " & name)
                End If
                Dim rec As New LinetypeTableRecord()
                rec.mvarName = name
                rec.AsciiDescription = If(comma < 0, "", l.Substring(comma + 1))
                If i + 1 < lines.Length Then rec.Pattern = lines(i + 1).Trim()
                table.Add(rec)
            Next
            If Not found Then Throw New RtException(ErrorStatus.KeyNotFound, "eUndefinedLineType: " & ltypeName)
        End Sub

        ''' <summary>
        ''' Copies the objects to owner (a block of this or another database), with their extension
        ''' dictionaries and, across databases, the layers and blocks they use; fills mapping and
        ''' raises BeginDeepCloneTranslation.
        ''' </summary>
        Public Sub DeepCloneObjects(ByVal ids As ObjectIdCollection, ByVal ownerId As ObjectId, ByVal mapping As IdMapping, ByVal deferXlation As Boolean)
            mapping.mvarOriginal = Me
            mapping.mvarDestination = ownerId.Database
            ' The library's DeepCloneObjects works within one database, and crossing databases
            ' needs WblockCloneObjects. This stub also clones into another database's block and
            ' adds the missing layers, linetypes, regapps and blocks there. deferXlation is
            ' ignored.
            Dim owner As BlockTableRecord = CType(ownerId.mvarObject, BlockTableRecord)
            For Each id As ObjectId In ids
                Dim ent As Entity = TryCast(id.mvarObject, Entity)
                If ent Is Nothing OrElse ent.IsErased Then Continue For
                Dim copy As Entity = CloneInto(ent, owner.mvarDatabase, mapping)
                owner.AppendEntity(copy)
                mapping.Add(New IdPair(id, copy.ObjectId, True))
                CloneOwned(ent, copy, mapping)
            Next
            RaiseEvent BeginDeepCloneTranslation(Me, New IdMappingEventArgs(mapping))
        End Sub
        ''' <summary>A database-free copy of ent whose layer and block references suit target.</summary>
        Friend Function CloneInto(ByVal ent As Entity, ByVal target As Database, ByVal mapping As IdMapping) As Entity
            Dim copy As Entity = CType(ent.Clone(), Entity)
            If target Is Me Then Return copy
            copy.mvarLayer = ent.mvarLayer
            target.EnsureRecord(target.mvarLayerTable, CType(mvarLayerTable.mvarObject, LayerTable), ent.Layer)
            If ent.mvarLinetype <> "" Then target.EnsureRecord(target.mvarLinetypeTable, CType(mvarLinetypeTable.mvarObject, LinetypeTable), ent.mvarLinetype)
            For Each app As KeyValuePair(Of String, List(Of TypedValue)) In ent.mvarXData
                target.EnsureRecord(target.mvarRegAppTable, CType(mvarRegAppTable.mvarObject, RegAppTable), app.Key)
            Next
            Dim br As BlockReference = TryCast(copy, BlockReference)
            If br IsNot Nothing Then br.mvarBlock = CopyBlock(CType(br.mvarBlock.mvarObject, BlockTableRecord), target, mapping)
            Return copy
        End Function
        Private Sub EnsureRecord(ByVal tableId As ObjectId, ByVal source As SymbolTable, ByVal name As String)
            Dim table As SymbolTable = CType(tableId.mvarObject, SymbolTable)
            If table.Has(name) Then Return
            Dim rec As SymbolTableRecord
            If source.Has(name) Then
                rec = CType(source.Item(name).mvarObject.Clone(), SymbolTableRecord)
            Else
                rec = CType(Activator.CreateInstance(GetType(RegAppTableRecord).Assembly.GetType(source.GetType().FullName & "Record")), SymbolTableRecord)
                rec.mvarName = name
            End If
            table.Add(rec)
        End Sub
        ''' <summary>The block of target with btr's name, copied there (with its entities) when missing.</summary>
        Private Function CopyBlock(ByVal btr As BlockTableRecord, ByVal target As Database, ByVal mapping As IdMapping) As ObjectId
            Dim bt As BlockTable = CType(target.mvarBlockTable.mvarObject, BlockTable)
            If bt.Has(btr.Name) Then Return bt.Item(btr.Name)
            Dim newBtr As BlockTableRecord = CopyBlockContents(btr, target, mapping)
            newBtr.mvarName = btr.Name
            bt.Add(newBtr)
            target.AppendPending(newBtr)
            Return newBtr.ObjectId
        End Function
        Private Function CopyBlockContents(ByVal source As BlockTableRecord, ByVal target As Database, ByVal mapping As IdMapping) As BlockTableRecord
            Dim newBtr As New BlockTableRecord()
            newBtr.Origin = source.Origin
            Dim pending As New List(Of Entity)
            For Each id As ObjectId In source
                pending.Add(CloneInto(CType(id.mvarObject, Entity), target, mapping))
            Next
            ' The entities join once the block itself is in the database (done by the caller).
            newBtr.mvarPending = pending
            Return newBtr
        End Function
        Friend Sub AppendPending(ByVal btr As BlockTableRecord)
            If btr.mvarPending Is Nothing Then Return
            For Each e As Entity In btr.mvarPending : btr.AppendEntity(e) : Next
            btr.mvarPending = Nothing
        End Sub
        ''' <summary>Copies the extension dictionary (and its xrecords) and attributes of source to copy.</summary>
        Private Sub CloneOwned(ByVal source As DBObject, ByVal copy As DBObject, ByVal mapping As IdMapping)
            If Not source.mvarExtDict.IsNull AndAlso Not source.mvarExtDict.IsErased Then
                copy.CreateExtensionDictionary()
                mapping.Add(New IdPair(source.mvarExtDict, copy.mvarExtDict, True))
                Dim srcDict As DBDictionary = CType(source.mvarExtDict.mvarObject, DBDictionary)
                Dim dstDict As DBDictionary = CType(copy.mvarExtDict.mvarObject, DBDictionary)
                For Each e As DBDictionaryEntry In srcDict
                    Dim item As DBObject = CType(e.Value.mvarObject.Clone(), DBObject)
                    dstDict.SetAt(e.Key, item)
                    mapping.Add(New IdPair(e.Value, item.ObjectId, True))
                    CloneOwned(e.Value.mvarObject, item, mapping)
                Next
            End If
            If TypeOf source Is BlockReference Then
                Dim srcAtts As AttributeCollection = CType(source, BlockReference).AttributeCollection
                Dim dstAtts As AttributeCollection = CType(copy, BlockReference).AttributeCollection
                For i As Integer = 0 To Math.Min(srcAtts.Count, dstAtts.Count) - 1
                    mapping.Add(New IdPair(srcAtts(i), dstAtts(i), True))
                    CloneOwned(srcAtts(i).mvarObject, dstAtts(i).mvarObject, mapping)
                Next
            End If
        End Sub

        ''' <summary>A new database whose model space holds copies of the block's entities.</summary>
        Public Function Wblock(ByVal blockId As ObjectId) As Database
            Dim db As New Database(True, True)
            Dim ms As BlockTableRecord = CType(db.CurrentSpaceId.mvarObject, BlockTableRecord)
            Dim mapping As New IdMapping()
            For Each id As ObjectId In CType(blockId.mvarObject, BlockTableRecord)
                Dim copy As Entity = CloneInto(CType(id.mvarObject, Entity), db, mapping)
                ms.AppendEntity(copy)
                CloneOwned(id.mvarObject, copy, mapping)
            Next
            Return db
        End Function
        ''' <summary>Adds a new block (an anonymous name when blockName is empty) holding source's model space.</summary>
        Public Function Insert(ByVal blockName As String, ByVal source As Database, ByVal preserveSourceDatabase As Boolean) As ObjectId
            Dim mapping As New IdMapping()
            Dim srcMs As BlockTableRecord = CType(source.CurrentSpaceId.mvarObject, BlockTableRecord)
            Dim btr As BlockTableRecord = source.CopyBlockContents(srcMs, Me, mapping)
            ' preserveSourceDatabase is ignored, because the source is only read and stays usable
            ' whatever is passed.
            btr.mvarName = If(String.IsNullOrEmpty(blockName), "*U" & mvarNextHandle.ToString(), blockName)
            Dim id As ObjectId = CType(mvarBlockTable.mvarObject, BlockTable).Add(btr)
            AppendPending(btr)
            Return id
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Dispose only clears the working-database link that New may have set. No native
            ' resources are released, unlike the library.
            If HostApplicationServices.WorkingDatabase Is Me Then HostApplicationServices.WorkingDatabase = Nothing
        End Sub
    End Class

End Namespace
