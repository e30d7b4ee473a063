' Turns connection entities into item-code text that names what each end joins, and defines the
' draw and grip overrules that this connection manager uses. GetConnectionInfoForList looks up
' each requested id in the active document's shared PerDocConnections registry and, inside one
' transaction, asks helper functions for a hose flag and a label for each end; the label helpers
' read xdata and symbol properties and then trim hyphens. The overrules work on their own at draw
' time: one refreshes symbol data, one rescales error-dot blocks to the current zoom, one draws
' nothing, and one changes text grips. The constructor builds the settings, units and
' symbol-property objects in dependency order.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Windows
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports VB = Microsoft.VisualBasic
Imports HyDrawCAD_InsertSymbol
Imports HyDrawCAD2024_Utility


Partial Public Class ConnectionsManager
    Implements IExtensionApplication

    Private mavarRecordModification As Boolean = False

#Region "Connection Info"

    ''' <summary>
    ''' Returns one Collection per known connection, keyed by the connection's ObjectId, holding a
    ''' Boolean under "IsConnectedToHoseAssembly", the end-side label under "To" and the start-side
    ''' label under "From".
    ''' </summary>
    Public Shared Function GetConnectionInfoForList(ByVal acDocument As Document,
                                                    ByVal objIdcol As ObjectIdCollection) As Dictionary(Of ObjectId, Collection)


        Dim ocolItemCode As New Collection

        Dim ohashConnection As New Dictionary(Of ObjectId, Collection)

        ' Looked up before the transaction and outside the Try, so a failure here propagates
        ' without any abort.
        Dim ohashCon As Connections = ConnectionsManager.PerDocConnections.Item(acDocument)

        Dim osimbolprop As New SymbolProperty(acDocument)

        Using acTrans As Transaction = acDocument.TransactionManager.StartTransaction

            Try

                For Each ConObjID As ObjectId In objIdcol

                    ' Ids that are not registered connections are skipped silently and get no
                    ' dictionary entry.
                    If ohashCon.Contains(ConObjID) Then

                        Dim ocon As Connection = ohashCon.Item(ConObjID)

                        ' A fresh collection for each connection keeps the dictionary values from
                        ' sharing one instance.
                        ocolItemCode = New Collection

                        ocolItemCode.Add(IsConnectedToHoseAssembly(ocon, osimbolprop, acTrans), "IsConnectedToHoseAssembly")
                        ' False selects the end side, so "To" describes where the connection ends
                        ' and "From" (True) where it starts.
                        ocolItemCode.Add(GetConnectedSymbolInfo(ocon, False, osimbolprop, acTrans), "To")
                        ocolItemCode.Add(GetConnectedSymbolInfo(ocon, True, osimbolprop, acTrans), "From")
                        ' A duplicate id in the input makes Add throw, which reaches the catch
                        ' below, aborts and rethrows.
                        ohashConnection.Add(ocon.ObjectId, ocolItemCode)

                    End If

                Next


                acTrans.Commit()

            Catch ex As System.Exception

                ' The original exception is rethrown after the abort, so callers see the real
                ' failure.
                acTrans.Abort()

                Throw

            End Try

        End Using

        Return ohashConnection

    End Function

    ''' <summary>
    ''' True when either end is attached to a block reference that SymbolProperty reports as a hose
    ''' and as included in the part list; connection-to-connection ends are never checked.
    ''' </summary>
    Private Shared Function IsConnectedToHoseAssembly(ByVal ocon As Connection,
                                                      ByVal osymprop As SymbolProperty,
                                                      ByVal acTrans As Transaction) As Boolean


        Dim oRetVal As Boolean = False


        Dim objIdCol As New ObjectIdCollection

        If ocon.isStartContsToSymbol Then


            objIdCol.Add(ocon.StartConnectedToSymbolID)

        End If

        If ocon.isEndContsToSymbol Then

            objIdCol.Add(ocon.EndConnectedToSymbolID)

        End If

        For Each id As Autodesk.AutoCAD.DatabaseServices.ObjectId In objIdCol

            Dim oEnt As Entity = acTrans.GetObject(id, OpenMode.ForRead)


            If TypeOf (oEnt) Is BlockReference Then

                If osymprop.IsHose(oEnt) Then

                    If osymprop.IsIncludedinPartList(oEnt) Then

                        oRetVal = True

                        Exit For

                    End If

                End If

            End If


        Next


        Return oRetVal


    End Function

    ''' <summary>
    ''' Picks the start or end side, preferring a symbol attachment over a connection attachment,
    ''' then builds a label from the attached entity's type.
    ''' </summary>
    Private Shared Function GetConnectedSymbolInfo(ByVal ocon As Connection,
                                                   ByVal IsStartConnected As Boolean,
                                                   ByVal osymprop As SymbolProperty,
                                                   ByVal acTrans As Transaction) As String

        Dim ConnectedObjID As New ObjectId

        Dim ChildId As New ObjectId

        Dim PortId As New ObjectId


        If IsStartConnected Then

            If ocon.isStartContsToSymbol Then

                ConnectedObjID = ocon.StartConnectedToSymbolID

                ChildId = ocon.StartConnectedToChildID

                PortId = ocon.StartConnectedToPortID

            ElseIf ocon.isStartContsToConnection Then

                ConnectedObjID = ocon.StartConnectedToConnectionID

            End If

        Else


            If ocon.isEndContsToSymbol Then

                ConnectedObjID = ocon.EndConnectedToSymbolID

                ChildId = ocon.EndConnectedToChildID

                PortId = ocon.EndConnectedToPortID

            ElseIf ocon.isEndContsToConnection Then

                ConnectedObjID = ocon.EndConnectedToConnectionID

            End If

        End If


        ' A side attached to neither a symbol nor a connection leaves the id null, so it yields an
        ' empty string.
        If ConnectedObjID.IsNull = True Or ConnectedObjID.IsErased = True Then


            Return String.Empty


        End If


        Dim Oent As Entity = acTrans.GetObject(ConnectedObjID, OpenMode.ForRead)


        Dim oItemCode As String = String.Empty

        If TypeOf (Oent) Is BlockReference Then
            If osymprop.IsPortSymbol(Oent) Then

                ' Port symbols are labelled with their envelope prefix, for example envelope "E1"
                ' and port "P1" give "E1-P1".
                oItemCode = GetPortItemIDAlongWithEnvelope(Oent, osymprop)

            ElseIf osymprop.IsValidSubSystem(Oent) Then

                ' Subsystem blocks combine the parent item ID with the item ID of the child
                ' recorded on this connection end.
                oItemCode = osymprop.GetItemID(Oent, acTrans)


                Dim oChildID As String = osymprop.GetItemID(ChildId)

                oItemCode = oItemCode & "-" & oChildID


            ElseIf osymprop.IsHyDrawJumpingReference(Oent) Then

                oItemCode = GetJumpingReferanceName(Oent)

            Else


                ' Any other block joins its item ID with the name of the recorded port, as in
                ' "V1-P2".
                oItemCode = osymprop.GetItemID(Oent, acTrans)

                Dim opName As String = PublicFunctions.GetPortName(PortId, acTrans)

                oItemCode = oItemCode & "-" & opName


            End If

        ElseIf TypeOf (Oent) Is Autodesk.AutoCAD.DatabaseServices.Polyline Then

            ' A polyline at the far end is another connection, labelled by its own connection item
            ' ID; entities of other types keep an empty label.
            oItemCode = PublicFunctions.GetConnectionItemID(acTrans, Oent.ObjectId)

        End If


        ' Trimming covers empty halves, e.g. an empty item ID and port "P2" give "-P2", which
        ' becomes "P2".
        oItemCode = RemoveLeadingAndTrailingHyphens(oItemCode)


        Return oItemCode


    End Function

    ''' <summary>
    ''' Prefixes the port's item ID with the envelope item ID found through each ASCII string in its
    ''' "EnvelopeData" xdata.
    ''' </summary>
    Private Shared Function GetPortItemIDAlongWithEnvelope(ByVal PortBlkRef As BlockReference,
                                                           ByVal osymprop As SymbolProperty) As String

        Dim oItemID As String = osymprop.GetItemID(PortBlkRef.ObjectId)


        Dim xData As ResultBuffer = PortBlkRef.GetXDataForApplication("EnvelopeData")


        If xData IsNot Nothing Then


            Dim oEnvelopeId As ObjectId

            ' Each ASCII string is read as a handle; with several, each new envelope ID is added
            ' in front, so the last one read ends up first.
            For Each rb As TypedValue In xData

                If rb.TypeCode = DxfCode.ExtendedDataAsciiString Then

                    ' Get the ObjectId.

                    oEnvelopeId = PublicFunctions.GetObjectIDFromHandle(rb.Value.ToString)


                    Dim oEnvelopeItemId As String = osymprop.GetEnvelopeItemID(oEnvelopeId)


                    oItemID = oEnvelopeItemId & "-" & oItemID

                End If

            Next

        End If


        Return oItemID



    End Function

    ''' <summary>
    ''' Returns the first ASCII string in the "JumpingReference" xdata, or an empty string when
    ''' there is no such xdata or string.
    ''' </summary>
    Private Shared Function GetJumpingReferanceName(ByVal JumpRefBlkRef As BlockReference) As String

        Dim JumpingRefNam As String = String.Empty


        Dim xData As ResultBuffer = JumpRefBlkRef.GetXDataForApplication("JumpingReference")


        If xData IsNot Nothing Then


            For Each rb As TypedValue In xData

                If rb.TypeCode = DxfCode.ExtendedDataAsciiString Then

                    JumpingRefNam = rb.Value.ToString

                    Exit For

                End If

            Next

        End If


        Return JumpingRefNam


    End Function

    ''' <summary>
    ''' Removes one hyphen from the start, or one from the end only when the start has none; "-A-"
    ''' becomes "A-".
    ''' </summary>
    Private Shared Function RemoveLeadingAndTrailingHyphens(ByVal oVal As String) As String


        If oVal.StartsWith("-") = True Then

            oVal = oVal.Remove(0, 1)

        ElseIf oVal.EndsWith("-") = True Then

            oVal = oVal.Remove(oVal.Length - 1, 1)

        End If


        Return oVal


    End Function

#End Region


#Region "ErrorDotGripes"

    ''' <summary>
    ''' Grip overrule for envelope item-ID text; exceptions from the base calls are swallowed so
    ''' grip editing carries on.
    ''' </summary>
    Private Class HydEnvelopeItemIDText
        Inherits GripOverrule

        Public Overrides Sub GetStretchPoints(entity As Entity, stretchPoints As Point3dCollection)
            Try

                MyBase.GetStretchPoints(entity, stretchPoints)

            Catch ex As System.Exception

            End Try
        End Sub

        Public Overrides Sub GetGripPoints(ByVal entity As Entity, ByVal gripPoints As Point3dCollection, ByVal snapModes As IntegerCollection, ByVal geometryIds As IntegerCollection)

            Try

                MyBase.GetGripPoints(entity, gripPoints, snapModes, geometryIds)


                ' For an entity that is not a DBText this cast throws, and the catch leaves the
                ' base grips as they are.
                Dim oText As DBText = entity


                If TypeOf (entity) Is AttributeReference Then

                Else

                    ' Removes the first grip point of plain text, while attribute references keep
                    ' all their grips.
                    gripPoints.RemoveAt(0)

                End If


            Catch ex As System.Exception

            End Try

        End Sub

    End Class
#End Region

#Region "SymbolDraw"

    ''' <summary>
    ''' Refreshes connection symbol data for a drawable each time it is drawn, then draws it
    ''' normally.
    ''' </summary>
    Friend Class SymbolDrawOverrule
        Inherits DrawableOverrule


        Public Overrides Function WorldDraw(ByVal drawable As Autodesk.AutoCAD.GraphicsInterface.Drawable, ByVal wd As Autodesk.AutoCAD.GraphicsInterface.WorldDraw) As Boolean
            Try

                If Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument IsNot Nothing Then

                    If Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.CommandInProgress <> "" Then

                        ' Only an exact match with one of the listed command names skips the
                        ' symbol data update.
                        If Array.IndexOf("ADDNEWDISPPROPS|PURGEPROPS|SHOWHIDEPROPS".Split("|"c), Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.CommandInProgress.ToUpperInvariant) >= 0 Then

                            ' Falls back to normal drawing without updating symbol data while one
                            ' of these property commands runs.
                            Return MyBase.WorldDraw(drawable, wd)

                        End If

                    End If


                    ' Uses the active document's Connections entry, not the drawable's own
                    ' database, and does nothing when that document has none.
                    If PerDocConnections.ContainsKey(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument) Then


                        PerDocConnections.Item(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument).UpdateSymbolData(drawable)

                    End If


                End If

                Return MyBase.WorldDraw(drawable, wd)

            Catch

            End Try


            ' Reached only after an exception, so any failure still yields the default drawing.
            Return MyBase.WorldDraw(drawable, wd)

        End Function


        Protected Overrides Sub Dispose(ByVal A_1 As Boolean)
            MyBase.Dispose(A_1)
        End Sub
    End Class

#End Region


#Region "ErrorDot"

    ''' <summary>
    ''' Rescales each error-dot block reference at draw time so its on-screen size follows the
    ''' current zoom.
    ''' </summary>
    Friend Class ErrorDotDrawOverrule
        Inherits DrawableOverrule


        Public Overrides Function WorldDraw(ByVal drawable As Autodesk.AutoCAD.GraphicsInterface.Drawable, ByVal wd As Autodesk.AutoCAD.GraphicsInterface.WorldDraw) As Boolean

            If Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument Is Nothing Then

                Return MyBase.WorldDraw(drawable, wd)

            End If

            Dim ErrorDotRef = CType(drawable, BlockReference)

            Dim doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.GetDocument(ErrorDotRef.Database)


            Dim scalefactor As Double
            Dim scalefactor1 As Double

            Try

                With doc.Database


                    Using tr As OpenCloseTransaction = .TransactionManager.StartOpenCloseTransaction
                        Try
                            Dim vtable As ViewportTable = CType(tr.GetObject(.ViewportTableId, OpenMode.ForRead), ViewportTable)
                            Dim vtr As ViewportTableRecord = CType(tr.GetObject(vtable("*Active"), OpenMode.ForRead), ViewportTableRecord)

                            Dim view = doc.Editor.GetCurrentView


                            ' Ratio of the active viewport height to the current view height, the
                            ' zoom measure that the dot size is divided by.
                            scalefactor1 = vtr.Height / view.Height

                            If IsImperialDwg Then

                                ' Imperial drawings shrink the dot by round(1/25.4, 6) = 0.03937.
                                scalefactor = System.Math.Round((1 / 25.4), 6)

                            Else

                                scalefactor = 1

                            End If


                            tr.Commit()
                        Catch
                            tr.Abort()
                        End Try
                    End Using


                End With


                Dim unScaleFactor As Double


                If IsImperialDwg Then

                    ' Imperial example: a ratio of 1 gives 4.4, and 4.4 × 0.03937 = 0.173228 as
                    ' the final scale.
                    unScaleFactor = 4.4 / scalefactor1

                Else

                    ' Metric example: a ratio of 2 gives 5 / 2 = 2.5, times 1, so a uniform scale
                    ' of 2.5.
                    unScaleFactor = 5 / scalefactor1

                End If

                ' Opens the reference for write just long enough to set the scale, then returns it
                ' to read.
                ErrorDotRef.UpgradeOpen()

                ErrorDotRef.ScaleFactors = New Scale3d(scalefactor * unScaleFactor)

                ErrorDotRef.DowngradeOpen()

                Return MyBase.WorldDraw(drawable, wd)

            Catch ex As System.Exception

                Return MyBase.WorldDraw(drawable, wd)

            End Try

        End Function

        Protected Overrides Sub Dispose(ByVal A_1 As Boolean)
            MyBase.Dispose(A_1)
        End Sub
    End Class

#End Region


#Region "ConDraw"

    Partial Friend Class ConDrawOverrule

        Inherits DrawableOverrule

        ''' <summary>
        ''' Starts True for each ConDrawOverrule instance.
        ''' </summary>
        Dim JumperOnHorzLine As Boolean = True

    End Class

