Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports HyDrawCAD.InsertSymbol.HyDrawUtility
Imports Autodesk.AutoCAD.Runtime
Imports System.Linq
Imports Autodesk.AutoCAD.Geometry
Imports HyDrawCAD.CommonFunctions
Imports Autodesk.AutoCAD.EditorInput
Imports HyDrawCAD.Connections
Imports HyDrawCAD.DataInterface
Imports HyDrawCAD.MainModule.MyApplication
Imports HyDrawCAD.MainModule


Partial Public Class ConnectionsManager
    Implements IExtensionApplication


#Region "Start and End of Application event"


#End Region


#Region "Local Class Level Variables"

#End Region


#Region "Global Variables"

    ' mGripOverrule used to Add/Remove Dynamic Blocks for HydSymbolGripOverrule Class

#End Region


#Region "Document Events Handler"

    Private Sub DocsManager_Documentcreated(sender As Object, e As DocumentCollectionEventArgs)
        Try

            acDocument = e.Document
            UpdateSetting()

            ' Command and database events belong to each document, so they are attached once per
            ' document and detached in DocsManager_DocumentTobeDestroyed.
            AddHandler acDocument.CommandEnded, AddressOf CommandEndedHandler
            AddHandler acDocument.CommandWillStart, AddressOf CommandWillStartHandler
            AddHandler acDocument.CommandFailed, AddressOf CommandFailedOrCanceledHandler
            AddHandler acDocument.CommandCancelled, AddressOf CommandFailedOrCanceledHandler

            AddHandler acDocument.Database.ObjectModified, AddressOf ObjectModifiedHandler
            AddHandler acDocument.Database.ObjectErased, AddressOf ObjectErasedHandler
            AddHandler acDocument.Database.BeginDeepCloneTranslation, AddressOf BeginDeepCloneTranslation


            ' The drawing is scanned only the first time a document is seen. The shared tracking
            ' collections are replaced at that point, which drops any ids still pending from
            ' another document.
            If Not PerDocConnections.ContainsKey(acDocument) Then
                Dim docConnection As New Connections(acDocument)
                docConnection.PopulateConnectionsAndSymbols()
                PerDocConnections.Add(acDocument, docConnection)

                ErasedSymbol = New ObjectIdCollection

                StackedObjectIDs = New ObjectIdCollection
                ModifiedSymbols = New ObjectIdCollection
                ModifiedConnections = New ObjectIdCollection
                ModifiedEnvelopes = New ObjectIdCollection
            End If

            ' This runs on every DocumentCreated, including for a document that is already
            ' tracked.
            RegenerateConnections()

        Catch ex As Exception

        End Try
    End Sub

    Private Sub DocsManager_DocumentTobeDestroyed(sender As Object, e As DocumentCollectionEventArgs)

        Try

            ' RemoveHandler only detaches when it is given the same method the matching AddHandler
            ' used.
            RemoveHandler e.Document.CommandEnded, AddressOf CommandEndedHandler
            RemoveHandler e.Document.CommandWillStart, AddressOf CommandWillStartHandler
            RemoveHandler e.Document.CommandFailed, AddressOf CommandFailedOrCanceledHandler
            RemoveHandler e.Document.CommandCancelled, AddressOf CommandFailedOrCanceledHandler

            RemoveHandler e.Document.Database.ObjectModified, AddressOf ObjectModifiedHandler
            RemoveHandler e.Document.Database.ObjectErased, AddressOf ObjectErasedHandler
            RemoveHandler e.Document.Database.BeginDeepCloneTranslation, AddressOf BeginDeepCloneTranslation

            ' Dropping the entry discards that drawing's connection data. Opening the drawing
            ' again rescans it.
            If PerDocConnections.ContainsKey(e.Document) Then
                PerDocConnections.Remove(e.Document)
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub DocsManager_DocumentTobeDeactivated(sender As Object, e As DocumentCollectionEventArgs)
        Try

        Catch ex As Exception

        End Try
    End Sub

