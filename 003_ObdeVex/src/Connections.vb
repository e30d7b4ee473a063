' Keeps an in-memory index of the drawing's connection polylines, keyed by ObjectId, as Connection
' objects, and passes each symbol entity found to UpdateSymbolData. A read pass clears both
' dictionaries and fills them from model space, from a given ID list, or from the block being
' edited in place. While it fills them, it erases entities that IsValidConDot accepts, descends
' into subsystem block references, and tags each Connection with ReadConnectionType.
' UpdateConnectionInfo must run after a fill, because it walks the dictionary just built and calls
' GetConnectionInfo on each polyline. SaveConnections then writes every Connection back with the
' ConnectorSize offset, and ClearSavedConnectionData reworks the same polylines and erases the
' dots again.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports HyDrawCAD2024_Utility
Imports HyDrawCAD_InsertSymbol
Imports System.Math
Imports Autodesk.AutoCAD.Runtime


Partial Public Class Connections
    ''' <summary>
    ''' Holds connection polylines keyed by their ObjectId. Keys come from model space, from a
    ''' caller's ID list, or from entities inside subsystem and ref-edit block definitions.
    ''' </summary>
    Dim ConnectionsCollection As Dictionary(Of ObjectId, Connection)
    ''' <summary>
    ''' Checked before each UpdateSymbolData call, so each symbol ObjectId is passed at most once
    ''' per read.
    ''' </summary>
    Dim SymbolsCollection As Dictionary(Of ObjectId, SymbolData)

    Dim ModifiedConnectionsCollection As ObjectIdCollection
    Dim acDocument As Document
    ''' <summary>
    ''' The initializers hold the imperial (inch) values, and the constructor replaces them for
    ''' metric drawings.
    ''' </summary>
    Dim SpaceBetweenLines As Double = 0.1
    Dim mavarRecordModification As Boolean = False
    Dim Clearance As Double = 0.0787
    Dim ConnectionClearance As Double = 0.1574
    Dim SymbolClearance As Double = 0.0787
    Dim StartPointAlignment As String = String.Empty
    Dim StartPointName As String = String.Empty
    Dim StartPointHandle As String = String.Empty
    Dim EndPointAlignment As String = String.Empty
    Dim EndPointHandle As String = String.Empty
    Dim EndPointName As String = String.Empty
    Dim ObjSettingsutility As Settings = Nothing
    Dim objsetting As Settings = Nothing
    Dim objutility As CUtility = Nothing
    Dim objhydrawunits As HyDrawUnits = Nothing
    Dim objsymbolprop As SymbolProperty = Nothing
    Dim objconnprop As ConnectionProperties = Nothing
    Private DistanceBetweenLines As Double = 0.1

    ''' <summary>
    ''' Reads the drawing's saved settings once and builds the helpers that the populate passes use
    ''' for symbol and subsystem checks. It then picks unit-dependent spacing and clearances.
    ''' </summary>
    Sub New(ByVal Doc As Document)

        acDocument = Doc

        ConnectionsCollection = New Dictionary(Of ObjectId, ObdeVex.Connection)
        SymbolsCollection = New Dictionary(Of ObjectId, SymbolData)

        ObjSettingsutility = CUtility.ReadData(acDocument)
        objsetting = New Settings
        objutility = New CUtility

        objhydrawunits = New HyDrawUnits(acDocument, False)
        objsymbolprop = New SymbolProperty(acDocument, objutility, ObjSettingsutility, objhydrawunits)

        ' The metric values are the inch values times 25.4, rounded: 0.1 in gives 2.5 mm, 0.0787
        ' in gives 2 mm, 0.1574 in gives 4 mm and 0.0683 in gives about 1.737 mm.
        ' ConnectionClearance is only set on the metric branch, so imperial keeps its initializer
        ' of 0.1574.
        If ObjSettingsutility.DrawingUnit = Settings.EnumUnitType.Imperial Then
            SpaceBetweenLines = 0.1
            DistanceBetweenLines = ObjSettingsutility.DistanceBwLinesIN
            Clearance = 0.0787
            SymbolClearance = 0.0683
        Else
            SpaceBetweenLines = 2.5
            DistanceBetweenLines = ObjSettingsutility.DistanceBwLinesMM
            Clearance = 2
            ConnectionClearance = 4
            SymbolClearance = 1.737
        End If
    End Sub
    ''' <summary>
    ''' Adds one polyline by ID with caller-supplied end points. If the ID is already present,
    ''' nothing is added and the existing entry is kept. The connection type is read through a short
    ''' transaction of its own, so this can be called outside any read pass.
    ''' </summary>
    Public Sub AddConnection(ByVal ID As ObjectId, ByVal SartPoint As Point3d, ByVal EndPoint As Point3d)
        Dim ConnectionItem As New Connection(acDocument, SartPoint, EndPoint)
        ConnectionItem.ObjectId = ID
        If (ConnectionsCollection.ContainsKey(ID) = False) Then
            Using acTrans As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
                ConnectionItem.ConnectionType = ReadConnectionType(acTrans, acTrans.GetObject(ID, OpenMode.ForRead))
            End Using
            ConnectionsCollection.Add(ID, ConnectionItem)
        End If
    End Sub
    ''' <summary>
    ''' The line's own connection type, read from its stored internal properties, or an empty string
    ''' when it has none.
    ''' </summary>
    Private Function ReadConnectionType(ByVal acTrans As Transaction, ByVal acPline As Entity) As String
        Dim oConnection As New HyDrawSystem.Connection
        If objconnprop Is Nothing Then objconnprop = New ConnectionProperties(acDocument)
        objconnprop.ReadConnectionModelProperties(acTrans, acPline, oConnection)
        Dim oProps As HyDrawSystem.InternalProps = oConnection.InternalProperties
        If Not oProps.PropertyExists("ConnectionType") Then Return String.Empty
        ' As the labels read it: the ConnectorType when the ConnectionType is blank.
        If oProps("ConnectionType").Value.Trim = "" AndAlso oProps.PropertyExists("ConnectorType") Then Return oProps("ConnectorType").Value
        Return oProps("ConnectionType").Value
    End Function
    ''' <summary>
    ''' Returns the dictionary's live value view, so it reflects later reads, adds and clears
    ''' without a fresh call.
    ''' </summary>
    Public ReadOnly Property Connections() As Dictionary(Of ObjectId, Connection).ValueCollection
        Get
            Return ConnectionsCollection.Values
        End Get
    End Property
    ''' <summary>
    ''' Hands out the same dictionary instance, so adds or removals made by a caller change this
    ''' object's state directly.
    ''' </summary>
    Public ReadOnly Property GetConnectionsCollection() As Dictionary(Of ObjectId, Connection)
        Get
            Return ConnectionsCollection
        End Get
    End Property
    ''' <summary>
    ''' The getter throws KeyNotFoundException for an ID that was never read. The setter adds the ID
    ''' or replaces its entry.
    ''' </summary>
    Default Public Property Item(ByVal ID As ObjectId) As Connection
        Get
            Return ConnectionsCollection.Item(ID)
        End Get
        Set(ByVal value As Connection)
            ConnectionsCollection.Item(ID) = value
        End Set
    End Property

    Public ReadOnly Property Contains(ByVal ID As ObjectId) As Boolean
        Get
            If (ConnectionsCollection.ContainsKey(ID) = True) Then
                Return True
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds both dictionaries from only the given IDs. Unlike the model-space read, this path
    ''' erases no dots, calls no RemoveArcsFromPolyLine and does not descend into subsystems.
    ''' </summary>
    Public Sub ReadConnections(ByVal ConnectionsAndSymbolsID As ObjectIdCollection)
        ConnectionsCollection.Clear()
        SymbolsCollection.Clear()
       
        PopulateConnectionsAndSymbols(ConnectionsAndSymbolsID)

        UpdateConnectionInfo()

    End Sub

    ''' <summary>
    ''' Writes every Connection back inside one transaction under a document lock.
    ''' ObjSettingsutility is reloaded if it is Nothing, so the offset always comes from current
    ''' settings.
    ''' </summary>
    Public Sub SaveConnections()
        If ObjSettingsutility Is Nothing Then
            ObjSettingsutility = CUtility.ReadData(acDocument)
        End If
        ' The same ConnectorSize offset is passed to every connection.
        Dim Offset As Double = ObjSettingsutility.ConnectorSize
        Dim lockObj As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)
        Using lockObj
            Using acTrans As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
                Try
                    Dim DictionaryEntry As System.Collections.Generic.Dictionary(Of ObjectId, Connection).Enumerator = ConnectionsCollection.GetEnumerator()
                    While (DictionaryEntry.MoveNext())
                        DictionaryEntry.Current.Value.SaveConnection(acTrans, Offset)
                    End While
                    ' Commit only happens after every SaveConnection call returns. One exception
                    ' sends control to Abort, so none of the saves in this pass are committed.
                    acTrans.Commit()
                Catch
                    acTrans.Abort()
                End Try
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Calls RemoveArcsFromPolyLine on every indexed polyline and then erases connection dots, all
    ''' in one transaction, so the two steps commit or abort together.
    ''' </summary>
    Public Sub ClearSavedConnectionData()
        Using acTrans As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
            Try
                Dim DictionaryEntry As System.Collections.Generic.Dictionary(Of ObjectId, Connection).Enumerator = ConnectionsCollection.GetEnumerator()
                While (DictionaryEntry.MoveNext())
                    Dim KeyValuePair As System.Collections.Generic.KeyValuePair(Of ObjectId, Connection) = DictionaryEntry.Current
                    ' Keys may point to polylines erased since the read, and those are skipped
                    ' rather than opened.
                    If (Not KeyValuePair.Key.IsErased) Then
                        ' Failures on one polyline, such as an ID that is not a Polyline, are
                        ' swallowed so the remaining entries are still processed.
                        Try

                            Dim ConnectorPolyLine As Polyline = DirectCast(acTrans.GetObject(KeyValuePair.Key, OpenMode.ForWrite), Polyline)
                            RemoveArcsFromPolyLine(ConnectorPolyLine)
                            ConnectorPolyLine.RecordGraphicsModified(False)
                            ConnectorPolyLine.DowngradeOpen()
                            ConnectorPolyLine.Dispose()

                        Catch
                        End Try
                          
                    End If
                End While
                ' Passes this transaction in, so the dot erasures are committed only together with
                ' the polyline changes above.
                EraseConnectionDots(acTrans)
                acTrans.Commit()
            Catch
                acTrans.Abort()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Stand-alone form: wraps the transaction-taking overload in its own transaction and commits
    ''' it only if no exception escapes.
    ''' </summary>
    Public Sub EraseConnectionDots()
        Using acTrans As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
            Try
                EraseConnectionDots(acTrans)
                acTrans.Commit()
            Catch
                acTrans.Abort()
            End Try
        End Using
    End Sub


    ''' <summary>
    ''' Scans model space and erases each entity that IsValidConDot accepts. Erasures become
    ''' permanent only when the caller commits acTrans. Failures on one entity are ignored and the
    ''' scan continues; a failure outside the loop is ignored as well.
    ''' </summary>
    Public Sub EraseConnectionDots(ByVal acTrans As OpenCloseTransaction)
        Try
            Dim acBlkTbl As BlockTable = acTrans.GetObject(acDocument.Database.BlockTableId, OpenMode.ForRead)
            Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForRead)
            Dim ModelSpaceIterator As BlockTableRecordEnumerator = acBlkTblRec.GetEnumerator()
            While (ModelSpaceIterator.MoveNext())
                If (Not ModelSpaceIterator.Current.IsNull) Then
                    Try
                        Dim acDbObject As DBObject = acTrans.GetObject(ModelSpaceIterator.Current, OpenMode.ForRead)
                        ' Entities are opened for read and upgraded only when they are to be
                        ' erased, so the rest of model space is never opened for write.
                        If (IsValidConDot(acDbObject, acTrans)) Then
                            acDbObject.UpgradeOpen()
                            acDbObject.Erase()
                        End If
                        acDbObject.Dispose()
                    Catch
                    End Try
                End If
            End While
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Full rebuild from model space: clearing first keeps the populate pass's Add calls from
    ''' meeting keys left over from an earlier read.
    ''' </summary>
    Public Sub ReadConnections()
        ConnectionsCollection.Clear()
        SymbolsCollection.Clear()
        PopulateConnectionsAndSymbols()
        UpdateConnectionInfo()
    End Sub
    ''' <summary>
    ''' Does nothing outside reference editing. It does not clear the dictionaries first, so entries
    ''' from earlier reads stay and are included in UpdateConnectionInfo.
    ''' </summary>
    Public Sub ReadConnectionsInRefEdit()
        If (IsRefEditMode(acDocument) = True) Then
            PopulateConnectionandSymbolsInRefEdit()
            UpdateConnectionInfo()
        End If
    End Sub
    ''' <summary>
    ''' Calls GetConnectionInfo once for each indexed polyline. Each call gets a fresh, empty
    ''' branch-point collection, and that collection is discarded afterwards.
    ''' </summary>
    Public Sub UpdateConnectionInfo()
        Using acTrans As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
            Try

                'Create a new List with all the Connection Object Ids
                Dim ConnectionObjectIdList As New ObjectIdCollection()
                ' The keys are copied out first, so GetConnectionInfo may change
                ' ConnectionsCollection without breaking this loop. Changing a Dictionary while
                ' enumerating it would throw.
                Dim ConnectionsCollectionEnumerator As System.Collections.Generic.Dictionary(Of ObjectId, Connection).Enumerator = ConnectionsCollection.GetEnumerator()
                Do While (ConnectionsCollectionEnumerator.MoveNext())
                    ConnectionObjectIdList.Add(ConnectionsCollectionEnumerator.Current.Key)
                Loop

                'iterate through the List Updating the Connection Info
                For Each ObjID As ObjectId In ConnectionObjectIdList
                    ' An ID that does not open as a Polyline makes DirectCast throw, which ends
                    ' the whole pass through Abort.
                    Dim acPline As Polyline = DirectCast(acTrans.GetObject(ObjID, OpenMode.ForRead), Polyline)
                    Dim BranchPoints As New Point3dCollection()
                    GetConnectionInfo(acPline, BranchPoints)
                    acPline.Dispose()
                Next
                acTrans.Commit()
            Catch
                acTrans.Abort()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Fills the dictionaries from a caller's ID list only, with no model-space scan. Polylines are
    ''' checked with IsValidConnection and other objects with IsValidSymbol.
    ''' </summary>
    Public Overloads Sub PopulateConnectionsAndSymbols(ByVal ConnectionsAndSymbolsID As ObjectIdCollection)

        Using acTrans As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
            Try
                If objsymbolprop Is Nothing Then
                    objsymbolprop = New SymbolProperty(acDocument, objutility, ObjSettingsutility, objhydrawunits)
                End If

                For Each acObjID As ObjectId In ConnectionsAndSymbolsID
                    ' Skips IDs that are erased directly or through an erased owner.
                    If acObjID.IsErased = False And acObjID.IsEffectivelyErased = False Then
                        Dim acEntity As DBObject = acTrans.GetObject(acObjID, OpenMode.ForRead)
                        If (TypeOf acEntity Is Polyline) Then
                            If (PublicFunctions.IsValidConnection(acEntity)) Then
                                Dim CurrentPline As Polyline = acEntity
                                Dim ConnectionItem As New Connection(acDocument, CurrentPline.StartPoint, CurrentPline.EndPoint)
                                ConnectionItem.ObjectId = acEntity.ObjectId
                                ConnectionItem.ConnectionType = ReadConnectionType(acTrans, CurrentPline)
                                ' Add throws for an ID already in the dictionary. A repeated ID in
                                ' the input therefore ends the loop through the outer Catch, and
                                ' nothing read so far is committed.
                                ConnectionsCollection.Add(acEntity.ObjectId, ConnectionItem)
                            End If
                        ElseIf objsymbolprop.IsValidSymbol(acEntity) Then
                            If (SymbolsCollection.ContainsKey(acEntity.ObjectId) = False) Then
                                UpdateSymbolData(acEntity)
                            End If
                        End If
                        acEntity.Dispose()
                    End If
                Next
                acTrans.Commit()
            Catch
                acTrans.Abort()
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Indexes the connection polylines inside a subsystem block definition, mapping their end
    ''' points into the space that holds the reference. It recurses into nested subsystems. Any
    ''' exception leaves the transaction uncommitted, so the Using disposal aborts every change made
    ''' in this call.
    ''' </summary>
    Private Sub RegenConnectionDotForSubsystem(ByVal Subsystemblkref As BlockReference, ByVal IsSecondlvlSubsystem As Boolean, _
     Optional ByVal Secondlevlsubsystem As BlockReference = Nothing)
        Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
            Try
                Dim Mdlblk As BlockTableRecord = acTrans.GetObject(Subsystemblkref.BlockTableRecord, OpenMode.ForRead)
                Dim mdlblkitr As BlockTableRecordEnumerator = Mdlblk.GetEnumerator()
                While (mdlblkitr.MoveNext())
                    If (Not mdlblkitr.Current.IsNull) Then
                        Dim acEntity As DBObject = acTrans.GetObject(mdlblkitr.Current, OpenMode.ForRead)
                        If (TypeOf acEntity Is Polyline) Then
                            If (PublicFunctions.IsValidConnection(acEntity)) Then
                                Dim CurrentPline As Polyline = acEntity
                                ' The points go from block-definition coordinates into the
                                ' parent's coordinates. For example, with an unrotated, unscaled
                                ' reference inserted at (100,50), the start point (1,2) becomes
                                ' (101,52).
                                Dim spt As Point3d = CurrentPline.StartPoint.TransformBy(Subsystemblkref.BlockTransform)
                                Dim ept As Point3d = CurrentPline.EndPoint.TransformBy(Subsystemblkref.BlockTransform)
                                ' For a nested subsystem, the parent reference's transform is
                                ' applied next. A child inserted at (10,0) inside a parent at
                                ' (100,50) maps (1,2) to (11,2) and then to (111,52).
                                If (IsSecondlvlSubsystem = True) Then
                                    spt = spt.TransformBy(Secondlevlsubsystem.BlockTransform)
                                    ept = ept.TransformBy(Secondlevlsubsystem.BlockTransform)
                                End If
                                Dim ConnectionItem As New Connection(acDocument, spt, ept)
                                ConnectionItem.ObjectId = acEntity.ObjectId
                                ConnectionItem.ConnectionType = ReadConnectionType(acTrans, CurrentPline)
                                ' A second reference to the same subsystem block holds the same
                                ' polylines, which are already listed.
                                If Not ConnectionsCollection.ContainsKey(acEntity.ObjectId) Then ConnectionsCollection.Add(acEntity.ObjectId, ConnectionItem)
                                ' RemoveArcsFromPolyLine still runs for a polyline already listed
                                ' by an earlier reference to the same block.
                                acEntity.UpgradeOpen()
                                RemoveArcsFromPolyLine(CurrentPline)
                                CurrentPline.RecordGraphicsModified(True)
                                acEntity.DowngradeOpen()
                            End If
                        ElseIf (objsymbolprop.IsValidSubSystem(acEntity)) Then
                            If (TypeOf acEntity Is BlockReference) Then
                                Dim ChildSubSystemBlkRef As BlockReference = acEntity
                                ' The current reference is passed as the outer reference, so the
                                ' child's points get the child transform first and then this
                                ' reference's transform.
                                RegenConnectionDotForSubsystem(ChildSubSystemBlkRef, True, Subsystemblkref)
                                ChildSubSystemBlkRef.UpgradeOpen()
                                ChildSubSystemBlkRef.RecordGraphicsModified(True)
                                ChildSubSystemBlkRef.DowngradeOpen()
                            End If
                        End If
                        acEntity.Dispose()
                    End If
                End While
                acTrans.Commit()
            Catch ex As System.Exception
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Full model-space read under a document lock. Each entity is tested in a fixed order:
    ''' connection dot, then connection polyline, then subsystem reference, then symbol. The first
    ''' match decides the entity's handling, so a dot is always erased and never indexed.
    ''' </summary>
    Public Overloads Sub PopulateConnectionsAndSymbols()

        ' Falls back to the active document when none is held.
        If acDocument Is Nothing Then
            acDocument = Application.DocumentManager.MdiActiveDocument
        End If
        ' The write lock is needed because dots are erased and polylines are modified during what
        ' is otherwise a read.
        Dim lockObj As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, "ReadConnection", "Read Connection", False)
        Using lockObj
            Using acTrans As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
                Try
                    If objsymbolprop Is Nothing Then
                        objsymbolprop = New SymbolProperty(acDocument, objutility, ObjSettingsutility, objhydrawunits)
                    End If
                    Dim acBlkTbl As BlockTable = acTrans.GetObject(acDocument.Database.BlockTableId, OpenMode.ForRead)
                    Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForRead)
                    Dim ModelSpaceIterator As BlockTableRecordEnumerator = acBlkTblRec.GetEnumerator()

                    'iterate through objects in Model Space
                    While (ModelSpaceIterator.MoveNext())
                        Try
                            If (Not ModelSpaceIterator.Current.IsNull) Then
                                Dim acEntity As DBObject = acTrans.GetObject(ModelSpaceIterator.Current, OpenMode.ForRead)
                                If (IsValidConDot(acEntity, acTrans)) Then
                                    acEntity.UpgradeOpen()
                                    acEntity.Erase()
                                ElseIf (TypeOf acEntity Is Polyline) Then
                                    If (PublicFunctions.IsValidConnection(acEntity)) Then
                                        Dim CurrentPline As Polyline = acEntity
                                        Dim ConnectionItem As New Connection(acDocument, CurrentPline.StartPoint, CurrentPline.EndPoint)
                                        ConnectionItem.ObjectId = acEntity.ObjectId
                                        ConnectionItem.ConnectionType = ReadConnectionType(acTrans, CurrentPline)
                                        ' Add throws if the ID is already indexed. The per-entity
                                        ' Catch below reports the error, and that polyline is
                                        ' skipped before RemoveArcsFromPolyLine runs.
                                        ConnectionsCollection.Add(acEntity.ObjectId, ConnectionItem)
                                        acEntity.UpgradeOpen()
                                        RemoveArcsFromPolyLine(CurrentPline)
                                        CurrentPline.RecordGraphicsModified(True)
                                        acEntity.DowngradeOpen()
                                    End If
                                  
                                ElseIf TypeOf acEntity Is BlockReference AndAlso objsymbolprop.IsValidSubSystem(acEntity) Then
                                    Dim CurrentSubsystem As BlockReference = acEntity
                                    RegenConnectionDotForSubsystem(CurrentSubsystem, False)
                                    acEntity.UpgradeOpen()
                                    acEntity.RecordGraphicsModified(True)
                                    acEntity.DowngradeOpen()
                                ElseIf (objsymbolprop.IsValidSymbol(acEntity)) Then
                                    If (SymbolsCollection.ContainsKey(acEntity.ObjectId) = False) Then

                                        UpdateSymbolData(acEntity)
                                    End If
                                End If
                                acEntity.Dispose()
                            End If
                        Catch ex As System.Exception
                            acDocument.Editor.WriteMessage(ex.Message)
                        End Try
                    End While

                    acTrans.Commit()
                Catch
                    acTrans.Abort()
                End Try
            End Using
        End Using

    End Sub
    ''' <summary>
    ''' Reads connections and symbols from the block definition being edited in place. Each entity
    ''' is moved temporarily by the reference's transform, so end points and symbol data are taken
    ''' in drawing coordinates.
    ''' </summary>
    Public Overloads Sub PopulateConnectionandSymbolsInRefEdit()

        If acDocument Is Nothing Then
            acDocument = Application.DocumentManager.MdiActiveDocument
        End If
        ' ObjectId.Null here means no in-place edit is active, and the pass then commits an empty
        ' transaction.
        Dim LongTrans As ObjectId = Application.LongTransactionManager.CurrentLongTransactionFor(acDocument)
        Dim lockObj As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, "ReadConnection", "Read Connection", False)
        Using lockObj
            ' A regular Transaction is used because ObjectId.GetObject below opens objects through
            ' the top transaction, which an open-close transaction does not provide.
            Dim acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
            Using acTrans
                Try
                    If Not LongTrans = ObjectId.Null Then
                        If objsymbolprop Is Nothing Then
                            objsymbolprop = New SymbolProperty(acDocument, objutility, ObjSettingsutility, objhydrawunits)
                        End If
                        Dim LTs As LongTransaction = LongTrans.GetObject(OpenMode.ForWrite, False)
                        Dim OriginBlockId As ObjectId = LTs.OriginBlock
                        Dim Mdlblk As BlockTableRecord = OriginBlockId.GetObject(OpenMode.ForRead, False)
                        Dim mdlblkitr As BlockTableRecordEnumerator = Mdlblk.GetEnumerator
                        ' Only the first direct reference to the edited block is used. Its
                        ' transform maps every entity, and a block with no references makes
                        ' Item(0) throw, which ends in Abort.
                        Dim ObjIDCol As ObjectIdCollection = Mdlblk.GetBlockReferenceIds(True, False)
                        Dim Obj As ObjectId = ObjIDCol.Item(0)
                        Dim OrginEntity As BlockReference = acTrans.GetObject(Obj, OpenMode.ForRead)

                        While (mdlblkitr.MoveNext())

                            Try
                                If (Not mdlblkitr.Current.IsNull) Then
                                    Dim acEntity As DBObject = acTrans.GetObject(mdlblkitr.Current, OpenMode.ForRead)
                                    If (IsValidConDot(acEntity, acTrans)) Then
                                        acEntity.UpgradeOpen()
                                        acEntity.Erase()

                                    ElseIf (TypeOf acEntity Is Polyline) Then
                                        If (PublicFunctions.IsValidConnection(acEntity)) Then

                                            Dim acPline As Polyline = acEntity
                                            ' The polyline is opened for write and moved by the
                                            ' reference transform before its end points are read.
                                            ' That way the Connection gets the transformed points,
                                            ' and the entity is then moved back to where it was.
                                            acPline.UpgradeOpen()
                                            acPline.TransformBy(OrginEntity.BlockTransform)
                                            'Adding connection dots
                                            Dim ConnectionItem As New Connection(acDocument, acPline.StartPoint, acPline.EndPoint)
                                            acPline.TransformBy(OrginEntity.BlockTransform.Inverse())
                                            ConnectionItem.ObjectId = acPline.ObjectId
                                            ConnectionItem.ConnectionType = ReadConnectionType(acTrans, acPline)
                                            ConnectionsCollection.Add(acPline.ObjectId, ConnectionItem)
                                            RemoveArcsFromPolyLine(acPline)
                                            acPline.RecordGraphicsModified(True)
                                            acPline.DowngradeOpen()
                                        End If
                                       
                                    ElseIf (objsymbolprop.IsValidSymbol(acEntity)) Then
                                        If (SymbolsCollection.ContainsKey(acEntity.ObjectId) = False) Then
                                            ' The symbol is moved into drawing coordinates only
                                            ' while UpdateSymbolData reads it, then moved back.
                                            ' With the reference unrotated and unscaled at
                                            ' (100,50), a symbol at (2,3) is read at (102,53) and
                                            ' returned to (2,3).
                                            Dim clonedsymbole As BlockReference = acEntity
                                            clonedsymbole.UpgradeOpen()
                                            clonedsymbole.TransformBy(OrginEntity.BlockTransform)
                                            UpdateSymbolData(clonedsymbole)
                                            clonedsymbole.TransformBy(OrginEntity.BlockTransform.Inverse())
                                        End If
                                    End If
                                    acEntity.Dispose()
                                End If

                            Catch ex As System.Exception
                                acDocument.Editor.WriteMessage(ex.Message)
                            End Try
                        End While

                    End If

                    acTrans.Commit()
                Catch
                    acTrans.Abort()
                End Try
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Runs GetConnectionInfo for a single polyline the caller already holds open. The branch-point
    ''' collection is discarded, as in UpdateConnectionInfo.
    ''' </summary>
    Public Sub ReadConnection(ByVal acPline As Polyline)
        Dim BranchPoints As New Point3dCollection()
        GetConnectionInfo(acPline, BranchPoints)
    End Sub
End Class
