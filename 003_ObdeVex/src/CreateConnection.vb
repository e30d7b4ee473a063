' Runs AutoCAD commands that draw hydraulic connection lines between symbol ports, each command
' passing a connection type name to MakeConnection. MakeConnection checks the license, loads the
' line properties and every existing connection polyline, then either hands off to the manual
' drawing path or picks two connection points. When a point lies on a slip-in cartridge valve,
' AdjustPointsAccToSlipInCartridgeValve moves it outward from the port and grows that symbol's
' stored extents before CreateConnectionBetweenPoints draws the route. Shared fields such as
' FirstPoint, SecondPoint and the symbol extents carry state between these steps, so their order
' of calls matters.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices
Imports System
Imports Autodesk.AutoCAD.Runtime
Imports System.Collections.Generic
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.EditorInput
Imports VestLocalization

Imports Vector = Autodesk.AutoCAD.Geometry.Vector3d

Partial Public Class CreateConnection

    ''' <summary>
    ''' Shared fields belong to the class rather than to an instance, so values such as the picked
    ''' points and flags carry over from one command run to the next until they are overwritten.
    ''' </summary>
    Private Shared PortApplicationType As String = "Hydraulic"
    Private Shared SelPoint As Point3d
    Private Shared FirstPoint As Point3d
    Private Shared SecondPoint As Point3d
    Private Shared ConLineColor As Color
    Private Shared ConLineType As String
    Private oResManager As ResManager
    Private XVector, YVector As Vector3d


    Private FirstPointLine, SecondPointLine, SelPointLine As Line


    Private SymbolClearance, MinimumSymbolClearance As Double
    Private acDocument As Document
    Private SelSymbolxtents As Extents3d
    Private selConLineDir As Vector3d
    Private FirstSymbolExtents As Extents3d
    Private SecSymbolExtents As Extents3d
    Private FirstPointConLineDir As Vector3d
    Private SecondPointConLineDir As Vector3d
    Private ObjSettingsutility As HyDrawCAD2024_Utility.Settings
    Private ObjConnectionConfig As HyDrawCAD2024_Utility.ConnectionConfig
    Private objutility As HyDrawCAD2024_Utility.CUtility
    Private objhydrawunits As HyDrawCAD2024_Utility.HyDrawUnits
    Private ConLineProps As HyDrawCAD2024_Utility.ConnectionConfig.Connections
    Private ConLineWeight As LineWeight
    Private oSymProp As HyDrawCAD_InsertSymbol.SymbolProperty
    Private ConLineLayer As String
    Private osModeVal As Integer
    Private ORTHOMODE As Integer
    Private AutoSnapMODE As Integer
    Private APBOXMODE As Integer
    Private ConApplication As String
    Private ConInternalName As String
    Private ConTypeName As String
    Private ConnectionJig As PolyLineJig
    Private Shared SelConLineSegmentStartPoint As Point3d
    Private Shared SelConLineSegment As Line
    Private ActualConnectionType As String
    Private FBPort As ObjectId
    Private FirstPortDisplay As Double
    Private StackMaxPoint As Point3d
    Private StackMinPoint As Point3d
    Private DistanceBetweenLines As Double
    Private GRIDUNIT As Point2d
    Private KinkThreshold As Double
    Private SymbolClearanceWOTol As Double
    Private FNewVert As Point3d
    Private SNewVert As Point3d
    Private FirstLineConnectedTo As ObjectId
    Private SecondLineConnectedTo As ObjectId
    Private Shared FirstPortApp As String = "Hydraulic"
    Private Shared isSymbolSelected As Boolean = False
    Private Shared isConSelected As Boolean = False
    Private Shared IsInternalPort As Boolean = False
    Private Shared FirstPointIsInternalPort As Boolean = False
    Private Shared ConLineLTScale As Double = 1.0
    Private Shared isManualConnection As Boolean = False
    ''' <summary>
    ''' The CustomLine command reads this public shared name, so other code can set it to choose the
    ''' connection type that command draws; until then it stays at its starting value.
    ''' </summary>
    Public Shared oConnectionName As String = "lINE7"

    ''' <summary>
    ''' Each command method does nothing but pass a fixed connection type name on to MakeConnection,
    ''' which forwards it to SetLineProperties.
    ''' </summary>
    <CommandMethod("PresLine")>
    Public Sub PressureLineConnection()
        MakeConnection("Pressure")
    End Sub
    <CommandMethod("ReservoirLine")>
    Public Sub TankLineConnection()
        MakeConnection("Tank")
    End Sub

    <CommandMethod("DrainLine")>
    Public Sub DrainLineConnection()
        MakeConnection("Drain")
    End Sub

    <CommandMethod("SuctLine")>
    Public Sub SuctionLineConnection()
        MakeConnection("Suction")
    End Sub
    <CommandMethod("ControlLine")>
    Public Sub PilotLineConnection()
        MakeConnection("Pilot")
    End Sub
    <CommandMethod("WorkingLine")>
    Public Sub WorkingLineConnection()
        MakeConnection("Working")
    End Sub
    <CommandMethod("CustLine1")>
    Public Sub CustomLine1Connection()
        MakeConnection("Line1")
    End Sub
    <CommandMethod("CustLine2")>
    Public Sub CustomLine2Connection()
        MakeConnection("Line2")
    End Sub
    <CommandMethod("CustLine3")>
    Public Sub CustomLine3Connection()
        MakeConnection("Line3")
    End Sub
    <CommandMethod("CustLine4")>
    Public Sub CustomLine4Connection()
        MakeConnection("Line4")
    End Sub
    <CommandMethod("CustLine5")>
    Public Sub CustomLine5Connection()
        MakeConnection("Line5")
    End Sub
    <CommandMethod("CustomLine")>
    Public Sub CustomConnection()
        MakeConnection(oConnectionName)
    End Sub
    Public Sub MakeConnection(ByVal ConLineName As String)

        ' The license check comes first, so a failed check leaves every field and the drawing
        ' untouched.
        If PublicFunctions.CheckLicense() = False Then Exit Sub

        initializeVars()
        SetLineProperties(ConLineName)
        ' ConnList is rebuilt from the drawing on every run, before any points are picked.
        ReadAllConnections()
        ' Settings are read only while the field is still Nothing, so later runs on the same
        ' instance reuse the first values read.
        If ObjSettingsutility Is Nothing Then
            ObjSettingsutility = HyDrawCAD2024_Utility.CUtility.ReadData(acDocument)
        End If

        ' A setting value of exactly 1 selects the manual path; any other value runs the automatic
        ' point-to-point connection.
        If ObjSettingsutility.IsManualConnection = 1 Then
            isManualConnection = True

            ' Monitoring is started before the manual line is drawn and stopped after it, so the
            ' whole manual drawing happens between the two calls.
            StartMonitoring(True)
            DrawManualLine()
            StopMonitoring()
        Else
            isManualConnection = False

            Dim FirstBPortPosition As Point3d
            Dim FirstBportPostionStr As String = ""

            Dim FirstSymObjId As ObjectId
            Dim SecondSymObjId As ObjectId
            Dim SecondBportPosition As Point3d


            Dim isFirstPointOnSymbol As Boolean
            Dim isSecondPointOnSymbol As Boolean
            Dim SecondBportPostionStr As String = ""

            ' The selected object id is reset to the null id so a pick left over from an earlier
            ' run is not reused.
            SelectedObjectID = New ObjectId

            ' Nothing is drawn unless GetConnectionPoints returns True; its outputs fill the port
            ' positions, side strings, symbol ids and on-symbol flags declared above.
            If GetConnectionPoints(FirstBPortPosition, FirstBportPostionStr, FirstSymObjId, SecondSymObjId, isFirstPointOnSymbol, isSecondPointOnSymbol, SecondBportPosition, SecondBportPostionStr) = True Then

                Dim FirstPointBportToEndOfXtension As Point3d
                FirstPointBportToEndOfXtension = New Point3d
                Dim FirstSymBPortExtnline As Line = Nothing
                Dim blk As BlockReference = Nothing
                Dim isSymbolofSICV As Boolean = False


                Dim SecondPointBportToEndOfXtension As New Point3d
                Dim SecondSymBPortExtnline As Line = Nothing


                ' The returned flag tells CreateConnectionBetweenPoints whether either end was
                ' moved for a slip-in cartridge valve.
                isSymbolofSICV = AdjustPointsAccToSlipInCartridgeValve(isFirstPointOnSymbol, isSecondPointOnSymbol, FirstBPortPosition, SecondBportPosition, FirstBportPostionStr, FirstSymObjId, SecondPointBportToEndOfXtension, SecondSymBPortExtnline, SecondBportPostionStr, SecondSymObjId, FirstPointBportToEndOfXtension, FirstSymBPortExtnline, blk)
                CreateConnectionBetweenPoints(FirstPointBportToEndOfXtension, FirstSymBPortExtnline, SecondBportPosition, SecondBportPostionStr, blk, isFirstPointOnSymbol, isSecondPointOnSymbol, isSymbolofSICV, FirstBPortPosition, FirstBportPostionStr, FirstSymObjId, SecondSymObjId, SecondPointBportToEndOfXtension, SecondSymBPortExtnline)

            End If
        End If
    End Sub

    Private Function AdjustPointsAccToSlipInCartridgeValve(ByRef isFirstPointOnSICV As Boolean, ByRef isSecondPointOnSICV As Boolean, ByVal FirstSymSecBPortPosition As Point3d, ByVal SecSymSecBPortPosition As Point3d, ByVal FirstSymSecBPortPositionStr As String, ByVal FirstSymObjId As ObjectId, ByRef FirstSymEndPointOfXtension As Point3d, ByRef FirstSymSecBPortExtensionline As Line, ByVal SecSymSecBPortPositionStr As String, ByRef SecondSymObjId As ObjectId, ByRef SecSymEndPointOfXtension As Point3d, ByRef SecSymSecBPortExtensionline As Line, ByRef blk As BlockReference) As Boolean

        Dim SymbolofSICV As Boolean = False
        ' The transaction is only needed to open the symbol block references for reading so their
        ' BlockTransform can be used.
        Dim ObjTransaction As Transaction = acDocument.Database.TransactionManager.StartTransaction()

        Try

            If isFirstPointOnSICV = True Then
                Dim FirstBRefObj As BlockReference = ObjTransaction.GetObject(FirstSymObjId, OpenMode.ForRead)

                ' The side string is tested for RIGHT, LEFT, TOP and BOTTOM in that order, so the
                ' first match wins. If none matches, the end point keeps the value passed in. For
                ' example, with a port at (10,5) and ExtensionLength / Consta equal to 2, RIGHT
                ' gives (12,5), and the extents' MaxPoint.X becomes 12.
                If FirstSymSecBPortPositionStr.Contains("RIGHT") = True Then
                    FirstSymEndPointOfXtension = New Point3d(FirstSymSecBPortPosition.X + ExtensionLength / Consta, FirstSymSecBPortPosition.Y, 0)
                    FirstPoint = FirstSymEndPointOfXtension
                    ' The extents are widened only on the side the point moved toward, so later
                    ' clearance checks treat the extension as part of the symbol. Z is forced to
                    ' 0.
                    FirstSymbolExtents = New Extents3d(FirstSymbolExtents.MinPoint, New Point3d(FirstPoint.X, FirstSymbolExtents.MaxPoint.Y, 0))

                ElseIf FirstSymSecBPortPositionStr.Contains("LEFT") = True Then
                    FirstSymEndPointOfXtension = New Point3d(FirstSymSecBPortPosition.X - ExtensionLength / Consta, FirstSymSecBPortPosition.Y, 0)
                    FirstPoint = FirstSymEndPointOfXtension
                    FirstSymbolExtents = New Extents3d(New Point3d(FirstPoint.X, FirstSymbolExtents.MinPoint.Y, 0), FirstSymbolExtents.MaxPoint)

                ElseIf FirstSymSecBPortPositionStr.Contains("TOP") = True Then
                    FirstSymEndPointOfXtension = New Point3d(FirstSymSecBPortPosition.X, FirstSymSecBPortPosition.Y + ExtensionLength / Consta, 0)
                    FirstPoint = FirstSymEndPointOfXtension
                    FirstSymbolExtents = New Extents3d(FirstSymbolExtents.MinPoint, New Point3d(FirstSymbolExtents.MaxPoint.X, FirstPoint.Y, 0))

                ElseIf FirstSymSecBPortPositionStr.Contains("BOTTOM") = True Then
                    FirstSymEndPointOfXtension = New Point3d(FirstSymSecBPortPosition.X, FirstSymSecBPortPosition.Y - ExtensionLength / Consta, 0)
                    FirstPoint = FirstSymEndPointOfXtension
                    FirstSymbolExtents = New Extents3d(New Point3d(FirstSymbolExtents.MinPoint.X, FirstPoint.Y, 0), FirstSymbolExtents.MaxPoint)
                End If

                ' Both ends are mapped through the inverse of the block transform, so the
                ' extension line is expressed in the block's own coordinates. For a block inserted
                ' at (100,50) with no rotation or scaling, the world point (112,55) becomes
                ' (12,5).
                FirstSymSecBPortExtensionline = New Line(FirstSymSecBPortPosition.TransformBy(FirstBRefObj.BlockTransform.Inverse), FirstSymEndPointOfXtension.TransformBy(FirstBRefObj.BlockTransform.Inverse))
                SymbolofSICV = True
            End If

            ' The second end is handled exactly like the first: it moves outward by the same
            ' distance on its named side, then SecondPoint and the second symbol's extents are
            ' updated.
            If isSecondPointOnSICV = True Then

                Dim SecondBRefObj As BlockReference = ObjTransaction.GetObject(SecondSymObjId, OpenMode.ForRead)

                If SecSymSecBPortPositionStr.Contains("RIGHT") = True Then
                    SecSymEndPointOfXtension = New Point3d(SecSymSecBPortPosition.X + ExtensionLength / Consta, SecSymSecBPortPosition.Y, 0)
                    SecondPoint = SecSymEndPointOfXtension
                    SecSymbolExtents = New Extents3d(SecSymbolExtents.MinPoint, New Point3d(SecondPoint.X, SecSymbolExtents.MaxPoint.Y, 0))

                ElseIf SecSymSecBPortPositionStr.Contains("LEFT") = True Then
                    SecSymEndPointOfXtension = New Point3d(SecSymSecBPortPosition.X - ExtensionLength / Consta, SecSymSecBPortPosition.Y, 0)
                    SecondPoint = SecSymEndPointOfXtension
                    SecSymbolExtents = New Extents3d(New Point3d(SecondPoint.X, SecSymbolExtents.MinPoint.Y, 0), SecSymbolExtents.MaxPoint)

                ElseIf SecSymSecBPortPositionStr.Contains("TOP") = True Then
                    SecSymEndPointOfXtension = New Point3d(SecSymSecBPortPosition.X, SecSymSecBPortPosition.Y + ExtensionLength / Consta, 0)
                    SecondPoint = SecSymEndPointOfXtension
                    SecSymbolExtents = New Extents3d(SecSymbolExtents.MinPoint, New Point3d(SecSymbolExtents.MaxPoint.X, SecondPoint.Y, 0))

                ElseIf SecSymSecBPortPositionStr.Contains("BOTTOM") = True Then
                    SecSymEndPointOfXtension = New Point3d(SecSymSecBPortPosition.X, SecSymSecBPortPosition.Y - ExtensionLength / Consta, 0)
                    SecondPoint = SecSymEndPointOfXtension
                    SecSymbolExtents = New Extents3d(New Point3d(SecSymbolExtents.MinPoint.X, SecondPoint.Y, 0), SecSymbolExtents.MaxPoint)
                End If

                SecSymSecBPortExtensionline = New Line(SecSymSecBPortPosition.TransformBy(SecondBRefObj.BlockTransform.Inverse), SecSymEndPointOfXtension.TransformBy(SecondBRefObj.BlockTransform.Inverse))
                SymbolofSICV = True
            End If

            ' On an exception the transaction is aborted, and the function returns whatever flag
            ' value had been set before the failure.
            ObjTransaction.Commit()
        Catch ex As System.Exception
            ObjTransaction.Abort()
        Finally
            ObjTransaction.Dispose()
        End Try

        Return SymbolofSICV

    End Function

    Private ConnList As List(Of Polyline)

    ''' <summary>
    ''' ConnList is replaced with a new list on each call, so it ends up empty when no match is
    ''' found or the selection fails.
    ''' </summary>
    Private Sub ReadAllConnections()
        ConnList = New List(Of Polyline)
        Dim ObjTransaction As Transaction = acDocument.Database.TransactionManager.StartTransaction()
        Try
            Dim SelSetObjid As ObjectId()
            ' An upper bound of 1 gives the filter two entries: the entity type and the registered
            ' application name on the extended data.
            Dim ConsFilterType(1) As TypedValue
            ConsFilterType.SetValue(New TypedValue(DxfCode.Start, "LWPOLYLINE"), 0)
            ConsFilterType.SetValue(New TypedValue(DxfCode.ExtendedDataRegAppName, "VESTHyDraw"), 1)

            Dim ConsSelFilter As New SelectionFilter(ConsFilterType)

            ' SelectAll searches the whole drawing without prompting the user. Only lightweight
            ' polylines carrying VESTHyDraw extended data pass the filter.
            Dim Result As PromptSelectionResult = acDocument.Editor.SelectAll(ConsSelFilter)
            Dim ConSelectionSet As SelectionSet = Result.Value
            If Result.Status = PromptStatus.OK Then
                ConSelectionSet = Result.Value
                If Not ConSelectionSet Is Nothing Then
                    SelSetObjid = ConSelectionSet.GetObjectIds()
                    For Each ConObjId As ObjectId In SelSetObjid
                        Dim DBObj As DBObject = ObjTransaction.GetObject(ConObjId, OpenMode.ForRead)
                        ' Every object that passed the filter is a lightweight polyline, so it can
                        ' be added to the Polyline list.
                        ConnList.Add(DBObj)
                    Next

                End If
            End If
            ObjTransaction.Commit()
        Catch ex As System.Exception
            ObjTransaction.Abort()
        Finally
            ObjTransaction.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' CurrentUserCoordinateSystem maps UCS to WCS, so its inverse maps the other way. With a UCS
    ''' whose origin is at (100,0,0) and no rotation, the WCS point (105,0,0) becomes (5,0,0). The
    ''' matrix comes from the active document's editor, not from acDocument.
    ''' </summary>
    Public Function TransformPointWCStoUCS(ByVal WCSPnt As Point3d) As Point3d
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor

        ' Get the current UCS in WCS coordinates
        Dim UCS2WCS As Matrix3d
        UCS2WCS = ed.CurrentUserCoordinateSystem

        ' Transform point from WCS to UCS
        Dim UCSPnt As Point3d
        UCSPnt = WCSPnt.TransformBy(UCS2WCS.Inverse)
        Return UCSPnt
    End Function

    ''' <summary>
    ''' This applies the UCS-to-WCS matrix directly, undoing TransformPointWCStoUCS. With a UCS
    ''' origin at (100,0,0), the UCS point (5,0,0) becomes (105,0,0).
    ''' </summary>
    Public Function TransformPointUCStoWCS(ByVal UCSPnt As Point3d) As Point3d
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor

        ' Get the current UCS in WCS coordinates
        Dim UCS2WCS As Matrix3d
        UCS2WCS = ed.CurrentUserCoordinateSystem

        ' Transform point from UCS to WCS
        Dim WCSPnt As Point3d
        WCSPnt = UCSPnt.TransformBy(UCS2WCS)
        Return WCSPnt
    End Function

    ''' <summary>
    ''' The connection layer becomes the current layer only if it already exists in the layer table;
    ''' otherwise the manual line goes on whatever layer is current.
    ''' </summary>
    Private Sub DrawManualLine()
        Dim ObjTransaction As Transaction = acDocument.Database.TransactionManager.StartTransaction()
        Dim OldLayer As New ObjectId
        Try
            Dim oLayerTable As LayerTable = CType(ObjTransaction.GetObject(acDocument.Database.LayerTableId, OpenMode.ForRead), LayerTable)
            OldLayer = acDocument.Database.Clayer
            If oLayerTable.Has(ConLineLayer) Then
                acDocument.Database.Clayer = oLayerTable.Item(ConLineLayer)
            End If

            Dim ConnectionMod As Boolean = False
            MakeManualConnection(ConnectionMod)

            ' The previous current layer is put back after the manual connection is made and
            ' before the transaction is committed.
            acDocument.Database.Clayer = OldLayer


            ObjTransaction.Commit()
        Catch ex As System.Exception
            ObjTransaction.Abort()
        Finally
            ObjTransaction.Dispose()
        End Try
    End Sub

End Class
