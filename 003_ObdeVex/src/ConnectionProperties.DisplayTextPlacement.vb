Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports System.Math
Imports Autodesk.AutoCAD.PlottingServices

Imports System.Collections.ObjectModel

Imports System.Collections.Generic
Imports HyDrawSystem
Imports Autodesk.AutoCAD

Imports HyDrawCAD_ObjectsManager

Partial Public Class ConnectionProperties

    ''' <summary>
    ''' Get Location of Other Display Text when ConnectionLine End is changed
    ''' </summary>
    Private Function GetTextPosition(ConLine As Polyline, OText As MText, IsOtherEnd As Boolean) As Point3d

        Dim tPoint As New Point3d
        Dim VecToStart As New Vector3d
        Dim p1 As New Point3d

        Dim OffsetFromLine As Double = 6

        '----------------------------------------------------------
        'Multiply to 4 if it is represented 
        'a picture more than once in same view
        '----------------------------------------------------------
        Dim OffsetAlongLine As Double = 4
        Dim OffsetAcrossLine As Double = 0.0

        '----------------------------------------------------------
        'Multiply to 4 if it is represented 
        'a picture more than once in same view
        '----------------------------------------------------------

        If ObjSettingsutility Is Nothing Then ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)

        ' The imperial values equal 6 / 25.4 and 4 / 25.4.
        If ObjSettingsutility.DrawingUnit = HyDrawCAD2024_Utility.Settings.EnumUnitType._Imperial Then
            OffsetFromLine = 0.236
            OffsetAlongLine = 0.157
        End If

        '-----------------------------------------------------
        OffsetFromLine = OffsetFromLine + OText.ActualWidth
        '----------------------------------------------------


        Dim StartPointIsNew As Boolean = False
        Dim EndPointIsNew As Boolean = False

        '--------------------------------------------------------
        'Calculate the placement of the display text
        '--------------------------------------------------------
        If ConLine.IsWriteEnabled = False Then ConLine.UpgradeOpen()
        ' An exact match between the first two vertices marks a zero-length first segment, which
        ' would give a zero direction vector, so that duplicate vertex is removed for the
        ' measurement and put back below. This needs at least two vertices.
        If ConLine.StartPoint.Equals(ConLine.GetPoint3dAt(1)) Then
            ConLine.RemoveVertexAt(0)
            StartPointIsNew = True
        End If
        ' The same check at the far end removes the duplicate second-to-last vertex. The count is
        ' read again here, so this works whether or not the start vertex was removed above.
        If ConLine.EndPoint.Equals(ConLine.GetPoint3dAt(ConLine.NumberOfVertices - 2)) Then
            ConLine.RemoveVertexAt(ConLine.NumberOfVertices - 2)
            EndPointIsNew = True
        End If

        '--------------------------------------------------------
        'Calculate the placement of the display text
        '--------------------------------------------------------
        If IsOtherEnd Then
            p1 = ConLine.EndPoint
            Dim p2 As Point3d = ConLine.GetPoint3dAt(ConLine.NumberOfVertices - 2)

            ' If the end segment is shorter than the label's width plus the gap, the label is
            ' moved to the corner vertex and follows the next segment. For example, a metric label
            ' 20 wide needs 26, so a 15-long end segment is skipped. Lines with only two vertices
            ' never move.
            If ConLine.NumberOfVertices >= 3 Then
                If p1.DistanceTo(p2) < OffsetFromLine Then
                    p1 = ConLine.GetPoint3dAt(ConLine.NumberOfVertices - 2)
                    p2 = ConLine.GetPoint3dAt(ConLine.NumberOfVertices - 3)
                End If
            End If

            VecToStart = p1.GetVectorTo(p2)
        Else
            p1 = ConLine.StartPoint
            Dim p2 As Point3d = ConLine.GetPoint3dAt(1)

            If ConLine.NumberOfVertices >= 3 Then
                If p1.DistanceTo(p2) < OffsetFromLine Then
                    p1 = ConLine.GetPoint3dAt(1)
                    p2 = ConLine.GetPoint3dAt(2)
                End If
            End If

            VecToStart = p1.GetVectorTo(p2)
        End If
        '----------------------------------------------------------


        If StartPointIsNew Then
            ' This restores the removed start duplicate from the current start point with zero
            ' bulge and zero width. The polyline's vertex count and ends are then as before, but
            ' the restored vertex always gets zero bulge and width.
            ConLine.AddVertexAt(0, New Point2d(ConLine.StartPoint.X, ConLine.StartPoint.Y), 0, 0, 0)
        End If
        If EndPointIsNew Then
            ' Inserting at NumberOfVertices - 1 puts the copy just before the last vertex, which
            ' restores the far-end duplicate.
            ConLine.AddVertexAt(ConLine.NumberOfVertices - 1, New Point2d(ConLine.EndPoint.X, ConLine.EndPoint.Y), 0, 0, 0)
        End If
        ' ConLine is left open for read afterwards, even if the caller had it open for write.
        ConLine.DowngradeOpen()

        '--------------------------------------------------------
        'Get point to place the text at
        '--------------------------------------------------------
        Dim newPt As Point3d
        ' Only axis-parallel directions are matched, using the default tolerance. In every case
        ' the attachment is chosen so the text runs along the segment away from p1, starting
        ' OffsetAlongLine from it. OffsetAcrossLine is 0, so the text is centred on the line itself.
        If VecToStart.IsCodirectionalTo(Vector3d.XAxis) Then                'Line towards +ve  X
            OText.Attachment = AttachmentPoint.MiddleLeft
            newPt = New Point3d(p1.X + OffsetAlongLine, p1.Y + OffsetAcrossLine, 0)
            OText.Rotation = 0
        ElseIf VecToStart.IsCodirectionalTo(Vector3d.XAxis.Negate) Then     'Line towards -ve X
            newPt = New Point3d(p1.X - OffsetAlongLine, p1.Y + OffsetAcrossLine, 0)
            OText.Attachment = AttachmentPoint.MiddleRight
            OText.Rotation = 0
        ElseIf VecToStart.IsCodirectionalTo(Vector3d.YAxis) Then            'Line towards +ve  Y
            newPt = New Point3d(p1.X - OffsetAcrossLine, p1.Y + OffsetAlongLine, 0)
            OText.Attachment = AttachmentPoint.MiddleLeft
            ' 1.57 radians is just under 90 degrees, so vertical labels read upward.
            OText.Rotation = 1.57
        ElseIf VecToStart.IsCodirectionalTo(Vector3d.YAxis.Negate) Then     'Line towards -ve Y
            newPt = New Point3d(p1.X - OffsetAcrossLine, p1.Y - OffsetAlongLine, 0)
            OText.Attachment = AttachmentPoint.MiddleRight
            OText.Rotation = 1.57
        Else
            ' A diagonal segment places the label on p1 itself and keeps its previous attachment
            ' and rotation.
            newPt = p1
        End If
        '----------------------------------------------------------

        If OText.Text.Trim <> "" Then
            '----------------------------------------------------------
            'Check condition for background if exists
            '----------------------------------------------------------
            OText.UseBackgroundColor = True
            ' The background fill hides the line under the label, because the label sits on the
            ' line. A blank label gets no fill change.
            OText.BackgroundFill = True
            OText.BackgroundScaleFactor = 1.1
        End If

        Return (newPt)

    End Function

    Public Sub ChangeDisplayTextHandleOfConnectionLines(ConLineIDMapping As IdMapping, PropTextIDMapping As IdMapping)

        Using Tr As Transaction = acDocument.Database.TransactionManager.StartTransaction()

            '-------------------------------------------------------------------------
            'Creating one dictionary to store display text handle 
            'as key and display text objectid as value
            '-------------------------------------------------------------------------
            Dim PropTextObjid As New Dictionary(Of String, ObjectId)
            ' Keys are the decimal string of the source handle's Value. This must be the same
            ' format in which the line xdata stores label handles, or no label is ever matched.
            For Each IdPair As IdPair In PropTextIDMapping
                PropTextObjid.Add(IdPair.Key.Handle.Value.ToString, IdPair.Value)
            Next

            '--------------------------------------------------------------------------
            ' Creating another dictionary to store conn line handle as 
            ' key and  new conline objectid as value
            '--------------------------------------------------------------------------
            Dim NewConLineObjid As New Dictionary(Of String, ObjectId)
            For Each IdPair As IdPair In ConLineIDMapping
                NewConLineObjid.Add(IdPair.Key.Handle.Value.ToString, IdPair.Value)
            Next

            Dim ConLineId As ObjectId
            Dim tmpConLine As Polyline

            Dim DisplayTextHandles As Collection
            Dim DisplayextId As ObjectId
            Dim tmpDisplayText As MText

            For i As Integer = 0 To NewConLineObjid.Count - 1
                ' Keys(i) and Values(i) pair up because a dictionary enumerates keys and values in
                ' the same order. Each indexed access walks the collection from the start.
                ConLineId = NewConLineObjid.Values(i)
                tmpConLine = Tr.GetObject(ConLineId, OpenMode.ForWrite)

                ' Get the display text handles from xdata of Conline
                DisplayTextHandles = PublicFunctions.GetDisplayTextHandles(tmpConLine)
                If DisplayTextHandles.Count > 0 Then
                    Dim HandleDuringEntmakexPair As New Dictionary(Of String, String)
                    For Each DisplayTextHandle As String In DisplayTextHandles
                        ' Only labels copied in the same operation are remapped. Handles of labels
                        ' that were not copied stay in the line xdata unchanged.
                        If PropTextObjid.ContainsKey(DisplayTextHandle) Then
                            DisplayextId = PropTextObjid(DisplayTextHandle)
                            tmpDisplayText = Tr.GetObject(DisplayextId, OpenMode.ForWrite)
                            ' The map goes from old label handle to new label handle. A handle
                            ' listed twice in one line's xdata makes Add throw, and no commit
                            ' happens.
                            HandleDuringEntmakexPair.Add(DisplayTextHandle, tmpDisplayText.Handle.Value.ToString)

                            '-------------------------------------------------------------------------------------
                            ' For the displaytext which bz_lineID xdata is blank, we assume it is the displaytext 
                            ' for newly added connectionline. 
                            ' If the InternalName of the connectionline is same with the name in xdata of displaytext.
                            ' We consider this displaytext is the displaytext for connectionline. So, we need to  
                            ' update the handle of the connectionline to xdata of displaytext.
                            '-------------------------------------------------------------------------------------
                            Dim BzLineID As String = PublicFunctions.GetLineHandleOfDisplayText(tmpDisplayText)
                            ' A copied label still points to the source line's old handle. Only
                            ' then is it relinked to the new line, and labels that point elsewhere
                            ' are left alone.
                            If BzLineID = NewConLineObjid.Keys(i) Then
                                PublicFunctions.AddXdataToDisplayText(acDocument, Tr, tmpDisplayText, tmpConLine)
                            End If

                        End If
                    Next

                    If HandleDuringEntmakexPair.Count > 0 Then
                        '----------------------------------------------------------------------
                        'Get current bl_lineid xdata of Conline and replace with the key of 
                        'dictionary. If the key of item of dictionary is found, then replace 
                        'with the value of item 
                        ' Replacing the oldhandles with the new handles in xdata of connection line
                        '----------------------------------------------------------------------
                        PublicFunctions.ReplaceOldTextHandlesInLine(tmpConLine, HandleDuringEntmakexPair)
                    End If

                End If

            Next

            ' Everything commits here at once. An exception earlier disposes the transaction
            ' without commit, so no line or label keeps a partial relink.
            Tr.Commit()
        End Using

    End Sub
    ''' <summary>
    ''' Same as the IdMapping version, but the caller builds the maps. Keys must be old handles in
    ''' the same decimal Handle.Value form that the line xdata holds.
    ''' </summary>
    Public Sub ChangeDisplayTextHandleOfConnectionLines_New(ConLineIDMapping As Dictionary(Of String, ObjectId), PropTextIDMapping As Dictionary(Of String, ObjectId))

        Using Tr As Transaction = acDocument.Database.TransactionManager.StartTransaction()

            Dim ConLineId As ObjectId
            Dim tmpConLine As Polyline

            Dim DisplayTextHandles As Collection
            Dim DisplayextId As ObjectId
            Dim tmpDisplayText As MText
            For i As Integer = 0 To ConLineIDMapping.Count - 1
                ConLineId = ConLineIDMapping.Values(i)
                tmpConLine = Tr.GetObject(ConLineId, OpenMode.ForWrite)

                ' Get the display text handles from xdata of Conline
                DisplayTextHandles = PublicFunctions.GetDisplayTextHandles(tmpConLine)
                If DisplayTextHandles.Count > 0 Then
                    Dim HandleDuringEntmakexPair As New Dictionary(Of String, String)
                    For Each DisplayTextHandle As String In DisplayTextHandles
                        If PropTextIDMapping.ContainsKey(DisplayTextHandle) Then
                            DisplayextId = PropTextIDMapping(DisplayTextHandle)
                            tmpDisplayText = Tr.GetObject(DisplayextId, OpenMode.ForWrite)
                            HandleDuringEntmakexPair.Add(DisplayTextHandle, tmpDisplayText.Handle.Value.ToString)

                            '-------------------------------------------------------------------------------------
                            ' For the displaytext which bz_lineID xdata is blank, we assume it is the displaytext 
                            ' for newly added connectionline. 
                            ' If the InternalName of the connectionline is same with the name in xdata of displaytext.
                            ' We consider this displaytext is the displaytext for connectionline. So, we need to  
                            ' update the handle of the connectionline to xdata of displaytext.
                            '-------------------------------------------------------------------------------------
                            Dim BzLineID As String = PublicFunctions.GetLineHandleOfDisplayText(tmpDisplayText)
                            If BzLineID = ConLineIDMapping.Keys(i) Then
                                PublicFunctions.AddXdataToDisplayText(acDocument, Tr, tmpDisplayText, tmpConLine)
                            End If

                        End If
                    Next

                    If HandleDuringEntmakexPair.Count > 0 Then
                        '----------------------------------------------------------------------
                        'Get current bl_lineid xdata of Conline and replace with the key of 
                        'dictionary. If the key of item of dictionary is found, then replace 
                        'with the value of item 
                        ' Replacing the oldhandles with the new handles in xdata of connection line
                        '----------------------------------------------------------------------
                        PublicFunctions.ReplaceOldTextHandlesInLine(tmpConLine, HandleDuringEntmakexPair)
                    End If

                End If

            Next

            Tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Last update: Sep 15, 2020 - Add line length condition for displaying text on both side
    ''' Last update: Aug 18, 2023 - Copy and move the other displaytext when trim or extend a ofconnectionline
    ''' </summary>
    Public Sub UpdateLocationOfOtherDisplayTextAfterTrim(ConLine As Polyline, acTrans As Transaction)

        Dim DisplayTextPlacement As Boolean
        Dim MinLengOnDisplayText As Double
        Dim dt As DBObject
        Dim mText As MText
        Dim mText_O As MText

        Dim id As ObjectId

        '------------------------------------------------------------------------------------------------------
        'Read Display Text Both Side Option for both vertical and horizontal model 
        'the Settings Drawing
        '------------------------------------------------------------------------------------------------------
        If ObjSettingsutility Is Nothing Then ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)

        DisplayTextPlacement = ObjSettingsutility.DisplayTextBothSide
        MinLengOnDisplayText = ObjSettingsutility.MinConLengthDualDispText

        Dim DisplayTextBlId As String = PublicFunctions.GetDisplayTextHandle(ConLine)
        id = PublicFunctions.GetObjectIDFromHandle(DisplayTextBlId)
        If id.IsNull = False And id.IsErased = False Then

            dt = acTrans.GetObject(id, OpenMode.ForRead)
            If TypeOf dt Is MText Then

                mText = dt
                mText.UpgradeOpen()
                '----------------------------------------------------------------------
                'Update Location of P1 Display Text
                '----------------------------------------------------------------------
                mText.Location = GetTextPosition(ConLine, mText, False)
                mText.DowngradeOpen()

                '----------------------------------------------------------------------
                'Update Location of P2 Display Text
                '----------------------------------------------------------------------
                DisplayTextBlId = PublicFunctions.GetOtherDisplayTextHandle(mText)
                id = PublicFunctions.GetObjectIDFromHandle(DisplayTextBlId)
                If id.IsNull = False And id.IsErased = False Then
                    dt = acTrans.GetObject(id, OpenMode.ForRead)
                    If TypeOf dt Is MText Then
                        mText_O = dt
                        Dim P_OtherId = PublicFunctions.GetOtherDisplayTextHandle(mText_O)
                        ' The far label is touched only when it links back to this label. A
                        ' one-sided link, for example one left by a copy, is neither moved nor
                        ' erased.
                        If P_OtherId = mText.Handle.Value.ToString Then
                            mText_O.UpgradeOpen()

                            If DisplayTextPlacement = True Then
                                ' When both-side display is on, a line shorter than the minimum
                                ' loses its far label, and the main label's link to it is cleared.
                                ' A line exactly at the minimum keeps it. This method never
                                ' creates a missing far label.
                                If ConLine.Length < MinLengOnDisplayText Then
                                    mText_O.Erase()
                                    PublicFunctions.RemoveXdataForOtherDisplayText(mText)
                                Else
                                    mText_O.Location = GetTextPosition(ConLine, mText_O, True)
                                    mText_O.DowngradeOpen()
                                End If
                            Else
                                mText_O.Erase()
                                PublicFunctions.RemoveXdataForOtherDisplayText(mText)
                            End If

                        End If
                    End If
                End If

            End If
        End If

    End Sub

    Public Sub UpdateLocationDisplayText(ConLine As Polyline, acTrans As Transaction, oDisp As Autodesk.AutoCAD.Geometry.Matrix3d, ModifyMainText As Boolean, ModifySecondaryText As Boolean, Optional DrawingSettings As HyDrawCAD2024_Utility.Settings = Nothing)

        Dim DisplayTextPlacement As Boolean
        Dim MinLengOnDisplayText As Double
        Dim dt As DBObject
        Dim mText As MText
        Dim mText_O As MText

        Dim id As ObjectId

        ' Only lines in model space are processed; lines in paper space or block definitions are
        ' skipped. The name test ignores case.
        If ConLine.BlockName.ToLowerInvariant.Equals("*Model_Space".ToLowerInvariant) Then

            Dim DisplayTextBlId As String = PublicFunctions.GetDisplayTextHandle(ConLine)

            id = PublicFunctions.GetObjectIDFromHandle(DisplayTextBlId)
            If id.IsNull = False And id.IsErased = False Then
                dt = acTrans.GetObject(id, OpenMode.ForWrite)
                If TypeOf dt Is MText Then

                    '------------------------------------------------------------------------------------------------------
                    'Read Display Text Both Side Option for both vertical and horizontal model 
                    'the Settings Drawing
                    '------------------------------------------------------------------------------------------------------
                    If DrawingSettings Is Nothing Then
                        If ObjSettingsutility Is Nothing Then ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
                        DrawingSettings = ObjSettingsutility
                    End If

                    DisplayTextPlacement = DrawingSettings.DisplayTextBothSide
                    MinLengOnDisplayText = DrawingSettings.MinConLengthDualDispText
                    mText = dt

                    '----------------------------------------------------------------------
                    'Update Location of P1 Display Text
                    '----------------------------------------------------------------------
                    mText.Location = GetTextPosition(ConLine, mText, False)

                    '----------------------------------------------------------------------
                    'Update Location of P2 Display Text
                    '----------------------------------------------------------------------
                    DisplayTextBlId = PublicFunctions.GetOtherDisplayTextHandle(mText)
                    id = PublicFunctions.GetObjectIDFromHandle(DisplayTextBlId)
                    If id.IsNull = False And id.IsErased = False Then
                        dt = acTrans.GetObject(id, OpenMode.ForWrite)
                        If TypeOf dt Is MText Then
                            mText_O = dt
                            Dim P_OtherId = PublicFunctions.GetOtherDisplayTextHandle(mText_O)
                            ' The same mutual-link rule as after a trim applies here, so the far
                            ' label of another pair is never moved or erased.
                            If P_OtherId = mText.Handle.Value.ToString Then
                                If DisplayTextPlacement = True Then
                                    If ConLine.Length < MinLengOnDisplayText Then
                                        mText_O.Erase()
                                        PublicFunctions.RemoveXdataForOtherDisplayText(mText)
                                    Else
                                        mText_O.Location = GetTextPosition(ConLine, mText_O, True)
                                        mText_O.DowngradeOpen()
                                    End If
                                Else
                                    mText_O.Erase()
                                    PublicFunctions.RemoveXdataForOtherDisplayText(mText)
                                End If
                            End If
                        End If
                    Else
                        ' This branch runs when the far label is missing: no link, a null id, or
                        ' an erased object. It is created only with both-side display on and a
                        ' length of at least the minimum, the same boundary at which a shorter
                        ' line loses it.
                        If DisplayTextPlacement = True Then
                            If ConLine.Length >= MinLengOnDisplayText Then
                                'Copy the displaytext based on the different location in other end line
                                Dim objidcopy As ObjectId = CopyConnDisplayText(mText, acTrans)
                                Dim mTextCopy As MText = acTrans.GetObject(objidcopy, OpenMode.ForWrite)
                                mTextCopy.Location = GetTextPosition(ConLine, mTextCopy, True)


                                '---------------------------------------------------------------------------------------------------------------------
                                ' Add the xdata for single and both side displaytext with opposite handle to recognize the real location of other
                                ' display text
                                '---------------------------------------------------------------------------------------------------------------------
                                PublicFunctions.AddXdataForOtherDisplayText(acDocument, acTrans, mTextCopy, mText.Handle.Value.ToString)
                                PublicFunctions.AddXdataForOtherDisplayText(acDocument, acTrans, mText, mTextCopy.Handle.Value.ToString)
                            End If
                        End If
                    End If

                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Any xdata registered under "DisplayTextModified" counts as modified; its content is ignored.
    ''' </summary>
    Private Function IsDisplayTextModified(oText As MText) As Boolean

        Dim ModifiedData As ResultBuffer = oText.GetXDataForApplication("DisplayTextModified")
        If Not ModifiedData Is Nothing Then
            Return True
        End If
        Return False

    End Function

    Public Sub ShowHideDisplayText(Conline As Polyline, oPropSpec As Object, Visible As Boolean)
        ShowHideDisplayTextCopy(Conline, oPropSpec, Visible)
        ' The line's own label is handled first, then the label of the matching polyline. Only the
        ' matching one is reported to its system.
        Dim oMatchingSymbol As Polyline = FindMatchingHandle(Conline.ObjectId)
        If Not oMatchingSymbol.ObjectId.IsNull Then
            ShowHideDisplayTextCopy(oMatchingSymbol, oPropSpec, Visible)
            ' Notify Change in Symbol within a System
            HyDrawObjectsManager.UpdateActiveHyDrawSystem(oMatchingSymbol.ObjectId)
        End If
    End Sub
    Public Sub ShowHideDisplayTextCopy(Conline As Polyline, oPropSpec As Object, Visible As Boolean)

        ' In reference-edit mode the work goes to ShowHideDisplayTextNew, and none of the
        ' transaction below runs.
        If PublicFunctions.IsRefEditMode(acDocument) Then

            ShowHideDisplayTextNew(Conline, oPropSpec, Visible)

        Else

            ' Declare a New Collection
            Dim oPropSpecExploded As New Collection

            ' Variables      
            Dim DisplayTextHandle = ""
            '----------------------------------------------------------
            ' Start a Transaction
            '----------------------------------------------------------
            Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
                ' Any exception aborts the whole transaction without a message, so partly written
                ' visibility xdata is discarded too.
                Try
                    'Get display text handle from the current symbol
                    DisplayTextHandle = PublicFunctions.GetDisplayTextHandle(Conline)

                    Dim id As ObjectId = PublicFunctions.GetObjectIDFromHandle(DisplayTextHandle)
                    If id.IsNull = False And id.IsErased = False Then
                        Dim obj As DBObject = acTrans.GetObject(id, OpenMode.ForRead)

                        If TypeOf obj Is MText Then
                            Dim Text As MText = obj

                            '-----------------------------------------------------------------
                            ' Check the Exploded Text [Yes / No Replace Handle Od this Symbol / Text]
                            '-----------------------------------------------------------------

                            IsExplodedCon(Text, Conline, acTrans)

                            '-----------------------------------------------------------------
                            ' Get the Original ConLine Replaced Handle from the Xdata of Current Symbol / Text
                            '-----------------------------------------------------------------
                            Dim OriginalHandle As String = PublicFunctions.GetLineHandleOfDisplayText(Text)

                            '-----------------------------------------------------------------
                            ' Check the Proposed Symbol, Whether is it Original ConLine or Copying ConLine
                            ' if original symbol / copied symbols -> Visibility -> Yes
                            '-----------------------------------------------------------------
                            If OriginalHandle = Conline.Handle.Value.ToString Then
                                ' Find and add or replace the Xdata With 'Visibility' with True / False Text
                                PublicFunctions.UpdateVisibilityXDataInDisplayText(Text, oPropSpec.InternalName, Visible, acTrans)

                                RefreshDisplayText(Conline.ObjectId, Nothing, Nothing)

                            End If

                            Text.Dispose()
                        End If
                    Else
                        ' With no label found, showing a property creates one. Hiding one only
                        ' hides an existing text found under that property's name.
                        If Visible = True Then
                            ' Add visibility xdata with property name & text for 1st time when coming from default script file
                            AddorReplaceOldDisplayProperty(Conline, oPropSpec.InternalName, Visible, acTrans, Nothing, Nothing)
                        Else
                            If Visible = False Then
                                HideOldDisplayText(Conline, oPropSpec.InternalName, acTrans)
                            End If
                        End If
                    End If

                    ' Commit the Current Transaction
                    acTrans.Commit()
                Catch e As System.Exception
                    ' Otherwise an Error Has Occured, we assume the User has Pressed [ ESC ] Hence Abort Any Current Transaction
                    acTrans.Abort()
                End Try
            End Using


        End If

    End Sub

    ''' <summary>
    ''' hide the existing display text if property value is updated as blank value
    ''' </summary>
    Private Sub HideOldDisplayText(conline As Polyline, InternalName As String, actrans As Transaction)

        ' The lookup here is by property name. Only a DBText is hidden; an MText found under that
        ' handle is left as it is.
        Dim DisplayTextBlId As String = PublicFunctions.GetDisplayTextHandle(conline, InternalName)
        Dim DisplayTextId As ObjectId = PublicFunctions.GetObjectIDFromHandle(DisplayTextBlId)
        If DisplayTextId.IsNull = False And DisplayTextId.IsErased = False Then

            Dim dt As DBObject = actrans.GetObject(DisplayTextId, OpenMode.ForRead)
            If TypeOf (dt) Is DBText Then
                Dim textdt As DBText = dt
                textdt.UpgradeOpen()
                textdt.Visible = False
                textdt.DowngradeOpen()
            End If
        End If


    End Sub
    Private Function IsExplodedCon(oText As MText, ConLine As Polyline, acTrans As Transaction) As Boolean
        '--------------------------------------------------------------------------
        ' Compare handle from the exploded symbol
        '--------------------------------------------------------------------------

        Dim DisplayTextHandle As String = PublicFunctions.GetLineHandleOfDisplayText(oText)
        ' A label linked to some other line is relinked only when that link equals this line's
        ' original handle.
        If Not DisplayTextHandle.Equals(ConLine.Handle.Value.ToString) Then ' check for display text which is not attached to symbol
            Dim OriginalHandle As String = oEntOriginalHandle(ConLine)
            If DisplayTextHandle = OriginalHandle Then
                '--------------------------------------------------------------------------
                ' Add Xdata to the Symbol if the Attached Handle if this Text
                '--------------------------------------------------------------------------
                PublicFunctions.AddXdataToDisplayText(acDocument, acTrans, oText, ConLine)
                IsExplodedCon = True
            End If
        End If

    End Function

    ''' <summary>
    ''' This builds the label as the ItemID followed by the visible non-empty values, joined with
    ''' "-". For example, P1, DN50 and PN16 give "P1-DN50-PN16". It also rewrites the visibility
    ''' xdata for each property.
    ''' </summary>
    Private Function GetVisiblePropValueString(conline As Polyline, InternalName As String, Visible As Boolean, Text As MText, acTrans As Transaction) As String

        If ObjSettingsutility Is Nothing Then ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)

        Dim DefTextList As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Dim PropValue As String
        Dim PrevPropValue As String = ""
        Dim PreviousPropTextHeight As Double = 0.0

        Dim TextHeight As Double = ObjSettingsutility.DisplayTextSize

        Dim tmpDisplayProperties As New HyDrawSystem.DisplayProperties

        tmpDisplayProperties = ReadDisplayProperties(conline)

        ' Get the Item Id
        PropValue = GetPropValue(acTrans, conline, "ItemID", "InternalProperties")

        Dim PropertyVisibleText As String = PropValue

        ' ItemID is always recorded as visible and always starts the text.
        PublicFunctions.AddVisibilityXdataToDisplayText(acDocument, acTrans, Text, "ItemID", PropValue, TextHeight, True, ObjSettingsutility)

        ' Loop through each Property 
        For PN As Integer = 0 To tmpDisplayProperties.Count - 1
            ' Only the named property's state changes, and only in this in-memory list.
            If tmpDisplayProperties.Item(PN).InternalName = InternalName Then
                If Visible = True Then
                    tmpDisplayProperties.Item(PN).Visible = DisplayState.Visible
                Else
                    tmpDisplayProperties.Item(PN).Visible = DisplayState.Hidden
                End If
            End If
            PreviousPropTextHeight = PublicFunctions.ReadHeightXDataFromDisplayText(Text, conline, ObjSettingsutility, tmpDisplayProperties.Item(PN).InternalName)

            PropValue = GetConnectionDisplayPropertyVal(conline.ObjectId, tmpDisplayProperties.Item(PN).InternalName, Nothing)
            ' The raw value is kept for the xdata, so stored values never carry the height
            ' formatting added below.
            PrevPropValue = PropValue
            If tmpDisplayProperties.Item(PN).Visible = DisplayState.Visible Then
                If Not PreviousPropTextHeight = 0.0 Then
                    If PropValue <> "" Then
                        ' A stored height becomes an inline MText height factor relative to
                        ' DisplayTextSize. For example, 3.5 over 2.5 gives "{\H1.4x;DN50}".
                        PropValue = "{\H" & (PreviousPropTextHeight / TextHeight).ToString(System.Globalization.CultureInfo.InvariantCulture) & "x;" & PropValue & "}"
                    End If
                End If
                If Not PropValue = "" Then
                    If PropertyVisibleText = "" Then
                        PropertyVisibleText = PropValue
                    Else
                        PropertyVisibleText = PropertyVisibleText & "-" & PropValue
                    End If
                Else
                    ' A visible property with an empty value is recorded as hidden, and it adds no
                    ' "-" separator.
                    tmpDisplayProperties.Item(PN).Visible = DisplayState.Hidden
                End If
            End If

            PublicFunctions.AddVisibilityXdataToDisplayText(acDocument, acTrans, Text, tmpDisplayProperties.Item(PN).InternalName, PrevPropValue, TextHeight, tmpDisplayProperties.Item(PN).Visible, ObjSettingsutility)

            ' Loop through each Property 
        Next
        ' The text is hidden only when the ItemID and every visible value are empty.
        If PropertyVisibleText = "" Then
            Text.Visible = False
        Else
            Text.Visible = True
        End If
        Return PropertyVisibleText
    End Function
    ''' <summary>
    ''' The new value oValue is used for the changed property instead of the stored value. Unlike
    ''' the visible-string builder, this writes no xdata and applies no height formatting.
    ''' </summary>
    Private Function GetUpdatedPropValueString(conline As Polyline, InternalName As String, oValue As String, Text As MText, acTrans As Transaction) As String
        Dim PropValue As String
        Dim tmpDisplayProperties As New HyDrawSystem.DisplayProperties

        tmpDisplayProperties = ReadDisplayProperties(conline)

        Dim PropTextVisible As String = ""
        Dim PropertyVisibleText As String = ""
        Dim PropertyValueForID As String = ""

        ' Get the Item Id

        If InternalName.ToUpperInvariant.Equals("ITEMID") Then
            '-----------------------------------------------------------------------
            'If the internal name of property is itemid, the frompropvalue variable
            ' will return the propvalue of itemid of the original symbol
            '-----------------------------------------------------------------------
            PropertyValueForID = oValue
        Else
            '-----------------------------------------------------------------------
            'If the internal name of property is not itemid, the frompropvalue variable
            ' will return the itemid of the original symbol
            '-----------------------------------------------------------------------
            PropertyValueForID = GetPropValue(acTrans, conline, "ItemID", "InternalProperties")
        End If
        PropertyVisibleText = PropertyValueForID

        ' Loop through each Property 
        For PN As Integer = 0 To tmpDisplayProperties.Count - 1

            If tmpDisplayProperties.Item(PN).Visible = DisplayState.Visible Then
                If Not (tmpDisplayProperties.Item(PN).InternalName = InternalName) Then

                    PropValue = GetConnectionDisplayPropertyVal(conline.ObjectId, tmpDisplayProperties.Item(PN).InternalName, Nothing)
                Else
                    PropValue = oValue
                End If
                If PropValue <> "" Then
                    If PropertyVisibleText = "" Then
                        PropertyVisibleText = PropValue
                    Else
                        PropertyVisibleText = PropertyVisibleText & "-" & PropValue
                    End If
                End If
            End If

            ' Loop through each Property 
        Next
        If PropertyVisibleText = "" Then
            Text.Visible = False
        Else
            Text.Visible = True
        End If
        Return PropertyVisibleText
    End Function

End Class
