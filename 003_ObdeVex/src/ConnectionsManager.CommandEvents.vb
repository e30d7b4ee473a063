' Keeps the per-document connection model in step with AutoCAD commands by handling command start
' and command end. At start it empties the per-command collections, detaches or attaches database
' event handlers depending on the command, and saves connection data before save-type commands and
' QUIT. For a few move, stretch and erase commands, Db_ObjectOpenedForModify records a block
' reference's position and extents before they change. At command end, CommandEndedHandler sorts
' the command into a category and updates the lines attached to modified symbols, port envelopes,
' trimmed or broken connections and regeneration, using the collections the object handlers filled
' during the command. It then disposes and recreates those collections, reattaches the handlers it
' detached and removes the open-for-modify handler.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports System.Runtime.InteropServices
Imports HyDrawCAD
Imports HyDrawCAD2024_Utility
Imports HyDrawCAD_InsertSymbol

Partial Public Class ConnectionsManager : Implements IExtensionApplication
    ''' <summary>
    ''' Exits when there is no document or it is not the active one. Otherwise it replaces the three
    ''' collections so each command starts with empty sets, and sets IsCommandActive, which
    ''' CommandEndedHandler clears.
    ''' </summary>
    Private Sub CommandWillStartHandler(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.CommandEventArgs)
        If acDocument Is Nothing Then Exit Sub
        If Not acDocument.IsActive Then Exit Sub
        ConnectionsToRegenerate = New ObjectIdCollection
        erasedConnections = New ObjectIdCollection
        erasedEnvelopes = New ObjectIdCollection
        IsCommandActive = True
        ' The four snapshot fields are cleared because Db_ObjectOpenedForModify fills each one
        ' only while it is still Nothing. As a result, only the first block reference opened in
        ' the command is recorded.
        PreviousBlkRefPosition = Nothing
        PreviousBlkRefGmaxP = Nothing
        PreviousBlkRefGminP = Nothing
        PreviousBlkRefBoundary = Nothing
        ' The names are uppercased before comparing, so "move" and "MOVE" both match.
        ' DBObjectHandlerAdded records the attach so that CommandEndedHandler removes the handler
        ' only when it was added here.
        If e.GlobalCommandName.ToUpperInvariant.Equals("GRIP_STRETCH") Or e.GlobalCommandName.ToUpperInvariant.Equals("STRETCHCON") Or e.GlobalCommandName.ToUpperInvariant.Equals("MOVE") Or e.GlobalCommandName.ToUpperInvariant.Equals("DROPGEOM") Or e.GlobalCommandName.ToUpperInvariant.Equals("ERASE") Then
            AddHandler acDocument.Database.ObjectOpenedForModify, AddressOf Db_ObjectOpenedForModify
            DBObjectHandlerAdded = True
        End If
        ' These commands run with ObjectModified and ObjectErased detached. U keeps them
        ' attached. ReattachObjectHandlers reattaches them under the same test.
        If CommandsToExcludeForSlowness.Contains(e.GlobalCommandName.ToUpperInvariant) Then
            ' The list lookup uses the uppercased name, but the U test compares the name exactly
            ' as given. ReattachObjectHandlers uses the same pair of tests, so every detach here
            ' is matched by a reattach at command end.
            If Not e.GlobalCommandName.Equals("U") Then
                RemoveHandler acDocument.Database.ObjectModified, AddressOf ObjectModifiedHandler
                RemoveHandler acDocument.Database.ObjectErased, AddressOf ObjectErasedHandler
            End If
        End If

        ' ObjectModified is detached while the connection data is written, so the save does not
        ' feed back into the modified-object tracking. PushDbmod and PopDbmod keep the drawing's
        ' modified flag as it was before the save.
        If SaveConnectionCommands.Contains(e.GlobalCommandName.ToUpperInvariant) And Not e.GlobalCommandName.ToUpperInvariant = "U" Then
            RemoveHandler acDocument.Database.ObjectModified, AddressOf ObjectModifiedHandler
            acDocument.PushDbmod()
            PerDocConnections(acDocument).SaveConnections()
            acDocument.PopDbmod()
            AddHandler acDocument.Database.ObjectModified, AddressOf ObjectModifiedHandler
        ElseIf e.GlobalCommandName.ToUpperInvariant = "QUIT" Then
            RemoveHandler acDocument.Database.ObjectModified, AddressOf ObjectModifiedHandler
            ' QUIT closes every document, so connection data is saved for each open document that
            ' has an entry in PerDocConnections, not just the active one.
            For Each doc As Document In Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
                If PerDocConnections.ContainsKey(doc) Then
                    doc.PushDbmod()
                    PerDocConnections(doc).SaveConnections()
                    doc.PopDbmod()
                End If
            Next
            AddHandler acDocument.Database.ObjectModified, AddressOf ObjectModifiedHandler
        ElseIf e.GlobalCommandName.ToUpperInvariant = "TRIM" Or e.GlobalCommandName.ToUpperInvariant = "_TRIM" Then
            TrimCommandInProgress = True
            TrimmedOrBreakedConnLines = New Collection
        ElseIf (e.GlobalCommandName.ToUpperInvariant = "BREAK" Or e.GlobalCommandName.ToUpperInvariant = "_BREAK" OrElse e.GlobalCommandName.ToUpperInvariant = "BREAKATPOINT") Or e.GlobalCommandName.ToUpperInvariant = "_BREAKATPOINT" Then
            BreakCommandInProgress = True
            TrimmedOrBreakedConnLines = New Collection
        End If

    End Sub
    ''' <summary>
    ''' Raised before an object is changed, so the position and extents read here are the values
    ''' from before the change. It ignores save-type commands and QUIT, so writes made by
    ''' SaveConnections are not recorded.
    ''' </summary>
    Private Sub Db_ObjectOpenedForModify(sender As Object, e As ObjectEventArgs)
        If acDocument Is Nothing Then Exit Sub
        If Not acDocument.IsActive Then Exit Sub
        If acDocument.Database Is Nothing Then Exit Sub
        If SaveConnectionCommands.Contains(acDocument.CommandInProgress.ToUpperInvariant) And Not acDocument.CommandInProgress.ToUpperInvariant = "U" Then Exit Sub ' To not add objects prior to save when u command is done.
        If acDocument.CommandInProgress.ToUpperInvariant = "QUIT" Then Exit Sub
        If TypeOf e.DBObject Is BlockReference Then
            Dim obref As BlockReference = e.DBObject

            ' During ERASE, a block reference that carries StackData xdata replaces
            ' StackedObjectIDs with the ids listed in that xdata. CommandEndedHandler's erase
            ' branch later reads that collection.
            If acDocument.CommandInProgress.ToUpperInvariant.Equals("ERASE") And IsStack(obref) Then
                StackedObjectIDs = IsStacked(obref)
            End If

            ' Only the first position in a command is kept. CommandEndedHandler measures how far a
            ' port symbol moved by comparing this value with the symbol's current Position.
            If PreviousBlkRefPosition = Nothing Then
                PreviousBlkRefPosition = obref.Position
            End If

            'Added as port envelope size need to change if port symbol scale is change
            Try
                If e.DBObject.XData IsNot Nothing Then
                    If e.DBObject.XData.ToString.ToLowerInvariant.Contains("vesthydraw") Then
                        If PreviousBlkRefGmaxP = Nothing Then
                            PreviousBlkRefGmaxP = obref.GeometryExtentsBestFit().MaxPoint
                            PreviousBlkRefGminP = obref.GeometryExtentsBestFit().MinPoint
                            PreviousBlkRefBoundary = CreateBoundary(obref.GeometryExtentsBestFit())
                        End If

                    End If
                End If
            Catch
                If e.DBObject.XData IsNot Nothing Then
                    If e.DBObject.XData.ToString.ToLowerInvariant.Contains("vesthydraw") Then
                        If PreviousBlkRefGmaxP = Nothing Then
                            PreviousBlkRefGmaxP = obref.GeometricExtents.MaxPoint
                            PreviousBlkRefGminP = obref.GeometricExtents.MinPoint
                            PreviousBlkRefBoundary = CreateBoundary(obref.GeometricExtents)
                        End If

                    End If
                End If
            End Try


        ElseIf TypeOf e.DBObject Is Autodesk.AutoCAD.DatabaseServices.Polyline Then
            ' When a polyline is opened, every connection that the model reports as attached to it
            ' is queued for regeneration.
            AddConnectionToRegenForJumper(CType(e.DBObject, Autodesk.AutoCAD.DatabaseServices.Polyline))
        End If
    End Sub
    ''' <summary>
    ''' Reads the StackData xdata. Each entry with type code 1000 (an ASCII string) is converted
    ''' with CLng into a handle and resolved to an ObjectId in the active database. It returns an
    ''' empty collection when there is no such xdata. Any exception, such as a string that does not
    ''' convert, is swallowed, and the ids collected up to that point are returned.
    ''' </summary>
    Private Function IsStacked(oEntity As BlockReference) As ObjectIdCollection 'Added for handling symbol stacking
        Dim sobj As New ObjectIdCollection
        Dim objId As Integer
        Try
            Dim StkObjRes As ResultBuffer
            StkObjRes = oEntity.GetXDataForApplication("StackData")
            If StkObjRes IsNot Nothing Then
                Dim rb1 As ResultBufferEnumerator = StkObjRes.GetEnumerator()
                While (rb1.MoveNext())
                    Dim edt As TypedValue = rb1.Current()
                    If edt.TypeCode.ToString.Equals("1000") Then
                        sobj.Add(acDocument.Database.GetObjectId(False, New Handle(CLng(edt.Value)), objId))
                    End If
                End While
            End If
        Catch ex As System.Exception

        End Try

        Return sobj
    End Function
    ''' <summary>
    ''' Returns True whenever StackData xdata exists on the reference, whatever it contains.
    ''' </summary>
    Private Function IsStack(oEntity As BlockReference) As Boolean    'Added for handling symbol stacking
        Dim StkObjRes As ResultBuffer
        StkObjRes = oEntity.GetXDataForApplication("StackData")
        If StkObjRes Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads each non-erased connection in ModifiedConnections through GetConnectionInfo into one
    ''' shared point collection. It then updates the lines attached to ModifiedSymbols with an empty
    ''' command name and no regeneration set or properties. Any exception aborts the transaction.
    ''' </summary>
    Private Sub HandleUndo()
        Using tr As Transaction = acDocument.TransactionManager.StartTransaction()
            Try
                Dim LineInfo As New Point3dCollection
                For Each objid As ObjectId In ModifiedConnections
                    If objid.IsErased Then Continue For
                    Dim dblLine As Autodesk.AutoCAD.DatabaseServices.Polyline
                    dblLine = tr.GetObject(objid, OpenMode.ForRead)
                    PerDocConnections(acDocument).GetConnectionInfo(dblLine, LineInfo)
                Next

                PerDocConnections(acDocument).UpdatedLinesConenctedToSymbols(ModifiedSymbols, ModifiedConnections, "", Nothing, Nothing)

                tr.Commit()
            Catch ex As System.Exception
                tr.Abort()
            End Try
        End Using

    End Sub
    ''' <summary>
    ''' Reattaches ObjectModified and ObjectErased after a command that CommandWillStartHandler
    ''' ran with them detached, whether the command ended, failed or was cancelled.
    ''' </summary>
    Private Sub ReattachObjectHandlers(ByVal CommandName As String)
        ' Uses exactly the same list lookup and case-sensitive U test as CommandWillStartHandler,
        ' so the handlers are added back only for the commands that had them removed.
        If CommandsToExcludeForSlowness.Contains(CommandName.ToUpperInvariant) Then
            If Not CommandName.Equals("U") Then
                AddHandler acDocument.Database.ObjectModified, AddressOf ObjectModifiedHandler
                AddHandler acDocument.Database.ObjectErased, AddressOf ObjectErasedHandler
            End If
        End If
    End Sub
    ''' <summary>
    ''' Option commands are handled first and return early. For other commands, property text of
    ''' erased connections and envelopes is removed, then one branch runs by command category, then
    ''' the collections are disposed. Handler reattachment and the recreation of the collections
    ''' come after the inner Try, so they still run when a branch throws.
    ''' </summary>
    Private Sub CommandEndedHandler(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.CommandEventArgs)
        Try
            Log("Connection command ended")
            If acDocument Is Nothing Then Exit Sub
            If Not acDocument.IsActive Then Exit Sub
            IsCommandActive = False
            ' Only HYDRAWOPTIONS does any work: it reloads settings, rebuilds the utility, unit
            ' and symbol-property objects, and regenerates when CompareAndUpdateSetting returns
            ' True. Every option command leaves through Exit Sub before the clean-up below, so the
            ' handlers and collections are left untouched for these commands.
            If OptionCommands.Contains(e.GlobalCommandName.ToUpperInvariant) Then
                If e.GlobalCommandName.ToUpperInvariant.Equals("HYDRAWOPTIONS") Then
                    ObjSettingsutility = CUtility.ReadData(acDocument)
                    ObjhyDrawUnits = New HyDrawUnits(acDocument, False)
                    objcutility = New CUtility
                    Objsymbolprop = New SymbolProperty(acDocument, objcutility, ObjSettingsutility, ObjhyDrawUnits)
                    Dim Regenerate As Boolean = CompareAndUpdateSetting()
                    If Regenerate Then
                        acDocument.Editor.Regen()
                    End If
                End If
                Exit Sub
            End If
            ' Property text is removed before any branch runs, for connections and envelopes that
            ' were erased during the command.
            If erasedConnections IsNot Nothing Then
                If erasedConnections.Count > 0 Then
                    DeletePropertyTextOfErasedLines()
                End If
            End If
            If erasedEnvelopes IsNot Nothing Then
                If erasedEnvelopes.Count > 0 Then
                    DeleteTextofErasedEnvelope()
                End If
            End If
            Dim prop As ConnectionProperties = Nothing

            Try
                ' After a save, the saved connection data is cleared. ObjectErased is detached
                ' around this, and the drawing's modified flag is kept as it was.
                If SaveConnectionCommands.Contains(e.GlobalCommandName.ToUpperInvariant) And Not e.GlobalCommandName.ToUpperInvariant = "U" Then
                    RemoveHandler acDocument.Database.ObjectErased, AddressOf ObjectErasedHandler
                    acDocument.PushDbmod()
                    PerDocConnections(acDocument).ClearSavedConnectionData()
                    acDocument.PopDbmod()
                    AddHandler acDocument.Database.ObjectErased, AddressOf ObjectErasedHandler
                ElseIf e.GlobalCommandName <> String.Empty And AlignCommandstoHandle.Contains(e.GlobalCommandName.ToUpperInvariant) Then
                    If ModifiedSymbols.Count > 0 Or ModifiedConnections.Count > 0 Then

                        If prop Is Nothing Then
                            prop = New ConnectionProperties(acDocument)
                        End If

                        PerDocConnections(acDocument).UpdatedLinesConenctedToSymbols(ModifiedSymbols, ModifiedConnections, "", ConnectionsToRegenerate, prop)
                        RegenerateModifiedConnections()
                    End If
                ElseIf e.GlobalCommandName <> String.Empty And (ModificationCommands.Contains(e.GlobalCommandName.ToUpperInvariant) Or HyDrawCommands.Contains(e.GlobalCommandName.ToUpperInvariant)) Then
                    ' The locked update runs only when at least one of the four collections has
                    ' entries. RegenerateModifiedConnections is called after this If in every
                    ' case.
                    If ModifiedSymbols.Count > 0 Or ModifiedConnections.Count > 0 Or ConnectionsToRegenerate.Count > 0 Or ModifiedEnvelopes.Count > 0 Then
                        Using locker As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, e.GlobalCommandName, e.GlobalCommandName, False)
                            Try
                                ' Erased symbols are gathered first and removed from
                                ' ModifiedSymbols in a second loop, because removing them inside
                                ' the For Each would change the collection while it is being
                                ' enumerated.
                                Dim erasedSymbolIds As New ObjectIdCollection
                                For Each objid As ObjectId In ModifiedSymbols
                                    If objid.IsErased Then
                                        PerDocConnections(acDocument).RemoveSymbol(objid)
                                        erasedSymbolIds.Add(objid)
                                    End If
                                Next
                                For Each objid As ObjectId In erasedSymbolIds
                                    ModifiedSymbols.Remove(objid)
                                Next
                                If ModifiedSymbols.Count > 0 Then


                                    If Objsymbolprop Is Nothing Then
                                        Objsymbolprop = New SymbolProperty(acDocument, objcutility, ObjSettingsutility, ObjhyDrawUnits)
                                    End If
                                    ' Opens each remaining symbol in an open-close transaction.
                                    ' Envelope data is updated only for port symbols.
                                    Using tr As Transaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
                                        Try
                                            For Each objid As ObjectId In ModifiedSymbols
                                                ChangeBlockDefinitionForSICV(objid, tr) 'PR : Change block definition for intellicad
                                                If Objsymbolprop.IsPortSymbol(objid) Then
                                                    Dim disFromSymbolOrigin As Double = 0
                                                    ' For move-type commands, the distance is measured
                                                    ' from the position captured in
                                                    ' Db_ObjectOpenedForModify to the symbol's current
                                                    ' position. A failure here leaves the distance at 0,
                                                    ' so no envelope update happens.
                                                    If (e.GlobalCommandName.ToUpperInvariant = "MOVE" Or e.GlobalCommandName.ToUpperInvariant = "COPY" Or e.GlobalCommandName.ToUpperInvariant = "PASTECLIP" Or e.GlobalCommandName.ToUpperInvariant = "GRIP_STRETCH" Or e.GlobalCommandName.ToUpperInvariant = "ALIGNSYMPORTS" Or e.GlobalCommandName.ToUpperInvariant = "DROPGEOM" Or e.GlobalCommandName.ToUpperInvariant = "MOVESYMBOL") AndAlso disFromSymbolOrigin = 0 Then
                                                        Try
                                                            Dim Symref As BlockReference = tr.GetObject(objid, OpenMode.ForRead)
                                                            disFromSymbolOrigin = PreviousBlkRefPosition.DistanceTo(Symref.Position)
                                                        Catch

                                                        End Try

                                                    End If
                                                    ' Example: a port symbol captured at (10,5,0) and
                                                    ' now at (10,5.1,0) gives 0.1, so its envelopes are
                                                    ' left alone; now at (12,5,0) it gives 2, so every
                                                    ' HyDraw envelope is passed to
                                                    ' UpdatePortEnvelopeData.
                                                    If disFromSymbolOrigin > 0.2 Then 'To avoid erroneous add and subtract envelope width of port symbol 0.2 selected while PreviousBlkRefPosition.DistanceTo(obref.Position) coordinate value reflecting 0.1 or 0.01 when there is is no actual change
                                                        Dim objCol As ObjectIdCollection = SelectAllHyDrawEnvelopes(acDocument)
                                                        UpdatePortEnvelopeData(objid, objCol)

                                                    End If

                                                    ' The snapshot is cleared after each port symbol is
                                                    ' handled, so a later command starts from an empty
                                                    ' snapshot.
                                                    PreviousBlkRefPosition = Nothing
                                                    PreviousBlkRefGmaxP = Nothing
                                                    PreviousBlkRefGminP = Nothing
                                                    PreviousBlkRefBoundary = Nothing
                                                End If
                                            Next
                                            ' An exception from any symbol aborts the transaction,
                                            ' which discards the block-definition changes made for
                                            ' every symbol in this loop.
                                            tr.Commit()
                                        Catch
                                            tr.Abort()
                                        End Try
                                    End Using

                                    If prop Is Nothing Then
                                        prop = New ConnectionProperties(acDocument)
                                    End If

                                    ' Any command name containing "MIRROR" (a case-sensitive test)
                                    ' skips both the connected-line update and the envelope update
                                    ' below.
                                    If Not e.GlobalCommandName.Contains("MIRROR") Then
                                        PerDocConnections(acDocument).UpdatedLinesConenctedToSymbols(ModifiedSymbols, ModifiedConnections, e.GlobalCommandName, ConnectionsToRegenerate, prop)
                                    End If

                                End If

                                If Not e.GlobalCommandName.Contains("MIRROR") Then
                                    ' Erased envelopes are skipped. Each remaining envelope has
                                    ' its port moved onto the envelope line, all using one shared
                                    ' ConnectionProperties instance.
                                    For Each objid As ObjectId In ModifiedEnvelopes
                                        If objid.IsErased Then Continue For

                                        If prop Is Nothing Then
                                            prop = New ConnectionProperties(acDocument)
                                        End If
                                        UpdatePortOnEnvLine(objid, prop)
                                    Next

                                End If

                                ' Erased connections are removed from the model. Each live one has
                                ' the connections attached to it queued for regeneration, and its
                                ' stored data is refreshed unless the command creates connections.
                                For Each objid As ObjectId In ModifiedConnections
                                    If objid.IsErased Then
                                        PerDocConnections(acDocument).RemoveConnection(objid)
                                    Else
                                        AddConnectionToRegenForJumper(objid)


                                        'Topoint and frompoint is getting interchage when command is copy
                                        If Not CreateConnectionCommands.Contains(e.GlobalCommandName.ToUpper) Then
                                            PerDocConnections(acDocument).UpdatedModifiedConenction(objid)
                                        End If

                                        'Need to update trimmed connlines with properties after drag connline
                                        If e.GlobalCommandName.ToUpperInvariant = "TRIM" Or e.GlobalCommandName.ToUpperInvariant = "BREAK" Or e.GlobalCommandName.ToUpperInvariant = "_TRIM" Or e.GlobalCommandName.ToUpperInvariant = "_BREAK" Or e.GlobalCommandName.ToUpperInvariant = "BREAKATPOINT" Or e.GlobalCommandName.ToUpperInvariant = "_BREAKATPOINT" Then
                                            TrimCommandInProgress = False

                                            SaveTrimmedConnectionProperties(objid)
                                            AddPropertiesToTrimmedConnections(objid)
                                            BreakCommandInProgress = False
                                            TrimmedOrBreakedConnLines = Nothing
                                        End If

                                        ' The Contains check keeps each id in the regeneration set
                                        ' only once.
                                        If Not ConnectionsToRegenerate.Contains(objid) Then
                                            ConnectionsToRegenerate.Add(objid)
                                        End If
                                    End If
                                Next

                            Catch ex As System.Exception
                                Log("Connection command ended exception " & ex.Message)
                            End Try
                        End Using
                    End If
                    RegenerateModifiedConnections()
                ElseIf HyDrawEraseCommands.Contains(e.GlobalCommandName.ToUpperInvariant) Then
                    ' Symbols that were actually erased are dropped from the stacked set, so only
                    ' the symbols still in the stack get their attached lines updated.
                    If StackedObjectIDs.Count > 0 Then
                        For Each objid As ObjectId In ErasedSymbol
                            StackedObjectIDs.Remove(objid)
                        Next
                        If prop Is Nothing Then
                            prop = New ConnectionProperties(acDocument)
                        End If

                        PerDocConnections(acDocument).UpdatedLinesConenctedToSymbols(StackedObjectIDs, ModifiedConnections, "", Nothing, prop)
                    End If
                    RegenerateModifiedConnections()
                End If


                ' These collections are disposed here and replaced by new ones after the handlers
                ' are restored.
                ModifiedSymbols.Dispose()
                ModifiedConnections.Dispose()
                ModifiedEnvelopes.Dispose()
                If erasedEnvelopes IsNot Nothing Then erasedEnvelopes.Dispose()
                If erasedConnections IsNot Nothing Then erasedConnections.Dispose()
                If ConnectionsToRegenerate IsNot Nothing Then
                    ConnectionsToRegenerate.Dispose()
                End If

                prop = Nothing

            Catch ex As System.Exception
                Log("Connection command ended exception " & ex.Message)
            End Try

            ' Runs outside the inner Try, so the handlers detached at command start are restored
            ' even if a branch threw.
            ReattachObjectHandlers(e.GlobalCommandName)

            If DBObjectHandlerAdded Then
                DBObjectHandlerAdded = False
                RemoveHandler acDocument.Database.ObjectOpenedForModify, AddressOf Db_ObjectOpenedForModify
            End If

            ' New empty collections are created for the next command, which the object handlers
            ' fill while it runs.
            ModifiedSymbols = New ObjectIdCollection
            ModifiedConnections = New ObjectIdCollection
            ModifiedEnvelopes = New ObjectIdCollection

            erasedConnections = New ObjectIdCollection
            erasedEnvelopes = New ObjectIdCollection
            ConnectionsToRegenerate = New ObjectIdCollection
            Log("Connection command ended ended")
        Catch ex As System.Exception
            Log("Connection command ended exception " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the model for the connections attached to the polyline and adds each id not already in
    ''' ConnectionsToRegenerate. Nothing is added when that collection is Nothing, and any exception
    ''' is ignored.
    ''' </summary>
    Private Sub AddConnectionToRegenForJumper(ByVal dbObj As Autodesk.AutoCAD.DatabaseServices.Polyline)
        Try
            Dim oneSymCol As ObjectIdCollection = PerDocConnections(acDocument).GetConnectedConnectionInfo(dbObj)
            If ConnectionsToRegenerate IsNot Nothing Then
                For Each Objid As ObjectId In oneSymCol
                    If Not ConnectionsToRegenerate.Contains(Objid) Then
                        ConnectionsToRegenerate.Add(Objid)
                    End If
                Next
            End If
        Catch ex As System.Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens the id for read and passes it to the polyline overload. If the object is not a
    ''' polyline, the cast throws, the transaction aborts and nothing is queued.
    ''' </summary>
    Private Sub AddConnectionToRegenForJumper(ByVal objid As ObjectId)
        Using tr As Transaction = acDocument.TransactionManager.StartTransaction()
            Try
                Dim dbObj As Autodesk.AutoCAD.DatabaseServices.Polyline = tr.GetObject(objid, OpenMode.ForRead)
                AddConnectionToRegenForJumper(dbObj)
                tr.Commit()
            Catch ex As System.Exception
                tr.Abort()
            End Try
        End Using
    End Sub
End Class