#End Region


#Region "Initialize Application :::: ExtensionApplication"

    ''' <summary>
    ''' A document already open when the add-in loads raises no DocumentCreated, so it is set up
    ''' here. Every later document is set up in DocsManager_Documentcreated.
    ''' </summary>
    Public Sub Initialize() Implements IExtensionApplication.Initialize
        ' Master Collection used to maintain all Connections in an 
        ' Active drawing
        PerDocConnections = New Dictionary(Of Document, Connections)

        ErasedSymbol = New ObjectIdCollection

        StackedObjectIDs = New ObjectIdCollection
        ModifiedConnections = New ObjectIdCollection
        ModifiedSymbols = New ObjectIdCollection
        ModifiedEnvelopes = New ObjectIdCollection

        If Not Core.Application.DocumentManager.MdiActiveDocument Is Nothing Then

            ' assign local Document class level variable
            acDocument = Core.Application.DocumentManager.MdiActiveDocument

            UpdateSetting()

            ' Connections object used to Populate all Connections on 
            ' the startup of Application
            Dim docConnection As New Connections(acDocument)
            ' PushDbmod and PopDbmod save and restore DBMOD, so scanning the drawing at load does
            ' not mark it as modified.
            acDocument.PushDbmod()
            docConnection.PopulateConnectionsAndSymbols()
            acDocument.PopDbmod()

            ' Strore current Document in the ConnectionsManager class
            PerDocConnections.Add(acDocument, docConnection)
            ' This only clears the local variable. The dictionary still holds the Connections
            ' object.
            docConnection = Nothing


            AddHandler acDocument.CommandEnded, AddressOf CommandEndedHandler
            AddHandler acDocument.CommandWillStart, AddressOf CommandWillStartHandler

            AddHandler acDocument.Database.ObjectModified, AddressOf ObjectModifiedHandler
            AddHandler acDocument.Database.ObjectErased, AddressOf ObjectErasedHandler

            AddHandler acDocument.CommandFailed, AddressOf CommandFailedOrCanceledHandler
            AddHandler acDocument.CommandCancelled, AddressOf CommandFailedOrCanceledHandler
            AddHandler acDocument.Database.BeginDeepCloneTranslation, AddressOf BeginDeepCloneTranslation
        End If

        ' Track Document Change & Accordingly updates Connections data Repository and 
        ' Connections associated with Document

        AddHandler Core.Application.DocumentManager.DocumentBecameCurrent, AddressOf DocsManager_BecameCurrent
        AddHandler Core.Application.DocumentManager.DocumentCreated, AddressOf DocsManager_Documentcreated
        AddHandler Core.Application.DocumentManager.DocumentToBeDestroyed, AddressOf DocsManager_DocumentTobeDestroyed
        AddHandler Core.Application.DocumentManager.DocumentToBeDeactivated, AddressOf DocsManager_DocumentTobeDeactivated

        myConDrawOverrule = New ConDrawOverrule()
        ' With this filter set, the overrule only applies to Polylines that carry XData under
        ' ConXdataAppName.
        myConDrawOverrule.SetXDataFilter(PublicFunctions.ConXdataAppName)

        ' Add the ConDrawOverrule as a Overrule of Polyline Object
        ' Overrule is for the Connection which contains XDATA (ConXdataAppName)
        Overrule.AddOverrule(RXObject.GetClass(GetType(Polyline)), myConDrawOverrule, False)
        '----------------------------------------------------------------------------

        ' Add the ConGripOverrule as a Overrule of Polyline Object
        ' Overrule is for the Connection which contains XDATA (ConXdataAppName)
        myConGripOverrule = New ConGripOverrule()
        myConGripOverrule.SetXDataFilter(PublicFunctions.ConXdataAppName)
        Overrule.AddOverrule(RXObject.GetClass(GetType(Polyline)), myConGripOverrule, False)
        '----------------------------------------------------------------------------

        ' Add the ConOsnapOverrule as a Overrule of Polyline Object
        ' Overrule is for the Connection which contains XDATA (ConXdataAppName)
        myConOSnapOverrule = New ConOsnapOverrule()
        myConOSnapOverrule.SetXDataFilter(PublicFunctions.ConXdataAppName)
        Overrule.AddOverrule(RXObject.GetClass(GetType(Polyline)), myConOSnapOverrule, False)
        '----------------------------------------------------------------------------

        ' Add the ConTransformOverrule as a Overrule of Polyline Object
        ' Overrule is for the Connection which contains XDATA (ConXdataAppName)
        myConTransformOverrule = New ConTransformOverrule()
        myConTransformOverrule.SetXDataFilter(PublicFunctions.ConXdataAppName)
        Overrule.AddOverrule(RXObject.GetClass(GetType(Polyline)), myConTransformOverrule, False)
        '----------------------------------------------------------------------------

        ' Add the SymbolDrawOverrule as a Overrule for the Symbol draw
        ' in case of rotations and other events
        mySymbolDrawOverrule = New SymbolDrawOverrule()
        mySymbolDrawOverrule.SetXDataFilter(PublicFunctions.ConXdataAppName)
        Overrule.AddOverrule(RXObject.GetClass(GetType(BlockReference)), mySymbolDrawOverrule, False)
        '----------------------------------------------------------------------------

        ' Add the HydSymbolGripOverrule as a Overrule of BlockReference Object
        ' Overrule is for the objects (Symbol and DynamicBlock) which contains XDATA (ConXdataAppName)
        mGripOverrule = New ConnectionsManager.HydSymbolGripOverrule()
        mGripOverrule.SetXDataFilter(PublicFunctions.ConXdataAppName)

        Overrule.AddOverrule(RXObject.GetClass(GetType(BlockReference)), mGripOverrule, False)
        '----------------------------------------------------------------------------

        ' Add the HydSymbolGripOverrule as a Overrule of BlockReference Object
        ' Overrule is for the objects (Port Symbol and Dynamic block) which contains XDATA (Port)
        mPortGripOverrule = New ConnectionsManager.HydSymbolGripOverrule()
        ' Each overrule instance takes one XData filter, so a separate instance is registered for
        ' "PORT".
        mPortGripOverrule.SetXDataFilter("PORT")

        Overrule.AddOverrule(RXObject.GetClass(GetType(BlockReference)), mPortGripOverrule, False)
        '----------------------------------------------------------------------------

        ' Add the mBalloonGripOverrule as a Overrule of Circle, Ellipse, Polyline2d Object
        ' Overrule is for the objects (Circle, Ellipse, Polyline2d) which contains XDATA (HyDrawBalloon)

        mBalloonGripOverrule = New ConnectionsManager.HydBalloonGripOverrule()
        ' One instance serves Circle, Ellipse and Polyline2d balloons that carry "HyDrawBalloon"
        ' XData.
        mBalloonGripOverrule.SetXDataFilter("HyDrawBalloon")

        Overrule.AddOverrule(RXObject.GetClass(GetType(Circle)), mBalloonGripOverrule, False)
        Overrule.AddOverrule(RXObject.GetClass(GetType(Ellipse)), mBalloonGripOverrule, False)
        Overrule.AddOverrule(RXObject.GetClass(GetType(Polyline2d)), mBalloonGripOverrule, False)

        '----------------------------------------------------------------------------
        mConDotDrawOverrule = New HydConnectionDotDrawOverrule()
        mConDotDrawOverrule.SetXDataFilter("HyDrawConDot")
        Overrule.AddOverrule(RXObject.GetClass(GetType(Polyline)), mConDotDrawOverrule, False)

        mEnvelopeItemIDTextOverrule = New HydEnvelopeItemIDText
        mEnvelopeItemIDTextOverrule.SetXDataFilter("HyDrawEnvelopeItem")
        Overrule.AddOverrule(RXObject.GetClass(GetType(DBText)), mEnvelopeItemIDTextOverrule, False)

        ' Set the overruling for our grip and draw overrule classes to Active
        Overrule.Overruling = True
    End Sub

