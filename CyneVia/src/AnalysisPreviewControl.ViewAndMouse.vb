' Handles view navigation and mouse and keyboard input for the preview control. Reproject maps
' each mesh point, shifted by elastic displacement when present, through camera.Project, fits the
' screen extent into the plot area and depth-sorts the faces. The mouse handlers and ZoomBy share
' the drag state held in dragButton, panDragging and rotationChanged. While a rotate drag runs,
' the fit's scale and centre stay frozen, and OnMouseCaptureChanged is the one place that clears
' all drag state when capture ends, refitting if a rotation happened. Left clicks start a spatial
' selection in 3D and pick the nearest boundary segment in 2D.
Imports System.Drawing.Drawing2D
Imports RalveLin
Imports RalveLin.Analysis

Partial Public Class AnalysisPreviewControl
    Inherits Control
    Implements IAnalysisViewNavigation, IAnalysis3DViewNavigation

    ''' <summary>視点回転によって再投影が必要かを示す。</summary>
    Private rotationChanged As Boolean
    ''' <summary>
    ''' Last mouse position seen; it is updated on each move so that drag deltas are incremental
    ''' rather than measured from the press point.
    ''' </summary>
    Private drag As Point
    ''' <summary>現在のドラッグ操作を開始したマウスボタン。</summary>
    Private dragButton As MouseButtons
    ''' <summary>
    ''' True when the current right or middle drag pans instead of rotating: middle button, any 2D
    ''' mesh, or Shift held at press.
    ''' </summary>
    Private panDragging As Boolean

    ''' <summary>
    ''' Rebuilds conditionFaces in step with conditions so index i of one matches index i of the
    ''' other. A point condition becomes one single-node boundary per node. With no mesh, or when
    ''' selection throws ArgumentException, an empty array is added so the indices stay aligned.
    ''' </summary>
    Public Sub SetConditions(values As IEnumerable(Of AnalysisCondition))
        conditions = values.Select(Function(v) AnalysisSelection.Copy(v)).ToArray()
        conditionFaces.Clear()
        For Each condition As AnalysisCondition In conditions
            Try
                If meshData Is Nothing Then
                    conditionFaces.Add(New AnalysisBoundary() {})
                ElseIf AnalysisSelection.IsPoint(condition) Then
                    conditionFaces.Add(AnalysisSelection.Nodes(meshData, condition).Select(Function(n) New AnalysisBoundary With {.Nodes = {n}}).ToArray())
                Else
                    conditionFaces.Add(AnalysisSelection.Faces(meshData, condition))
                End If
            Catch ex As ArgumentException
                conditionFaces.Add(New AnalysisBoundary() {})
            End Try
        Next
        Invalidate()
    End Sub

    Public Sub ShowConditionSymbols(visible As Boolean)
        symbolsVisible = visible
        Invalidate()
    End Sub

    Public Sub ShowMeshLines(visible As Boolean)
        meshLinesVisible = visible
        UpdateContourRange()
        Invalidate()
    End Sub

    Public ReadOnly Property HasContent As Boolean
        Get
            Return projected IsNot Nothing AndAlso projected.Length > 0
        End Get
    End Property

    Private ReadOnly Property PlotBounds As RectangleF
        Get
            ' Reserves 154 px on the right whenever results are shown and the source view is off,
            ' and never returns a width below 1.
            Return New RectangleF(0.0F, 0.0F, Math.Max(1, Width - If(resultData IsNot Nothing AndAlso Not showingSource, 154, 0)), Height)
        End Get
    End Property

    ''' <summary>
    ''' In 3D the group becomes a condition for the current pick mode. In vertex mode the group is
    ''' read as a 1-based node number, so group 5 selects node id 4. In 2D the node, boundary and
    ''' range selection is reset only when the group changes or the pick mode is boundary.
    ''' </summary>
    Public Sub Highlight(group As Integer)
        If meshData IsNot Nothing AndAlso meshData.Dimension = 3 Then
            Dim condition As AnalysisCondition
            If pickMode <> "vertex" Then
                condition = New AnalysisCondition()
                condition.Target = If(pickMode = "edge", "edge", "boundary")
                condition.Group = group
            Else
                condition = New AnalysisCondition With {.Target = "vertex", .NodeIds = {group - 1}}
            End If
            HighlightCondition(condition)
            Return
        End If
        If highlighted <> group OrElse pickMode = "boundary" Then
            selectedNode = -1
            selectedBoundaries = New Integer() {}
            rangeStart = -1
        End If
        highlighted = group
        Invalidate()
    End Sub

    Public Sub FitView() Implements IAnalysisViewNavigation.FitView
        ' Releasing capture first runs the OnMouseCaptureChanged cleanup, so a drag in progress
        ' ends and Reproject computes a fresh fit instead of keeping a frozen scale.
        Capture = False
        zoom = 1.0
        panOffset = PointF.Empty
        Reproject()
    End Sub

    Public Sub ResetView() Implements IAnalysis3DViewNavigation.ResetView
        SetView(AnalysisViewDirection.IsometricSE)
    End Sub

    Public Sub SetView(direction As AnalysisViewDirection) Implements IAnalysis3DViewNavigation.SetView
        ' 2D meshes keep a fixed orientation; view changes apply only with no mesh or a 3D mesh.
        If meshData Is Nothing OrElse meshData.Dimension = 3 Then
            Capture = False
            camera.SetView(direction)
            FitView()
        End If
    End Sub

    Public Sub ZoomBy(factor As Double) Implements IAnalysisViewNavigation.ZoomBy
        ' Rejects NaN, infinities, zero and negative factors. The result is clamped to 0.1–10, so
        ' zoom 9.5 times 1.15 gives 10.925 and stores 10.
        If Double.IsFinite(factor) AndAlso Not (factor <= 0) Then
            Dim newZoom = Math.Clamp(zoom * factor, 0.1, 10.0)
            ' During a rotate drag the frozen scale is adjusted directly, and the flag makes the
            ' release refit with the new zoom.
            If dragButton <> MouseButtons.None AndAlso Not panDragging Then
                projectionScale *= newZoom / zoom
                rotationChanged = True
            End If
            zoom = newZoom
            Reproject()
        End If
    End Sub

    ''' <summary>
    ''' Shifts the already projected points directly instead of reprojecting. panOffset is updated
    ''' as well so that the next Reproject keeps the same shift.
    ''' </summary>
    Public Sub PanBy(dx As Single, dy As Single) Implements IAnalysisViewNavigation.PanBy
        If projected IsNot Nothing Then
            panOffset = New PointF(panOffset.X + dx, panOffset.Y + dy)
            PanOriginalOutline(dx, dy)
            For i = 0 To projected.Length - 1
                projected(i) = New PointF(projected(i).X + dx, projected(i).Y + dy)
            Next
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Per-face colour value. Reaction results give 0, and element-based fields use the face's
    ''' owner element. Otherwise it is the average over the face nodes of the vector magnitude, or
    ''' of the first component for heat results; a node value of (3, 4) contributes 5.
    ''' </summary>
    Private Function Scalar(face As PreviewFace) As Double
        If resultData Is Nothing Then
            Return 0
        ElseIf field = "反力" Then
            Return 0
        ElseIf field = "応力" OrElse field = "熱流束" OrElse IsStrainField Then
            Return ElementScalar(face.Owner)
        Else
            Return face.Nodes.Average(Function(i As Integer) As Double
                                          If resultData.Kind <> "heat" Then
                                              Return Math.Sqrt(resultData.Values(i).Sum(Function(v) v * v))
                                          End If
                                          Return resultData.Values(i)(0)
                                      End Function)
        End If
    End Function

    ''' <summary>
    ''' Stress gives an equivalent von Mises value chosen by component count. With 4 components,
    ''' s(0), s(1) and s(3) are the normal parts and s(2) is the shear. With 3 components, the plane
    ''' form applies, so {100, 0, 0} gives 100. Any other count is read as three normals followed by
    ''' three shears. Other fields take the component magnitude times 1000000.
    ''' </summary>
    Private Function ElementScalar(element As Integer) As Double
        If IsStrainField Then
            Return StrainScalar(element)
        ElseIf field = "応力" Then
            Dim s = resultData.ElementValues(element)
            If s.Length = 4 Then
                Return Math.Sqrt(0.5 * ((s(0) - s(1)) ^ 2 + (s(1) - s(3)) ^ 2 + (s(3) - s(0)) ^ 2) + 3 * s(2) ^ 2)
            ElseIf s.Length = 3 Then
                Return Math.Sqrt(s(0) * s(0) - s(0) * s(1) + s(1) * s(1) + 3 * s(2) * s(2))
            Else
                Return Math.Sqrt(0.5 * ((s(0) - s(1)) ^ 2 + (s(1) - s(2)) ^ 2 + (s(2) - s(0)) ^ 2) + 3 * (s(3) ^ 2 + s(4) ^ 2 + s(5) ^ 2))
            End If
        Else
            Return Math.Sqrt(resultData.ElementValues(element).Sum(Function(v) v * v)) * 1000000.0
        End If
    End Function

    Private Sub Reproject()
        InvalidateOriginalOutline()
        Dim hadContent = HasContent
        ' Without a mesh, or with a control narrower or shorter than 2 px, the projection is
        ' dropped. ContentAvailabilityChanged is raised only when HasContent actually flips.
        If meshData Is Nothing OrElse meshData.Points.Length = 0 OrElse Width < 2 OrElse Height < 2 Then
            projected = Nothing
            Invalidate()
            If hadContent Then RaiseEvent ContentAvailabilityChanged()
            Return
        End If
        If animationActive Then
            RebuildAnimationProjection()
            If Not hadContent Then RaiseEvent ContentAvailabilityChanged()
            Return
        End If
        Dim count = meshData.Points.Length
        projected = New PointF(count - 1) {}
        depths = New Double(count - 1) {}
        Dim screen = New PointF(count - 1) {}
        For i = 0 To count - 1
            Dim point = meshData.Points(i)
            Dim px = point(0) - geometryCenter(0)
            Dim py = point(1) - geometryCenter(1)
            Dim pz = point(2) - geometryCenter(2)
            ' Elastic results move each point by deformation times its nodal displacement; the z
            ' component is added only for 3D meshes.
            If resultData IsNot Nothing AndAlso resultData.Kind = "elastic" Then
                px += deformation * resultData.Values(i)(0)
                py += deformation * resultData.Values(i)(1)
                If meshData.Dimension = 3 Then
                    pz += deformation * resultData.Values(i)(2)
                End If
            End If
            Dim view = camera.Project(px, py, pz, meshData.Dimension)
            screen(i) = New PointF(CSng(view.x), CSng(view.y))
            depths(i) = view.z
        Next
        Dim bounds = PlotBounds
        ' The fit is recomputed except during a rotate drag, so the model does not rescale on
        ' every mouse move. A margin of 70 px in width and 140 px in height is kept: a plot 570 by
        ' 440 with extent 100 by 50 gives min(500/100, 300/50) = 5, times zoom. The 0.000001 floor
        ' avoids dividing by zero for a flat extent.
        If dragButton = MouseButtons.None OrElse panDragging Then
            Dim minX As Double = screen.Min(Function(p) p.X)
            Dim maxX As Double = screen.Max(Function(p) p.X)
            Dim minY As Double = screen.Min(Function(p) p.Y)
            Dim maxY As Double = screen.Max(Function(p) p.Y)
            IncludeOriginalBounds(minX, maxX, minY, maxY)
            projectionCenter = (minX + (maxX - minX) / 2, minY + (maxY - minY) / 2)
            projectionScale = zoom * Math.Min(Math.Max(1.0F, bounds.Width - 70.0F) / Math.Max(maxX - minX, 0.000001), Math.Max(1, Height - 140) / Math.Max(maxY - minY, 0.000001))
        End If
        For i = 0 To count - 1
            ' Places the fit centre at the middle of the plot area, offset by the accumulated pan.
            projected(i) = New PointF(CSng(bounds.Width / 2.0F + panOffset.X + projectionScale * (screen(i).X - projectionCenter.Item1)), CSng(Height / 2 + panOffset.Y + projectionScale * (screen(i).Y - projectionCenter.Item2)))
        Next
        ' Face depth is the mean of its node depths. The ascending sort sets the paint order.
        For Each face In faces
            face.Depth = face.Nodes.Average(Function(node) depths(node))
            If field = "反力" AndAlso meshData.Dimension = 3 Then
                UpdateReactionShade(face)
            End If
        Next
        faces.Sort(Function(a, b) a.Depth.CompareTo(b.Depth))
        Invalidate()
        If Not hadContent Then RaiseEvent ContentAvailabilityChanged()
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        Reproject()
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' One wheel notch (delta 120) multiplies zoom by 1.15, two give 1.3225, and a negative
        ' delta divides.
        ZoomBy(1.15 ^ (e.Delta / 120))
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        ' Escape clears the selection and is consumed; every other key goes to the toolbar
        ' handler.
        If e.KeyCode = Keys.Escape Then
            ClearSelection(True)
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If
        AnalysisViewToolbar.HandlePreviewKey(Me, e)
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        If e.Button = MouseButtons.Middle Then
            FitView()
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Focus()
        drag = e.Location
        ' A right or middle press starts a navigation drag. Capture keeps move and release events
        ' arriving when the pointer leaves the control.
        If projected IsNot Nothing AndAlso (e.Button = MouseButtons.Middle OrElse e.Button = MouseButtons.Right) Then
            dragButton = e.Button
            panDragging = e.Button = MouseButtons.Middle OrElse meshData.Dimension = 2 OrElse (ModifierKeys And Keys.Shift) <> 0
            Capture = True
            If panDragging Then
                Cursor = Cursors.SizeAll
            End If
            Return
        End If
        ' Left-click picking needs a projected mesh, the source view off, displayedBody at 0 and a
        ' press inside the plot area.
        If e.Button <> MouseButtons.Left OrElse meshData Is Nothing OrElse projected Is Nothing OrElse showingSource OrElse displayedBody > 0 Then Return
        If Not PlotBounds.Contains(e.Location) Then Return
        ' In 3D a left press only starts a spatial selection rectangle, which is completed in
        ' OnMouseUp.
        If meshData.Dimension = 3 Then
            spatialStart = e.Location
            spatialEnd = e.Location
            spatialDragging = True
            Capture = True
            Return
        End If
        ' A click consumed by the target handler skips group picking.
        If HandleTargetClick(e.Location) Then Return
        Dim group = 0
        If meshData.Dimension = 3 Then
            For i = faces.Count - 1 To 0 Step -1
                Using path As New GraphicsPath()
                    path.AddPolygon(faces(i).Nodes.Select(Function(n) projected(n)).ToArray())
                    If path.IsVisible(e.Location) Then
                        group = faces(i).Group
                        Exit For
                    End If
                End Using
            Next
        Else
            ' Picks the boundary whose first two nodes form the segment nearest the click, within
            ' 12 px. The click is projected onto the segment with t clamped to 0..1. For segment
            ' (0,0)-(10,0) and a click at (5,3), t = 0.5 and the distance is 3.
            Dim best = 12.0
            For Each boundary As AnalysisBoundary In meshData.Boundaries
                Dim p1 = projected(boundary.Nodes(0))
                Dim p2 = projected(boundary.Nodes(1))
                Dim dx As Double = p2.X - p1.X
                Dim dy As Double = p2.Y - p1.Y
                Dim t = Math.Clamp(((e.X - p1.X) * dx + (e.Y - p1.Y) * dy) / Math.Max(dx * dx + dy * dy, 0.000001), 0.0, 1.0)
                Dim distance = Math.Sqrt((e.X - p1.X - t * dx) ^ 2 + (e.Y - p1.Y - t * dy) ^ 2)
                If distance < best Then
                    best = distance
                    group = boundary.Group
                End If
            Next
        End If
        ' Group 0 means nothing was hit, so the selection is cleared.
        If group <> 0 Then
            Highlight(group)
            RaiseEvent BoundarySelected(group)
        Else
            ClearSelection(True)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' Spatial and refinement drags only update their end point while the left button is held.
        ' The refinement end is clamped to the plot area.
        If spatialDragging AndAlso (e.Button And MouseButtons.Left) <> 0 Then
            spatialEnd = e.Location
            Invalidate()
            Return
        End If
        If rectangleDragging AndAlso (e.Button And MouseButtons.Left) <> 0 Then
            rectangleEnd = New Point(Math.Clamp(e.X, 0, CInt(PlotBounds.Right)), Math.Clamp(e.Y, 0, Height))
            Invalidate()
            Return
        End If
        ' The button test makes a move without the drag button held do nothing.
        If dragButton <> MouseButtons.None AndAlso (e.Button And dragButton) <> MouseButtons.None AndAlso projected IsNot Nothing Then
            Dim dx = e.X - drag.X
            Dim dy = e.Y - drag.Y
            drag = e.Location
            If dx = 0 AndAlso dy = 0 Then Return
            If panDragging Then
                PanBy(dx, dy)
                Return
            End If
            If meshData IsNot Nothing AndAlso meshData.Dimension = 3 Then
                camera.Rotate(dx, dy)
                ' Marks that the frozen scale is stale, so releasing capture refits the view.
                rotationChanged = True
                Reproject()
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If spatialDragging AndAlso e.Button = MouseButtons.Left Then
            spatialDragging = False
            Capture = False
            ' Ends the spatial drag and passes whether Control is held to the selection step.
            FinishSpatialSelection(e.Location, (ModifierKeys And Keys.Control) <> 0)
            Return
        End If
        If rectangleDragging AndAlso e.Button = MouseButtons.Left Then
            FinishRefinement(New Point(Math.Clamp(e.X, 0, CInt(PlotBounds.Right)), Math.Clamp(e.Y, 0, Height)))
            Return
        End If
        ' Releasing the drag button drops capture, and OnMouseCaptureChanged then does the
        ' cleanup.
        If e.Button = dragButton Then
            Capture = False
        End If
    End Sub

    Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
        MyBase.OnMouseCaptureChanged(e)
        ' Runs on any loss of capture, including FitView, SetView and loss caused by the system.
        ' It resets every drag mode and reprojects only when a rotation happened, replacing the
        ' frozen scale with a fresh fit.
        If Not Capture Then
            spatialDragging = False
            Dim rotated = rotationChanged
            rotationChanged = False
            rectangleDragging = False
            dragButton = MouseButtons.None
            panDragging = False
            Cursor = Cursors.Default
            If rotated Then
                Reproject()
            End If
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        RenderScene(e.Graphics, False, False)
    End Sub
End Class
