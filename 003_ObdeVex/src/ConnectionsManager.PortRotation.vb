' Rotates an external port symbol by turning the geometry inside its block definition instead of
' the reference's own rotation. Text is kept at its earlier angle, the symbol's visual center
' stays where it was, and the rotation is recorded in "FlipAndRotate" extended data.
' RotateExternalPortSymbol drives this, calling GetLocationAfterReset to re-center each rotated
' text item and UpdateFlipXData at the end. RotatePortOneLineToAnother maps a pair of position
' codes to an angle in degrees, and RemoveXdataFromPort clears a port's "EnvelopeData".
' ObjectErasedHandler reacts to erase and unerase events, filling the shared collections
' erasedEnvelopes, erasedConnections, ConnectionsToRegenerate and ErasedSymbol, and cleaning up
' jumping reference links.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Imports System.Collections.ObjectModel
Imports HyDrawCAD_InsertSymbol
Imports HyDrawCAD_JumpingReferance
Imports HyDrawCAD_DesignNote
Imports HyDrawCAD2024_Utility
Imports HyDrawCAD_ObjectsManager

Partial Public Class ConnectionsManager
    Implements IExtensionApplication

    ''' <summary>
    ''' Rotates the entities of blkRef's definition about the definition origin by RotationAngle
    ''' degrees, counterclockwise for positive values, so blkRef.Rotation itself is not changed.
    ''' blkRef must belong to acTrans, and the caller commits.
    ''' </summary>
    Public Shared Sub RotateExternalPortSymbol(acTrans As Transaction, blkRef As BlockReference, RotationAngle As Double)
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim blkDef As BlockTableRecord = DirectCast(acTrans.GetObject(blkRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
        Dim maxPoint As Point3d = blkRef.GeometryExtentsBestFit().MaxPoint
        Dim minPoint As Point3d = blkRef.GeometryExtentsBestFit().MinPoint
        ' XY midpoint of the best-fit extents with Z forced to 0, for example min (0,0) and max
        ' (10,4) give (5,2). It is the pivot for solenoid attributes and the target for the final
        ' repositioning.
        Dim centerPtBeforeRotation As Point3d = New Point3d((minPoint.X + (maxPoint.X - minPoint.X) / 2), (minPoint.Y + (maxPoint.Y - minPoint.Y) / 2), 0)
        ' When other references share this definition, for example three ports using one block, a
        ' private copy is made so that only blkRef changes.
        If blkDef.GetBlockReferenceIds(True, False).Count > 1 Then
            Dim acDBTmp As Database = acDoc.Database.Wblock(blkDef.ObjectId)
            ' Inserts the written-out definition as a new block definition, which is then given a
            ' GUID name so it cannot collide with an existing one.
            Dim btrId As ObjectId = acDoc.Database.Insert(String.Empty, acDBTmp, True)
            blkRef.UpgradeOpen()
            blkRef.BlockTableRecord = btrId
            blkDef = DirectCast(acTrans.GetObject(btrId, OpenMode.ForWrite), BlockTableRecord)
            blkDef.Name = Guid.NewGuid().ToString()
            acDBTmp.Dispose()
        End If

        ' The definition must be writable before its entities are transformed.
        blkDef.UpgradeOpen()

        ' Converts degrees to radians, for example 90 becomes π/2. The parameter is overwritten,
        ' so every later use of RotationAngle is in radians.
        RotationAngle = Math.PI / 180.0 * RotationAngle
        Dim curRotation As Double = RotationAngle

        Dim curRotationAxis As Vector3d = New Vector3d(0.0, 0.0, 1.0)
        ' Nothing for the Point3d structure is the origin, so the pivot is the definition's base
        ' point.
        Dim curBasePoint As Point3d = Nothing
        Dim curTransMat As Matrix3d = Matrix3d.Rotation(curRotation, curRotationAxis, curBasePoint)
        Dim enumrator As BlockTableRecordEnumerator = blkDef.GetEnumerator()
        While enumrator.MoveNext()
            Dim ent As Entity = DirectCast(acTrans.GetObject(enumrator.Current, OpenMode.ForWrite), Entity)
            ' Attribute references skip the general transform and are handled by tag in the Else
            ' branch.
            If Not TypeOf ent Is AttributeReference Then
                ent.TransformBy(curTransMat)
                ' Nested block references turn with the rest. Each non-blank attribute of theirs
                ' then has its rotation reduced by the angle and is re-centered, so the text keeps
                ' its reading direction.
                If TypeOf ent Is BlockReference Then
                    Dim BlockRef As BlockReference = CType(ent, BlockReference)
                    Dim acAttColl As AttributeCollection
                    acAttColl = BlockRef.AttributeCollection
                    For Each objID As ObjectId In acAttColl
                        Dim acAttRef As AttributeReference
                        acAttRef = acTrans.GetObject(objID, OpenMode.ForWrite)
                        If Not acAttRef.TextString.Trim = String.Empty Then
                            Dim attExtents As Extents3d = acAttRef.GeometricExtents
                            Dim attRotationAngle As Double = RotationAngle
                            ' Exact comparison. With a 90° input, an attribute reading exactly π
                            ' gets attRotationAngle = π/2 − π/2 = 0, so its rotation is left as it
                            ' is.
                            If acAttRef.Rotation = Math.PI Then
                                attRotationAngle -= (Math.PI / 2)
                            End If
                            acAttRef.Rotation = acAttRef.Rotation - attRotationAngle
                            ' Moves the attribute so the center of its extents after the rotation
                            ' change equals the center measured before it.
                            acAttRef.Position = GetLocationAfterReset(acAttRef.Position, attExtents, acAttRef.GeometricExtents)
                        End If
                    Next
                ElseIf TypeOf ent Is MText Then
                    Dim accMText As MText = CType(ent, MText)
                    If Not accMText.Text.Trim = String.Empty Then
                        ' Any error while measuring or rotating this MText is swallowed, so the
                        ' remaining entities are still processed.
                        Try
                            Dim mTextExtents As Extents3d = accMText.GeometricExtents
                            accMText.Rotation = accMText.Rotation - RotationAngle
                            accMText.Location = GetLocationAfterReset(accMText.Location, mTextExtents, accMText.GeometricExtents)
                        Catch ex As System.Exception

                        End Try
                    End If
                ElseIf TypeOf ent Is DBText Then
                    Dim accText As DBText = CType(ent, DBText)
                    If Not accText.TextString.Trim = String.Empty Then
                        Try
                        Catch ex As System.Exception

                        End Try
                    End If
                End If
            Else
                Dim acAttRef As AttributeReference = CType(ent, AttributeReference)
                ' The tag is upper-cased before comparison, so only an upper-case strItemIDTag can
                ' match. Matching attributes are left completely untouched.
                If Not acAttRef.Tag.ToUpperInvariant = strItemIDTag Then
                    acAttRef.TransformBy(curTransMat)
                    If Not acAttRef.TextString.Trim = String.Empty Then
                        Dim attExtents As Extents3d = acAttRef.GeometricExtents
                        acAttRef.Rotation = acAttRef.Rotation - RotationAngle
                        acAttRef.Position = GetLocationAfterReset(acAttRef.Position, attExtents, acAttRef.GeometricExtents)
                    End If
                End If
            End If
        End While
        ' The current UCS Z axis serves as the rotation axis for the solenoid attributes below.
        Dim curUCS As Matrix3d = acDoc.Editor.CurrentUserCoordinateSystem
        Dim curCS As CoordinateSystem3d = curUCS.CoordinateSystem3d
        Dim objAttColl As AttributeCollection = blkRef.AttributeCollection
        For Each objID As ObjectId In objAttColl
            Dim acAttRef As AttributeReference
            acAttRef = acTrans.GetObject(objID, OpenMode.ForWrite)
            ' The Contains checks are case-sensitive. These attributes belong to the reference,
            ' not the definition, so they are turned separately about the symbol's original
            ' center. Their own rotation is then restored and they are re-centered, so the text
            ' moves with the symbol but keeps its angle.
            If acAttRef.Tag.Trim.Contains("Solenoid") And (acAttRef.Tag.Trim.Contains("Function") Or acAttRef.Tag.Trim.Contains("ID")) Then
                If acAttRef.TextString <> "" Then
                    Dim Currentroatation As Double = acAttRef.Rotation
                    acAttRef.TransformBy(Matrix3d.Rotation(RotationAngle, curCS.Zaxis, centerPtBeforeRotation))
                    Dim attExtents As Extents3d = acAttRef.GeometricExtents
                    acAttRef.Rotation = Currentroatation
                    acAttRef.Position = GetLocationAfterReset(acAttRef.Position, attExtents, acAttRef.GeometricExtents)
                End If
            End If
        Next

        blkRef.UpgradeOpen()
        ' Points the reference at the definition that was edited, which is the copy when one was
        ' made.
        blkRef.BlockTableRecord = blkDef.ObjectId

        blkDef.Dispose()

        ' The extents are re-measured after the geometry change to find where the center ended up.
        Dim maxPointAfterRot As Point3d = blkRef.GeometryExtentsBestFit().MaxPoint
        Dim minPointAfterRot As Point3d = blkRef.GeometryExtentsBestFit().MinPoint
        Dim centerPtAfterRotation As Point3d = New Point3d((minPointAfterRot.X + (maxPointAfterRot.X - minPointAfterRot.X) / 2), (minPointAfterRot.Y + (maxPointAfterRot.Y - minPointAfterRot.Y) / 2), 0)
        ' Translates the reference by the drift of its center. For example, a center before of
        ' (5,2) and after of (6,1) gives a move of (−1,1).
        blkRef.Position = blkRef.Position.TransformBy(Matrix3d.Displacement(centerPtAfterRotation.GetVectorTo(centerPtBeforeRotation)))
        ' Passes only the rotation flag, which increments the stored rotation count.
        UpdateFlipXData(blkRef, acTrans, False, False, True)
    End Sub
    ''' <summary>
    ''' Reads the first three ExtendedDataReal values, in order, into F, D and R, and the last
    ''' Integer16 into a rotation count. It then rebuilds the "FlipAndRotate" buffer for whichever
    ''' operation flags are set and writes it to blkRef. The Real slots are written from Boolean
    ''' values.
    ''' </summary>
    Private Shared Sub UpdateFlipXData(ByRef blkRef As BlockReference, oTrans As Transaction, IsFHorizontal As Boolean, IsFvertical As Boolean, IsRotation As Boolean)
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim xRb As ResultBuffer = blkRef.GetXDataForApplication("FlipAndRotate")
        Dim FValue As Boolean
        Dim DValue As Boolean
        Dim RValue As Boolean
        If xRb IsNot Nothing Then
            Dim RvalueNo As Integer = 0
            Dim rbIter As Integer = 0
            ' Real values are assigned to F, D and R in the order they appear. Any Real beyond the
            ' third is ignored.
            For Each typedV As TypedValue In xRb
                If typedV.TypeCode = DxfCode.ExtendedDataReal Then
                    If rbIter = 0 Then
                        FValue = typedV.Value
                    ElseIf rbIter = 1 Then
                        DValue = typedV.Value
                    ElseIf rbIter = 2 Then
                        RValue = typedV.Value
                    End If
                    rbIter += 1

                End If
                If typedV.TypeCode = DxfCode.ExtendedDataInteger16 Then
                    RvalueNo = typedV.Value
                End If
            Next

            ' The buffer is rebuilt from scratch. If none of the three flags is set, it holds only
            ' the application name, and writing it removes the values.
            xRb = New ResultBuffer
            xRb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "FlipAndRotate"))

            ' A horizontal flip sets F to True, unless F was already True and neither D nor R was
            ' set, in which case F becomes False.
            If IsFHorizontal Then
                If FValue Then
                    If DValue = True Or RValue = True Then
                        xRb.Add(New TypedValue(DxfCode.ExtendedDataReal, True))
                    Else
                        xRb.Add(New TypedValue(DxfCode.ExtendedDataReal, False))
                    End If
                Else
                    xRb.Add(New TypedValue(DxfCode.ExtendedDataReal, True))
                End If
                xRb.Add(New TypedValue(DxfCode.ExtendedDataReal, DValue))
                xRb.Add(New TypedValue(DxfCode.ExtendedDataReal, RValue))
                xRb.Add(New TypedValue(DxfCode.ExtendedDataInteger16, RvalueNo))
            End If
            ' A vertical flip treats D the same way, keeping F, R and the count as they were.
            If IsFvertical Then
                xRb.Add(New TypedValue(DxfCode.ExtendedDataReal, FValue))
                If DValue Then
                    If FValue = True Or RValue = True Then
                        xRb.Add(New TypedValue(DxfCode.ExtendedDataReal, True))
                    Else
                        xRb.Add(New TypedValue(DxfCode.ExtendedDataReal, False))
                    End If
                Else
                    xRb.Add(New TypedValue(DxfCode.ExtendedDataReal, True))
                End If
                xRb.Add(New TypedValue(DxfCode.ExtendedDataReal, RValue))
                xRb.Add(New TypedValue(DxfCode.ExtendedDataInteger16, RvalueNo))
            End If
            ' For example, F=True, D=False, R=False and count 2 become F=True, D=False, R=True and
            ' count 3. R turns False only when it was True and neither flip is set. The count
            ' always rises by one.
            If IsRotation Then
                xRb.Add(New TypedValue(DxfCode.ExtendedDataReal, FValue))
                xRb.Add(New TypedValue(DxfCode.ExtendedDataReal, DValue))
                If RValue Then
                    If FValue Or DValue Then
                        xRb.Add(New TypedValue(DxfCode.ExtendedDataReal, True))
                        xRb.Add(New TypedValue(DxfCode.ExtendedDataInteger16, RvalueNo + 1))
                    Else
                        xRb.Add(New TypedValue(DxfCode.ExtendedDataReal, False))
                        xRb.Add(New TypedValue(DxfCode.ExtendedDataInteger16, RvalueNo + 1))
                    End If
                Else
                    xRb.Add(New TypedValue(DxfCode.ExtendedDataReal, True))
                    xRb.Add(New TypedValue(DxfCode.ExtendedDataInteger16, RvalueNo + 1))
                End If
            End If
        Else
            ' On the first operation for this reference, the flags are stored as given and the
            ' count starts at 0.
            xRb = New ResultBuffer
            xRb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "FlipAndRotate"))
            xRb.Add(New TypedValue(DxfCode.ExtendedDataReal, IsFHorizontal))
            xRb.Add(New TypedValue(DxfCode.ExtendedDataReal, IsFvertical))
            xRb.Add(New TypedValue(DxfCode.ExtendedDataReal, IsRotation))
            xRb.Add(New TypedValue(DxfCode.ExtendedDataInteger16, 0))
        End If

        ' An extended data application name must be registered in the RegAppTable before data
        ' under it can be attached, so it is added and handed to the transaction when missing.
        Dim regAppTbl As RegAppTable = acDoc.Database.RegAppTableId.GetObject(OpenMode.ForWrite)
        If regAppTbl.Has(xRb.AsArray()(0).Value) = False Then
            Dim regAppTblRec As New RegAppTableRecord
            regAppTblRec.Name = CStr(xRb.AsArray()(0).Value)
            regAppTbl.Add(regAppTblRec)
            oTrans.AddNewlyCreatedDBObject(regAppTblRec, True)
        End If
        blkRef.UpgradeOpen()
        ' Replaces this application's extended data on the reference. Data of other applications
        ' is kept.
        blkRef.XData = xRb
        blkRef.DowngradeOpen()
    End Sub
    ''' <summary>
    ''' Takes the XY midpoints, with Z set to 0, of the extents before and after a change, and moves
    ''' LocationPoint by the vector from the after-midpoint to the before-midpoint. The midpoint is
    ''' the same whichever corner is used as the start. For example, a before box of (0,0)-(4,2) has
    ''' midpoint (2,1), and an after box of (1,0)-(3,4) has midpoint (2,2), so a point at (0,0)
    ''' moves to (0,−1).
    ''' </summary>
    Private Shared Function GetLocationAfterReset(LocationPoint As Point3d, ExtentsBefore As Extents3d, ExtentsAfter As Extents3d) As Point3d
        Dim maxPoint As Point3d = ExtentsBefore.MinPoint
        Dim minPoint As Point3d = ExtentsBefore.MaxPoint
        Dim centerPtBeforeRotation As Point3d = New Point3d((maxPoint.X + (minPoint.X - maxPoint.X) / 2), (maxPoint.Y + (minPoint.Y - maxPoint.Y) / 2), 0)

        Dim maxPointAfterRot As Point3d = ExtentsAfter.MinPoint
        Dim minPointAfterRot As Point3d = ExtentsAfter.MaxPoint
        Dim centerPtBAfterRotation As Point3d = New Point3d((maxPointAfterRot.X + (minPointAfterRot.X - maxPointAfterRot.X) / 2), (maxPointAfterRot.Y + (minPointAfterRot.Y - maxPointAfterRot.Y) / 2), 0)
        Return LocationPoint.TransformBy(Matrix3d.Displacement(centerPtBAfterRotation.GetVectorTo(centerPtBeforeRotation)))
    End Function
    ''' <summary>
    ''' Clears the "EnvelopeData" extended data from blkRef when it is present. The reference must
    ''' be open in the caller's transaction.
    ''' </summary>
    Public Shared Sub RemoveXdataFromPort(tr As Transaction, blkRef As BlockReference)
        Dim xRb As New ResultBuffer
        xRb = blkRef.GetXDataForApplication("EnvelopeData")
        If xRb IsNot Nothing Then
            Dim Rvalue As Double
            For Each typedV As TypedValue In xRb
                If typedV.TypeCode = DxfCode.ExtendedDataScale Then
                    Rvalue = typedV.Value
                    Exit For
                End If
            Next
            blkRef.UpgradeOpen()
            ' A buffer holding only the application name removes all of that application's values
            ' from the reference.
            blkRef.XData = New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, "EnvelopeData"))
        End If
    End Sub
    ''' <summary>
    ''' Returns the turn in degrees from the stored position code to the new one, for codes 0, 1, 2
    ''' and 4. Opposite pairs, 0 with 1 and 2 with 4, give 180, and the other pairs give ±90. For
    ''' example, stored 0 and new 2 give 90. Equal codes or any unlisted code fall off the end and
    ''' return 0.
    ''' </summary>
    Private Shared Function RotatePortOneLineToAnother(acDoc As Document, oTrans As Transaction, oPortBlk As BlockReference, oPosition As Integer, oPositionInXdata As Integer) As Double

        If oPositionInXdata = 0 Then
            If oPosition = 1 Then
                Return 180
            ElseIf oPosition = 2 Then
                Return 90
            ElseIf oPosition = 4 Then
                Return -90
            End If
        End If
        If oPositionInXdata = 1 Then 'same as L position in layout
            If oPosition = 0 Then
                Return 180
            ElseIf oPosition = 2 Then
                Return -90
            ElseIf oPosition = 4 Then
                Return 90
            End If
        End If
        If oPositionInXdata = 2 Then
            If oPosition = 0 Then
                Return -90
            ElseIf oPosition = 1 Then
                Return 90
            ElseIf oPosition = 4 Then
                Return 180
            End If

        End If
        If oPositionInXdata = 4 Then
            If oPosition = 0 Then
                Return 90
            ElseIf oPosition = 1 Then
                Return -90
            ElseIf oPosition = 2 Then
                Return 180
            End If
        End If
    End Function


    ''' <summary>
    ''' Handles erase and unerase notifications. It records erased envelopes, connections and
    ''' symbols in shared collections, queues affected connections for regeneration, and removes
    ''' jumping reference links.
    ''' </summary>
    Private Sub ObjectErasedHandler(sender As Object, e As ObjectErasedEventArgs)
        If acDocument Is Nothing Then Exit Sub
        If acDocument.IsActive = False Then Exit Sub
        Dim strcomdnm As String = acDocument.CommandInProgress.ToUpperInvariant
        ' Objects erased by PURGE are ignored.
        If strcomdnm.ToUpperInvariant.Contains("PURGE") Then Exit Sub

        If TypeOf e.DBObject Is Polyline Then
            If e.DBObject.IsErased = True Then
                ' The symbol property helper is created the first time it is needed and reused on
                ' later calls.
                If Objsymbolprop Is Nothing Then
                    Objsymbolprop = New SymbolProperty(acDocument, objcutility, ObjSettingsutility, ObjhyDrawUnits)
                End If
                If Objsymbolprop.IsEnvelope(e.DBObject) = True Then
                    If erasedConnections IsNot Nothing Then
                        If Not erasedEnvelopes.Contains(e.DBObject.ObjectId) Then
                            erasedEnvelopes.Add(e.DBObject.ObjectId)
                        End If
                    End If
                Else
                    ' This is a substring test on the literal, so ERASE, DELETESYMBOL, fragments
                    ' such as DELETE, and an empty command name all match. The next check excludes
                    ' the empty name.
                    If "ERASE|DELETESYMBOL".Contains(strcomdnm.ToUpperInvariant) Then
                        If Not strcomdnm.Equals("") Then
                            If DeleteConnInMultipleBPort(e.DBObject) = True Then
                                acDocument.Editor.UpdateScreen()
                            End If
                        End If
                    End If

                    'Storing Assciated Object of Connections from perdoccollection to connection regenCollection
                    Try
                        ' Gathers the connection objects tied to the erased polyline and queues
                        ' each one once for regeneration. Any failure here is ignored, so the
                        ' erase handling continues.
                        If PerDocConnections.ContainsKey(acDocument) Then
                            Dim objCollOfPoints As Point3dCollection = New Point3dCollection
                            Dim objCollOfConnObj As ObjectIdCollection = PerDocConnections(acDocument).GetConnectionInfo(e.DBObject, objCollOfPoints)
                            If ConnectionsToRegenerate IsNot Nothing Then
                                For Each connObj As ObjectId In objCollOfConnObj
                                    If Not ConnectionsToRegenerate.Contains(connObj) Then
                                        ConnectionsToRegenerate.Add(connObj)
                                    End If
                                Next
                            End If
                        End If

                    Catch
                    End Try

                    ' The empty string is also a substring, so polylines erased with no command in
                    ' progress are not recorded, in the same way as during INSERTJUMPINGREFERENCE.
                    If erasedConnections IsNot Nothing And "INSERTJUMPINGREFERENCE".Contains(strcomdnm.ToUpperInvariant) = False Then
                        If Not erasedConnections.Contains(e.DBObject.ObjectId) Then
                            erasedConnections.Add(e.DBObject.ObjectId)
                        End If
                    End If
                End If
            Else
                ' Covers polylines restored by undo or redo. The substring test also matches names
                ' such as "U".
                If "UNDO|MREDO".Contains(strcomdnm.ToUpper) Then
                    AddConnectionToRegenForJumper(e.DBObject)
                End If

            End If


            'Functionality to delete jumping reference symbol in jumper line
        ElseIf TypeOf e.DBObject Is BlockReference Then
            If e.DBObject.IsErased = True Then
                ' Only block references that carry "JumpingReference" data take this path.
                Dim ObjJRXdata As ResultBuffer = e.DBObject.GetXDataForApplication("JumpingReference")
                If ObjJRXdata IsNot Nothing Then
                    Dim LinkHandle As String = String.Empty
                    Try
                        Dim Indx As Integer = 0
                        For Each typedV As TypedValue In ObjJRXdata
                            ' Takes the seventh typed value, counting the application name entry,
                            ' as the linked object's handle.
                            Indx += 1
                            If Indx = 7 Then
                                LinkHandle = typedV.Value.ToString
                                Exit For
                            End If
                        Next

                        acDocument = Application.DocumentManager.MdiActiveDocument
                        ' An empty or non-numeric handle makes CLng throw. The outer Try catches
                        ' this, and the handler then ends without action.
                        Dim longJumpingRefHandle As Long = CLng(LinkHandle)
                        Dim blkObjectid As ObjectId
                        blkObjectid = acDocument.Database.GetObjectId(False, New Handle(longJumpingRefHandle), 0)
                        If blkObjectid.IsErased Then
                            Exit Sub
                        End If
                        ' Uses its own transaction. It commits after the linked polyline is
                        ' checked and aborts if any step throws.
                        Using objTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction
                            Try
                                Dim objGetObjFromHN As Polyline = PublicFunctions.GetEntityFromHandle(objTrans, LinkHandle)
                                If objGetObjFromHN IsNot Nothing Then
                                    CheckConnectionHasJumpingReference(objTrans, objGetObjFromHN)
                                End If
                                objTrans.Commit()

                            Catch ex As System.Exception
                                objTrans.Abort()

                            End Try
                        End Using

                    Catch ex As System.Exception
                    End Try
                    ' Jumping reference blocks stop here, so they are never added to ErasedSymbol.
                    Exit Sub
                Else
                    ' Every other erased block reference is recorded as an erased symbol.
                    ErasedSymbol.Add(e.DBObject.ObjectId)
                End If
            End If
        End If
    End Sub


End Class
