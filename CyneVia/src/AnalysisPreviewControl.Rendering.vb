' Renders the analysis preview: either the source boundary lines, or meshed faces colored by
' result value, with a dashed outline of the undeformed geometry, overlays, captions and a color
' legend. RenderScene is the central drawing path, and CreateImage also calls it to export a
' scaled bitmap. Face colors come from ResultBrush and DisplayColorFraction, which map values into
' the minimum..maximum range that UpdateResultRangeDisplay classifies as uniform or not. The
' undeformed outline is built lazily: PrepareOriginalEdges collects edges and oriented face
' normals, BuildOriginalOutlinePath picks the edges to show for the current camera and chains them
' into a GraphicsPath, and DrawOriginalOutline strokes it; that path is rebuilt only when the
' field is Nothing.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports RalveLin
Imports RalveLin.Analysis
Imports RalveLin.UserInterface

Partial Public Class AnalysisPreviewControl
    Inherits System.Windows.Forms.Control
    Implements IAnalysisViewNavigation, IAnalysis3DViewNavigation

    ''' <summary>Cached blue-to-red brushes used to avoid per-frame allocation in animation.</summary>
    Private resultBrushes() As SolidBrush
    ''' <summary>Generated mesh data displayed in the preview.</summary>
    Private meshData As AnalysisMesh
    ''' <summary>Whether the source line drawing is displayed instead of the model.</summary>
    Private showingSource As Boolean
    ''' <summary>
    ''' Current result; when Nothing, RenderScene draws no result captions and no legend, and its
    ''' Kind and ThermalTime select the extra caption lines.
    ''' </summary>
    Private resultData As AnalysisResult
    ''' <summary>Screen coordinates for each model node.</summary>
    Private projected() As PointF
    ''' <summary>Current center of the camera-projected geometry.</summary>
    Private projectionCenter As (Double, Double)
    ''' <summary>
    ''' Screen-space offset added after scaling, so panning shifts the picture without changing the
    ''' projection.
    ''' </summary>
    Private panOffset As PointF
    ''' <summary>
    ''' Face group to tint on screen; zero means no highlight, since RenderScene tests highlighted
    ''' &lt;&gt; 0.
    ''' </summary>
    Private highlighted As Integer
    ''' <summary>
    ''' Result range shared by the color mapping, the legend labels and the captions.
    ''' </summary>
    Private minimum As Double
    Private maximum As Double
    ''' <summary>
    ''' True when UpdateResultRangeDisplay finds the range negligible; static coloring then maps
    ''' every value to the middle color 0.5.
    ''' </summary>
    Private uniformDisplay As Boolean

    ''' <summary>
    ''' In 2D every boundary segment becomes a feature edge. In 3D each face gets a unit normal
    ''' oriented away from its owner element's centroid, and each distinct edge records the first
    ''' face and a later face sharing it. An edge becomes a feature when the group of the later face
    ''' differs from the group of the first face.
    ''' </summary>
    Private Sub PrepareOriginalEdges()
        originalOutlineEdges = New List(Of OriginalEdge)
        If meshData.Dimension = 2 Then
            ' Keys are sorted node pairs, so segments (3,7) and (7,3) collapse to one edge.
            Dim added As New HashSet(Of (Integer, Integer))
            For Each boundary As AnalysisBoundary In meshData.Boundaries
                Dim a = Math.Min(boundary.Nodes(0), boundary.Nodes(1))
                Dim b = Math.Max(boundary.Nodes(0), boundary.Nodes(1))
                If added.Add((a, b)) Then originalOutlineEdges.Add(New OriginalEdge With {.A = a, .B = b, .Feature = True})
            Next
            Return
        End If
        ' Normals are stored in step with faces, so a face index also indexes its normal.
        ReDim originalFaceNormals(faces.Count - 1)
        Dim edges As New Dictionary(Of (Integer, Integer), OriginalEdge)
        For index = 0 To faces.Count - 1
            Dim face = faces(index)
            Dim p1 = meshData.Points(face.Nodes(0)), p2 = meshData.Points(face.Nodes(1)), p3 = meshData.Points(face.Nodes(2))
            ' The Xor operator of GeoVector combines the two edge vectors leaving p1 into the
            ' value that the next lines treat and orient as the face normal.
            Dim normal = New GeoVector(p2(0) - p1(0), p2(1) - p1(1), p2(2) - p1(2)) Xor New GeoVector(p3(0) - p1(0), p3(1) - p1(1), p3(2) - p1(2))
            Dim element = meshData.Elements(face.Owner)
            Dim centroid(2) As Double
            ' The centroid averages the first 4 element nodes for tetrahedra and the first 8
            ' otherwise.
            Dim nodeCount = If(meshData.UsesTetrahedra, 4, 8)
            For node = 0 To nodeCount - 1
                For i = 0 To 2 : centroid(i) += meshData.Points(element(node))(i) / nodeCount : Next
            Next
            ' Flips the normal when it points toward the element centroid. Example: p1 - centroid
            ' = (1,0,0) and normal (-1,0,0) give a dot product of -1, so the normal becomes
            ' (1,0,0).
            If normal.x * (p1(0) - centroid(0)) + normal.y * (p1(1) - centroid(1)) + normal.z * (p1(2) - centroid(2)) < 0 Then normal = -normal
            ' A degenerate face keeps its zero-length normal instead of being normalized.
            If normal.Length > 0 Then normal.Norm()
            originalFaceNormals(index) = normal
            ' Walks consecutive node pairs with wrap-around, so a triangle 0,1,2 yields edges
            ' (0,1), (1,2) and (2,0).
            For edge = 0 To face.Nodes.Length - 1
                Dim n1 = face.Nodes(edge), n2 = face.Nodes((edge + 1) Mod face.Nodes.Length)
                Dim key = (Math.Min(n1, n2), Math.Max(n1, n2))
                Dim existing As OriginalEdge = Nothing
                ' A repeated key means a second face shares the edge. The feature flag accumulates
                ' with OrElse and always compares against FirstFace.
                If edges.TryGetValue(key, existing) Then
                    existing.SecondFace = index
                    existing.Feature = existing.Feature OrElse faces(existing.FirstFace).Group <> face.Group
                Else
                    ' A new edge starts with only FirstFace set. BuildOriginalOutlinePath treats a
                    ' negative SecondFace as an open edge.
                    edges.Add(key, New OriginalEdge With {.A = key.Item1, .B = key.Item2, .FirstFace = index})
                End If
            Next
        Next
        originalOutlineEdges.AddRange(edges.Values)
    End Sub

    ''' <summary>
    ''' Selects the edges to draw for the current view, then links them into as few polylines as the
    ''' greedy walk finds.
    ''' </summary>
    Private Sub BuildOriginalOutlinePath()
        If originalOutlineEdges Is Nothing Then PrepareOriginalEdges()
        Dim faceDepths As Double() = Array.Empty(Of Double)()
        ' The z component of each projected normal gives the facing sign. In 2D the array stays
        ' empty and is never read, because the 2D test on the next condition short-circuits.
        If meshData.Dimension = 3 Then faceDepths = originalFaceNormals.Select(Function(n) camera.Project(n.x, n.y, n.z, 3).z).ToArray()
        Dim visibleEdges As New List(Of OriginalEdge)
        For Each e In originalOutlineEdges
            ' All 2D edges, feature edges and edges with only one face are drawn regardless of
            ' view.
            If meshData.Dimension = 2 OrElse e.Feature OrElse e.SecondFace < 0 Then
                visibleEdges.Add(e)
            Else
                Dim first = faceDepths(e.FirstFace), second = faceDepths(e.SecondFace)
                ' Silhouette test with a 1e-9 tolerance: one face faces the viewer and the other
                ' does not, or one faces away while the other is edge-on. Example: 0.4 and -0.2 is
                ' drawn; 0.4 and 0.3 is not; -0.5 and 0 is drawn by the third clause.
                If (first > 0.000000001 AndAlso second <= 0.000000001) OrElse
                   (second > 0.000000001 AndAlso first <= 0.000000001) OrElse
                   (first < -0.000000001 AndAlso Math.Abs(second) <= 0.000000001) OrElse
                   (second < -0.000000001 AndAlso Math.Abs(first) <= 0.000000001) Then
                    visibleEdges.Add(e)
                End If
            End If
        Next
        ' Maps each node to the indexes of the visible edges that touch it.
        Dim adjacency As New Dictionary(Of Integer, List(Of Integer))
        For edge = 0 To visibleEdges.Count - 1
            Dim nodes = {visibleEdges(edge).A, visibleEdges(edge).B}
            For Each node In nodes
                If Not adjacency.ContainsKey(node) Then adjacency(node) = New List(Of Integer)
                adjacency(node).Add(edge)
            Next
        Next
        originalOutlinePath = New GraphicsPath()
        ' done marks edges already emitted. startNewChain starts a new figure at startNode and, at
        ' each following node, takes the first unused edge until none remains.
        Dim done(visibleEdges.Count - 1) As Boolean, startNewChain As Action(Of Integer, Integer) =
            Sub(startNode, edge)
                originalOutlinePath.StartFigure() : originalOutlinePath.AddLine(ProjectOriginalNode(startNode), ProjectOriginalNode(visibleEdges(edge).Other(startNode))) : done(edge) = True
                Dim node = visibleEdges(edge).Other(startNode)
                Do
                    Dim nextEdge As Integer = -1
                    For Each candidate In adjacency.GetValueOrDefault(node, New List(Of Integer))
                        If Not done(candidate) Then nextEdge = candidate : Exit For
                    Next
                    If nextEdge < 0 Then Exit Do
                    originalOutlinePath.AddLine(ProjectOriginalNode(node), ProjectOriginalNode(visibleEdges(nextEdge).Other(node)))
                    done(nextEdge) = True
                    node = visibleEdges(nextEdge).Other(node)
                Loop
            End Sub
        ' Chains start first from nodes whose degree is not 2 (ends and junctions), so open
        ' polylines begin at an end. Each unused edge at such a node starts its own chain.
        For Each pair In adjacency.Where(Function(x) x.Value.Count <> 2)
            For Each edge In pair.Value.Where(Function(e) Not done(e))
                startNewChain(pair.Key, edge)
            Next
        Next
        ' Any edges still unused lie on closed loops of degree-2 nodes, so each loop starts at its
        ' first remaining edge's A node.
        For edge = 0 To visibleEdges.Count - 1
            If Not done(edge) Then startNewChain(visibleEdges(edge).A, edge)
        Next
    End Sub

    ''' <summary>
    ''' Maps an undeformed mesh point to the screen: subtract geometryCenter, project, subtract
    ''' projectionCenter, scale, then center in the plot and add the pan. Example: a view x offset
    ''' of 0.5, scale 100, plot width 600 and no pan give x = 350.
    ''' </summary>
    Private Function ProjectOriginalNode(node As Integer) As PointF
        Dim p = meshData.Points(node)
        Dim view = camera.Project(p(0) - geometryCenter(0), p(1) - geometryCenter(1), p(2) - geometryCenter(2), meshData.Dimension)
        Return New PointF(CSng(PlotBounds.Width / 2 + panOffset.X + projectionScale * (view.x - projectionCenter.Item1)), CSng(Height / 2 + panOffset.Y + projectionScale * (view.y - projectionCenter.Item2)))
    End Function

    ''' <summary>
    ''' Strokes the same path twice, a wide light pen and then a narrow dark pen, so the dashes keep
    ''' a halo that stays visible over any face color.
    ''' </summary>
    Private Sub DrawOriginalOutline(g As Graphics, lightBackground As Boolean)
        If Not DrawsOriginalOutline Then Return
        If originalOutlinePath Is Nothing Then BuildOriginalOutlinePath()
        ' An empty path means no edges qualified for this view.
        If originalOutlinePath.PointCount = 0 Then Return
        Using lightOutline As New Pen(If(lightBackground, Color.White, BackColor), 2.8F), darkOutline As New Pen(If(lightBackground, Color.FromArgb(45, 45, 45), Color.WhiteSmoke), 1.2F)
            For Each outline In {lightOutline, darkOutline}
                ' DashPattern is measured in pen widths, so dividing by the width gives both pens
                ' a 6-pixel dash and 4-pixel gap that stay aligned.
                outline.DashPattern = {6 / outline.Width, 4 / outline.Width}
                outline.LineJoin = LineJoin.Round
                g.DrawPath(outline, originalOutlinePath)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Red rises from 35 to 250 and blue falls from 230 to 40, while green peaks at 180 in the
    ''' middle and is 80 at both ends. Example: 0 gives (35,80,230) and 1 gives (250,80,40);
    ''' out-of-range fractions are clamped.
    ''' </summary>
    Private Shared Function ResultColor(fraction As Double) As Color
        Dim value = Math.Clamp(fraction, 0, 1)
        Return Color.FromArgb(CInt(35 + 215 * value), CInt(80 + 100 * (1 - Math.Abs(2 * value - 1))), CInt(230 - 190 * value))
    End Function
    Private Function ValueColor(value As Double) As Color
        Return ResultColor(DisplayColorFraction(value))
    End Function

    ''' <summary>
    ''' When animated, the range is widened to include zero and the value is scaled by
    ''' animationFraction. Example: min 2, max 10 and a value of 10 at fraction 0.5 give (5-0)/10 =
    ''' 0.5. Otherwise the value is placed linearly in the range, and a uniform or collapsed range
    ''' yields 0.5.
    ''' </summary>
    Private Function DisplayColorFraction(value As Double) As Double
        If AnimatedResultColors Then
            Dim minimum = Math.Min(0, Me.minimum), maximum = Math.Max(0, Me.maximum)
            Return If(maximum > minimum, (value * animationFraction - minimum) / (maximum - minimum), 0.5)
        End If
        Return If(Not uniformDisplay AndAlso Me.maximum > Me.minimum, (value - Me.minimum) / (Me.maximum - Me.minimum), 0.5)
    End Function

    ''' <summary>
    ''' The 256 brushes are created on first use, and a fraction is rounded to an index from 0 to
    ''' 255; clamping keeps animated fractions outside 0..1 in range.
    ''' </summary>
    Private Function ResultBrush(value As Double) As SolidBrush
        If resultBrushes Is Nothing Then resultBrushes = Enumerable.Range(0, 256).Select(Function(i) New SolidBrush(ResultColor(i / 255))).ToArray()
        Return resultBrushes(CInt(Math.Clamp(DisplayColorFraction(value), 0, 1) * 255))
    End Function

    ''' <summary>
    ''' Caches are released only on explicit disposal. Clearing resultBrushes lets ResultBrush
    ''' rebuild it if it is called again.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then ResetOriginalOutlineMesh()
        If disposing Then DisposeReactionBrushes()
        If disposing AndAlso resultBrushes IsNot Nothing Then
            For Each brush In resultBrushes : brush.Dispose() : Next
            resultBrushes = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>Chooses value label precision from the displayed result range.</summary>
    Private Sub UpdateResultRangeDisplay()
        ' Uniform when the spread is at most 1e-8 of the larger absolute endpoint. Example: 100
        ' and 100.0000005 differ by 5e-7, which is at most 1e-6, so the range is uniform; both
        ' endpoints at zero also count as uniform.
        uniformDisplay = maximum - minimum <= Math.Max(Math.Abs(minimum), Math.Abs(maximum)) * 0.00000001
        resultNumberFormat = "G5"
        If Not uniformDisplay Then
            ' Raises the significant digits from G5 up to G12 until the six evenly spaced legend
            ' values, from maximum down to minimum, all format differently. If none succeeds, G12
            ' remains.
            For digits = 5 To 12
                resultNumberFormat = "G" & digits.ToString()
                Dim labels = Enumerable.Range(0, 6).Select(Function(i) (maximum * (1 - i / 5) + minimum * (i / 5)).ToString(resultNumberFormat)).ToArray()
                If labels.Distinct().Count() = labels.Length Then Exit For
            Next
        End If
    End Sub

    ''' <summary>
    ''' Checks run in priority order: missing data, reaction node count, transient thermal range,
    ''' uniform midpoint with an exact-equality note, then the formatted min-max range.
    ''' </summary>
    Private ReadOnly Property ResultRangeCaption As String
        Get
            If Not ResultFieldAvailable Then Return DialogText.Get("この結果にはデータがありません。解析を再実行してください。")
            If field = "反力" Then Return DialogText.Format("拘束反力　{0:N0}節点（拘束が物体に加える力）", reactionNodes.Count)
            If field = "温度" AndAlso resultData.ThermalTime.HasValue Then Return DialogText.Format("温度  {0:G6} ～ {1:G6} ℃", contourMinimum, contourMaximum)
            If uniformDisplay Then Return String.Format("{0}  {1:G6} {2}（{3}）", ResultTitle, minimum + (maximum - minimum) / 2, ResultUnit, If(maximum = minimum, DialogText.Get("一定値"), DialogText.Get("ほぼ一定")))
            Return String.Format("{0}  {1} ～ {2} {3}", ResultTitle, minimum.ToString(resultNumberFormat), maximum.ToString(resultNumberFormat), ResultUnit)
        End Get
    End Property

    ''' <summary>
    ''' Strain fields are checked before the field-name chain; any field not matched falls back to
    ''' mm.
    ''' </summary>
    Private ReadOnly Property ResultUnit As String
        Get
            If field = "反力" Then Return "N"
            If IsStrainField Then Return "mm/mm"
            Return If(field = "温度", "℃", If(field = "熱流束", "W/m²", If(field = "応力", "N/mm²", "mm")))
        End Get
    End Property

    ''' <summary>
    ''' Any field without a special title is shown under its own name.
    ''' </summary>
    Private ReadOnly Property ResultTitle As String
        Get
            If field = "ひずみ（相当）" Then Return DialogText.Get("相当弾性ひずみ")
            Return If(field = "応力", DialogText.Get("ミーゼス応力"), If(field = "変位", DialogText.Get("変位量"), field))
        End Get
    End Property

    ''' <summary>Renders the current target, result, and background into a new high-resolution bitmap.</summary>
    Public Function CreateImage(Optional lightBackground As Boolean = False, Optional scale As Integer = 3) As Bitmap
        ' Exporting needs something drawn, so an empty control throws instead of returning a blank
        ' image.
        If Not HasContent Then Throw New InvalidOperationException(DialogText.Get("輪郭またはメッシュを表示してから出力してください。"))
        ' The scale is clamped to 1..4 and also capped so the bitmap stays within about 24 million
        ' pixels. Example: a 2000x1500 control allows sqrt(24e6/3e6) ≈ 2.83. Math.Max keeps each
        ' side at least one pixel.
        Dim effectiveScale = Math.Min(Math.Clamp(scale, 1, 4), Math.Sqrt(24000000R / (CDbl(Width) * CDbl(Height))))
        Dim image = New Bitmap(Math.Max(1, CInt(Width * effectiveScale)), Math.Max(1, CInt(Height * effectiveScale)), Imaging.PixelFormat.Format24bppRgb)
        Try
            ' The DPI is later multiplied by the scale, so the larger bitmap keeps the control's
            ' physical print size.
            image.SetResolution(CreateGraphics().DpiX, CreateGraphics().DpiY)
            Using g = Graphics.FromImage(image)
                g.Clear(If(lightBackground, Color.White, BackColor))
                ' Scaling the Graphics lets RenderScene draw in ordinary control coordinates.
                g.ScaleTransform(CSng(effectiveScale), CSng(effectiveScale))
                RenderScene(g, True, lightBackground)
            End Using
            image.SetResolution(CSng(CreateGraphics().DpiX * effectiveScale), CSng(CreateGraphics().DpiY * effectiveScale))
            Return image
        Catch
            image.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' forOutput leaves out interactive hints, highlights and the target marker; lightBackground
    ''' switches to the light palette. The Graphics state is restored on every exit.
    ''' </summary>
    Private Sub RenderScene(g As Graphics, forOutput As Boolean, lightBackground As Boolean)
        Dim savedState = g.Save()
        Try
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using foreBrush As New SolidBrush(If(lightBackground, Color.FromArgb(25, 30, 40), Color.White))
                ' Until there is a projection, only the prompt text is drawn.
                If projected Is Nothing Then
                    g.DrawString(DialogText.Get("CADで対象を選択し、［選択を取り込む］を押してください。"), Font, foreBrush, 20, 24)
                    Return
                End If
                Dim plotArea As RectangleF = PlotBounds
                ' Clipping keeps the model out of the legend column to the right of PlotBounds.
                g.SetClip(plotArea, CombineMode.Intersect)

                If showingSource Then
                    Using edgePen As New Pen(If(lightBackground, Color.SteelBlue, Color.LightSkyBlue), 1.5F)
                        For Each boundary In meshData.Boundaries
                            ' When a single body is displayed (displayedBody > 0), boundaries of
                            ' other bodies are skipped.
                            If displayedBody > 0 AndAlso boundary.Body <> displayedBody Then Continue For
                            If highlightedBodies.Contains(boundary.Body) Then
                                Using highlightedPen As New Pen(Color.Yellow, 2)
                                    g.DrawLine(highlightedPen, projected(boundary.Nodes(0)), projected(boundary.Nodes(1)))
                                End Using
                            Else
                                g.DrawLine(edgePen, projected(boundary.Nodes(0)), projected(boundary.Nodes(1)))
                            End If
                        Next
                    End Using
                    DrawAssemblyOutline(g)
                    g.DrawString(SourceTitle, Font, foreBrush, 12, 10)
                    ' The hint is bottom-aligned using its CRLF-separated line count times the
                    ' font height.
                    If Not forOutput Then g.DrawString(SourceHint, Font, foreBrush, 12, CSng(Height - 12 - Font.Height * SourceHint.Split({vbCrLf}, StringSplitOptions.None).Length))
                    Return
                End If

                ' When smooth contours were drawn, the per-face fills below are skipped, but mesh
                ' lines are still drawn.
                Dim smoothContours = DrawSmoothContours(g)
                Using facePen As New Pen(If(lightBackground, Color.SlateGray, Color.FromArgb(80, 120, 150)), 0.8F), highlightedPen As New Pen(Color.Yellow, 2)
                    For Each face In faces
                        ' Each face's Polygon array is reused and overwritten with the current
                        ' screen points.
                        Dim polygon = face.Polygon
                        For index = 0 To face.Nodes.Length - 1
                            polygon(index) = projected(face.Nodes(index))
                        Next

                        ' Fills are not anti-aliased, which avoids faint seams between adjacent
                        ' faces.
                        g.SmoothingMode = SmoothingMode.None
                        If Not smoothContours Then
                            If ResultFieldAvailable AndAlso field <> "反力" Then
                                g.FillPolygon(ResultBrush(face.Value), polygon)
                            ElseIf ResultFieldAvailable AndAlso field = "反力" Then
                                g.FillPolygon(ReactionBodyBrush(face, lightBackground), polygon)
                            Else
                                Dim faceColor = If(lightBackground, Color.LightSteelBlue, Color.FromArgb(60, 80, 102))
                                ' The highlighted group is tinted only on screen, never in
                                ' exported images.
                                If Not forOutput AndAlso face.Group = highlighted AndAlso highlighted <> 0 Then faceColor = Color.FromArgb(105, 105, 50)
                                Using faceBrush As New SolidBrush(faceColor)
                                    g.FillPolygon(faceBrush, polygon)
                                End Using
                            End If
                        End If
                        If meshLinesVisible Then
                            ' Mesh lines skip anti-aliasing during on-screen animation.
                            g.SmoothingMode = If(animationPlaying AndAlso Not forOutput, SmoothingMode.None, SmoothingMode.AntiAlias)
                            g.DrawPolygon(facePen, polygon)
                        End If
                    Next
                    g.SmoothingMode = SmoothingMode.AntiAlias
                    ' In 2D with mesh lines hidden, the boundary outlines keep the shape visible.
                    If Not meshLinesVisible AndAlso meshData.Dimension = 2 Then
                        For Each boundary In boundaryOutlines.Values
                            For Each segment In boundary
                                g.DrawLine(facePen, projected(segment.Item1), projected(segment.Item2))
                            Next
                        Next
                    End If
                    ' The hovered boundary is outlined only when nothing is selected.
                    If Not forOutput AndAlso selectedBoundaries.Length = 0 AndAlso boundaryOutlines.ContainsKey(highlighted) Then
                        For Each segment In boundaryOutlines(highlighted)
                            g.DrawLine(highlightedPen, projected(segment.Item1), projected(segment.Item2))
                        Next
                    End If
                End Using
                ' Drawn after the faces, so the dashed outline lies on top of them.
                DrawOriginalOutline(g, lightBackground)
                If Not forOutput AndAlso displayedBody = 0 Then DrawTarget(g)
                If symbolsVisible AndAlso displayedBody = 0 Then DrawConditions(g, foreBrush, lightBackground, forOutput)
                DrawReactions(g, lightBackground)
                AnalysisConditionSymbols.Axes(g, Font, CInt(plotArea.Width), Height, meshData.Dimension, camera, lightBackground)
                g.DrawString(DialogText.Format("{0:N0}要素 / {1:N0}節点", meshData.Elements.Length, meshData.Points.Length), Font, foreBrush, 12, 10)
                ' The range check protects the displayedBody - 1 index into BodyNames.
                If displayedBody > 0 AndAlso displayedBody <= meshData.BodyNames.Length Then g.DrawString(DialogText.Get("表示：") & meshData.BodyNames(displayedBody - 1) & DialogText.Get("（数値範囲・反力合計は全体）"), Font, foreBrush, 12, 70)
                If resultData IsNot Nothing Then
                    g.DrawString((If(animationActive, DialogText.Get("計算結果："), "") & ResultRangeCaption), Font, foreBrush, 12, 32)
                    If resultData.Kind = "elastic" Then g.DrawString(DeformationDisplayCaption, Font, foreBrush, 12, 51)
                    If resultData.ThermalTime.HasValue Then g.DrawString(DialogText.Format("非定常熱解析　時刻 {0:G6} 秒", resultData.ThermalTime.Value), Font, foreBrush, 12, 51)
                    If Not String.IsNullOrEmpty(resultData.ThermalBoundarySummary) Then g.DrawString(resultData.ThermalBoundarySummary, Font, foreBrush, 12, CSng(Height - 76))
                End If
                If Not forOutput Then
                    ' The caption moves down to y 70 when result captions occupy the rows above
                    ' it.
                    If TargetCaption.Length > 0 Then g.DrawString(TargetCaption, Font, Brushes.Yellow, 12, If(resultData Is Nothing, 32, 70))
                    g.DrawString(If(displayedBody > 0, DialogText.Get("部品表示中：条件を設定するには［全体］に戻してください。"), PickHint) & vbCrLf &
                                 DialogText.Get("ホイールを押してドラッグ：移動　右ドラッグ：") & If(meshData.Dimension = 3, DialogText.Get("回転"), DialogText.Get("移動")), Font, foreBrush, 12, CSng(Height - 44))
                End If
                ' Restoring and saving again drops the plot clip, so the legend can draw to the
                ' right of the plot; the Finally block then restores this new state.
                g.Restore(savedState)
                savedState = g.Save()
                If resultData IsNot Nothing Then DrawLegend(g, lightBackground, foreBrush, smoothContours)
            End Using
        Finally
            g.Restore(savedState)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the column to the right of PlotBounds and draws a color bar, a reaction legend or a
    ''' no-data note.
    ''' </summary>
    Private Sub DrawLegend(g As Graphics, lightBackground As Boolean, fore As Brush, smoothContours As Boolean)
        Dim left As Single = PlotBounds.Right
        Using background As New SolidBrush(If(lightBackground, Color.WhiteSmoke, Color.FromArgb(27, 39, 58)))
            g.FillRectangle(background, left, 0, Width - left, Height)
        End Using
        g.DrawString(ResultTitle, Font, fore, left + 10, 14)
        g.DrawString("[" & ResultUnit & "]", Font, fore, left + 10, 34)
        If Not ResultFieldAvailable Then
            g.DrawString(DialogText.Get("データなし") & vbCrLf & DialogText.Get("解析を再実行"), Font, fore, left + 10, 66)
            Return
        End If
        If field = "反力" Then DrawReactionLegend(g, fore, left) : Return
        ' Bar height is clamped to 30..220 and leaves more room at the bottom when the outline
        ' note is shown.
        Dim barBounds As New RectangleF(left + 12, 66, 20, Math.Max(30, Math.Min(220, Height - If(DrawsOriginalOutline, 180, 150))))
        ' In animated mode the bar is uniform only when both endpoints are zero, because the color
        ' range always includes zero.
        Dim uniformContourRange = If(AnimatedResultColors, maximum = 0 AndAlso minimum = 0, uniformDisplay)
        If uniformContourRange Then
            Using brush As New SolidBrush(ValueColor(minimum))
                g.FillRectangle(brush, barBounds.X, barBounds.Y, barBounds.Width, 22)
            End Using
            g.DrawString((minimum + (maximum - minimum) / 2).ToString("G6"), Font, fore, barBounds.Right + 8, barBounds.Y)
            g.DrawString(If(maximum = minimum, DialogText.Get("一定値"), DialogText.Get("ほぼ一定")), Font, fore, left + 12, barBounds.Y + 30)
        Else
            ' A three-stop blend reproduces ResultColor's green midpoint, which a plain two-color
            ' gradient would miss; red is at the top and blue at the bottom.
            Using gradient As New LinearGradientBrush(barBounds, ResultColor(1), ResultColor(0), LinearGradientMode.Vertical)
                gradient.InterpolationColors = New ColorBlend() With {
                    .Positions = {0.0F, 0.5F, 1.0F},
                    .Colors = {ResultColor(1), ResultColor(0.5), ResultColor(0)}
                }
                g.FillRectangle(gradient, barBounds)
            End Using
            Using tick As New Pen(If(lightBackground, Color.DimGray, Color.LightGray))
                For i = 0 To 5
                    Dim fraction = i / 5
                    Dim y = CSng(barBounds.Top + fraction * barBounds.Height)
                    ' Animated labels use the range widened to include zero, matching
                    ' DisplayColorFraction. Example: min 2 and max 10 give labels 10, 8, 6, 4, 2,
                    ' 0.
                    Dim value = (If(AnimatedResultColors, Math.Max(0, maximum), maximum) * (1 - fraction) + If(AnimatedResultColors, Math.Min(0, minimum), minimum) * fraction)
                    g.DrawLine(tick, barBounds.Right, y, barBounds.Right + 4, y)
                    g.DrawString(value.ToString(resultNumberFormat), Font, fore, barBounds.Right + 8, y - Font.Height / 2.0F)
                Next
            End Using
        End If
        If DrawsOriginalOutline Then g.DrawString(DialogText.Get("破線：変形前"), Font, fore, left + 10, CSng(Height - 80))

        ' Explains how the colors were formed: interpolated or averaged node values when smoothed,
        ' otherwise face or element values.
        g.DrawString(If(smoothContours, If(field = "変位" OrElse field = "温度", DialogText.Get("色：節点値を補間"), If(meshData.BodyNames.Length > 1, DialogText.Get("色：部品別節点平均"), DialogText.Get("色：節点平均を補間"))), If(field = "変位" OrElse field = "温度", DialogText.Get("色：面の平均値"), DialogText.Get("色：要素の値"))), Font, fore, left + 10, CSng(Height - 55))
        ' Names the range policy: shared across all times for transient temperature, automatic
        ' when static, or fixed and including zero when animated.
        g.DrawString(If(field = "温度" AndAlso resultData.ThermalScaleMinimum.HasValue, DialogText.Get("範囲：全時刻共通"), If(Not AnimatedResultColors, DialogText.Get("範囲：自動"), If(minimum < 0, DialogText.Get("範囲：0を含む固定範囲"), DialogText.Get("範囲：0～最大（固定）")))), Font, fore, left + 10, CSng(Height - 34))
    End Sub

End Class
