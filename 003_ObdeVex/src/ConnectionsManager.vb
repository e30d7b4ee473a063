' Keeps one shared Connections registry per open drawing and caches the drawing's connector,
' jumper and unit settings in shared fields, so every instance reads the same values.
' AddConnection creates a document's registry the first time it is needed; GetAllConnections
' expects it to exist already. Instance members work on acDocument, so UpdateSetting must assign
' ObjSettingsutility before CompareAndUpdateSetting reads it. DeletePropertyTextOfErasedLines
' needs erasedConnections filled in first. It erases annotation entities linked by handle to those
' lines, stores the last erased jumping reference in PublicFunctions.ErasedJumping, and then, in
' the same transaction, InsertExistJumpingReferenceWhileMergingConnection may append that stored
' entity again.
Imports Autodesk.AutoCAD.Runtime
Imports Exception = System.Exception
Imports HyDrawCAD2024_Utility
Imports HyDrawCAD_InsertSymbol
Imports HyDrawSystem

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Partial Public Class ConnectionsManager
    Implements IExtensionApplication
    '----------------------variable declaration-----------------------
    Private Const NonOverrulingCommands As String =
        "_SAVEAS|_QSAVE|CLOSE"
    ''' <summary>
    ''' Drawing used for settings, regeneration and the erase pass;
    ''' InsertExistJumpingReferenceWhileMergingConnection replaces it with the active document, so
    ''' later calls act on that document.
    ''' </summary>
    Private acDocument As Document

    ''' <summary>
    ''' Command names are kept as single pipe-delimited strings rather than collections.
    ''' </summary>
    Private Const OptionCommands =
        "HYDRAWOPTIONS|CONFIGCON|INTERNETSETTINGS|BCLOSE"
    Private Const SaveConnectionCommands As String = "_SAVEAS|_QSAVE|CLOSE|VAULTCHECKIN"


    Private Const HyDrawEraseCommands As String = "ERASE|DELETE|CUTCLIP|"
    Private Const CommandsToExcludeForSlowness As String =
        "_REFEDIT|_REFCLOSE|PURGEPROPS|UPDATEPROPS|ADDNEWDISPPROPS|REFRESHPROPS|SHOWHIDEPROPS|AUDIT"

    Private Const CreateConnectionCommands As String =
        "PRESLINE|RESERVOIRLINE|DRAINLINE|SUCTLINE|CONTROLLINE|WORKINGLINE|CUSTOMLINE|CUSTLINE1|CUSTLINE2|CUSTLINE3|CUSTLINE4|CUSTLINE5"

    Private StackedObjectIDs As ObjectIdCollection
    Private erasedConnections As ObjectIdCollection
    Private ModifiedConnections As ObjectIdCollection
    Private ModifiedEnvelopes As ObjectIdCollection
    Private erasedEnvelopes As ObjectIdCollection
    Private ModifiedSymbols As ObjectIdCollection
    Private mySymbolDrawOverrule As SymbolDrawOverrule
    Private myConDrawOverrule As ConDrawOverrule
    Private myConTransformOverrule As ConTransformOverrule
    Private myConGripOverrule As ConGripOverrule
    Private myConOSnapOverrule As ConOsnapOverrule
    Private ErasedSymbol As ObjectIdCollection
    ''' <summary>
    ''' Polylines whose graphics RegenerateModifiedConnections flags for redraw; shared, so every
    ''' instance queues into the same set.
    ''' </summary>
    Private Shared ConnectionsToRegenerate As ObjectIdCollection

    ''' <summary>
    ''' Holds one Connections object per Document. GetConnection, SymbolScaleFactor and
    ''' RemoveConnection tolerate a missing document, AddConnection creates one, and
    ''' GetAllConnections indexes directly.
    ''' </summary>
    Private Shared PerDocConnections As Dictionary(Of Autodesk.AutoCAD.ApplicationServices.Document, Connections)
    Private Shared ConDotRadius As Double
    Private Shared jumpHalfRadius As Double
    Private Shared mGripOverrule As HydSymbolGripOverrule
    Private Shared mPortGripOverrule As HydSymbolGripOverrule
    Private Shared mBalloonGripOverrule As HydBalloonGripOverrule
    Private Shared mConDotDrawOverrule As HydConnectionDotDrawOverrule
    Private Shared mEnvelopeItemIDTextOverrule As HydEnvelopeItemIDText
    Private Shared TrimmedConnection As HyDrawSystem.Connection
    Private Shared TrimmedOrBreakedConnLines As Collection
    ''' <summary>
    ''' Stays True until UpdateSetting or CompareAndUpdateSetting reads the unit setting.
    ''' </summary>
    Private Shared IsImperialDwg As Boolean = True
    Private Shared ShowJumper As Boolean = True
    Private Shared TrimCommandInProgress As Boolean = False
    Private Shared BreakCommandInProgress As Boolean = False
    Private PreviousBlkRefBoundary As Polyline
    Public ObjSettingsutility As Settings
    Public ObjSetting As HyDrawCAD2024_Utility.Settings
    Public ObjhyDrawUnits As HyDrawCAD2024_Utility.HyDrawUnits
    Public Objsymbolprop As HyDrawCAD_InsertSymbol.SymbolProperty
    Private objcutility As HyDrawCAD2024_Utility.CUtility
    '--------------------GetAllConnections()-----------------
    Public Shared Function GetAllConnections(Doc As Autodesk.AutoCAD.ApplicationServices.Document) As Connections
        ' The Dictionary indexer throws KeyNotFoundException for a document with no entry yet,
        ' unlike the TryGetValue lookups used elsewhere.
        Return PerDocConnections(Doc)
    End Function


    '-----------------------RemoveConnection()--------------------------
    Public Shared Sub RemoveConnection(Doc As Autodesk.AutoCAD.ApplicationServices.Document, LineID As ObjectId)
        Dim DocConnections As Connections = Nothing
        ' With no entry for the document this does nothing, so removing from an untracked drawing
        ' is not an error.
        If PerDocConnections.TryGetValue(Doc, DocConnections) Then DocConnections.RemoveConnection(LineID)
    End Sub

    '-------------------------GetConnection()--------------------------------
    Public Shared Function GetConnection(Doc As Autodesk.AutoCAD.ApplicationServices.Document,
                                         LineId As ObjectId) As Connection
        Dim DocConnections As Connections
        ' A document missing from PerDocConnections leaves DocConnections as Nothing, which the
        ' check below handles.
        PerDocConnections.TryGetValue(Doc, DocConnections)

        If DocConnections Is Nothing Then Return Nothing
        ' The Contains check means a line unknown to the registry returns Nothing instead of
        ' reaching the indexer.
        If DocConnections.Contains(LineId) Then
            Return DocConnections(LineId)
        End If
        Return Nothing
    End Function
    '-------------------------------SymbolScaleFactor()--------------------------------
    Public Shared Function SymbolScaleFactor(Doc As Autodesk.AutoCAD.ApplicationServices.Document,
                                             SymbolID As ObjectId) As Double
        Dim DocConnections As Connections = Nothing
        PerDocConnections.TryGetValue(Doc, DocConnections)

        If DocConnections IsNot Nothing Then
            Return DocConnections.GetSymbolScaleFactor(SymbolID)
        Else
            ' An untracked document gives a neutral factor of 1, so callers scale symbols
            ' unchanged.
            Return 1
        End If
    End Function

    '------------------------------AddConnection()--------------------------
    Public Shared Sub AddConnection(Doc As Autodesk.AutoCAD.ApplicationServices.Document, LineId As ObjectId, SartPoint As Point3d, EndPoint As Point3d)

        Dim DocConnections As Connections
        ' A missing key leaves DocConnections as Nothing, so the branch below creates the entry.
        PerDocConnections.TryGetValue(Doc, DocConnections)

        ' The first connection added to a document creates its registry and runs
        ' PopulateConnectionsAndSymbols before storing it. Later calls reuse that instance, and
        ' the line is added only after population.
        If DocConnections Is Nothing Then
            DocConnections = New Connections(Doc)
            DocConnections.PopulateConnectionsAndSymbols()
            PerDocConnections.Add(Doc, DocConnections)
        End If
        DocConnections.AddConnection(LineId, SartPoint, EndPoint)

    End Sub
    '------------------------------UpdateSetting()----------------------------
    Public Sub UpdateSetting()
        ' Needs acDocument to be set; the settings object read here is the one
        ' CompareAndUpdateSetting later compares against.
        ObjSettingsutility = CUtility.ReadData(acDocument)
        ObjhyDrawUnits = New HyDrawCAD2024_Utility.HyDrawUnits(acDocument, False)
        objcutility = New CUtility
        Objsymbolprop = New SymbolProperty(acDocument, objcutility, ObjSettingsutility, ObjhyDrawUnits)
        ' Any unit other than Imperial counts as metric.
        If ObjSettingsutility.DrawingUnit = Settings.EnumUnitType.Imperial Then
            IsImperialDwg = True
        Else
            IsImperialDwg = False
        End If
        ' These are shared fields, so one instance's update changes the values every
        ' ConnectionsManager sees.
        ConDotRadius = ObjSettingsutility.ConnectorSize
        jumpHalfRadius = ObjSettingsutility.JumperRadius
        ShowJumper = ObjSettingsutility.JumperOnIntersection
    End Sub
    '-------------------------------CompareAndUpdateSetting()----------------------------
    Public Function CompareAndUpdateSetting() As Boolean
        Dim blnIsSettingChanged As Boolean = False
        ' Compares the cached shared values with ObjSettingsutility without re-reading it.
        ' Example: a cached ConnectorSize of 0.1 against a loaded 0.15 returns True and the cache
        ' becomes 0.15. A change of drawing unit alone updates IsImperialDwg but returns False.
        If ConDotRadius <> ObjSettingsutility.ConnectorSize Or jumpHalfRadius <> ObjSettingsutility.JumperRadius Or
           ShowJumper <> ObjSettingsutility.JumperOnIntersection Then
            blnIsSettingChanged = True
        End If
        If ObjSettingsutility.DrawingUnit = Settings.EnumUnitType.Imperial Then
            IsImperialDwg = True
        Else
            IsImperialDwg = False
        End If
        ConDotRadius = ObjSettingsutility.ConnectorSize
        jumpHalfRadius = ObjSettingsutility.JumperRadius
        ShowJumper = ObjSettingsutility.JumperOnIntersection
        Return blnIsSettingChanged
    End Function
    '----------------------------RegenerateModifiedConnections()---------------------------
    Private Sub RegenerateModifiedConnections()
        Using acTrans As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction
            Try
                ' Every queued ID is handled in one OpenCloseTransaction.
                For Each item In ConnectionsToRegenerate
                    Dim ObjID As ObjectId = item
                    ' Erased IDs are skipped because GetObject would throw on them and abort the
                    ' whole batch.
                    If ObjID.IsErased Then Continue For

                    Dim objPline As Polyline = acTrans.GetObject(ObjID, OpenMode.ForWrite)
                    ' Marking graphics as modified makes the polyline redraw without any change to
                    ' its geometry.
                    objPline.RecordGraphicsModified(True)
                    objPline.DowngradeOpen()
                    objPline.Dispose()
                Next
                acTrans.Commit()
            Catch ex As System.Exception
                ' Any failure aborts the transaction and is swallowed, so none of the batch is
                ' marked.
                acTrans.Abort()
            End Try
        End Using
    End Sub

    Public Sub DeletePropertyTextOfErasedLines()
        Dim nestedCount As Integer = 0
        Dim acTrans As Autodesk.AutoCAD.DatabaseServices.Transaction
        ' The transaction starts before the lock; Finally disposes the lock first and the
        ' transaction last.
        acTrans = acDocument.Database.TransactionManager.StartTransaction

        'Acquire document lock and start transaction

        Dim acCurDb As Database = acDocument.Database
        Dim acCurDocLock As DocumentLock = Nothing
        ' ProtectedAutoWrite locking lets this write to the database even when called outside a
        ' command.
        acCurDocLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)

        Try
            ' Open the Block table for read
            Dim acBlkTbl As BlockTable
            acBlkTbl = acTrans.GetObject(acCurDb.BlockTableId, OpenMode.ForRead)

            ' Open the Block table record Model space for read
            Dim acBlkTblRec As BlockTableRecord
            acBlkTblRec = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForRead)

            ' Step through each object in Model space

            Dim btr_iter As BlockTableRecordEnumerator = acBlkTblRec.GetEnumerator()
            ' Walks every model-space entity once, testing it against every ID in
            ' erasedConnections.
            While btr_iter.MoveNext()
                Dim acEnt As Entity

                ' Opened for read and upgraded only when a match is found.
                acEnt = acTrans.GetObject(btr_iter.Current, OpenMode.ForRead)
                If TypeOf (acEnt) Is MText Then
                    Dim DisplayText As MText = acEnt
                    ' An empty handle means the MText is not a line's display text, so it is
                    ' skipped.
                    Dim DisplayLineHandle = PublicFunctions.GetLineHandleOfDisplayText(DisplayText)
                    If DisplayLineHandle <> String.Empty Then
                        For Each TempErasedConnect As ObjectId In erasedConnections
                            ' The match uses the decimal string of the handle's numeric value,
                            ' e.g. a handle whose value is 255 matches the text "255".
                            If DisplayLineHandle = TempErasedConnect.Handle.Value.ToString Then
                                acEnt.UpgradeOpen()
                                acEnt.Erase()
                                acEnt.DowngradeOpen()
                                ' Exit For stops after the first match, so an entity is never
                                ' erased twice.
                                Exit For
                            End If
                        Next
                    End If

                ElseIf TypeOf (acEnt) Is DBText Then

                    Dim DisplayText As DBText = acEnt
                    ' DBText goes through the OLD variant of the handle lookup, while MText uses
                    ' the current one.
                    Dim DisplayLineHandle = PublicFunctions.GetLineHandleOfDisplayTextOLD(DisplayText)
                    If DisplayLineHandle <> String.Empty Then
                        For Each TempErasedConnect As ObjectId In erasedConnections
                            If DisplayLineHandle = TempErasedConnect.Handle.Value.ToString Then
                                acEnt.UpgradeOpen()
                                acEnt.Erase()
                                acEnt.DowngradeOpen()
                                Exit For
                            End If
                        Next
                    End If

                Else
                    Dim EntXData As ResultBuffer

                    ' Design-notes XData is checked first; an entity that has it is never tested
                    ' as a jumping reference.
                    EntXData = acEnt.GetXDataForApplication("HyDrawDesignNotes")
                    If Not EntXData Is Nothing Then
                        Dim Temprb As ResultBufferEnumerator = EntXData.GetEnumerator()
                        While Temprb.MoveNext()

                            Dim rb As TypedValue = Temprb.Current

                            Try
                                Dim TempBufferHandle As String
                                If rb.TypeCode = DxfCode.ExtendedDataBinaryChunk Then

                                    ' Each binary chunk is turned into a string and parsed as XML.
                                    ' The first SymbolID element holds the handle compared against
                                    ' erased lines.
                                    TempBufferHandle = ByteArrayToStr(rb.Value)

                                    Dim xml As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(TempBufferHandle)

                                    Dim Symbolhandle As String =
                                                   xml.Descendants("SymbolID").ElementAtOrDefault(0).Value
                                    For Each TempErasedConnect As ObjectId In erasedConnections
                                        If Symbolhandle = TempErasedConnect.Handle.Value.ToString Then
                                            acEnt.UpgradeOpen()
                                            acEnt.Erase()
                                            acEnt.DowngradeOpen()
                                            Exit For
                                        End If
                                    Next
                                End If
                            Catch ex As Exception

                            End Try


                        End While
                    Else

                        EntXData = acEnt.GetXDataForApplication("JumpingReference")
                        If Not EntXData Is Nothing Then
                            ' The counter restarts for each entity, because the handle is found by
                            ' its position in the buffer.
                            nestedCount = 0
                            Dim Lineintersectionhandle As String = String.Empty
                            Dim Temprb As ResultBufferEnumerator = EntXData.GetEnumerator()
                            Dim rb As TypedValue
                            While Temprb.MoveNext()


                                rb = Temprb.Current
                                nestedCount = nestedCount + 1
                                Try

                                    ' The seventh TypedValue, counting the application-name entry,
                                    ' holds the intersecting line's handle. It is compared
                                    ' case-insensitively.
                                    If nestedCount = 7 Then
                                        Lineintersectionhandle = (rb.Value).ToString
                                        For Each TempErasedConnect As ObjectId In erasedConnections
                                            If Lineintersectionhandle.ToUpperInvariant = TempErasedConnect.Handle.Value.ToString.ToUpperInvariant Then
                                                ' The clone is kept before erasing so it can be
                                                ' appended again after the scan; a later match
                                                ' overwrites an earlier one.
                                                PublicFunctions.ErasedJumping = acEnt.Clone

                                                acEnt.UpgradeOpen()
                                                acEnt.Erase()
                                                acEnt.DowngradeOpen()
                                                Exit For
                                            End If
                                        Next
                                    End If

                                Catch ex As Exception
                                End Try

                            End While

                        End If


                    End If

                End If
                ' Each opened entity is disposed once it has been processed, whether or not it was
                ' erased.
                acEnt.Dispose()

            End While


            ' Reinsertion runs inside the same transaction, so the erasures and any re-append
            ' commit or abort together.
            InsertExistJumpingReferenceWhileMergingConnection(PublicFunctions.polylineobjectid, acTrans)

            acTrans.Commit()
        Catch ex As Exception
            ' Any exception in the scan rolls back every erasure made so far.
            acTrans.Abort()
        Finally
            acCurDocLock.Dispose()
            ' Dispose of the transaction
            acTrans.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Appends the stored jumping-reference clone back into model space. This happens only when its
    ''' handle matches Plineobjectid and that polyline has at least one end attached to no
    ''' connection and no symbol.
    ''' </summary>
    Public Sub InsertExistJumpingReferenceWhileMergingConnection(Plineobjectid As ObjectId,
                                                                             acTrans As Autodesk.AutoCAD.DatabaseServices.Transaction)

        acDocument = Core.Application.DocumentManager.MdiActiveDocument
        Try
            Dim acBlkTbl As BlockTable
            acBlkTbl = acTrans.GetObject(acDocument.Database.BlockTableId,
                                       OpenMode.ForWrite)
            Dim acBlkTblRec As BlockTableRecord
            acBlkTblRec = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace),
                                             OpenMode.ForWrite)
            Dim ResConnection As Connection
            ' Throws if the active document has no registry; the Catch below swallows it and
            ' nothing is inserted.
            ResConnection = ConnectionsManager.GetAllConnections(acDocument).Item(Plineobjectid)
            Dim Handle As String
            ' If ErasedJumping is Nothing, the XData read throws and is swallowed the same way.
            Handle = GetConnectionHandleFromJumpingReference(PublicFunctions.ErasedJumping)
            If Plineobjectid.Handle.Value.ToString = Handle Then

                ' The end is tested first, then the start. Both branches append the same entity,
                ' so a free end on either side is enough; two attached ends skip reinsertion.
                If ResConnection.isEndContsToConnection = False And ResConnection.isEndContsToSymbol = False Then
                    acBlkTblRec.AppendEntity(PublicFunctions.ErasedJumping)
                    acTrans.AddNewlyCreatedDBObject(PublicFunctions.ErasedJumping, True)

                ElseIf ResConnection.isStartContsToConnection = False And ResConnection.isStartContsToSymbol = False Then
                    acBlkTblRec.AppendEntity(PublicFunctions.ErasedJumping)
                    acTrans.AddNewlyCreatedDBObject(PublicFunctions.ErasedJumping, True)
                End If

            End If
        Catch ex As Exception

        Finally


        End Try



    End Sub

    ''' <summary>
    ''' Returns the seventh XData value of the JumpingReference application as a string. It returns
    ''' Nothing when that XData is absent or has fewer than seven values, and Nothing never equals a
    ''' handle string in the caller's comparison.
    ''' </summary>
    Private Function GetConnectionHandleFromJumpingReference(ByVal acEntity As Autodesk.AutoCAD.DatabaseServices.Entity) As String
        Dim Lineintersectionhandle As String = String.Empty
        Dim JumpRefXData = acEntity.GetXDataForApplication("JumpingReference")
        If Not JumpRefXData Is Nothing Then
            Dim nestedCount As Integer = 0
            Dim Temprb As ResultBufferEnumerator = JumpRefXData.GetEnumerator()
            While Temprb.MoveNext()

                Dim rb As TypedValue = Temprb.Current
                nestedCount = nestedCount + 1
                Try

                    ' Returns as soon as the seventh value is reached and ignores any later
                    ' entries.
                    If nestedCount = 7 Then
                        Lineintersectionhandle = (rb.Value).ToString

                        Return Lineintersectionhandle

                    End If
                Catch ex As Exception

                End Try

            End While
        End If
        Return Nothing
    End Function


End Class