#End Region

#Region "Overules"

    ''' <summary>
    ''' Returns True without calling the base WorldDraw, so no default graphics are produced for the
    ''' drawables it covers.
    ''' </summary>
    Friend Class HydConnectionDotDrawOverrule

        Inherits DrawableOverrule

        Public Overrides Function WorldDraw(ByVal drawable As Autodesk.AutoCAD.GraphicsInterface.Drawable, ByVal wd As Autodesk.AutoCAD.GraphicsInterface.WorldDraw) As Boolean

            Return True

        End Function

        Protected Overrides Sub Dispose(ByVal A_1 As Boolean)
            MyBase.Dispose(A_1)
        End Sub

    End Class


#End Region


#Region "Properties"
    ''' <summary>
    ''' Stays 1.0 unless the constructor finds metric drawing units, where it becomes 25.4.
    ''' </summary>
    Private Consta As Double = 1.0
    Private PreviousBlkRefPosition As Point3d = New Point3d
    Private PreviousBlkRefGmaxP As Point3d = New Point3d
    Private PreviousBlkRefGminP As Point3d = New Point3d

    Private DBObjectHandlerAdded As Boolean = False
    Private IsCommandActive As Boolean = False

    ''' <summary>
    ''' Creates the shared helper objects in order, since SymbolProperty needs the utility, settings
    ''' and units made before it.
    ''' </summary>
    Public Sub New()

        MyBase.New()


        ' Sets the global point and vector tolerance to 1e-8 for later geometry comparisons.
        Tolerance.Global = New Tolerance(0.00000001, 0.00000001)

        ' Settings are read first because the unit check at the end of this constructor depends on
        ' them.
        ObjSettingsutility = CUtility.ReadData(acDocument)


        ObjSetting = New Settings

        ObjhyDrawUnits = New HyDrawUnits(acDocument, False)


        objcutility = New CUtility


        Objsymbolprop = New SymbolProperty(acDocument, objcutility, ObjSettingsutility, ObjhyDrawUnits)

        ' Metric drawings set PublicFunctions.ScaleFactor to 0.03937 and Consta to 25.4; any other
        ' unit type sets ScaleFactor to 1.
        If ObjSettingsutility.DrawingUnit = Settings.EnumUnitType.Metric Then

            PublicFunctions.ScaleFactor = Math.Round((1 / 25.4), 6)
            Consta = 25.4

        Else
            PublicFunctions.ScaleFactor = 1
        End If

    End Sub

#End Region


End Class
