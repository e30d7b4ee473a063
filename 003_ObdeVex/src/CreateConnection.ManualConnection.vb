' Builds manual connection polylines between symbols, connections and free points, and prepares
' the line style and endpoints they use. SetLineProperties resolves a connection type into shared
' style fields (layer, colour, linetype, weight, scale, application and names), loading the
' linetype through LoadLineType, and MakeManualConnection later applies those fields to the
' polyline it creates. MakeManualConnection and GetConnectionPoints read selection state that is
' filled in while the editor prompts run: snap point, symbol or connection hit, and SecB port
' position and id. So each captures those fields right after its prompt returns. When an end lands
' on a symbol's SecB port, MakeManualConnection moves that polyline end outward by an extension
' length and calls DrawExtensionLine, which adds a short line inside the symbol's block
' definition, removes port B when nothing is connected there and inserts a SecB port.
Imports ObdeVex.CreateOrEditConnections
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports HyDrawDefaultValues
Imports acadApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports HyDrawCAD_ObjectsManager
Imports HyDrawCAD_InsertSymbol
Imports HyDrawCAD.HyDrawLicense
Imports HyDrawDataInterface
Imports HyDrawCAD_JumpingReferance

Partial Public Class CreateConnection

    ''' <summary>
    ''' Prompts for the start point, lets the user draw the rest with PolyLineJig, then in one
    ''' transaction adjusts ends that sit on SecB ports, applies the connection style fields, adds
    ''' the polyline to model space and registers its properties. The prompt and the jig fill the
    ''' shared selection fields, so those are read right after each call. Any exception inside the
    ''' transaction aborts it and is swallowed, leaving the drawing unchanged.
    ''' </summary>
    Private Sub MakeManualConnection(Optional ByRef CheckManualConnection As Boolean = False)

        Dim PromtConnectionReset As PromptPointOptions = New PromptPointOptions(vbLf & oResManager.GetString("PromptoptionSelectFirstPointOfConnection"))


        Dim PResultReset As PromptPointResult = acDocument.Editor.GetPoint(PromtConnectionReset)


        If PResultReset.Status = PromptStatus.OK Then
            ' Captured now because isSymbolSelected is overwritten during the jig;
            ' isSecondPointOnSymbol is later read from the same field.
            isFirstPointOnSymbol = isSymbolSelected

            ' SelPoint is used as is for a symbol or connection hit; only a free pick is converted
            ' from UCS to WCS.
            If isSymbolSelected Or isConSelected Then
                FirstPoint = SelPoint
            Else
                FirstPoint = PResultReset.Value
                FirstPoint = TransformPointUCStoWCS(FirstPoint)

            End If

            Dim savedSecBPortPositionStr As String = String.Empty
            Dim savedSecBPortPosition As Point3d

            Dim SymbolID As ObjectId
            Dim checkManual As Boolean


            ' The first pick's SecB port data are saved here because the jig may set
            ' ConnectionToSecBPort, SecBportPosition and SecBPortObjID again for the second end.
            If ConnectionToSecBPort Then
                savedSecBPortPosition = SecBportPosition
                savedSecBPortPositionStr = SecBportPositionStr

                SymbolID = SecBPortObjID

                checkManual = True
            End If
            ' Reset so that a True value after the jig can only come from the second end.
            ConnectionToSecBPort = False


            ConnectionJig = New PolyLineJig(FirstPoint)

            ' Only Cancel stops here; any other status still builds the connection from the jig
            ' polyline.
            Dim PResConLJig As PromptStatus = ConnectionJig.Run()

            If PResConLJig = PromptStatus.Cancel Then
                ConnectionJig = Nothing
                Exit Sub
            End If

            ' The transaction is committed only at the end of the Try; the lock and the
            ' transaction are disposed in Finally either way.
            Dim acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()

            ' Lock the document while the connection is under process
            Dim docLock As DocumentLock = acDocument.LockDocument(DocumentLockMode.ProtectedAutoWrite, Nothing, Nothing, False)

            Try

                ' Open the Block table for read  
                Dim acBlkTbl As BlockTable
                acBlkTbl = acTrans.GetObject(acDocument.Database.BlockTableId,
                                             OpenMode.ForRead)

                ' Open the Block table record Model space for write  
                Dim acBlkTblRec As BlockTableRecord
                acBlkTblRec = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace),
                                                OpenMode.ForWrite)

                Dim acPoly As Polyline = ConnectionJig.Polyline

                ' Read after the jig, so it reflects whether the last picked end lies on a symbol.
                isSecondPointOnSymbol = isSymbolSelected


                ' Runs only when both ends hit SecB ports on different symbols: the first end is
                ' extended here from the saved data, and the second end is handled by the block
                ' below using the current SecBPort fields. If both ends are on the same symbol,
                ' the first end is left as drawn.
                If checkManual And ConnectionToSecBPort Then
                    If Not SymbolID = SecBPortObjID Then
                        Dim secbPortPoint As Point3d = savedSecBPortPosition

                        Dim blkRef As BlockReference = acTrans.GetObject(SymbolID, OpenMode.ForWrite)

                        Dim con As Line = Nothing
                        Dim conPoint As Point3d = New Point3d

                        ' The position string picks the direction. For example, a RIGHT port at
                        ' (10,5) with ExtensionLength 4 and Consta 2 gives (12,5,0). If no keyword
                        ' matches, conPoint keeps its default (0,0,0), and Z is always 0.
                        If savedSecBPortPositionStr.Contains("RIGHT") Then
                            conPoint = New Point3d(secbPortPoint.X + ExtensionLength / Consta, secbPortPoint.Y, 0)
                        ElseIf savedSecBPortPositionStr.Contains("LEFT") Then
                            conPoint = New Point3d(secbPortPoint.X - ExtensionLength / Consta, secbPortPoint.Y, 0)
                        ElseIf savedSecBPortPositionStr.Contains("BOTTOM") Then
                            conPoint = New Point3d(secbPortPoint.X, secbPortPoint.Y - ExtensionLength / Consta, 0)
                        ElseIf savedSecBPortPositionStr.Contains("TOP") Then
                            conPoint = New Point3d(secbPortPoint.X, secbPortPoint.Y + ExtensionLength / Consta, 0)
                        End If


                        'convert the co-ordinates to blockReference co-ordinate System
                        con = New Line(secbPortPoint.TransformBy(blkRef.BlockTransform.Inverse), conPoint.TransformBy(blkRef.BlockTransform.Inverse))

                        'Draw Extension Line.

                        DrawExtensionLine(acTrans, con, conPoint, acPoly, savedSecBPortPositionStr, SymbolID)


                        ' Marks the symbol for redraw, since its block definition has just gained
                        ' the extension line.
                        blkRef.RecordGraphicsModified(True)

                        Dim termPnt As Point3d = conPoint

                        ' Replaces the polyline's first vertex with the outer end of the
                        ' extension, so the connection meets the new line rather than the port
                        ' itself.
                        acPoly.RemoveVertexAt(0)

                        acPoly.AddVertexAt(0, New Point2d(termPnt.X, termPnt.Y), 0, 0, 0)

                    End If

                End If

                Dim acPolyStartPt, acPolyEndPt As Point3d

                ' Endpoints are read after the first-end adjustment, so a moved start vertex is
                ' what gets checked for terminators.
                acPolyStartPt = acPoly.GetPoint3dAt(0)
                acPolyEndPt = acPoly.GetPoint3dAt(acPoly.NumberOfVertices - 1)

                'Used for deleting the terminator in autoconnection
                DeleteTerminatorIfConnected(acPolyStartPt)
                DeleteTerminatorIfConnected(acPolyEndPt)


                ' SecBPortObjID is not cleared after the first pick, so this block handles
                ' whichever SecB port the fields still describe. An end counts as on the port when
                ' it is within 0.1 of SecBportPosition; the start is tested first, so only one end
                ' is adjusted.
                If Not SecBPortObjID = Nothing Then
                    Dim secbportSymbol As BlockReference = acTrans.GetObject(SecBPortObjID, OpenMode.ForWrite)
                    Dim conStartPt As Point3d = acPoly.GetPoint3dAt(0)
                    Dim conEndPt As Point3d = acPoly.GetPoint3dAt(acPoly.NumberOfVertices - 1)

                    Dim checklineat0 As Boolean = False
                    Dim checklineatEnd As Boolean = False

                    If PublicFunctions.DistanceFromPoint(SecBportPosition, conStartPt) < 0.1 Then
                        checklineat0 = True
                    ElseIf PublicFunctions.DistanceFromPoint(SecBportPosition, conEndPt) < 0.1 Then
                        checklineatEnd = True
                    End If

                    Dim con As Line = Nothing
                    Dim conPoint As Point3d = New Point3d

                    ' If neither end matched, con stays Nothing and DrawExtensionLine below does
                    ' nothing, but the SecB port state is still reset.
                    If checklineat0 Or checklineatEnd Then
                        If SecBportPositionStr.Contains("RIGHT") Then
                            conPoint = New Point3d(SecBportPosition.X + ExtensionLength / Consta, SecBportPosition.Y, 0)
                        ElseIf SecBportPositionStr.Contains("LEFT") Then
                            conPoint = New Point3d(SecBportPosition.X - ExtensionLength / Consta, SecBportPosition.Y, 0)
                        ElseIf SecBportPositionStr.Contains("BOTTOM") Then
                            conPoint = New Point3d(SecBportPosition.X, SecBportPosition.Y - ExtensionLength / Consta, 0)
                        ElseIf SecBportPositionStr.Contains("TOP") Then
                            conPoint = New Point3d(SecBportPosition.X, SecBportPosition.Y + ExtensionLength / Consta, 0)
                        End If

                        'convert the co-ordinates to blockReference co-ordinate System
                        con = New Line(SecBportPosition.TransformBy(secbportSymbol.BlockTransform.Inverse), conPoint.TransformBy(secbportSymbol.BlockTransform.Inverse))


                        ' The start vertex is removed and reinserted at index 0, and the end
                        ' vertex is removed and appended at the new count, so vertex order is
                        ' kept.
                        If checklineat0 Then

                            conStartPt = conPoint

                            acPoly.RemoveVertexAt(0)
                            acPoly.AddVertexAt(0, New Point2d(conStartPt.X, conStartPt.Y), 0, 0, 0)
                        End If

                        If checklineatEnd Then
                            conEndPt = conPoint

                            acPoly.RemoveVertexAt(acPoly.NumberOfVertices - 1)
                            acPoly.AddVertexAt(acPoly.NumberOfVertices, New Point2d(conEndPt.X, conEndPt.Y), 0, 0, 0)

                        End If
                    End If

                    DrawExtensionLine(acTrans, con, conPoint, acPoly, SecBportPositionStr, SecBPortObjID)

                    secbportSymbol.RecordGraphicsModified(True)

                    ' Clears the shared SecB port and FBPort state so the next connection starts
                    ' without it.
                    SecBportPosition = Nothing
                    ConnectionToSecBPort = False
                    SecBPortObjID = New ObjectId
                    FBPort = New ObjectId
                End If


                acDocument.Editor.UpdateScreen()


                ' Each end on a symbol gets a duplicate vertex. For example, a three-vertex jig
                ' with both ends on symbols becomes five vertices and passes the greater-than-four
                ' test for ChangeConnectionToRightAngle, while a two-vertex one reaches only four
                ' and stays as drawn.
                If isFirstPointOnSymbol = True Then
                    Dim Pnt As Point2d = acPoly.GetPoint2dAt(0)
                    acPoly.AddVertexAt(0, Pnt, 0, 0, 0)

                End If

                If isSecondPointOnSymbol = True Then
                    Dim Pnt As Point2d = acPoly.GetPoint2dAt(acPoly.NumberOfVertices - 1)
                    acPoly.AddVertexAt(acPoly.NumberOfVertices, Pnt, 0, 0, 0)
                End If

                If acPoly.NumberOfVertices > 4 Then
                    PublicFunctions.ChangeConnectionToRightAngle(acPoly)
                End If


                ' Style values come from the fields set by SetLineProperties, so that method must
                ' have run for the connection type in use.
                acPoly.LayerId = PublicFunctions.GetLayerID(acDocument, acTrans, ConLineLayer)
                acPoly.Linetype = ConLineType
                acPoly.Color = ConLineColor
                acPoly.LineWeight = ConLineWeight
                acPoly.LinetypeScale = ConLineLTScale
                PublicFunctions.AddXdataToConnection(acDocument, acTrans, acPoly)
                ' Appended to model space and registered with the transaction, so the polyline is
                ' kept on commit and discarded on abort.
                acBlkTblRec.AppendEntity(acPoly)
                acTrans.AddNewlyCreatedDBObject(acPoly, True)

                Dim ConProperties As ConnectionProperties = New ConnectionProperties(acDocument)

                ' Settings are read from the document once and reused on later calls.
                If ObjSettingsutility Is Nothing Then
                    ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
                End If
                ConProperties.AddConnectionProperties(acTrans, acPoly, ConApplication, ConTypeName, ConInternalName, ObjSettingsutility, ActualConnectionType)


                ConProperties = Nothing


                Dim ModConnection As ModifyConnection = New ModifyConnection
                ModConnection.CheckJoinConnectionForALine(acPoly, ObjSettingsutility)

                ModConnection = Nothing

                ' Needs acPoly.ObjectId, which exists only after AppendEntity above.
                HyDrawObjectsManager.UpdateActiveHyDrawSystem(acPoly.ObjectId, Nothing, Nothing)

                acTrans.Commit()

            Catch ex As Exception
                ' The error is swallowed; aborting discards the polyline, extension lines and port
                ' changes made in this transaction.
                acTrans.Abort()
            Finally
                docLock.Dispose()
                acTrans.Dispose()
            End Try

            ConnectionJig = Nothing


        End If

    End Sub

    ''' <summary>
    ''' Adds the extension line to the symbol's block definition and swaps its ports: port B is
    ''' removed when no connection in ConnList ends at the first B port, and a SecB port is inserted
    ''' at SymSecBPortPosition. The line must already be in the block's coordinates. Nothing happens
    ''' when the line is Nothing.
    ''' </summary>
    Private Sub DrawExtensionLine(ByVal acTrans As Transaction, ByVal secBPortExtensionline As Line, ByVal SymSecBPortPosition As Point3d _
                                  , ByVal conPline As Polyline, ByVal SecBportPositionString As String, ByVal SymbolId As ObjectId)
        If secBPortExtensionline IsNot Nothing Then

            Dim blkRef As BlockReference = acTrans.GetObject(SymbolId, OpenMode.ForWrite)

            Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(blkRef.BlockTableRecord, OpenMode.ForWrite)


            '
            ' Check if there is any other block reference exists
            '
            If acBlkTblRec.GetBlockReferenceIds(True, False).Count > 1 Then
                ' When other references share the definition, it is copied with Wblock and
                ' inserted back as a new definition that only this reference points to, so the
                ' edits below leave other instances of the symbol unchanged.
                Dim blockDef As Database = acDocument.Database.Wblock(acBlkTblRec.ObjectId)
                Dim createdBlockDefnId As ObjectId =
            acDocument.Database.Insert(String.Empty, blockDef, True)

                '
                ' Change the block reference to point to the new defn (create a 
                ' new block in the current space)
                '
                blkRef.BlockTableRecord = createdBlockDefnId

                '
                ' Update block reference to newly created block defn
                '
                acBlkTblRec = acTrans.GetObject(createdBlockDefnId, OpenMode.ForWrite)

                ' A GUID name keeps each copied definition distinct in the block table.
                acBlkTblRec.Name = Guid.NewGuid.ToString
                ' The Wblock database is needed only for the Insert and is disposed afterwards.
                blockDef.Dispose()
            End If

            AddingLayerToSecBPort(acTrans, secBPortExtensionline)
            '
            Dim Pos As Point3d = FindFirstBportPosition(blkRef, acTrans)
            Dim conPoint As Point3d = Pos
            Dim portPositionStr As String = SecBportPositionString
            Dim isSymbolConnected As Boolean = False
            ' A connection counts as attached to the first B port when its start or end is within
            ' 0.1 of the position found in the block.
            For Each Eobj As Polyline In ConnList
                If PublicFunctions.DistanceFromPoint(Eobj.StartPoint, conPoint) < 0.1 Or PublicFunctions.DistanceFromPoint(Eobj.EndPoint, conPoint) < 0.1 Then
                    isSymbolConnected = True
                End If
            Next

            Dim symObjID As ObjectId
            symObjID = SymbolId

            '
            Dim SecBattributePos As String = FirstBportAttributPosition(acTrans, blkRef, conPoint, portPositionStr)

            ' FirstBportAttributPosition has already run while the port still exists; its result
            ' is passed to InsertSecBPortToSymbol below.
            If Not isSymbolConnected Then DeleteFirstBPortIfNotConnected(acTrans, conPoint, symObjID)

            ' Appended to acBlkTblRec, which after the copy above is the definition used only by
            ' this reference.
            acBlkTblRec.AppendEntity(secBPortExtensionline)
            acTrans.AddNewlyCreatedDBObject(secBPortExtensionline, True)
            InsertSecBPortToSymbol(SymbolId, acDocument, SymSecBPortPosition, portPositionStr, conPoint, SecBattributePos)
        End If
    End Sub

    ''' <summary>
    ''' Scans the symbol's block definition. Every nested Port block whose PORT_NAME attribute
    ''' yields port name B is erased, whatever its position. Every line with an end within
    ''' 0.1/Consta of firstBPortPos, once mapped to world coordinates, is erased too.
    ''' </summary>
    Private Sub DeleteFirstBPortIfNotConnected(ByVal acTrans As Transaction, ByVal firstBPortPos As Point3d, ByVal symbolid As ObjectId)
        Dim blkRef As BlockReference = acTrans.GetObject(symbolid, OpenMode.ForWrite)

        ' Get the block table record the block
        '                   reference belongs to
        Dim acBlkTblRec As BlockTableRecord =
                    acTrans.GetObject(blkRef.BlockTableRecord,
                                  OpenMode.ForWrite)

        ' Loop through the entities in the block table 
        '                   record
        For Each objID As ObjectId In acBlkTblRec
            ' Open the entity for write
            Dim acEnt As Entity =
                acTrans.GetObject(objID,
                                  OpenMode.ForWrite)

            ' Check to see whether the entity is a block
            '                       reference
            If TypeOf acEnt Is BlockReference Then
                ' Cast the entity as a block reference
                Dim acBtlkRef As BlockReference = acEnt
                Dim blockName As String = ""
                ' For a dynamic block the name is taken from its dynamic definition, because the
                ' reference itself may use an anonymous block name.
                If acBtlkRef.IsDynamicBlock Then
                    Dim acBlkTblRecObj As BlockTableRecord =
                            acTrans.GetObject(acBtlkRef.DynamicBlockTableRecord,
                                              OpenMode.ForRead)
                    blockName = acBlkTblRecObj.Name
                Else
                    blockName = acBtlkRef.Name
                End If
                If blockName = "Port" Then
                    Dim AttrColl As AttributeCollection =
                                        acBtlkRef.AttributeCollection
                    Dim k As Integer
                    For k = 0 To AttrColl.Count - 1

                        Dim attRef As AttributeReference =
                        acTrans.GetObject(AttrColl(k),
                                          OpenMode.ForWrite)

                        ' Tags are compared in upper case, so PORT_NAME matches in any case.
                        Dim strtag As String = attRef.Tag.ToUpperInvariant()
                        If strtag = "PORT_NAME" Then

                            ' Read the port name
                            Dim strPortName As String = String.Empty
                            ' Read the port number
                            Dim strPortNumber As String = String.Empty

                            ' The port name and number come back through the ByRef strings.
                            PublicFunctions.GetPortNameOfShape(acTrans, attRef, strPortName, strPortNumber)

                            If strPortName.Equals("B") Then
                                acBtlkRef.Erase()
                            End If


                        End If

                    Next

                End If
            ElseIf TypeOf acEnt Is Line Then
                Dim fBportExtensionLine As Line = acEnt

                ' Line endpoints are stored in block coordinates, so BlockTransform moves them to
                ' world coordinates before they are compared with firstBPortPos.
                If (PublicFunctions.DistanceFromPoint(fBportExtensionLine.StartPoint.TransformBy(blkRef.BlockTransform), firstBPortPos) < 0.1 / Consta Or
                    PublicFunctions.DistanceFromPoint(fBportExtensionLine.EndPoint.TransformBy(blkRef.BlockTransform), firstBPortPos) < 0.1 / Consta) Then
                    fBportExtensionLine.Erase()
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Makes sure the upper-cased linetype exists in the drawing, loading it from HyDrawiso.lin or,
    ''' if that throws, from HyDraw.lin. Returns True when it already existed or was loaded, and
    ''' False when both loads fail or the table cannot be read.
    ''' </summary>
    Private Function LoadLineType(ByVal LineTypeName As String) As Boolean
        ' Start a transaction
        Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()
            Try
                ' Open the Linetype table for read
                Dim acLineTypTbl As LinetypeTable

                acLineTypTbl = acTrans.GetObject(acDocument.Database.LinetypeTableId,
                                                OpenMode.ForRead)

                If acLineTypTbl.Has(LineTypeName.ToUpperInvariant) = False Then

                    ' Load the line type from the ISO file, otherwise from the standard file
                    Try
                        acDocument.Database.LoadLineTypeFile(LineTypeName.ToUpperInvariant(), "HyDrawiso.lin")

                    Catch
                        acDocument.Database.LoadLineTypeFile(LineTypeName.ToUpperInvariant(), "HyDraw.lin")
                    End Try
                End If
                acTrans.Commit()
                Return True
            Catch ex As Exception
                acTrans.Abort()
            End Try
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Prompts for both ends of a connection while selection monitoring runs, copying the selection
    ''' state after each prompt into shared fields and the ByRef outputs. Returns False when either
    ''' prompt is not OK or any exception occurs; StopMonitoring runs in every case.
    ''' </summary>
    Public Function GetConnectionPoints(ByRef FirstSymSecBPortPosition As Point3d, ByRef FirstSymSecBPortPositionStr As String, ByRef FirstSymObjId As ObjectId, ByRef SecondSymObjId As ObjectId, ByRef IsFirstPtOnSICV As Boolean,
                                        ByRef IsSecPtOnSICV As Boolean, ByRef SecSymSecBPortPosition As Point3d, ByRef SecSymSecBPortPositionStr As String) As Boolean
        Try
            StartMonitoring(False)
            FirstPointIsInternalPort = False
            Dim PromtConnection As PromptPointOptions = New PromptPointOptions(vbLf & oResManager.GetString("PromptoptionSelectFirstPointOfConnection"))


            Dim PResult As PromptPointResult = acDocument.Editor.GetPoint(PromtConnection)
            '
            If (PResult.Status = PromptStatus.OK) Then
                ' SelPoint is taken first; when neither a symbol nor a connection was hit, it is
                ' replaced below with the converted pick.
                FirstPoint = SelPoint

                FirstPointIsInternalPort = IsInternalPort
                FirstPortApp = PortApplicationType
                isFirstPointOnCon = isConSelected
                isFirstPointOnSymbol = isSymbolSelected
                If ConnectionToSecBPort Then
                    FirstSymSecBPortPosition = SecBportPosition
                    FirstSymSecBPortPositionStr = SecBportPositionStr
                    FirstSymObjId = SecBPortObjID
                    IsFirstPtOnSICV = True
                Else
                    FirstSymObjId = SelectedObjectID
                End If
                ' Cleared so that a set flag after the second prompt refers only to the second
                ' pick.
                ConnectionToSecBPort = False
                If isSymbolSelected Then
                    FirstSymbolExtents = SelSymbolxtents
                    SelSymbolxtents = Nothing
                ElseIf isConSelected Then
                    FirstLineConnectedTo = ConSelectedObjID
                    FirstPointConLineDir = selConLineDir
                    FirstSymbolExtents = New Extents3d(FirstPoint, FirstPoint)
                    FirstPointLine = SelPointLine
                Else
                    FirstPoint = PResult.Value
                    FirstPoint = TransformPointUCStoWCS(FirstPoint)
                    FirstSymbolExtents = New Extents3d(FirstPoint, FirstPoint)
                End If

                PromtConnection.Message = vbLf & oResManager.GetString("PromptoptionSelectSecondPointOfConnection")
                ' The base point gives the second prompt a rubber-band line from the first point;
                ' it is converted back to UCS because the prompt works in UCS.
                PromtConnection.BasePoint = TransformPointWCStoUCS(FirstPoint)
                PromtConnection.UseBasePoint = True




                PResult = acDocument.Editor.GetPoint(PromtConnection)

                If (PResult.Status = PromptStatus.OK) Then
                    ' When the first pick was on a connection and the second on a symbol, the ends
                    ' are swapped: the earlier connection point becomes SecondPoint and the symbol
                    ' pick becomes FirstPoint, so in that case the symbol end comes first.
                    If isFirstPointOnCon And isSymbolSelected Then
                        SecondPoint = FirstPoint
                        isSecondPointOnSymbol = False
                        isSecondPointOnCon = True
                        SecondPointConLineDir = FirstPointConLineDir
                        SecSymbolExtents = FirstSymbolExtents
                        SecondPointLine = FirstPointLine
                        FirstPoint = SelPoint
                        isFirstPointOnSymbol = isSymbolSelected
                        isFirstPointOnCon = isConSelected
                        If isSymbolSelected Then
                            FirstSymbolExtents = SelSymbolxtents
                            FirstSymObjId = SelectedObjectID
                            If ConnectionToSecBPort Then
                                FirstSymSecBPortPosition = SecBportPosition
                                FirstSymSecBPortPositionStr = SecBportPositionStr
                                IsFirstPtOnSICV = True
                            End If
                        ElseIf isConSelected Then
                            SecondLineConnectedTo = ConSelectedObjID
                            FirstPointConLineDir = selConLineDir
                            FirstSymbolExtents = New Extents3d(SecondPoint, SecondPoint)
                            FirstPointLine = SelPointLine
                        Else
                            FirstPoint = PResult.Value
                            FirstPoint = TransformPointUCStoWCS(FirstPoint)
                            FirstSymbolExtents = New Extents3d(SecondPoint, SecondPoint)
                        End If
                    Else
                        ' Usual case: the second pick fills the Second fields and, for a symbol,
                        ' SecondSymObjId and the SecB port outputs.
                        SecondPoint = SelPoint
                        isSecondPointOnSymbol = isSymbolSelected
                        isSecondPointOnCon = isConSelected
                        If isSymbolSelected Then
                            SecSymbolExtents = SelSymbolxtents
                            SecondSymObjId = SelectedObjectID
                            SelSymbolxtents = Nothing
                            If ConnectionToSecBPort Then
                                SecSymSecBPortPosition = SecBportPosition
                                SecSymSecBPortPositionStr = SecBportPositionStr
                                IsSecPtOnSICV = True
                            End If
                        ElseIf isConSelected Then
                            SecondLineConnectedTo = ConSelectedObjID
                            SecondPointConLineDir = selConLineDir
                            SecSymbolExtents = New Extents3d(SecondPoint, SecondPoint)
                            SecondPointLine = SelPointLine
                        Else
                            SecondPoint = PResult.Value

                            SecondPoint = TransformPointUCStoWCS(SecondPoint)
                            SecSymbolExtents = New Extents3d(SecondPoint, SecondPoint)
                        End If
                    End If
                Else
                    Return False
                End If


            Else
                Return False
            End If

            Return True
        Catch ex As Exception
            Return False
        Finally
            StopMonitoring()
        End Try

    End Function

    ''' <summary>
    ''' Returns the colour of the given layer, creating the layer first if it does not exist.
    ''' </summary>
    Public Function GetColorByLayer(ByVal LayerName As String, ByVal LayerColor As String, ByVal LineWight As String) As Color
        ' Works on the active document rather than acDocument.
        Dim acDoc As Document = acadApp.DocumentManager.MdiActiveDocument

        Using acTrans As Transaction = acDoc.Database.TransactionManager.StartTransaction()
            Try
                ' The layer is checked and created before the table is read, so a missing layer is
                ' found by the loop.
                PublicFunctions.CheckLayerExist(acDoc, LayerName, LayerColor, LineWight)

                ' Open the Layer table for read
                Dim acLyrTbl As LayerTable = acTrans.GetObject(acDoc.Database.LayerTableId, OpenMode.ForRead)

                For Each acObjId As ObjectId In acLyrTbl
                    Dim acLyrTblRec As LayerTableRecord = acTrans.GetObject(acObjId, OpenMode.ForRead)

                    ' Names compare without case. The first match returns its colour and the Using
                    ' ends the transaction without commit, which holds only reads.
                    If acLyrTblRec.Name.ToUpperInvariant() = LayerName.ToUpperInvariant() Then
                        Return acLyrTblRec.Color
                    End If
                Next

                acTrans.Commit()
            Catch ex As Exception
                acTrans.Abort()
            End Try
        End Using

        ' Reached when no layer matched or an exception was caught.
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the first connection type whose internal name or type name equals LineIntName,
    ''' ignoring case. It copies that type's settings into the Con fields and ActualConnectionType
    ''' that MakeManualConnection uses. If none matches, those fields keep their earlier values.
    ''' </summary>
    Private Sub SetLineProperties(ByVal LineIntName As String)
        For i As Integer = 0 To (ConLineProps.ConnectionTypes.Length - 1)
            If ConLineProps.ConnectionTypes(i).InternalName.ToLowerInvariant.Equals(LineIntName.ToLowerInvariant) _
                Or ConLineProps.ConnectionTypes(i).ConnectionTypeName.ToLowerInvariant.Equals(LineIntName.ToLowerInvariant) Then
                ConInternalName = ConLineProps.ConnectionTypes(i).InternalName
                ' ApplicationID 1, 2 and 3 map to the three application names; any other value
                ' falls back to Hydraulic.
                Select Case ConLineProps.ConnectionTypes(i).ApplicationID
                    Case 1
                        ConApplication = "Hydraulic"
                    Case 2
                        ConApplication = "Pneumatic"
                    Case 3
                        ConApplication = "Electrical"
                    Case Else
                        ConApplication = "Hydraulic"
                End Select
                ConTypeName = ConLineProps.ConnectionTypes(i).ConnectionTypeName
                ConLineLayer = ConLineProps.ConnectionTypes(i).Layer
                ActualConnectionType = ConLineProps.ConnectionTypes(i).ConnectionType

                If ConLineProps.ConnectionTypes(i).ConnectionLineColor.ToUpperInvariant = "BYLAYER" Then
                    ' Index 256 is the ByLayer colour index.
                    ConLineColor = Color.FromColorIndex(ColorMethod.ByLayer, 256)
                Else
                    ConLineColor = Color.FromColorIndex(ColorMethod.None, CType(ConLineProps.ConnectionTypes(i).LineColor, Short))
                End If
                ' Parsed with the invariant culture: "0.5" gives 0.5, but "0,5" fails because
                ' Float allows no thousands separator, and the scale then becomes 1.
                If Not Double.TryParse(ConLineProps.ConnectionTypes(i).LineTypeScale, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, ConLineLTScale) Then
                    ConLineLTScale = 1
                End If
                If ConLineProps.ConnectionTypes(i).LineWeight.ToUpperInvariant = "BYLAYER" Then
                    ConLineWeight = LineWeight.ByLayer
                Else
                    ' The unit text is stripped from the weight string before SelectLineWeight
                    ' converts it.
                    ConLineWeight = PublicFunctions.SelectLineWeight(PublicFunctions.RemoveUnit(ConLineProps.ConnectionTypes(i).LineWeight))
                End If
                ' When the pattern cannot be loaded, CONTINUOUS is used instead.
                If LoadLineType(ConLineProps.ConnectionTypes(i).LinePattern) Then
                    ConLineType = ConLineProps.ConnectionTypes(i).LinePattern
                Else
                    ConLineType = "CONTINUOUS"
                End If
                ' The first match wins; later entries with the same name are ignored.
                Exit For
            End If
        Next

    End Sub

End Class
