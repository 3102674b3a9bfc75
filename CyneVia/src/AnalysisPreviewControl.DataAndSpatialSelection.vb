' Holds the preview control's mesh, result and selection state, and turns mouse picks into
' boundary or node conditions. SetData loads a mesh and result and rebuilds the per-group outlines
' and drawable faces. It then refreshes face values and contours and reprojects, which fills the
' screen points that the picking and drawing code reads. FinishSpatialSelection turns a click or
' drag between spatialStart and the release point into an AnalysisCondition and raises
' TargetSelected. DrawSpatialTarget paints the pick-mode features, the current spatialTarget and
' the drag rectangle. SetSource stores an outline mesh that SetData falls back to when it is given
' no mesh.
Imports System.ComponentModel
Imports RalveLin.Analysis

Partial Public Class AnalysisPreviewControl
    Inherits Control
    Implements IAnalysisViewNavigation
    Implements IAnalysis3DViewNavigation

    Private animationFraction As Double = 1
    Private animationColors As Boolean = True
    Private displayedNodes As New HashSet(Of Integer)
    Private highlightedBodies As New HashSet(Of Integer)
    ''' <summary>
    ''' Arrays start empty rather than Nothing, so loops over them run zero times before any data
    ''' arrives.
    ''' </summary>
    Private contactOutline()() As Double = New Double(-1)() {}
    Private renderNodes() As Integer = New Integer(-1) {}
    Private renderValues() As Double = New Double(-1) {}
    Private contourValues() As Double = New Double(-1) {}
    Private gradientVertices(-1) As GradientVertex
    Private gradientTriangles(-1) As GradientTriangle
    Private gradientFractions() As Double = New Double(-1) {}
    Private reactionNodes As New Dictionary(Of Integer, Double())
    Private reactionGlyphs() As AnalysisNodeReaction = New AnalysisNodeReaction(-1) {}
    Private reactionSelectionSum() As Double = New Double(-1) {}
    ''' <summary>
    ''' Compared against "vertex" and "edge" when picking and drawing; any other value is treated as
    ''' boundary picking.
    ''' </summary>
    Private pickMode As String = "boundary"
    Private selectedNode As Integer = -1
    Private selectedBoundaries() As Integer = New Integer(-1) {}
    Private rangeStart As Integer = -1
    Private projectionScale As Double = 1
    Private refinementRegions() As AnalysisRefinement2D = New AnalysisRefinement2D(-1) {}
    Private conditionFaces As New List(Of AnalysisBoundary())
    ''' <summary>
    ''' Drag anchor and current drag point in control pixels; the selection code and the drawing
    ''' code both read them.
    ''' </summary>
    Private spatialStart As Point
    Private spatialEnd As Point
    ''' <summary>
    ''' Edge selections per group; each edge is drawn as a polyline through Nodes(0), Nodes(2),
    ''' Nodes(1).
    ''' </summary>
    Private spatialEdges As New Dictionary(Of Integer, AnalysisBoundary())
    Private spatialFaceNodes As New Dictionary(Of Integer, Integer())
    Private spatialEdgeNodes As New Dictionary(Of Integer, Integer())
    Public Event BoundarySelected As BoundarySelectedEventHandler
    Public Event ContentAvailabilityChanged As ContentAvailabilityChangedEventHandler
    Public Event ResultDisplayChanged As ResultDisplayChangedEventHandler
    Private sourceData As AnalysisMesh
    Private conditions() As AnalysisCondition = New AnalysisCondition(-1) {}
    Private boundaryGroups As New Dictionary(Of Integer, AnalysisBoundary())
    Private boundaryNodeCounts As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Per boundary group, the node pairs of edges that occur only once in that group, which form
    ''' its outline.
    ''' </summary>
    Private boundaryOutlines As New Dictionary(Of Integer, (Integer, Integer)())
    Private symbolsVisible As Boolean = True
    Private meshLinesVisible As Boolean = True
    Private faces As New List(Of PreviewFace)
    Private ReadOnly camera As New AnalysisViewCamera()
    ''' <summary>
    ''' Midpoint of the mesh bounding box on each axis.
    ''' </summary>
    Private geometryCenter(2) As Double
    Private zoom As Double = 1.0R
    Private field As String = "変位"
    Private deformation As Double
    Private resultNumberFormat As String = "G5"

    ''' <summary>
    ''' ResizeRedraw makes the whole control repaint on resize, and DoubleBuffered avoids flicker
    ''' while dragging.
    ''' </summary>
    Public Sub New()
        SourceTitle = "取り込んだ輪郭（メッシュ未作成）"
        SourceHint = "［メッシュ作成］後に境界を選び、固定・荷重を設定できます。"
        DoubleBuffered = True
        BackColor = Color.FromArgb(20, 30, 49)
        ForeColor = Color.White
        SetStyle(ControlStyles.ResizeRedraw, True)
        TabStop = True
    End Sub

    Private Sub FinishSpatialSelection(point As Point, add As Boolean)

        ' Screen points exist only after Reproject, so without a mesh and projection there is
        ' nothing to hit-test.
        If meshData Is Nothing OrElse projected Is Nothing Then
            Return
        End If
        ' The hit buffer is built per selection and released again once picking is done.
        BuildSpatialHitBuffer()
        Dim target = If(pickMode = "vertex", "vertex", If(pickMode = "edge", "edge", "boundary"))
        Dim selection As New HashSet(Of Integer)()
        ' An existing selection is extended only if it targets the same kind; switching pick mode
        ' starts from an empty set.
        If spatialTarget IsNot Nothing AndAlso spatialTarget.Target = target Then
            selection.UnionWith(If(target = "vertex", If(spatialTarget.Node >= 0, {spatialTarget.Node}, spatialTarget.NodeIds), AnalysisSelection.GroupIds(spatialTarget)))
        End If
        ' A release within 4 pixels on both axes counts as a click, e.g. start (100,100) and
        ' release (103,98); a release at (110,100) is a box.
        If Math.Abs(point.X - spatialStart.X) <= 4 AndAlso Math.Abs(point.Y - spatialStart.Y) <= 4 Then
            Dim hit = PickSpatial(point)
            If hit < 0 Then
                If Not add Then
                    selection.Clear()
                End If
            ElseIf Not selection.Add(hit) Then
                selection.Remove(hit)
            End If
        Else
            Dim rect = New RectangleF(Math.Min(spatialStart.X, point.X), Math.Min(spatialStart.Y, point.Y),
                                      Math.Abs(point.X - spatialStart.X), Math.Abs(point.Y - spatialStart.Y))
            If Not add Then
                selection.Clear()
            End If
            ' The flag is True when dragging right-to-left, the same case the drag rectangle draws
            ' dashed.
            selection.UnionWith(BoxSpatial(rect, point.X < spatialStart.X))
        End If
        spatialHitPixels = Nothing
        ' An empty result clears the selection and raises no TargetSelected.
        If selection.Count = 0 Then
            ClearSelection(True)
            Return
        End If
        ' Sorted ascending, so Group is the smallest id; selecting {7,3,5} gives Groups {3,5,7}
        ' and Group 3.
        Dim ordered = selection.OrderBy(Function(i) i).ToArray()
        Dim condition = New AnalysisCondition With {.Target = target}
        If target = "vertex" Then
            condition.NodeIds = ordered
        Else
            condition.Group = ordered(0)
            condition.Groups = ordered
        End If
        HighlightCondition(condition)
        RaiseEvent TargetSelected(condition)
    End Sub

    Private Sub DrawSpatialTarget(g As Graphics)
        ' Edge mode draws every feature edge; vertex mode draws 4-pixel dots only for vertices
        ' inside PlotBounds.
        If pickMode = "edge" Then
            Using edgePen = New Pen(Color.FromArgb(110, 160, 185))
                For Each edge In AnalysisMeshFeatures.Edges(meshData)
                    g.DrawLine(edgePen, projected(edge.Nodes(0)), projected(edge.Nodes(1)))
                Next
            End Using
        ElseIf pickMode = "vertex" Then
            For Each v In AnalysisMeshFeatures.Vertices(meshData)
                Dim p = projected(v)
                If PlotBounds.Contains(p) Then
                    g.FillEllipse(Brushes.LightSkyBlue, p.X - 2, p.Y - 2, 4, 4)
                End If
            Next
        End If
        If spatialTarget IsNot Nothing Then
            Using pen = New Pen(Color.Yellow, 2)
                If AnalysisSelection.IsPoint(spatialTarget) Then
                    ' A point target uses its single Node when set (>= 0), otherwise its NodeIds
                    ' list.
                    For Each node In If(spatialTarget.Node >= 0, {spatialTarget.Node}, spatialTarget.NodeIds)
                        g.DrawEllipse(pen, projected(node).X - 5, projected(node).Y - 5, 10, 10)
                    Next
                Else
                    For Each group In AnalysisSelection.GroupIds(spatialTarget)
                        If AnalysisSelection.IsEdge(spatialTarget) Then
                            If spatialEdges.ContainsKey(group) Then
                                For Each edge In spatialEdges(group)
                                    g.DrawLines(pen, {projected(edge.Nodes(0)), projected(edge.Nodes(2)), projected(edge.Nodes(1))})
                                Next
                            End If
                        ElseIf boundaryOutlines.ContainsKey(group) Then
                            For Each segment In boundaryOutlines(group)
                                g.DrawLine(pen, projected(segment.Item1), projected(segment.Item2))
                            Next
                        End If
                    Next
                End If
            End Using
        End If
        ' The pen is dashed while dragging leftward, matching the flag FinishSpatialSelection
        ' passes to BoxSpatial.
        If spatialDragging Then
            Dim pen = New Pen(Color.Cyan, 1.5F) With {
                .DashStyle = If(spatialEnd.X < spatialStart.X, System.Drawing.Drawing2D.DashStyle.Dash, System.Drawing.Drawing2D.DashStyle.Solid)
            }
            Using dragPen = pen
                g.DrawRectangle(dragPen, Math.Min(spatialStart.X, spatialEnd.X), Math.Min(spatialStart.Y, spatialEnd.Y),
                                Math.Abs(spatialEnd.X - spatialStart.X), Math.Abs(spatialEnd.Y - spatialStart.Y))
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Loads a mesh and optional result, rebuilds the derived caches when the mesh changes, and
    ''' always refreshes face values, contours and the display.
    ''' </summary>
    Public Sub SetData(mesh As AnalysisMesh, Optional result As AnalysisResult = Nothing, Optional fieldName As String = "変位", Optional magnification As Double = 0)
        ' A missing mesh falls back to the stored source outline, and showingSource marks that
        ' case so group and face building is skipped.
        showingSource = mesh Is Nothing AndAlso sourceData IsNot Nothing
        mesh = If(mesh, sourceData)
        ' rebuildBodies forces a rebuild even for the same mesh object and is consumed here.
        Dim meshChanged = meshData IsNot mesh OrElse rebuildBodies
        rebuildBodies = False
        ' Only when the mesh is unchanged and both the old and new results are heat results is the
        ' existing projection reused, with just a repaint.
        Dim keepProjection = Not meshChanged AndAlso resultData?.Kind = "heat" AndAlso result?.Kind = "heat" AndAlso projected IsNot Nothing
        If meshChanged OrElse resultData IsNot result Then
            ResetDeformationAnimation()
        End If
        meshData = mesh
        resultData = result
        ' One field label is mapped onto another so both select the same scalar.
        field = If(fieldName = "応力（ミーゼス）", "応力", fieldName)
        If field = "反力" Then
            ResetDeformationAnimation()
        End If
        deformation = magnification
        If meshChanged Then
            ' Reaction results are dropped on a mesh change before UpdateReactionData rebuilds the
            ' reaction data.
            reactionResult = Nothing
        End If
        UpdateReactionData()
        If meshChanged Then
            ' displayedNodes stays empty when no body is chosen (<= 0) or when ElementBodies does
            ' not match Elements one-to-one.
            If mesh Is Nothing OrElse displayedBody <= 0 OrElse mesh.ElementBodies.Length <> mesh.Elements.Length Then
                displayedNodes = New HashSet(Of Integer)()
            Else
                displayedNodes = New HashSet(Of Integer)(mesh.Elements.Where(Function(cell, index) mesh.ElementBodies(index) = displayedBody).SelectMany(Function(cell) cell))
            End If
            spatialTarget = Nothing
            spatialDragging = False
            ResetOriginalOutlineMesh()
            ' With no points the previous centre is kept; x from -2 to 6 gives a centre of 2.
            If mesh IsNot Nothing AndAlso mesh.Points.Length > 0 Then
                For axis = 0 To 2
                    Dim currentAxis = axis
                    geometryCenter(currentAxis) = (mesh.Points.Min(Function(p) p(currentAxis)) + mesh.Points.Max(Function(p) p(currentAxis))) / 2
                Next
            End If
            ' A new mesh invalidates every node and group id, so conditions, selections, drags,
            ' zoom, pan and mouse capture are all reset.
            conditions = New AnalysisCondition(-1) {}
            conditionFaces.Clear()
            selectedNode = -1
            selectedBoundaries = New Integer(-1) {}
            rangeStart = -1
            rectangleDragging = False
            faces.Clear()
            boundaryGroups.Clear()
            boundaryNodeCounts.Clear()
            boundaryOutlines.Clear()
            zoom = 1
            panOffset = PointF.Empty
            Capture = False
        End If
        If meshChanged AndAlso mesh IsNot Nothing AndAlso Not showingSource Then
            PrepareSpatialFeatures()
            For Each group In mesh.Boundaries.GroupBy(Function(b) b.Group)
                boundaryGroups(group.Key) = group.ToArray()
                boundaryNodeCounts(group.Key) = group.SelectMany(Function(b) b.Nodes).Distinct().Count()
                ' An edge shared by two faces of the same group is counted twice and dropped, e.g.
                ' triangles (1,2,3) and (3,2,4) share edge (2,3).
                Dim edgeCounts As New Dictionary(Of (Integer, Integer), Integer)()
                For Each boundary In group
                    ' In 2D the loop runs once, giving each boundary segment its single edge
                    ' (Nodes(0), Nodes(1)); in 3D it walks 3 or 4 corners and wraps back to the
                    ' first.
                    Dim cornerCount = If(mesh.Dimension = 2, 2, If(mesh.UsesTetrahedra, 3, 4))
                    For i = 0 To If(mesh.Dimension = 2, 1, cornerCount) - 1
                        Dim first = boundary.Nodes(i)
                        Dim second = boundary.Nodes((i + 1) Mod cornerCount)
                        ' Ordering the pair makes (5,2) and (2,5) the same edge.
                        Dim key = (Math.Min(first, second), Math.Max(first, second))
                        Dim count As Integer
                        ' TryGetValue leaves count at 0 for an unseen edge.
                        edgeCounts.TryGetValue(key, count)
                        edgeCounts(key) = count + 1
                    Next
                Next
                boundaryOutlines(group.Key) = edgeCounts.Where(Function(p) p.Value = 1).Select(Function(p) p.Key).ToArray()
            Next
            If mesh.Dimension = 2 Then
                For element = 0 To mesh.Elements.Length - 1
                    ' In 2D each element is one face made of its first four nodes, owned by its
                    ' element index.
                    faces.Add(New PreviewFace With {.Nodes = mesh.Elements(element).Take(4).ToArray(), .Owner = element})
                Next
            Else
                ' Maps each element face, keyed by its nodes and body (0 without body data), to
                ' its element; a later element with the same key replaces an earlier one.
                Dim faceOwners As New Dictionary(Of (String, Integer), Integer)()
                For element = 0 To mesh.Elements.Length - 1
                    Dim cell = mesh.Elements(element)
                    For Each localFace In If(mesh.UsesTetrahedra, AnalysisTetrahedron.Faces, AnalysisMeshConversion.HexFaces)
                        faceOwners((AnalysisMeshConversion.Key(localFace.Select(Function(i) cell(i))), If(mesh.ElementBodies.Length = 0, 0, mesh.ElementBodies(element)))) = element
                    Next
                Next
                ' Body surfaces are used only when a body is chosen and surface data exists;
                ' otherwise every boundary face is drawn.
                Dim surfaces = If(displayedBody > 0 AndAlso mesh.BodySurfaces.Length > 0,
                                  mesh.BodySurfaces.Where(Function(b) b.Body = displayedBody),
                                  mesh.Boundaries.AsEnumerable())
                For Each surface In surfaces
                    Dim nodes = surface.Nodes.Take(If(mesh.UsesTetrahedra, 3, 4)).ToArray()
                    Dim owner = 0
                    ' The lookup uses body 1 for surfaces without a positive body, and owner stays
                    ' 0 when no element face matches.
                    faceOwners.TryGetValue((AnalysisMeshConversion.Key(nodes), If(mesh.ElementBodies.Length = 0, 0, If(surface.Body > 0, surface.Body, 1))), owner)
                    faces.Add(New PreviewFace With {.Nodes = nodes, .Group = surface.Group, .Owner = owner})
                Next
            End If
        End If
        ' Values are recomputed on every call, but a polygon buffer (one point per node) is
        ' allocated only once per face.
        For Each face In faces
            face.Value = Scalar(face)
            If face.Polygon Is Nothing Then
                face.Polygon = New PointF(face.Nodes.Length - 1) {}
            End If
        Next
        PrepareSmoothContours()
        UpdateContourRange()
        ' Otherwise the scene is reprojected, which also refreshes the screen points used by
        ' picking.
        If keepProjection Then
            Invalidate()
        Else
            Reproject()
        End If
        RaiseEvent ResultDisplayChanged()
    End Sub

    ''' <summary>
    ''' SetData with no mesh shows this source; if the same source is already shown and
    ''' rebuildBodies is not set, nothing is rebuilt.
    ''' </summary>
    Public Sub SetSource(source As AnalysisMesh)
        sourceData = source
        SetData(Nothing, Nothing, "変位", 0)
    End Sub

End Class