#End Region


#Region "TerminateApplication_Event"

    ''' <summary>
    ''' The overrules are removed, then overruling is switched off, and only then are the instances
    ''' disposed. This stops AutoCAD from calling into disposed objects.
    ''' </summary>
    Public Sub Terminate() Implements IExtensionApplication.Terminate

        ' Remove Overrules from Connection (Polyline) objects.
        Overrule.RemoveOverrule(RXObject.GetClass(GetType(Polyline)), myConDrawOverrule)
        Overrule.RemoveOverrule(RXObject.GetClass(GetType(Polyline)), myConGripOverrule)
        Overrule.RemoveOverrule(RXObject.GetClass(GetType(Polyline)), myConOSnapOverrule)
        Overrule.RemoveOverrule(RXObject.GetClass(GetType(Polyline)), myConTransformOverrule)

        ' Remove the SymbolDrawOverrule object from the list of overrules.
        Overrule.RemoveOverrule(RXObject.GetClass(GetType(BlockReference)), mySymbolDrawOverrule)

        Overrule.RemoveOverrule(RXObject.GetClass(GetType(Polyline)), mConDotDrawOverrule)
        Overrule.RemoveOverrule(RXObject.GetClass(GetType(DBText)), mEnvelopeItemIDTextOverrule)

        ' Remove the HydSymbolGripOverrule object from the list of overrules.
        Overrule.RemoveOverrule(RXObject.GetClass(GetType(BlockReference)), mGripOverrule)
        Overrule.RemoveOverrule(RXObject.GetClass(GetType(BlockReference)), mPortGripOverrule)

        ' Remove the mBalloonGripOverrule object from the list of overrules.
        Overrule.RemoveOverrule(RXObject.GetClass(GetType(Circle)), mBalloonGripOverrule)
        Overrule.RemoveOverrule(RXObject.GetClass(GetType(Ellipse)), mBalloonGripOverrule)
        Overrule.RemoveOverrule(RXObject.GetClass(GetType(Polyline2d)), mBalloonGripOverrule)


        ' Set the overruling for our grip and draw overrule classes to Inactive
        ' to avoid calling destructed classes.
        Overrule.Overruling = False

        ' Dispose our Overrule object to release unmanaged resources.
        myConDrawOverrule.Dispose()
        myConGripOverrule.Dispose()
        myConOSnapOverrule.Dispose()
        myConTransformOverrule.Dispose()
        mySymbolDrawOverrule.Dispose()
        mConDotDrawOverrule.Dispose()

        ' Dispose GripOverrule instance
        mGripOverrule.Dispose()
        mPortGripOverrule.Dispose()

        'Dispose BalloonGripOverrule instance
        mBalloonGripOverrule.Dispose()

        ' Dispose EnvelopeItemID Overrule instance
        mEnvelopeItemIDTextOverrule.Dispose()

    End Sub

