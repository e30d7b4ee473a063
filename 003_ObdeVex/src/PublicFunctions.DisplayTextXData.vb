' Helpers for connection polylines, for the extended data on display-text MText, and for port
' blocks. Two overlap checks compare every segment pair of a polyline being placed or stretched
' against existing connection polylines, using a distance tolerance that depends on the drawing
' unit. The display-text methods keep one XML document per MText under
' DisplayTextVisibilityAppName: a root named by strDisplayText holding one child per internal
' name, each with Visibility, Height and value attributes. AddVisibilityXdataToDisplayText creates
' that document, or hands off to UpdateDisplayTextXData to append when one exists; the Read
' methods parse it back and look up a child by name, and UpdateHeightXDataInDisplayText rewrites
' one Height. Failures are swallowed and show up only as default results.
Imports System.Windows.Forms
Imports System.Math
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors
Imports System.Xml
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.IO.Directory
Imports System.IO.Path
Imports System.IO.File
Imports HyDrawCAD2024_Utility
Imports ZalviNex_DataInterface
Imports ZalviNex_DataInterface.ZalviNex_DataInterface
Imports VestLocalization
Imports ZalviNex_CommonFunction
Imports ZalviNex2024_ObjectsManager
Imports ZalviNex2024_ObjectsManager.PublicFunctions

