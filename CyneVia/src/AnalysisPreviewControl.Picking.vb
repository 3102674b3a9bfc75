' Handles picking and target highlighting for the analysis preview. In 2D it maps a dragged screen
' rectangle back to model coordinates for refinement and draws the selected node, boundary
' segments and refinement rectangles. In 3D every face is painted into an offscreen bitmap with
' its index plus one encoded in RGB. That buffer answers clicks and occlusion tests for vertex,
' edge and face picking. PrepareSpatialFeatures groups edges and face nodes per group, and
' BuildSpatialHitBuffer must be rerun whenever projected or faces change, before HitFace,
' IsVisibleAt, PickSpatial or BoxSpatial read it. SelectThrough turns off occlusion so hidden
' items can be picked.
Imports RalveLin.Analysis
Imports RalveLin.UserInterface

Partial Public Class AnalysisPreviewControl
    Inherits Control
    Implements IAnalysisViewNavigation, IAnalysis3DViewNavigation

    ''' <summary>
    ''' One ARGB value per pixel, row-major with stride spatialHitWidth; the low 24 bits hold face
    ''' index plus one, and 0 marks background.
    ''' </summary>
    Dim spatialHitPixels() As Integer
    Dim spatialHitWidth As Integer
    Dim spatialHitHeight As Integer

    ''' <summary>
    ''' Ends a refinement drag; a drag under 5 px on either axis counts as a click and only posts
    ''' the hint again.
    ''' </summary>
    Private Sub FinishRefinement(point As Point)
        rectangleEnd = point
        rectangleDragging = False
        Capture = False
        If Math.Abs(point.X - rectangleStart.X) < 5 OrElse Math.Abs(point.Y - rectangleStart.Y) < 5 Then
            RaiseEvent SelectionNotice(DialogText.Get("細かくしたい範囲を矩形でドラッグしてください。Escで取消。"))
            Return
        End If
        Dim mesh = meshData
        Dim origin = projected(0)
        ' Inverts the projection using node 0 as anchor, and Y is subtracted because screen Y
        ' grows downward; with scale 10, origin (100,200) and node 0 at (0,0), screen (150,180)
        ' gives model (5,2).
        Dim x1 = mesh.Points(0)(0) + (rectangleStart.X - origin.X) / projectionScale
        Dim x2 = mesh.Points(0)(0) + (point.X - origin.X) / projectionScale
        Dim y1 = mesh.Points(0)(1) - (rectangleStart.Y - origin.Y) / projectionScale
        Dim y2 = mesh.Points(0)(1) - (point.Y - origin.Y) / projectionScale
        ' Min/Max makes the region independent of drag direction.
        RaiseEvent RefinementSelected(New AnalysisRefinement2D With {
            .MinX = Math.Min(x1, x2),
            .MaxX = Math.Max(x1, x2),
            .MinY = Math.Min(y1, y2),
            .MaxY = Math.Max(y1, y2)
        })
        Invalidate()
    End Sub

    Private ReadOnly Property PickHint As String
        Get
            ' In 3D one hint covers every pick mode; only 2D varies by pickMode.
            If meshData.Dimension = 3 Then
                Return DialogText.Get("左ドラッグ：囲み選択　クリック：追加／解除　空白・Esc：解除")
            End If

            Select Case pickMode
                Case "node"
                    Return DialogText.Get("左クリック：節点を選択 → ［条件を追加］")
                Case "range"
                    Return DialogText.Get("左クリック：辺の始点・終点を選択 → ［条件を追加］　Esc：取消")
                Case "refine"
                    Return DialogText.Get("左ドラッグ：細かくする矩形範囲を指定　Esc：取消")
                Case Else
                    Return If(meshData.Dimension = 2, DialogText.Get("左クリック：外周・穴の辺を選択"), DialogText.Get("左クリック：面を選択")) &
                        DialogText.Get(" → ［条件を追加］")
            End Select
        End Get
    End Property

    Private ReadOnly Property TargetCaption As String
        Get
            ' Priority is 3D target, then single node, then partial boundary, then whole boundary,
            ' else an empty caption.
            If meshData.Dimension = 3 Then
                Return If(spatialTarget Is Nothing, "",
                          DialogText.Get("選択中：") & AnalysisSelection.Label(spatialTarget) &
                          DialogText.Get("　黄色：設定対象"))
            End If
            If selectedNode >= 0 Then
                ' Node indices are shown 1-based.
                Return DialogText.Format("選択中：節点 {0}　黄色：設定対象", selectedNode + 1)
            End If
            If selectedBoundaries.Length > 0 Then
                Return DialogText.Format("選択中：辺 {0} の一部（{1}区間）　黄色：設定対象",
                                         highlighted, selectedBoundaries.Length)
            End If
            If boundaryNodeCounts.ContainsKey(highlighted) Then
                Return DialogText.Format("選択中：境界 {0}（{1:N0}節点）　黄色：設定対象",
                                         highlighted, boundaryNodeCounts(highlighted))
            End If
            Return ""
        End Get
    End Property

    Private Sub DrawTarget(g As Graphics)
        If meshData.Dimension = 3 Then
            DrawSpatialTarget(g)
            Return
        End If
        Using pen = New Pen(Color.Yellow, 2)
            ' Bounds check keeps a stale selectedNode from indexing past projected after the mesh
            ' changes.
            If selectedNode >= 0 AndAlso selectedNode < projected.Length Then
                g.DrawEllipse(pen, projected(selectedNode).X - 5, projected(selectedNode).Y - 5, 10, 10)
            End If
            If rangeStart >= 0 Then
                g.DrawEllipse(pen, projected(rangeStart).X - 5, projected(rangeStart).Y - 5, 10, 10)
            End If
            For Each i In selectedBoundaries
                If i >= 0 AndAlso i < meshData.Boundaries.Length Then
                    With meshData.Boundaries(i)
                        ' Only the first two nodes are joined, so each selected segment is drawn
                        ' straight.
                        g.DrawLine(pen, projected(.Nodes(0)), projected(.Nodes(1)))
                    End With
                End If
            Next
            ' Range mode marks candidate endpoints: every boundary before a start is chosen,
            ' afterwards only boundaries in rangeStart's group.
            If pickMode = "range" Then
                Dim shownNodes As New HashSet(Of (Integer, Integer))
                For Each node In meshData.Boundaries.Where(Function(b) rangeStart < 0 OrElse b.Group = rangeGroup).SelectMany(Function(b) b.Nodes.Take(2)).Distinct()
                    Dim p = projected(node)
                    ' Keeps one dot per 8-pixel cell to avoid clutter; (10,10) and (11,11) both
                    ' map to cell (1,1), so the second is skipped.
                    If PlotBounds.Contains(p) AndAlso
                       shownNodes.Add((CInt(p.X / 8), CInt(p.Y / 8))) Then
                        g.FillEllipse(Brushes.LightYellow, p.X - 2, p.Y - 2, 4, 4)
                    End If
                Next
            End If
        End Using

        If meshData.Dimension = 2 Then
            Using pen = New Pen(Color.Cyan, 1.5) With {
                .DashStyle = Drawing2D.DashStyle.Dash
            }
                If rectangleDragging Then
                    g.DrawRectangle(pen, Math.Min(rectangleStart.X, rectangleEnd.X),
                                    Math.Min(rectangleStart.Y, rectangleEnd.Y),
                                    Math.Abs(rectangleEnd.X - rectangleStart.X),
                                    Math.Abs(rectangleEnd.Y - rectangleStart.Y))
                End If
                ' Refinement rectangles are drawn only while no result is loaded.
                If resultData Is Nothing Then
                    For Each i In refinementRegions
                        ' Forward form of FinishRefinement's mapping; the top edge uses MaxY
                        ' because Y is flipped on screen.
                        Dim x = CSng(projected(0).X + (i.MinX - meshData.Points(0)(0)) * projectionScale)
                        Dim y = CSng(projected(0).Y - (i.MaxY - meshData.Points(0)(1)) * projectionScale)
                        g.DrawRectangle(pen, x, y,
                                        CSng((i.MaxX - i.MinX) * projectionScale),
                                        CSng((i.MaxY - i.MinY) * projectionScale))
                    Next
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' When true, picking ignores occlusion and also keeps segments shorter than half a pixel.
    ''' </summary>
    Public Property SelectThrough As Boolean

    ''' <summary>
    ''' Always clears the lookups first, so in 2D they stay empty; BoxSpatial window mode needs
    ''' spatialEdgeNodes and spatialFaceNodes keyed by group.
    ''' </summary>
    Private Sub PrepareSpatialFeatures()
        spatialEdges.Clear()
        spatialFaceNodes.Clear()
        spatialEdgeNodes.Clear()
        If meshData.Dimension <> 3 Then
            Return
        End If

        AnalysisMeshFeatures.Ensure(meshData)
        For Each group In AnalysisMeshFeatures.Edges(meshData).GroupBy(Function(i) i.Group)
            spatialEdges(group.Key) = group.ToArray()
            spatialEdgeNodes(group.Key) = group.SelectMany(Function(i) i.Nodes).Distinct().ToArray()
        Next
        For Each group In meshData.Boundaries.GroupBy(Function(i) i.Group)
            spatialFaceNodes(group.Key) = group.SelectMany(Function(i) i.Nodes).Distinct().ToArray()
        Next
    End Sub

    Private Sub BuildSpatialHitBuffer()
        ' Buffer pixels are addressed directly by projected coordinates; both sizes are at least 1
        ' so the bitmap can be created.
        spatialHitWidth = Math.Max(1, CInt(Math.Ceiling(PlotBounds.Width)))
        spatialHitHeight = Math.Max(1, Height)
        Using bmp = New Bitmap(spatialHitWidth, spatialHitHeight, Imaging.PixelFormat.Format32bppArgb)
            Using g = Graphics.FromImage(bmp),
                  brush = New SolidBrush(Color.Black)
                g.Clear(Color.Black)
                ' Antialiasing is off because blended edge pixels would decode to wrong face
                ' indices.
                g.SmoothingMode = Drawing2D.SmoothingMode.None
                For face = 0 To faces.Count - 1
                    ' Offsetting by one keeps black meaning "no face"; face 300 becomes code 301,
                    ' i.e. RGB (0,1,45). Faces drawn later overwrite earlier ones.
                    Dim code = face + 1
                    brush.Color = Color.FromArgb(255, (code >> 16) And 255, (code >> 8) And 255, code And 255)
                    g.FillPolygon(brush, faces(face).Nodes.Select(Function(n) projected(n)).ToArray())
                Next
            End Using
            Dim data = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height),
                                    Imaging.ImageLockMode.ReadOnly,
                                    Imaging.PixelFormat.Format32bppArgb)
            Try
                ' A 32bpp row is exactly width*4 bytes, so the whole locked bitmap copies into the
                ' array without per-row stride handling.
                ReDim spatialHitPixels(spatialHitWidth * spatialHitHeight - 1)
                Runtime.InteropServices.Marshal.Copy(data.Scan0, spatialHitPixels, 0, spatialHitPixels.Length)
            Finally
                bmp.UnlockBits(data)
            End Try
        End Using
    End Sub

    Private Function HitFace(p As PointF) As Integer
        Dim x = CInt(Math.Floor(p.X))
        Dim y = CInt(Math.Floor(p.Y))
        ' Points outside the buffer behave like background.
        If x < 0 OrElse x >= spatialHitWidth OrElse y < 0 OrElse y >= spatialHitHeight Then
            Return -1
        End If

        ' Masking drops alpha; background yields -1.
        Return (spatialHitPixels(y * spatialHitWidth + x) And &HFFFFFF) - 1
    End Function

    ''' <summary>
    ''' True when no face in front is nearer than depth at screen point p; larger depth means
    ''' nearer.
    ''' </summary>
    Private Function IsVisibleAt(p As PointF, depth As Double) As Boolean
        If Not PlotBounds.Contains(p) Then
            Return False
        End If

        Dim hit = HitFace(p)
        Dim candidates As New HashSet(Of Integer)
        ' A point on a silhouette edge may land on a background pixel, so the 3×3 neighbourhood is
        ' searched for faces instead.
        If hit >= 0 Then
            candidates.Add(hit)
        Else
            For dx = -1 To 1
                For dy = -1 To 1
                    hit = HitFace(New PointF(p.X + dx, p.Y + dy))
                    If hit >= 0 Then
                        candidates.Add(hit)
                    End If
                Next
            Next
        End If

        Dim front = Double.NegativeInfinity
        For Each face In candidates
            ' Each face is fan-triangulated from node 0 and the point's depth on it interpolated
            ' with barycentric weights.
            With faces(face)
                Dim a = projected(.Nodes(0))
                For n = 1 To .Nodes.Length - 2
                    Dim b = projected(.Nodes(n))
                    Dim c = projected(.Nodes(n + 1))
                    ' Twice the signed triangle area; near-zero triangles are skipped since
                    ' weights would blow up.
                    Dim divisor = CDbl(b.Y - c.Y) * CDbl(a.X - c.X) + CDbl(c.X - b.X) * CDbl(a.Y - c.Y)
                    If Math.Abs(divisor) < 0.00000001 Then
                        Continue For
                    End If

                    Dim wa = ((b.Y - c.Y) * (p.X - c.X) + (c.X - b.X) * (p.Y - c.Y)) / divisor
                    Dim wb = ((c.Y - a.Y) * (p.X - c.X) + (a.X - c.X) * (p.Y - c.Y)) / divisor
                    ' A 3% tolerance lets points just outside a triangle, e.g. on shared edges,
                    ' still count.
                    If wa < -3 / 100 OrElse wb < -3 / 100 OrElse wa + wb > 103 / 100 Then
                        Continue For
                    End If

                    front = Math.Max(front, wa * depths(.Nodes(0)) + wb * depths(.Nodes(n)) +
                                     (1 - wa - wb) * depths(.Nodes(n + 1)))
                Next
            End With
        Next

        ' With no covering face front stays -infinity, so the point is visible. The tolerance
        ' scales inversely with projectionScale: 1e-8 at scale 100, 2e-6 at scale 0.5.
        Return depth >= front - Math.Max(0.00000001, 1 / 1000000 / projectionScale)
    End Function

    Private Function VisibleNode(n As Integer) As Boolean
        Return SelectThrough OrElse IsVisibleAt(projected(n), depths(n))
    End Function

    ''' <summary>
    ''' Returns squared distance to the segment and, through t, the clamped position of the nearest
    ''' point; a zero-length segment gives t = 0.
    ''' </summary>
    Private Shared Function SegmentDistance(p As PointF, a As PointF, b As PointF, ByRef t As Double) As Double
        Dim dx As Double = b.X - a.X
        Dim dy As Double = b.Y - a.Y
        t = Math.Clamp(((p.X - a.X) * dx + (p.Y - a.Y) * dy) / Math.Max(0.00000001, dx * dx + dy * dy),
                       0.0, 1.0)
        Return (p.X - a.X - t * dx) ^ 2 + (p.Y - a.Y - t * dy) ^ 2
    End Function

    ''' <summary>
    ''' Liang–Barsky clipping: returns whether the segment meets rect and the parameter range
    ''' low..high inside it; a=(-10,5), b=(10,5) against a rect from 0 to 20 gives low 0.5, high 1.
    ''' </summary>
    Private Shared Function ClipSegment(rect As RectangleF, a As PointF, b As PointF,
                                        ByRef low As Double, ByRef high As Double) As Boolean
        low = 0
        high = 1
        Dim dx As Double = b.X - a.X
        Dim dy As Double = b.Y - a.Y
        Dim p = {-dx, dx, -dy, dy}
        Dim q As Double() = {a.X - rect.Left, rect.Right - a.X, a.Y - rect.Top, rect.Bottom - a.Y}
        For i = 0 To 3
            If Math.Abs(p(i)) < 0.00000001 Then
                If q(i) < 0 Then Return False
            Else
                Dim t = q(i) / p(i)
                If p(i) < 0 Then
                    low = Math.Max(low, t)
                Else
                    high = Math.Min(high, t)
                End If
                If low > high Then Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' True if any part of the given edge segments inside rect is visible; each boundary is split
    ''' at Nodes(2) into two straight pieces.
    ''' </summary>
    Private Function EdgeTouches(rect As RectangleF,
                                 segments() As AnalysisBoundary) As Boolean
        Dim low, high As Double
        For Each boundary In segments
            For Each pair In {
                New With {.A = boundary.Nodes(0), .B = boundary.Nodes(2)},
                New With {.A = boundary.Nodes(2), .B = boundary.Nodes(1)}}
                Dim p1 = projected(pair.A)
                Dim p2 = projected(pair.B)
                ' Pieces shorter than half a pixel are skipped unless SelectThrough, as are pieces
                ' missing rect.
                If Not SelectThrough AndAlso (p2.X - p1.X) ^ 2 + (p2.Y - p1.Y) ^ 2 < 0.25 OrElse
                   Not ClipSegment(rect, p1, p2, low, high) Then
                    Continue For
                End If
                If SelectThrough Then
                    Return True
                End If

                ' Samples the clipped part about every 3 px; a 30 px piece fully inside gives 10
                ' steps and 11 samples.
                Dim steps = Math.Max(1, CInt(Math.Ceiling(Math.Max(Math.Abs(p2.X - p1.X),
                                                                   Math.Abs(p2.Y - p1.Y)) *
                                                          (high - low) / 3.0)))
                For step0 = 0 To steps
                    Dim t = low + (high - low) * step0 / steps
                    If IsVisibleAt(New PointF(CSng(p1.X + (p2.X - p1.X) * t),
                                              CSng(p1.Y + (p2.Y - p1.Y) * t)),
                                   depths(pair.A) * (1 - t) + depths(pair.B) * t) Then
                        Return True
                    End If
                Next
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns a face group in boundary mode, a node index in vertex mode, an edge group in edge
    ''' mode, or -1 when nothing is within reach.
    ''' </summary>
    Private Function PickSpatial(point As Point) As Integer
        If pickMode = "boundary" Then
            Dim face = HitFace(point)
            Return If(face >= 0, faces(face).Group, -1)
        End If

        ' Pick radius is 12 px, compared as squared distance.
        Dim bestDistance = 12.0 * 12.0
        Dim bestId = -1
        Dim bestDepth = Double.NegativeInfinity
        If pickMode = "vertex" Then
            For Each n In AnalysisMeshFeatures.Vertices(meshData)
                Dim p = projected(n)
                Dim distance = (p.X - point.X) ^ 2 + (p.Y - point.Y) ^ 2
                If distance <= bestDistance AndAlso VisibleNode(n) Then
                    ' Within 0.01 squared pixels of the best distance a nearer (deeper) vertex
                    ' wins the tie.
                    If distance < bestDistance - 0.01 OrElse depths(n) > bestDepth Then
                        bestDistance = distance
                        bestDepth = depths(n)
                        bestId = n
                    End If
                End If
            Next
        ElseIf pickMode = "edge" Then
            For Each edge In spatialEdges
                For Each boundary In edge.Value
                    For Each pair In {New With {.A = boundary.Nodes(0), .B = boundary.Nodes(2)},
                                      New With {.A = boundary.Nodes(2), .B = boundary.Nodes(1)}}
                        If Not SelectThrough AndAlso
                           (projected(pair.B).X - projected(pair.A).X) ^ 2 +
                           (projected(pair.B).Y - projected(pair.A).Y) ^ 2 < 0.25 Then
                            Continue For
                        End If
                        Dim t As Double
                        Dim distance = SegmentDistance(point, projected(pair.A), projected(pair.B), t)
                        Dim depth = depths(pair.A) * (1 - t) + depths(pair.B) * t
                        ' Distance and tie checks come before IsVisibleAt so the costly occlusion
                        ' test runs only for real improvements.
                        If distance > bestDistance OrElse distance >= bestDistance - 0.01 AndAlso
                           depth <= bestDepth Then
                            Continue For
                        End If
                        ' Visibility is tested at the closest point on the piece, not at its ends.
                        Dim location = New PointF(CSng(projected(pair.A).X * (1 - t) +
                                                      projected(pair.B).X * t),
                                                  CSng(projected(pair.A).Y * (1 - t) +
                                                      projected(pair.B).Y * t))
                        If Not SelectThrough AndAlso Not IsVisibleAt(location, depth) Then
                            Continue For
                        End If
                        bestDistance = distance
                        bestDepth = depth
                        bestId = edge.Key
                    Next
                Next
            Next
        End If
        Return bestId
    End Function

    ''' <summary>
    ''' Window mode (crossing False) needs every node of an item inside rect; crossing mode needs
    ''' only a touch. Returns node indices in vertex mode, else groups.
    ''' </summary>
    Private Function BoxSpatial(rect As RectangleF, crossing As Boolean) As HashSet(Of Integer)
        Dim result As New HashSet(Of Integer)
        If pickMode = "vertex" Then
            For Each n In AnalysisMeshFeatures.Vertices(meshData)
                If rect.Contains(projected(n)) AndAlso VisibleNode(n) Then
                    result.Add(n)
                End If
            Next
            Return result
        ElseIf pickMode = "edge" Then
            For Each edge In spatialEdges
                ' Window mode still requires a visible piece via EdgeTouches after the all-nodes
                ' test.
                If Not crossing AndAlso
                   Not spatialEdgeNodes(edge.Key).All(Function(n) rect.Contains(projected(n))) Then
                    Continue For
                End If
                If EdgeTouches(rect, edge.Value) Then
                    result.Add(edge.Key)
                End If
            Next
            Return result
        End If

        If Not SelectThrough Then
            ' Scanning the hit buffer collects only faces that are frontmost at some pixel in
            ' rect.
            For y = Math.Max(0, CInt(Math.Floor(rect.Top))) To Math.Min(spatialHitHeight - 1, CInt(Math.Ceiling(rect.Bottom)))
                For x = Math.Max(0, CInt(Math.Floor(rect.Left))) To Math.Min(spatialHitWidth - 1, CInt(Math.Ceiling(rect.Right)))
                    Dim face = (spatialHitPixels(y * spatialHitWidth + x) And &HFFFFFF) - 1
                    If face >= 0 Then result.Add(faces(face).Group)
                Next
            Next
        Else
            For Each face In faces
                If result.Contains(face.Group) Then
                    Continue For
                End If
                Dim p = face.Nodes.Select(Function(n) projected(n)).ToArray()
                ' A face is hit if a corner lies in rect, an edge crosses it, or the rect centre
                ' lies inside the polygon when rect sits wholly within the face.
                Dim hit = p.Any(Function(n) rect.Contains(n))
                For n = 0 To p.Length - 1
                    ' Nothing discards the clipping range; only the Boolean is needed.
                    hit = hit OrElse ClipSegment(rect, p(n), p((n + 1) Mod p.Length), Nothing, Nothing)
                Next
                If Not hit Then
                    Using path = New Drawing2D.GraphicsPath()
                        path.AddPolygon(p)
                        hit = path.IsVisible(rect.Left + rect.Width / 2, rect.Top + rect.Height / 2)
                    End Using
                End If
                If hit Then
                    result.Add(face.Group)
                End If
            Next
        End If
        If Not crossing Then
            ' Window filter: drops groups with any node projected outside rect.
            result.RemoveWhere(Function(i) Not spatialFaceNodes(i).All(Function(n) rect.Contains(projected(n))))
        End If
        Return result
    End Function

End Class
