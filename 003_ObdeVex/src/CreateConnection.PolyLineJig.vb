' Lets the user draw a polyline point by point, snapping its final leg to a selected point when
' one is set. Run repeatedly calls Editor.Drag, which calls Sampler to read the cursor into
' nextPoint and WorldDraw to preview. Each accepted point becomes a vertex of acPolyline and the
' new basePoint. Drawing ends on Enter, on cancel, or once a vertex lands on SelPoint.
Imports System.Math
Imports VestLocalization
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports HyDrawCAD.Common
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.GraphicsInterface

Partial Public Class CreateConnection

    Partial Private Class PolyLineJig
        Inherits DrawJig

        ''' <summary>
        ''' Supplies the localized prompt text in Sampler, so it must be assigned before Run.
        ''' </summary>
        Private oResManager As ResManager

        Private nextPoint As Point3d
        ''' <summary>
        ''' Run appends every accepted vertex here, so it must exist before Run is called.
        ''' </summary>
        Private acPolyline As Polyline

        ''' <summary>
        ''' This is the last placed vertex, used as the rubber-band origin for the next prompt.
        ''' </summary>
        Private basePoint As Point3d

        ''' <summary>
        ''' Returns OK after finishing on SelPoint and None after Enter. Any other drag status ends
        ''' the loop through its While condition.
        ''' </summary>
        Public Function Run() As PromptStatus
            Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument

            Dim pr As PromptResult = Nothing
            Dim acEd As Editor = acDoc.Editor

            Do
                pr = acEd.Drag(Me)
                If pr.Status = PromptStatus.OK Then
                    ' A horizontal or vertical leg is stretched to SelPoint's X or Y. For example,
                    ' with base (0,0), cursor (10,0) and SelPoint (50,30), the vertex becomes
                    ' (50,0). A following vertical pick then lands on (50,30) and ends the
                    ' drawing.
                    If isSymbolSelected Or isConSelected Then
                        Dim sVector As Vector3d = basePoint.GetVectorTo(nextPoint)
                        If sVector.IsParallelTo(Vector3d.XAxis) Then
                            nextPoint = New Point3d(SelPoint.X, basePoint.Y, 0)
                        ElseIf sVector.IsParallelTo(Vector3d.YAxis) Then
                            nextPoint = New Point3d(basePoint.X, SelPoint.Y, 0)
                        Else
                            nextPoint = SelPoint
                        End If

                        ' Points within 6 units of SelPoint count as reaching it. Any other result
                        ' is added as an ordinary vertex and the loop continues.
                        If nextPoint.IsEqualTo(SelPoint, New Autodesk.AutoCAD.Geometry.Tolerance(6, 6)) Then
                            If isConSelected Then
                                Dim intersetCollection As New Point3dCollection
                                Dim ptrVoid1 As New IntPtr
                                Dim ptrVoid2 As New IntPtr
                                ptrVoid1 = Nothing
                                ptrVoid2 = Nothing

                                Dim tmpLine As Line = New Line(basePoint, nextPoint)
                                Dim tmpLine1 As Line = New Line(SelConLineSegmentStartPoint, SelPoint)
                                ' Both lines are extended, so the final vertex is moved to where
                                ' the current leg's line meets the selected segment. The snapped
                                ' point is kept if there is no intersection.
                                tmpLine.IntersectWith(SelConLineSegment, Intersect.ExtendBoth, intersetCollection, ptrVoid1, ptrVoid2)
                                tmpLine.Dispose()
                                tmpLine1.Dispose()

                                If intersetCollection.Count > 0 Then
                                    nextPoint = intersetCollection.Item(0)
                                End If
                            End If
                            acPolyline.AddVertexAt(acPolyline.NumberOfVertices, New Point2d(nextPoint.X, nextPoint.Y), 0, 0, 0)

                            Exit Do
                        Else
                            acPolyline.AddVertexAt(acPolyline.NumberOfVertices, New Point2d(nextPoint.X, nextPoint.Y), 0, 0, 0)

                        End If
                    Else
                        acPolyline.AddVertexAt(acPolyline.NumberOfVertices, New Point2d(nextPoint.X, nextPoint.Y), 0, 0, 0)
                    End If
                    ' Later prompts and snapping start from the vertex just added.
                    basePoint = nextPoint
                ElseIf pr.Status = PromptStatus.None Then
                    Exit Do

                End If
            Loop While pr.Status = PromptStatus.OK

            Return pr.Status
        End Function

        ''' <summary>
        ''' Ortho mode shapes the point, and Enter is accepted so that Run receives None.
        ''' </summary>
        Protected Overrides Function Sampler(ByVal prompts As JigPrompts) As SamplerStatus
            Dim opts As JigPromptPointOptions = New JigPromptPointOptions()
            opts.UserInputControls = (Autodesk.AutoCAD.EditorInput.UserInputControls.GovernedByOrthoMode Or
                                        Autodesk.AutoCAD.EditorInput.UserInputControls.NullResponseAccepted)
            opts.Message = vbLf & oResManager.GetString("SpecifyNextPoint") 'specify next point
            opts.UseBasePoint = True
            opts.BasePoint = basePoint

            Dim res As PromptPointResult = prompts.AcquirePoint(opts)
            Dim pt As Point3d = res.Value

            ' An unchanged point returns NoChange, which skips a redraw. A changed point with a
            ' non-OK status cancels the drag.
            If (pt = nextPoint) Then
                Return SamplerStatus.NoChange
            Else

                nextPoint = pt
                If res.Status = PromptStatus.OK Then
                    Return SamplerStatus.OK
                Else
                    Return SamplerStatus.Cancel
                End If
            End If

        End Function
        Protected Overrides Function WorldDraw(ByVal draw As WorldDraw) As Boolean
            Dim pline As Polyline = GetPolylineToDraw()

            Dim bResult As Boolean = draw.Geometry.Draw(pline)
            ' The polyline is disposed after every draw, so GetPolylineToDraw must return an
            ' object that this method may dispose.
            pline.Dispose()
            Return bResult
        End Function
    End Class


End Class
