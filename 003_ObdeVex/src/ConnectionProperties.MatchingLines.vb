' Works on connection polylines: it cleans up doubled end vertices, finds which end a connection's
' visible display text sits nearest, and locates the partner line of a connection.
' FindMatchingHandle picks one of two routes depending on whether ConnectionsManager finds a
' jumping reference for the line. With a jumping reference, it pairs INSERT blocks through their
' "JumpingReference" xdata and reads the partner line handle from the other block. Without one, it
' finds a hose block at either end with ConnectedHoseAssemblyList, then asks LineConnectedtoHose
' for another polyline crossing that hose. Each lookup opens its own transaction on the active
' document and falls back to an empty Polyline that is not in the database.
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports HyDrawCAD_CommonFunction.PublicFunctions
Imports HyDrawCAD_CommonFunction.globals
Imports HyDrawCAD_DataInterface

Imports HyDrawCAD_InsertSymbol
Imports HyDrawCAD_ObjectsManager


Partial Public Class ConnectionProperties


    ''' <summary>
    ''' Moves doubled end vertices inward and flips a first or last vertex that folds back over the
    ''' line. The index arithmetic expects at least two vertices before each duplicate is removed.
    ''' </summary>
    Public Sub RemoveSelfOverlappingOfConnection(ByVal Conline As Polyline)
        Dim NeedtoAddPtAtStart As Boolean = False
        Dim NeedtoAddPtAtEnd As Boolean = False
        ' A doubled last vertex is removed first and put back at the end, so the swap tests below
        ' compare real segment ends rather than a zero-length segment.
        If Conline.GetPoint2dAt(Conline.NumberOfVertices - 1) = Conline.GetPoint2dAt(Conline.NumberOfVertices - 2) Then
            NeedtoAddPtAtEnd = True
            Conline.RemoveVertexAt(Conline.NumberOfVertices - 1)
        End If

        ' Removing index 1 rather than 0 keeps the start point where it was; the duplicate is
        ' restored after the swaps.
        If Conline.GetPoint2dAt(0) = Conline.GetPoint2dAt(1) Then
            Conline.RemoveVertexAt(1)
            NeedtoAddPtAtStart = True
        End If

        ' Example: with vertices (0,0),(10,0),(2,0), the end is 2 from the start but 8 from vertex
        ' 1, so vertices 0 and 1 swap and give (10,0),(0,0),(2,0). Only coordinates are exchanged;
        ' bulges and widths stay at their indices.
        If (Math.Abs(Conline.EndPoint.DistanceTo(Conline.StartPoint)) < Math.Abs(Conline.EndPoint.DistanceTo(Conline.GetPoint3dAt(1)))) Then ' Ensuring  that if there are two points some where in the line at same position in polyline then innermost points are not removed
            Dim StartPoint As Point2d = Conline.GetPoint2dAt(0)
            Dim EndPoint As Point2d = Conline.GetPoint2dAt(1)
            Conline.SetPointAt(0, EndPoint)
            Conline.SetPointAt(1, StartPoint)
        End If

        ' This runs after the first swap, so StartPoint may already be the former vertex 1. Here
        ' the last two vertices swap when the start lies nearer the end than the second-to-last
        ' vertex does.
        If (Math.Abs(Conline.StartPoint.DistanceTo(Conline.EndPoint)) < Math.Abs(Conline.StartPoint.DistanceTo(Conline.GetPoint3dAt(Conline.NumberOfVertices - 2)))) Then ' Ensuring  that if there are two points some where in the line at same position in polyline then innermost points are not removed
            Dim StartPoint As Point2d = Conline.GetPoint2dAt(Conline.NumberOfVertices - 1)
            Dim EndPoint As Point2d = Conline.GetPoint2dAt(Conline.NumberOfVertices - 2)
            Conline.SetPointAt(Conline.NumberOfVertices - 1, EndPoint)
            Conline.SetPointAt(Conline.NumberOfVertices - 2, StartPoint)
        End If

        If NeedtoAddPtAtStart Then
            ' After a swap the first two vertices may now coincide. In that case no copy is
            ' inserted, so the start is never left tripled.
            If Conline.GetPoint2dAt(0) = Conline.GetPoint2dAt(1) Then '' checking whether after reverseing two point are same or not,if same then not adding point
            Else
                ' The copy goes in at index 0 with zero bulge and widths, so it is a zero-length
                ' segment sitting on the start.
                Conline.AddVertexAt(0, Conline.GetPoint2dAt(0), 0, 0, 0) ''used to be 0.000001, changed to make the total length of the connection same at the end
            End If
        End If

        If NeedtoAddPtAtEnd Then
            If Conline.GetPoint2dAt(Conline.NumberOfVertices - 1) = Conline.GetPoint2dAt(Conline.NumberOfVertices - 2) Then '' checking whether after reverseing two point are same or not,if same then not adding point
            Else
                ' Inserting at NumberOfVertices - 1 puts the copy just before the last vertex, so
                ' the last two vertices match again.
                Conline.AddVertexAt(Conline.NumberOfVertices - 1, Conline.GetPoint2dAt(Conline.NumberOfVertices - 1), 0, 0, 0) ''used to be 0.000001, changed to make the total length of the connection same at the end
            End If
        End If
    End Sub


    ''' <summary>
    ''' Delegates all collinear-vertex removal to PublicFunctions.RemoveColinearLines, which edits
    ''' the polyline in place.
    ''' </summary>
    Public Sub RemoveCollinearPoints(ByVal conline As Polyline)
        PublicFunctions.RemoveColinearLines(conline)

    End Sub

    ''' <summary>
    ''' Public entry point that only forwards to GetDistanceFromDispProps.
    ''' </summary>
    Public Sub GetDistanceFromDispProp(ByVal acTrans As Transaction, ByRef NearToStartPt As Boolean, ByVal Conn As Polyline)
        GetDistanceFromDispProps(acTrans, NearToStartPt, Conn)
    End Sub

    ''' <summary>
    ''' Sets NearToStartPt from the first visible display text that belongs to Conn. It is left
    ''' unchanged when no such text exists or any step throws, so callers must give it a starting
    ''' value.
    ''' </summary>
    Friend Sub GetDistanceFromDispProps(ByVal acTrans As Transaction, ByRef NearToStartPt As Boolean, ByVal Conn As Polyline)

        ' Every exception, including one from a failed GetObject, is swallowed here and simply
        ' ends the scan.
        Try
            Dim AllDispText As Collection = GetDisplayTextHandles(Conn)

            For Each str As String In AllDispText

                Dim mtextId As ObjectId = GetObjectIDFromHandle(str)
                ' Handles whose object is null or erased, for example deleted text, are skipped
                ' instead of being opened.
                If Not mtextId.IsNull And Not mtextId.IsErased Then
                Else
                    Continue For
                End If

                Dim mtext As MText

                mtext = acTrans.GetObject(mtextId, OpenMode.ForRead)

                Dim ConnLineIDHandle2 As String = GetLineHandleOfDisplayText(mtext)

                ' The text belongs to this line only when its stored line handle equals the
                ' decimal string of Conn's handle value.
                If ConnLineIDHandle2 = Conn.Handle.Value.ToString Then
                    ' Texts that are a single space or hidden are skipped, so they never decide
                    ' the side.
                    If mtext.Contents <> " " And mtext.Visible = True Then
                    Else
                        mtext.Dispose()
                        Continue For
                    End If

                    Dim DistToStart As Double = DistanceFromPoint(Conn.StartPoint, mtext.Location)
                    Dim DistToEnd As Double = DistanceFromPoint(Conn.EndPoint, mtext.Location)


                    ' A tie counts as the start, so distances 40 and 40 give True. Distances of 30
                    ' to the start and 70 to the end also give True, while 70 and 30 give False.
                    If DistToStart > DistToEnd Then
                        NearToStartPt = False
                    Else
                        NearToStartPt = True
                    End If

                    ' The first matching text decides, and the loop stops here.
                    Exit Sub
                End If
                mtext.Dispose()

            Next


        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Forwards to GetDisplayTextHandles, giving the collection of display text handle strings for
    ''' the polyline.
    ''' </summary>
    Public Function GetDisplayTextHandlesOld(ByVal acPline As Polyline) As Collection
        GetDisplayTextHandlesOld = GetDisplayTextHandles(acPline)
    End Function

    ''' <summary>
    ''' Forwards to GetDisplayTextHandle for the polyline's single display text handle.
    ''' </summary>
    Public Function GetHandleOfDisplayText(ByVal acPline As Polyline) As String
        GetHandleOfDisplayText = GetDisplayTextHandle(acPline)
    End Function

    ''' <summary>
    ''' Forwards to GetObjectIDFromHandle to turn a handle string into an ObjectId.
    ''' </summary>
    Public Function ConvertHandleToObjectID(ByVal Handle As String) As ObjectId
        ConvertHandleToObjectID = GetObjectIDFromHandle(Handle)
    End Function

    ''' <summary>
    ''' Returns the partner connection line. When no partner is found, on the hose route too, it
    ''' returns a new empty Polyline that is not in the database, so its ObjectId is null.
    ''' </summary>
    Public Shared Function FindMatchingHandle(ByVal ConlineID As ObjectId)

        Dim acDocument As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        ' Created outside the Try, so a failure opening ConlineID escapes this function instead of
        ' being caught below.
        Dim acTrans As Transaction = acDocument.TransactionManager.StartTransaction()
        Dim CorrespondingConLine As New Polyline

        'Condition added for hose
        Dim ConP As Polyline = DirectCast(acTrans.GetObject(ConlineID, OpenMode.ForRead), Polyline)

        ' A null id selects the hose route; any other id is the jump block used to find the
        ' partner block.
        Dim TagJumpRefId As ObjectId = ConnectionsManager.GetConnectionJumpingReference(acDocument, acTrans, ConP)
        Try
            If TagJumpRefId.IsNull Then
                ' Takes the Connection record for this line from the document's connection map,
                ' keyed by the polyline's ObjectId.
                Dim oConnection As Connection = ConnectionsManager.GetAllConnections(acDocument).Item(ConP.ObjectId)
                Dim objSymbolProperty As New HyDrawCAD_InsertSymbol.SymbolProperty(acDocument)
                Dim HoseIdList As List(Of ObjectId) = ConnectedHoseAssemblyList(oConnection, objSymbolProperty, acTrans)
                If HoseIdList.Count > 0 Then
                    ' Only the first hose is used. ConnectedHoseAssemblyList puts the start-end
                    ' symbol before the end-end symbol.
                    CorrespondingConLine = LineConnectedtoHose(acDocument, ConP.ObjectId, HoseIdList(0))
                End If
            Else
                Try
                    Dim selBlkRef As BlockReference = DirectCast(acTrans.GetObject(TagJumpRefId, OpenMode.ForRead), BlockReference)

                    Dim csblkhandle As String = ""
                    ' The first ASCII string in this block's JumpingReference xdata is the key
                    ' that its partner block must carry.
                    Dim ResBufAftjmprefReg As ResultBuffer = selBlkRef.GetXDataForApplication("JumpingReference")
                    If Not ResBufAftjmprefReg Is Nothing Then
                        For Each TypValTemp As TypedValue In ResBufAftjmprefReg
                            If TypValTemp.TypeCode = DxfCode.ExtendedDataAsciiString Then
                                csblkhandle = TypValTemp.Value.ToString
                                Exit For
                            End If
                        Next
                    End If


                    If (Not csblkhandle = "") Then
                        Dim ent As ObjectId
                        Dim entId() As ObjectId
                        Dim matchingJumpingRefName As Boolean = False

                        ' The filter keeps only block inserts that carry JumpingReference xdata.
                        Dim typValArray(1) As TypedValue
                        typValArray.SetValue(New TypedValue(DxfCode.Start, "INSERT"), 0)
                        typValArray.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, "JumpingReference"), 1)
                        Dim conlinehandleFromJump As String = ""

                        Dim selFilter As New SelectionFilter(typValArray)

                        ' SelectAll scans the whole drawing without prompting. If nothing matches,
                        ' Status is not OK and the line keeps its empty Polyline.
                        Dim promptResult As PromptSelectionResult = acDocument.Editor.SelectAll(selFilter)

                        Dim selSet As SelectionSet = promptResult.Value

                        If promptResult.Status = PromptStatus.OK Then
                            selSet = promptResult.Value
                            If Not selSet Is Nothing Then
                                entId = selSet.GetObjectIds

                                'Loop through the selected objects
                                For Each ent In entId
                                    ' The block this line jumps from is skipped, so only other
                                    ' blocks can be partners.
                                    If Not ent = TagJumpRefId Then
                                        matchingJumpingRefName = True
                                        Dim sourceblkhandle As String = ""
                                        selBlkRef = DirectCast(acTrans.GetObject(ent, OpenMode.ForRead), BlockReference)

                                        ResBufAftjmprefReg = selBlkRef.GetXDataForApplication("JumpingReference")
                                        If Not ResBufAftjmprefReg Is Nothing Then
                                            ' Items are counted from 1. Item 2 must equal the key,
                                            ' and item 7 holds the partner line handle; the loop
                                            ' stops at whichever test ends it first.
                                            Dim itemNumber As Integer = 0
                                            For Each TypValTemp As TypedValue In ResBufAftjmprefReg
                                                itemNumber = itemNumber + 1
                                                If itemNumber = 2 Then
                                                    If csblkhandle = TypValTemp.Value.ToString Then
                                                    Else
                                                        matchingJumpingRefName = False
                                                        Exit For
                                                    End If
                                                ElseIf itemNumber = 7 Then
                                                    conlinehandleFromJump = TypValTemp.Value
                                                    Exit For
                                                End If
                                            Next
                                            ' The match flag is reset to True for every block, so
                                            ' only item 2 of the current block can clear it.
                                            If matchingJumpingRefName And conlinehandleFromJump <> "" Then
                                                CorrespondingConLine = GetEntityFromHandle(acTrans, conlinehandleFromJump)
                                                ' A block that points back to this same line is
                                                ' rejected. The result is reset to an empty Polyline
                                                ' and the search goes on.
                                                If CorrespondingConLine.ObjectId <> ConP.ObjectId Then
                                                    Exit For
                                                Else
                                                    CorrespondingConLine = New Polyline
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If

                    ' Commit is reached only on the jump route without an exception. Otherwise the
                    ' Finally block disposes the transaction uncommitted.
                    acTrans.Commit()
                Catch ex As System.Exception

                End Try

            End If
        Catch ex As System.Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()

        End Try
        ' LineConnectedtoHose returns Nothing when no other polyline crosses the hose, and this
        ' line turns that into an empty Polyline.
        Return If(CorrespondingConLine, New Polyline)

    End Function

    ''' <summary>
    ''' Collects the symbols at the connection's start and end that are hose block references. The
    ''' start symbol comes first, and the same id appears twice if both ends reach it.
    ''' </summary>
    Private Shared Function ConnectedHoseAssemblyList(ByVal ocon As Connection, ByVal osymprop As SymbolProperty, ByVal acTrans As Transaction) As List(Of ObjectId)
        Dim Flag As Boolean = False
        Dim oList As New List(Of ObjectId)
        Dim oIDs As New ObjectIdCollection()
        If ocon.isStartContsToSymbol Then
            oIDs.Add(ocon.StartConnectedToSymbolID)
        End If
        If ocon.isEndContsToSymbol Then
            oIDs.Add(ocon.EndConnectedToSymbolID)
        End If

        For Each id1 In oIDs
            Dim hoseid As ObjectId
            hoseid = id1
            ' Each end symbol is opened as a generic Entity, so non-block symbols are filtered out
            ' by the type test below.
            Dim hoseent As Entity = DirectCast(acTrans.GetObject(hoseid, OpenMode.ForRead), Entity)

            If TypeOf hoseent Is BlockReference Then
                If osymprop.IsHose(hoseent) Then
                    oList.Add(hoseent.ObjectId)
                End If

            End If
        Next
        Return oList
    End Function

    ''' <summary>
    ''' Returns the first polyline, other than SourcePolyID, that actually intersects the hose
    ''' block. It returns Nothing when none does.
    ''' </summary>
    Private Shared Function LineConnectedtoHose(ByVal acDocument As Document, ByVal SourcePolyID As ObjectId, ByVal HoseID As ObjectId) As Polyline


        ' Start the transaction
        Using acTrans As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
            ' Locks the document for the duration of the search, alongside an OpenCloseTransaction
            ' that is separate from the caller's transaction.
            Using acDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = acDocument.LockDocument()
                Try
                    Dim ccmd As New HyDrawCAD_CommonFunction.CCommand
                    ' The crossing selection gives only candidates; each one is confirmed with a
                    ' real intersection test below.
                    Dim ObjIdscol As ObjectIdCollection = ccmd.SelectPolygonCrossing(HoseID)

                    Dim acBlkRef As BlockReference = DirectCast(acTrans.GetObject(HoseID, OpenMode.ForRead), BlockReference)

                    For Each ObjId As ObjectId In ObjIdscol
                        Dim acEnt As Entity = DirectCast(acTrans.GetObject(ObjId, OpenMode.ForRead), Entity)
                        If TypeOf acEnt Is Polyline Then
                            Dim int1 As New IntPtr(0)
                            Dim int2 As New IntPtr(0)

                            Dim points As New Point3dCollection()

                            ' Zero IntPtr values are passed as the graphics markers, so whole
                            ' entities are intersected, and every intersection point goes into
                            ' points.
                            acBlkRef.IntersectWith(acEnt, Intersect.OnBothOperands, points, int1, int2)

                            ' When several polylines cross the hose, the first in the selection
                            ' order wins.
                            If points.Count > 0 And ObjId <> SourcePolyID Then
                                LineConnectedtoHose = DirectCast(acEnt, Polyline)
                                Exit For
                            End If

                        End If
                    Next
                    acTrans.Commit()
                Catch
                    ' After an exception the function returns whatever was already assigned, or
                    ' Nothing.
                    acTrans.Abort()

                End Try
            End Using
        End Using

    End Function


    ''' <summary>
    ''' Walks every jumping reference block and resolves the line handle found in each one. The
    ''' value returned is whatever the last block scanned resolves to.
    ''' </summary>
    Public Shared Function FindMatchingHandle2(ByVal ConlineID As ObjectId)
        Dim acDocument As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim acTrans As Transaction = acDocument.TransactionManager.StartTransaction()

        Dim ConP As Polyline = DirectCast(acTrans.GetObject(ConlineID, OpenMode.ForRead), Polyline)
        Dim resbuflinecon As ResultBuffer = ConP.XData
        Dim CorrespondingConLine As New Polyline
        Try

            Dim typValArray(1) As TypedValue
            typValArray.SetValue(New TypedValue(DxfCode.Start, "INSERT"), 0)
            typValArray.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, "JumpingReference"), 1)
            Dim conlinehandleFromJump As String = ""
            Dim ent As ObjectId
            Dim entId() As ObjectId
            Dim selFilter As New SelectionFilter(typValArray)

            Dim promptResult As PromptSelectionResult = acDocument.Editor.SelectAll(selFilter)

            Dim selSet As SelectionSet = promptResult.Value

            If promptResult.Status = PromptStatus.OK Then
                selSet = promptResult.Value
                If Not selSet Is Nothing Then
                    entId = selSet.GetObjectIds

                    'Loop through the selected objects
                    For Each ent In entId
                        Dim selBlkRef As BlockReference
                        Dim csblkhandle As String = ""
                        Dim sourceblkhandle As String = ""
                        selBlkRef = DirectCast(acTrans.GetObject(ent, OpenMode.ForRead), BlockReference)

                        Dim ResBufAftjmprefReg As ResultBuffer = selBlkRef.GetXDataForApplication("JumpingReference")
                        If Not ResBufAftjmprefReg Is Nothing Then
                            Dim itemNumber As Integer = 0
                            ' Every ASCII string overwrites csblkhandle, so it ends as the last
                            ' one. Item 7 is taken as the line handle only when it is not an ASCII
                            ' string.
                            For Each TypValTemp As TypedValue In ResBufAftjmprefReg
                                itemNumber = itemNumber + 1
                                If TypValTemp.TypeCode = DxfCode.ExtendedDataAsciiString Then
                                    csblkhandle = TypValTemp.Value.ToString
                                ElseIf itemNumber = 7 Then
                                    conlinehandleFromJump = TypValTemp.Value
                                End If
                            Next
                        End If
                        ' This runs for each block, even when that block gave no handle, so each
                        ' pass overwrites the previous result.
                        CorrespondingConLine = GetEntityFromHandle(acTrans, conlinehandleFromJump)

                        If CorrespondingConLine.ObjectId <> ConP.ObjectId Then


                        End If

                    Next
                End If
            End If

            acTrans.Commit()
        Catch ex As System.Exception
            acTrans.Abort()

        Finally
            acTrans.Dispose()
        End Try
        ' Returns the empty Polyline created above when the selection finds nothing or fails
        ' before the loop.
        Return CorrespondingConLine

    End Function
End Class