#End Region


#Region "Helping Routines"


    ''' <summary>
    ''' Expects the polyline's first four vertices to form an axis-aligned rectangle. Sides within
    ''' 0.1 of level count as horizontal and sides within 0.1 of plumb count as vertical. Anything
    ''' other than two of each makes the indexing below fail. For vertices
    ''' (0,0),(10,0),(10,5),(0,5), TOP is Y 5, BOTTOM is Y 0, LEFT is X 0 and RIGHT is X 10.
    ''' </summary>
    Private Shared Function GetEnvelopeLineAllignmentPoint(EnvelopeLine As Polyline, TextAlignment As Integer) As Double
        Dim EnvelopeLineSides() As Line = {New Line(EnvelopeLine.GetPoint3dAt(0), EnvelopeLine.GetPoint3dAt(1)), New Line(EnvelopeLine.GetPoint3dAt(1), EnvelopeLine.GetPoint3dAt(2)), New Line(EnvelopeLine.GetPoint3dAt(2), EnvelopeLine.GetPoint3dAt(3)), New Line(EnvelopeLine.GetPoint3dAt(3), EnvelopeLine.GetPoint3dAt(0))}

        Dim HorLines As List(Of Line) = New List(Of Line)
        Dim VerticalLines As List(Of Line) = New List(Of Line)

        For Itr As Integer = 0 To 3
            If Math.Abs(EnvelopeLineSides(Itr).StartPoint.Y - EnvelopeLineSides(Itr).EndPoint.Y) <= 0.1 Then
                HorLines.Add(EnvelopeLineSides(Itr))
            ElseIf Math.Abs(EnvelopeLineSides(Itr).StartPoint.X - EnvelopeLineSides(Itr).EndPoint.X) <= 0.1 Then
                VerticalLines.Add(EnvelopeLineSides(Itr))
            End If
        Next

        Dim EnvelopeSides As Dictionary(Of String, Line) = New Dictionary(Of String, Line)
        If HorLines(0).StartPoint.Y > HorLines(1).EndPoint.Y Then
            EnvelopeSides.Add("TOP", HorLines(0))
            EnvelopeSides.Add("BOTTOM", HorLines(1))
        Else
            EnvelopeSides.Add("TOP", HorLines(1))
            EnvelopeSides.Add("BOTTOM", HorLines(0))
        End If
        If VerticalLines(0).StartPoint.X > VerticalLines(1).EndPoint.X Then
            EnvelopeSides.Add("RIGHT", VerticalLines(0))
            EnvelopeSides.Add("LEFT", VerticalLines(1))
        Else
            EnvelopeSides.Add("RIGHT", VerticalLines(1))
            EnvelopeSides.Add("LEFT", VerticalLines(0))
        End If

        ' Position codes are 0 for TOP, 1 for BOTTOM, 2 for LEFT and 4 for RIGHT. Any other code
        ' matches nothing and the function returns 0.
        For Each kvp As KeyValuePair(Of String, Line) In EnvelopeSides
            If kvp.Key = "TOP" Then
                If TextAlignment = 0 Then
                    Return kvp.Value.StartPoint.Y
                End If
            ElseIf kvp.Key = "BOTTOM" Then
                If TextAlignment = 1 Then
                    Return kvp.Value.StartPoint.Y
                End If
            ElseIf kvp.Key = "LEFT" Then
                If TextAlignment = 2 Then
                    Return kvp.Value.StartPoint.X
                End If
            ElseIf kvp.Key = "RIGHT" Then
                If TextAlignment = 4 Then
                    Return kvp.Value.StartPoint.X
                End If
            End If
        Next


    End Function

    ''' <summary>
    ''' Top and bottom keep the port's X and take the edge Y. Left and right keep the port's Y and
    ''' take the edge X. Z is always set to 0. A code other than 0, 1, 2 or 4 leaves the target at
    ''' the origin. The port must already be open for write.
    ''' </summary>
    Private Sub AllignedWithPort(EnvelopeLine As Polyline, PortSymbol As BlockReference, AlignMiddle As Boolean, oPosition As Integer)

        Dim AllignedWithPortPoint As Double = GetEnvelopeLineAllignmentPoint(EnvelopeLine, oPosition)
        Dim newLocationPoint As Point3d
        If oPosition = 0 Then ' this is TOP
            newLocationPoint = New Point3d(PortSymbol.Position.X, AllignedWithPortPoint, 0)
        ElseIf oPosition = 1 Then ' this is BOTTOM
            newLocationPoint = New Point3d(PortSymbol.Position.X, AllignedWithPortPoint, 0)
        ElseIf oPosition = 2 Then ' this is LEFT
            newLocationPoint = New Point3d(AllignedWithPortPoint, PortSymbol.Position.Y, 0)
        ElseIf oPosition = 4 Then ' this is RIGHT
            newLocationPoint = New Point3d(AllignedWithPortPoint, PortSymbol.Position.Y, 0)
        End If

        ' With AlignMiddle, the symbol's extents centre is moved onto the target rather than its
        ' insertion point. For example, Position (3,4) with extents (2,3)-(6,7) gives centre
        ' (4,5). A top edge at Y 10 gives target (3,10), so the symbol moves by (-1,5).
        If AlignMiddle = True Then
            Dim MaxPoint As Point3d = PortSymbol.GeometryExtentsBestFit.MaxPoint
            Dim MinPoint As Point3d = PortSymbol.GeometryExtentsBestFit.MinPoint
            Dim CenterPoint As Point3d
            CenterPoint = New Point3d(MinPoint.X + ((MaxPoint.X - MinPoint.X) / 2), MinPoint.Y + ((MaxPoint.Y - MinPoint.Y) / 2), 0)
            ' This skips a zero-length move when the centre already sits on the target.
            If CenterPoint.IsEqualTo(newLocationPoint) = False Then
                PortSymbol.TransformBy(Matrix3d.Displacement(CenterPoint.GetVectorTo(newLocationPoint)))
            End If
        Else
            ' This has the same result as assigning newLocationPoint to Position.
            PortSymbol.Position = PortSymbol.Position.TransformBy(Matrix3d.Displacement(PortSymbol.Position.GetVectorTo(newLocationPoint)))
        End If
    End Sub


    Private Sub RelocatePort(acTrans As Transaction, oPortBlockRef As BlockReference, oResBuff As ResultBuffer, EnvelopeLine As Polyline, oPosition As Integer, AlignMiddle As Boolean, RotationAngle As Double)

        ' XData layout is the app name "EnvelopeData", the envelope handle, then the position
        ' code, the AlignMiddle flag and the rotation angle. Whatever oResBuff the caller passed
        ' is replaced here.
        oResBuff = New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, "EnvelopeData"), New TypedValue(DxfCode.ExtendedDataAsciiString, EnvelopeLine.ObjectId.Handle.Value), New TypedValue(DxfCode.ExtendedDataReal, oPosition), New TypedValue(DxfCode.ExtendedDataDist, AlignMiddle), New TypedValue(DxfCode.ExtendedDataScale, RotationAngle))

        ' Get the registered application table record
        Dim acRegAppTbl As RegAppTable
        ' The app name must be registered in the RegApp table before XData that uses it can be
        ' assigned. This uses acDocument's database, so acTrans must belong to that same document.
        acRegAppTbl = acDocument.Database.RegAppTableId.GetObject(OpenMode.ForWrite)

        ' The record is created only when the name is missing, since adding a duplicate name to
        ' the table fails.
        If acRegAppTbl.Has(oResBuff.AsArray(0).Value) = False Then

            Dim acRegAppTblRec As RegAppTableRecord

            acRegAppTblRec = New RegAppTableRecord

            acRegAppTblRec.Name = oResBuff.AsArray(0).Value

            acRegAppTbl.Add(acRegAppTblRec)

            ' The new record must be added to the transaction so that it is committed with it.
            acTrans.AddNewlyCreatedDBObject(acRegAppTblRec, True)

        End If

        ' Inserting XData
        '*****************

        oPortBlockRef.UpgradeOpen()
        ' Only the "EnvelopeData" group on the port is replaced. XData stored under other app
        ' names, such as the filters the overrules match, is left alone.
        oPortBlockRef.XData = oResBuff

        ' Moving Port Allignment with Envelope Line
        AllignedWithPort(EnvelopeLine, oPortBlockRef, AlignMiddle, oPosition)
    End Sub

#End Region

End Class