Partial Public Module PublicFunctions


    'Checks for overlapping connectionlines while insert
    Public Function CheckForOverlappingConnections(ByVal acPline As Polyline, ByVal objidColl As ObjectIdCollection, ByVal oTrans As Transaction, ByVal ObjSettingsutility As Settings, ByVal OrignalConnectionObjID As ObjectId) As Boolean
        ' Unit axes used to classify each segment as horizontal or vertical before the collinear
        ' overlap test.
        Dim Xaxis As New Vector3d(1.0, 0.0, 0.0)
        Dim Yaxis As New Vector3d(0.0, 1.0, 0.0)
        ' Distance tolerance for the collinear test is 0.5 drawing units, narrowed to 0.02 when
        ' the settings say Metric; settings are read from acDocument only when the caller passes
        ' none.
        Dim tol As Double = 0.5
        If ObjSettingsutility Is Nothing Then ObjSettingsutility = CUtility.ReadData(acDocument)
        If ObjSettingsutility.DrawingUnit = Settings.enumUnitType.Metric Then tol = 0.02
        Dim boolIsZero As Boolean = False
        ' The id passed as the original connection is taken out of the caller's collection, and
        ' the handle comparison below also skips any entry matching it. If that id is null, no
        ' entry is examined at all and the result is False.
        objidColl.Remove(OrignalConnectionObjID)
        If objidColl.Count > 0 Then
            For Each obId As ObjectId In objidColl
                Dim acColpline As Polyline
                Dim exObjid As New ObjectId
                exObjid = OrignalConnectionObjID
                If Not exObjid.IsNull Then
                    Dim ExistObid As ObjectId = obId
                    If Not exObjid.Handle.Value.ToString = ExistObid.Handle.Value.ToString Then
                        ' Each remaining id is opened as a Polyline; CanLineIntersectWith acts as
                        ' a filter, so the segment-pair loops only run for candidates it accepts.
                        acColpline = oTrans.GetObject(obId, OpenMode.ForRead)
                        If Not CanLineIntersectWith(acPline, acColpline, tol) Then
                            Continue For
                        End If
                        ' Segments are consecutive vertex pairs, so a polyline with n vertices has
                        ' n-1 segments, and every segment of one polyline is paired with every
                        ' segment of the other.
                        For j As Integer = 0 To acPline.NumberOfVertices - 2 'iterating through stretch line
                            Dim StrtchStart As Point3d = acPline.GetPoint3dAt(j) 'point1 
                            Dim StrtchEnd As Point3d = acPline.GetPoint3dAt(j + 1)    'point2
                            Dim StrtchVector As Vector3d = StrtchStart.GetVectorTo(StrtchEnd)
                            ' This fixed 0.01 tolerance governs point equality and parallelism,
                            ' separately from the unit-dependent tol used for coordinate
                            ' distances.
                            Dim Tolerance As New Tolerance(0.01, 0.01)
                            For k As Integer = 0 To acColpline.NumberOfVertices - 2 'nested iterating through connectionlines
                                Dim ColStart = acColpline.GetPoint3dAt(k)
                                Dim ColEnd = acColpline.GetPoint3dAt(k + 1)
                                Dim lineVector = ColStart.GetVectorTo(ColEnd)
                                ' Same start and same end, in the same direction, means an
                                ' identical segment; the new polyline's id is then appended to the
                                ' caller's collection before returning, so the caller finds it
                                ' there afterwards.
                                If StrtchStart.IsEqualTo(ColStart, Tolerance) And StrtchEnd.IsEqualTo(ColEnd, Tolerance) Then
                                    objidColl.Add(acPline.ObjectId)
                                    Return True
                                Else
                                    ' Horizontal case: both segments must be flat within tol and
                                    ' lie at the same Y within tol, and some endpoint of one must
                                    ' fall strictly inside the other's X span. Imperial example
                                    ' (tol 0.5): new (0,0)-(10,0) against existing
                                    ' (5,0.2)-(15,0.2) passes the Y checks and 10 lies between 5
                                    ' and 15, so True. Segments that only meet end to end, such as
                                    ' (0,0)-(10,0) and (10,0)-(20,0), are not reported because
                                    ' every comparison is strict.
                                    If StrtchVector.IsParallelTo(Xaxis, Tolerance) And lineVector.IsParallelTo(Xaxis, Tolerance) Then 'line is xaxis parallel
                                        If (Math.Abs(ColStart.Y - ColEnd.Y) <= tol) And (Math.Abs(StrtchStart.Y - StrtchEnd.Y) <= tol) Then
                                            If Math.Abs(ColStart.Y - StrtchStart.Y) <= tol And _
                                        ((StrtchStart.X > ColStart.X And StrtchStart.X < ColEnd.X) Or (StrtchStart.X < ColStart.X And StrtchStart.X > ColEnd.X) Or (StrtchEnd.X > ColStart.X And StrtchEnd.X < ColEnd.X) Or (StrtchEnd.X < ColStart.X And StrtchEnd.X > ColEnd.X) Or (ColStart.X > StrtchStart.X And ColStart.X < StrtchEnd.X) Or (ColStart.X < StrtchStart.X And ColStart.X > StrtchEnd.X) Or (ColEnd.X > StrtchStart.X And ColEnd.X < StrtchEnd.X) Or (ColEnd.X < StrtchStart.X And ColEnd.X > StrtchEnd.X)) Then
                                                Return True
                                            End If
                                        End If

                                    ElseIf StrtchVector.IsParallelTo(Yaxis, Tolerance) And lineVector.IsParallelTo(Yaxis, Tolerance) Then
                                        If (Math.Abs(ColStart.X - ColEnd.X) <= tol) And (Math.Abs(StrtchStart.X - StrtchEnd.X) <= tol) Then
                                            If Math.Abs(ColStart.X - StrtchStart.X) <= tol And _
                                       ((StrtchStart.Y > ColStart.Y And StrtchStart.Y < ColEnd.Y) Or (StrtchStart.Y < ColStart.Y And StrtchStart.Y > ColEnd.Y) Or (StrtchEnd.Y > ColStart.Y And StrtchEnd.Y < ColEnd.Y) Or (StrtchEnd.Y < ColStart.Y And StrtchEnd.Y > ColEnd.Y) Or (ColStart.Y > StrtchStart.Y And ColStart.Y < StrtchEnd.Y) Or (ColStart.Y < StrtchStart.Y And ColStart.Y > StrtchEnd.Y) Or (ColEnd.Y > StrtchStart.Y And ColEnd.Y < StrtchEnd.Y) Or (ColEnd.Y < StrtchStart.Y And ColEnd.Y > StrtchEnd.Y)) Then
                                                Return True
                                            End If
                                        End If
                                    End If

                                End If
                            Next
                        Next
                    End If
                End If
            Next
        End If
        ' Reached when no candidate matched, when the collection was empty after the removal, or
        ' when the original id is null.
        Return False
    End Function
    ''' <summary>
    ''' Same segment-by-segment test as CheckForOverlappingConnections, but against one given
    ''' polyline and without adding anything to a collection.
    ''' </summary>
    Public Function CheckForOverlappingConnectionsForStretch(ByVal acPline As Polyline, ByVal oColLine As Polyline, ByVal oTrans As Transaction, ByVal ObjSettingsutility As Settings, ByVal OrignalConnectionObjID As ObjectId) As Boolean
        Dim Xaxis As New Vector3d(1.0, 0.0, 0.0)
        Dim Yaxis As New Vector3d(0.0, 1.0, 0.0)
        Dim tol As Double = 0.5
        If ObjSettingsutility Is Nothing Then ObjSettingsutility = CUtility.ReadData(acDocument)
        If ObjSettingsutility.DrawingUnit = Settings.enumUnitType.Metric Then tol = 0.02
        Dim boolIsZero As Boolean = False
        ' The intersect filter gates the whole loop: if it rejects the pair, the result is False
        ' without examining any segment.
        If CanLineIntersectWith(acPline, oColLine, tol) Then
            For j As Integer = 0 To acPline.NumberOfVertices - 2 'iterating through stretch line
                Dim StrtchStart As Point3d = acPline.GetPoint3dAt(j) 'point1 
                Dim StrtchEnd As Point3d = acPline.GetPoint3dAt(j + 1)    'point2
                Dim StrtchVector As Vector3d = StrtchStart.GetVectorTo(StrtchEnd)
                Dim Tolerance As New Tolerance(0.01, 0.01)
                For k As Integer = 0 To oColLine.NumberOfVertices - 2 'nested iterating through connectionlines
                    Dim ColStart = oColLine.GetPoint3dAt(k)
                    Dim ColEnd = oColLine.GetPoint3dAt(k + 1)
                    Dim lineVector = ColStart.GetVectorTo(ColEnd)
                    If StrtchStart.IsEqualTo(ColStart, Tolerance) And StrtchEnd.IsEqualTo(ColEnd, Tolerance) Then
                        Return True
                    Else
                        ' Same horizontal and vertical collinear rules, with the strict interior
                        ' test, as in the collection version above.
                        If StrtchVector.IsParallelTo(Xaxis, Tolerance) And lineVector.IsParallelTo(Xaxis, Tolerance) Then 'line is xaxis parallel
                            If (Math.Abs(ColStart.Y - ColEnd.Y) <= tol) And (Math.Abs(StrtchStart.Y - StrtchEnd.Y) <= tol) Then
                                If Math.Abs(ColStart.Y - StrtchStart.Y) <= tol And _
                            ((StrtchStart.X > ColStart.X And StrtchStart.X < ColEnd.X) Or (StrtchStart.X < ColStart.X And StrtchStart.X > ColEnd.X) Or (StrtchEnd.X > ColStart.X And StrtchEnd.X < ColEnd.X) Or (StrtchEnd.X < ColStart.X And StrtchEnd.X > ColEnd.X) Or (ColStart.X > StrtchStart.X And ColStart.X < StrtchEnd.X) Or (ColStart.X < StrtchStart.X And ColStart.X > StrtchEnd.X) Or (ColEnd.X > StrtchStart.X And ColEnd.X < StrtchEnd.X) Or (ColEnd.X < StrtchStart.X And ColEnd.X > StrtchEnd.X)) Then
                                    Return True
                                End If
                            End If

                        ElseIf StrtchVector.IsParallelTo(Yaxis, Tolerance) And lineVector.IsParallelTo(Yaxis, Tolerance) Then
                            If (Math.Abs(ColStart.X - ColEnd.X) <= tol) And (Math.Abs(StrtchStart.X - StrtchEnd.X) <= tol) Then
                                If Math.Abs(ColStart.X - StrtchStart.X) <= tol And _
                           ((StrtchStart.Y > ColStart.Y And StrtchStart.Y < ColEnd.Y) Or (StrtchStart.Y < ColStart.Y And StrtchStart.Y > ColEnd.Y) Or (StrtchEnd.Y > ColStart.Y And StrtchEnd.Y < ColEnd.Y) Or (StrtchEnd.Y < ColStart.Y And StrtchEnd.Y > ColEnd.Y) Or (ColStart.Y > StrtchStart.Y And ColStart.Y < StrtchEnd.Y) Or (ColStart.Y < StrtchStart.Y And ColStart.Y > StrtchEnd.Y) Or (ColEnd.Y > StrtchStart.Y And ColEnd.Y < StrtchEnd.Y) Or (ColEnd.Y < StrtchStart.Y And ColEnd.Y > StrtchEnd.Y)) Then
                                    Return True
                                End If
                            End If
                        End If

                    End If
                Next
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Stores one display-text entry in the MText's extended data. Without existing data for the
    ''' application, the name is registered if missing and a fresh XML document with a single child
    ''' is written; with existing data, the entry is appended by UpdateDisplayTextXData. Any
    ''' exception is swallowed, so a failure can leave the entity unchanged or the application
    ''' registered without data and without notice.
    ''' </summary>
    Public Sub AddVisibilityXdataToDisplayText(ByVal acDocument As Document, ByVal acTrans As Transaction, ByVal TextEnt As MText, ByVal InternalName As String, ByVal ovalue As String, ByVal TextHeight As Double, ByVal visibility As Boolean, Optional ByVal ObjSettingsutility As Settings = Nothing)
        Try
            Dim NetRb As ResultBuffer
            NetRb = TextEnt.GetXDataForApplication(PublicFunctions.DisplayTextVisibilityAppName)
            If NetRb Is Nothing Then
                ' The registered-application table must contain the name before XData tagged with
                ' it can be assigned to the entity, so the table is opened for write here and
                ' downgraded right after.
                Dim rat As RegAppTable = acTrans.GetObject(acDocument.Database.RegAppTableId, OpenMode.ForWrite)
                If Not (rat.Has(DisplayTextVisibilityAppName)) Then
                    Dim ratr As New RegAppTableRecord
                    ratr.Name = DisplayTextVisibilityAppName
                    rat.Add(ratr)
                    acTrans.AddNewlyCreatedDBObject(ratr, True)
                End If
                rat.DowngradeOpen()
                ' For a Double, Nothing equals 0, so a zero height is replaced by the
                ' DisplayTextSize setting.
                If TextHeight = Nothing Then
                    If ObjSettingsutility Is Nothing Then ObjSettingsutility = CUtility.ReadData(acDocument)
                    TextHeight = ObjSettingsutility.DisplayTextSize
                End If

                Dim xDoc As New XDocument()
                Dim xData As New XElement(strDisplayText)

                ' Resulting shape is a root named by strDisplayText containing one element named
                ' InternalName with Visibility, Height and strValue attributes; InternalName must
                ' be a valid XML element name or construction throws and nothing is written.
                xData.Add(New XElement(InternalName, New XAttribute("Visibility", visibility), New XAttribute("Height", TextHeight), New XAttribute(strValue, ovalue)))
                xDoc.Add(xData)

                Dim result As String
                result = xDoc.ToString()

                NetRb = New ResultBuffer
                ' GetBufferFromString turns the XML text into a buffer tagged with the application
                ' name; the entity is upgraded to write only if needed before the assignment.
                NetRb = GetBufferFromString(result, DisplayTextVisibilityAppName)
                If TextEnt.IsWriteEnabled = False Then TextEnt.UpgradeOpen()
                TextEnt.XData = NetRb

            Else
                ' On this path the passed height is stored as given, without the zero-to-setting
                ' substitution above.
                PublicFunctions.UpdateDisplayTextXData(TextEnt, InternalName, visibility, TextHeight, ovalue)
            End If

        Catch

        End Try
    End Sub
    ''' <summary>
    ''' Returns the Visibility attribute of the first child named InternalName. False covers no data
    ''' for the application, unparsable XML, no matching child and a failed Boolean conversion, so
    ''' callers cannot tell absent from hidden.
    ''' </summary>
    Public Function ReadVisibilityXDataFromDisplayText(ByVal oEntity As MText, ByVal InternalName As String) As Boolean
        Dim NetRb As Autodesk.AutoCAD.DatabaseServices.ResultBuffer = Nothing
        Dim strXdata As String = String.Empty
        Dim boolVisibility As Boolean = False
        'Get Extended Data in to a Xml string
        Try
            NetRb = oEntity.GetXDataForApplication(DisplayTextVisibilityAppName)
            If NetRb Is Nothing Then
                Return False
            Else
                strXdata = GetStrFromBuffer(NetRb)
            End If
            If strXdata <> String.Empty Then
                Dim XDoc As New XmlDocument
                Try
                    XDoc.LoadXml(strXdata)
                Catch ex As Exception
                    Return False
                End Try

                If XDoc.ChildNodes.Count > 0 Then
                    ' Children of the document's first node are searched, which matches the layout
                    ' the writers here store, where the XML text starts with the root element.
                    For j As Integer = 0 To XDoc.ChildNodes.Item(0).ChildNodes.Count - 1
                        If InternalName.Equals(XDoc.ChildNodes.Item(0).ChildNodes.Item(j).Name) Then
                            boolVisibility = CBool(XDoc.ChildNodes.Item(0).ChildNodes.Item(j).Attributes("Visibility").InnerText)
                            Exit For
                        End If
                    Next
                End If
                XDoc = Nothing
            End If
        Catch ex As Exception

        End Try
        Return boolVisibility
    End Function
    ''' <summary>
    ''' Returns the strValue attribute of the first child named InternalName, or an empty string
    ''' when no child matches or the lookup throws.
    ''' </summary>
    Public Function ReadValueXDataFromDisplayText(ByVal oEntity As MText, ByVal InternalName As String) As String
        Dim NetRb As Autodesk.AutoCAD.DatabaseServices.ResultBuffer = Nothing
        Dim strXdata As String = String.Empty
        Dim strResult As String = String.Empty

        'Get Extended Data in to a Xml string
        Try
            NetRb = oEntity.GetXDataForApplication(DisplayTextVisibilityAppName)
            If NetRb Is Nothing Then
                ' In a String function the Boolean False converts to the text "False", so missing
                ' data or unparsable XML yields "False" rather than an empty string.
                Return False
            Else
                strXdata = GetStrFromBuffer(NetRb)
            End If
            If strXdata <> String.Empty Then
                Dim XDoc As New XmlDocument
                Try
                    XDoc.LoadXml(strXdata)
                Catch ex As Exception
                    Return False
                End Try

                If XDoc.ChildNodes.Count > 0 Then
                    For j As Integer = 0 To XDoc.ChildNodes.Item(0).ChildNodes.Count - 1
                        If InternalName.Equals(XDoc.ChildNodes.Item(0).ChildNodes.Item(j).Name) Then
                            strResult = XDoc.ChildNodes.Item(0).ChildNodes.Item(j).Attributes(strValue).InnerText
                            Exit For
                        End If
                    Next
                End If
                XDoc = Nothing
            End If
        Catch ex As Exception

        End Try
        Return strResult
    End Function
    ''' <summary>
    ''' Reads the Height attribute of the first child named InternalName, giving 0 when it is absent
    ''' or unreadable; the early returns below skip the unit rescale at the end.
    ''' </summary>
    Public Function ReadHeightXDataFromDisplayText(ByVal oEntity As MText, Conline As Polyline, ByVal ObjSettingsutility As Settings, ByVal InternalName As String) As Double
        Dim NetRb As Autodesk.AutoCAD.DatabaseServices.ResultBuffer = Nothing
        Dim strXdata As String = String.Empty
        Dim dblHeight As Double = 0

        'Get Extended Data in to a Xml string
        Try
            NetRb = oEntity.GetXDataForApplication(DisplayTextVisibilityAppName)
            If NetRb Is Nothing Then
                Return 0
            Else
                strXdata = GetStrFromBuffer(NetRb)
            End If
            If strXdata <> String.Empty Then
                Dim XDoc As New XmlDocument
                Try
                    XDoc.LoadXml(strXdata)
                Catch ex As Exception
                    Return 0
                End Try

                If XDoc.ChildNodes.Count > 0 Then
                    For j As Integer = 0 To XDoc.ChildNodes.Item(0).ChildNodes.Count - 1
                        If InternalName.Equals(XDoc.ChildNodes.Item(0).ChildNodes.Item(j).Name) Then
                            dblHeight = CDbl(XDoc.ChildNodes.Item(0).ChildNodes.Item(j).Attributes("Height").InnerText)
                            Exit For
                        End If
                    Next
                End If
                XDoc = Nothing
            End If
        Catch ex As Exception

        End Try
        ' The rescale applies only when IsExplodedCon is true. In Metric drawings a height above
        ' 1.0 is divided by 25.4 (2.54 becomes 0.1); otherwise a height below 1.0 is multiplied by
        ' 25.4 (0.1 becomes 2.54). A height of exactly 1.0, or one already on the expected side,
        ' comes back unchanged.
        If IsExplodedCon(Conline) Then
            If ObjSettingsutility Is Nothing Then ObjSettingsutility = CUtility.ReadData(acDocument)
            If ObjSettingsutility.DrawingUnit = Settings.enumUnitType.Metric Then
                If dblHeight > 1.0 Then
                    Return dblHeight / 25.4
                End If
            Else
                If dblHeight < 1.0 Then
                    Return dblHeight * 25.4
                End If
            End If
        End If

        Return dblHeight
    End Function
    ''' <summary>
    ''' True when oEntOriginalHandle yields a non-empty string for the polyline; an exception from
    ''' that call is treated as False.
    ''' </summary>
    Private Function IsExplodedCon(ByVal ConLine As Polyline) As Boolean
        Try
            If oEntOriginalHandle(ConLine) <> "" Then Return True
        Catch ex As Exception

        End Try
        Return False
    End Function
    ''' <summary>
    ''' Unlike the other readers this ignores names: it returns the Height of the first child whose
    ''' name is not ITEMID in any letter case, or 0 when there is none or the data cannot be read.
    ''' </summary>
    Public Function ReadHeightXDataOfPropertiesFromDisplayText(ByVal oEntity As MText) As Double
        Dim NetRb As Autodesk.AutoCAD.DatabaseServices.ResultBuffer = Nothing
        Dim strXdata As String = String.Empty
        Dim dblHeight As Double = 0

        'Get Extended Data in to a Xml string
        Try
            NetRb = oEntity.GetXDataForApplication(DisplayTextVisibilityAppName)
            If NetRb Is Nothing Then
                Return 0
            Else
                strXdata = GetStrFromBuffer(NetRb)
            End If
            If strXdata <> String.Empty Then
                Dim XDoc As New XmlDocument
                Try
                    XDoc.LoadXml(strXdata)
                Catch ex As Exception
                    Return 0
                End Try

                If XDoc.ChildNodes.Count > 0 Then
                    For j As Integer = 0 To XDoc.ChildNodes.Item(0).ChildNodes.Count - 1
                        If XDoc.ChildNodes.Item(0).ChildNodes.Item(j).Name.ToUpperInvariant <> "ITEMID" Then
                            dblHeight = CDbl(XDoc.ChildNodes.Item(0).ChildNodes.Item(j).Attributes("Height").InnerText)
                            Exit For
                        End If
                    Next
                End If
                XDoc = Nothing
            End If
        Catch ex As Exception

        End Try

        Return dblHeight
    End Function
    ''' <summary>
    ''' Fills all three outputs from the first child named InternalName and returns True. On False
    ''' the outputs keep the caller's values, except when a conversion fails part way: Visibility
    ''' may already be set when Height fails, since the exception is caught after that assignment.
    ''' </summary>
    Public Function ReadXDataFromDisplayText(ByVal oEntity As MText, ByVal InternalName As String, ByRef OValue As String, ByRef Visibility As Boolean, ByRef TextHeight As Double) As Boolean
        Dim NetRb As Autodesk.AutoCAD.DatabaseServices.ResultBuffer = Nothing
        Dim strXdata As String = String.Empty

        'Get Extended Data in to a Xml string
        Try
            NetRb = oEntity.GetXDataForApplication(DisplayTextVisibilityAppName)
            If NetRb Is Nothing Then
                Return False
            Else
                strXdata = GetStrFromBuffer(NetRb)
            End If
            If strXdata <> String.Empty Then
                Dim XDoc As New XmlDocument
                Try
                    XDoc.LoadXml(strXdata)
                Catch ex As Exception
                    Return False
                End Try

                If XDoc.ChildNodes.Count > 0 Then
                    For j As Integer = 0 To XDoc.ChildNodes.Item(0).ChildNodes.Count - 1
                        If InternalName.Equals(XDoc.ChildNodes.Item(0).ChildNodes.Item(j).Name) Then
                            Visibility = CBool(XDoc.ChildNodes.Item(0).ChildNodes.Item(j).Attributes("Visibility").InnerText)
                            TextHeight = CDbl(XDoc.ChildNodes.Item(0).ChildNodes.Item(j).Attributes("Height").InnerText)
                            OValue = XDoc.ChildNodes.Item(0).ChildNodes.Item(j).Attributes(strValue).InnerText
                            Return True
                        End If
                    Next
                End If
                XDoc = Nothing
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function
    ''' <summary>
    ''' Rewrites the Height attribute of the first child named InternalName and stores the document
    ''' back. Returns 0 (Nothing) when there is no data or the XML fails to parse, otherwise the
    ''' requested height even if no child matched, in which case the data is rewritten with the same
    ''' content.
    ''' </summary>
    Public Function UpdateHeightXDataInDisplayText(ByVal oEntity As MText, ByVal InternalName As String, ByVal TextHeight As Double) As Double
        Dim NetRb As Autodesk.AutoCAD.DatabaseServices.ResultBuffer = Nothing
        Dim strXdata As String = String.Empty
        Try
            NetRb = oEntity.GetXDataForApplication(DisplayTextVisibilityAppName)
            If NetRb Is Nothing Then
                Return Nothing
            Else
                strXdata = GetStrFromBuffer(NetRb)
            End If
            If strXdata <> String.Empty Then
                Dim XDoc As New XmlDocument
                Try
                    XDoc.LoadXml(strXdata)
                Catch ex As Exception
                    Return Nothing
                End Try
                If XDoc.ChildNodes.Count > 0 Then
                    For j As Integer = 0 To XDoc.ChildNodes.Item(0).ChildNodes.Count - 1
                        If InternalName.Equals(XDoc.ChildNodes.Item(0).ChildNodes.Item(j).Name) Then
                            ' Assigning a Double to InnerText converts it to text implicitly; the
                            ' round trip through XDocument.Parse below turns the edited
                            ' XmlDocument back into the same text form the writers produce.
                            XDoc.ChildNodes.Item(0).ChildNodes.Item(j).Attributes("Height").InnerText = TextHeight
                            Exit For
                        End If
                    Next
                End If

                Dim xDoc1 As XDocument = System.Xml.Linq.XDocument.Parse(XDoc.OuterXml)
                Dim result1 As String = xDoc1.ToString()

                Dim NetRb1 As ResultBuffer
                NetRb1 = GetBufferFromString(result1, DisplayTextVisibilityAppName)
                If oEntity.IsWriteEnabled = False Then oEntity.UpgradeOpen()
                oEntity.XData = NetRb1
            End If
        Catch ex As Exception

        End Try
        Return TextHeight
    End Function
    ''' <summary>
    ''' Appends a new child under the existing root without checking for an element of the same
    ''' name; since the readers stop at the first match, repeating a name leaves the earlier entry
    ''' as the one read back. Returns TextHeight on success, on empty data and when the root is not
    ''' found (the null reference is caught), and 0 when the XML fails to parse.
    ''' </summary>
    Public Function UpdateDisplayTextXData(ByVal oEntity As MText, ByVal InternalName As String, ByVal Visibility As Boolean, ByVal TextHeight As Double, ByVal ovalue As String) As Double
        Dim NetRb As Autodesk.AutoCAD.DatabaseServices.ResultBuffer = Nothing
        Dim strXdata As String = String.Empty
        Try
            NetRb = oEntity.GetXDataForApplication(DisplayTextVisibilityAppName)
            strXdata = GetStrFromBuffer(NetRb)
            If strXdata <> String.Empty Then
                Dim XDoc As New XmlDocument
                Try
                    XDoc.LoadXml(strXdata)
                Catch ex As Exception
                    Return Nothing
                End Try

                Dim xDoc1 As XDocument = System.Xml.Linq.XDocument.Parse(XDoc.OuterXml)
                xDoc1.Element(strDisplayText).Add(New XElement(InternalName, New XAttribute("Visibility", Visibility), New XAttribute("Height", TextHeight), New XAttribute(strValue, ovalue)))
                Dim result1 As String = xDoc1.ToString()

                Dim NetRb1 As ResultBuffer
                NetRb1 = GetBufferFromString(result1, DisplayTextVisibilityAppName)
                If oEntity.IsWriteEnabled = False Then oEntity.UpgradeOpen()
                oEntity.XData = NetRb1
            End If
        Catch ex As Exception

        End Try
        Return TextHeight
    End Function
    ''' <summary>
    ''' Returns the displayed name of a port block from its PORT_NAME attribute, tag compared
    ''' case-insensitively, via GetVisiblePortName: the visible name wins, then the plain port name.
    ''' An empty result means a null or erased id, no such attribute, or both names empty for every
    ''' PORT_NAME attribute found.
    ''' </summary>
    Public Function GetPortName(ByVal PortObjID As ObjectId, ByVal acTrans As Transaction) As String
        Dim block As BlockReference
        If PortObjID.IsNull Or PortObjID.IsErased Then Return String.Empty
        block = acTrans.GetObject(PortObjID, OpenMode.ForRead)
        Dim acAttRef As AttributeReference
        ' Attribute references are separate objects, so each id in the collection is opened in the
        ' same transaction to read its tag.
        Dim acAttCol As AttributeCollection = block.AttributeCollection
        For i As Integer = 0 To acAttCol.Count - 1
            acAttRef = acTrans.GetObject(acAttCol.Item(i), OpenMode.ForRead)
            If acAttRef.Tag.ToUpperInvariant = "PORT_NAME" Then
                Dim strVisiblePortName As String = String.Empty
                Dim strPortName As String = String.Empty
                ' Both outputs start empty for each PORT_NAME attribute, so a value from an
                ' earlier match cannot carry over; when both stay empty the loop moves on to later
                ' attributes.
                GetVisiblePortName(acTrans, acAttRef, strVisiblePortName, strPortName)
                If strVisiblePortName <> "" Then
                    Return strVisiblePortName
                ElseIf strPortName <> "" Then
                    Return strPortName
                End If
            End If
        Next
        Return String.Empty
    End Function
End Module
