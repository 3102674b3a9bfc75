' Draws an analysis result preview: it animates the deformed shape, paints smooth colour contours
' through GDI and overlays the assembly contact and undeformed outlines. The animation keeps each
' node's projected undeformed position and its full-magnification offset, and each frame places
' the node at start plus fraction times offset. Smooth contours are prepared once per mesh,
' result, field and body, then triangulated and filled with GradientFill each paint. All parts
' share the camera, projectionCenter, projectionScale and panOffset, so they map model points to
' the same screen positions. BeginDeformationAnimation must run before frame updates take effect,
' and EndDeformationAnimation clears the per-node arrays.
Imports RalveLin
Imports RalveLin.Analysis
Imports RalveLin.UserInterface

Partial Public Class AnalysisPreviewControl
    Inherits Control

    ''' <summary>
    ''' True between BeginDeformationAnimation and EndDeformationAnimation; frame updates and the
    ''' playing flag are ignored otherwise.
    ''' </summary>
    Private animationActive As Boolean
    ''' <summary>
    ''' Per-node projected undeformed position, filled by RebuildAnimationProjection and read each
    ''' frame.
    ''' </summary>
    Private animationStart() As GeoVector
    ''' <summary>
    ''' Per-node projected displacement at full magnification; a frame adds animationFraction times
    ''' this to the start position.
    ''' </summary>
    Private animationDelta() As GeoVector
    Private animationPlaying As Boolean

    ''' <summary>
    ''' Playing can only become True while an animation is active, so a call made before
    ''' BeginDeformationAnimation stores False.
    ''' </summary>
    Public Sub SetDeformationAnimationPlaying(ByVal playing As Boolean)
        animationPlaying = playing AndAlso animationActive
        Invalidate()
    End Sub

    Public Sub AnimateResultColors(ByVal enabled As Boolean)
        animationColors = enabled
        Invalidate()
    End Sub

    Private ReadOnly Property AnimatedResultColors() As Boolean
        Get
            Return animationActive AndAlso animationColors
        End Get
    End Property

    ''' <summary>
    ''' Animation needs an elastic result that is not the "反力" field, one displacement vector per
    ''' mesh point, at least one point, and a finite, non-negative magnification.
    ''' </summary>
    Public ReadOnly Property CanAnimateDeformation() As Boolean
        Get
            Return Not showingSource AndAlso meshData IsNot Nothing AndAlso resultData IsNot Nothing AndAlso
                resultData.Kind = "elastic" AndAlso field <> "反力" AndAlso ResultFieldAvailable AndAlso
                meshData.Points.Length > 0 AndAlso resultData.Values.Length = meshData.Points.Length AndAlso
                Double.IsFinite(deformation) AndAlso deformation >= 0
        End Get
    End Property

    Public ReadOnly Property IsDeformationAnimationActive() As Boolean
        Get
            Return animationActive
        End Get
    End Property

    Public ReadOnly Property DeformationMagnification() As Double
        Get
            Return deformation
        End Get
    End Property

    Public ReadOnly Property DeformationAnimationFraction() As Double
        Get
            Return animationFraction
        End Get
    End Property

    ''' <summary>
    ''' Does nothing when the current data cannot be animated; otherwise starts at fraction 0, the
    ''' undeformed shape, and reprojects.
    ''' </summary>
    Public Sub BeginDeformationAnimation()
        If CanAnimateDeformation Then
            animationActive = True
            animationFraction = 0
            Reproject()
        End If
    End Sub

    ''' <summary>
    ''' NaN and infinite fractions are dropped; others are clamped, so 1.7 becomes 1. Only the
    ''' screen points are recomputed, not the per-node vectors or the fit.
    ''' </summary>
    Public Sub SetDeformationAnimationFrame(ByVal fraction As Double)
        If animationActive AndAlso Double.IsFinite(fraction) Then
            animationFraction = Math.Clamp(fraction, 0, 1)
            If HasContent Then ProjectAnimationFrame()
        End If
    End Sub

    Public Sub EndDeformationAnimation()
        If animationActive Then
            ResetDeformationAnimation()
            Reproject()
        End If
    End Sub

    ''' <summary>
    ''' Drops the per-node arrays and leaves the fraction at 1, the full-magnification end of the
    ''' range.
    ''' </summary>
    Private Sub ResetDeformationAnimation()
        animationActive = False
        animationPlaying = False
        animationFraction = 1
        animationStart = Nothing
        animationDelta = Nothing
    End Sub

    ''' <summary>
    ''' Projects each node twice: the undeformed point relative to geometryCenter, and the
    ''' displacement scaled by the magnification. In 2D the z displacement is 0.
    ''' </summary>
    Private Sub RebuildAnimationProjection()
        Dim n As Integer = meshData.Points.Length - 1
        ReDim animationStart(n), animationDelta(n), projected(n), depths(n)
        ' Bounds cover both the undeformed and fully deformed positions, so every frame fits the
        ' same view without refitting.
        Dim xmin As Double = Double.PositiveInfinity, xmax As Double = Double.NegativeInfinity
        Dim ymin As Double = Double.PositiveInfinity, ymax As Double = Double.NegativeInfinity
        For i As Integer = 0 To n
            Dim p As Double() = meshData.Points(i), v As Double() = resultData.Values(i)
            Dim base As GeoVector = camera.Project(p(0) - geometryCenter(0), p(1) - geometryCenter(1),
                p(2) - geometryCenter(2), meshData.Dimension), motion As GeoVector = camera.Project(
                deformation * v(0), deformation * v(1), If(meshData.Dimension = 3, deformation * v(2), 0),
                meshData.Dimension)
            animationStart(i) = base
            animationDelta(i) = motion
            xmin = Math.Min(xmin, Math.Min(base.x, base.x + motion.x))
            xmax = Math.Max(xmax, Math.Max(base.x, base.x + motion.x))
            ymin = Math.Min(ymin, Math.Min(base.y, base.y + motion.y))
            ymax = Math.Max(ymax, Math.Max(base.y, base.y + motion.y))
        Next
        ' The fit is recomputed only when no mouse button is held or a pan is in progress;
        ' otherwise the current center and scale are kept.
        If dragButton = Nothing OrElse panDragging Then
            projectionCenter = (xmin + (xmax - xmin) / 2, ymin + (ymax - ymin) / 2)
            ' Fits the extent into the plot width minus 70 and the height minus 140. For example,
            ' an x extent of 2 with width 470 gives 400/2 = 200, and a y extent of 1 with height
            ' 340 gives 200; the smaller value times zoom wins. The 1.0E-6 floor avoids dividing
            ' by zero on a flat extent.
            projectionScale = zoom * Math.Min(Math.Max(1, PlotBounds.Width - 70) / Math.Max(xmax - xmin, 1.0E-6),
                Math.Max(1, Height - 140) / Math.Max(ymax - ymin, 1.0E-6))
        End If
        ProjectAnimationFrame()
    End Sub

    ''' <summary>
    ''' Returns early until RebuildAnimationProjection has filled the arrays.
    ''' </summary>
    Private Sub ProjectAnimationFrame()
        If animationStart Is Nothing OrElse projected Is Nothing Then Return
        Dim cx As Single = PlotBounds.Width / 2 + panOffset.X
        Dim cy As Double = Height / 2 + panOffset.Y
        For i As Integer = 0 To projected.Length - 1
            Dim b As GeoVector = animationStart(i), m As GeoVector = animationDelta(i)
            ' Interpolates in projected space. With fraction 0.5, base x 1 and offset x 0.4, the
            ' node sits at 1.2 before the shift by projectionCenter and the scaling.
            projected(i) = New PointF(CSng(cx + projectionScale * (b.x + animationFraction * m.x - projectionCenter.Item1)),
                CSng(cy + projectionScale * (b.y + animationFraction * m.y - projectionCenter.Item2)))
            depths(i) = b.z + animationFraction * m.z
        Next
        ' In 3D each face's depth is the mean depth of its nodes at this frame. Faces are
        ' re-sorted in ascending depth because the deformation can change their order.
        If meshData.Dimension = 3 Then
            For Each preview As PreviewFace In faces
                Dim value As Double = 0.0R
                For Each node As Integer In preview.Nodes
                    value += depths(node)
                Next
                preview.Depth = value / preview.Nodes.Length
            Next
            faces.Sort(Function(a As PreviewFace, b As PreviewFace) a.Depth.CompareTo(b.Depth))
        End If
        Invalidate()
    End Sub

    Private ReadOnly Property DeformationDisplayCaption() As String
        Get
            If animationActive Then
                ' P0 shows the fraction as a whole percentage, so 0.25 appears as 25 percent.
                Return DialogText.Format("変形表示：最大 {0:G5}倍 × {1:P0}（{2}・静解析）",
                    deformation, animationFraction,
                    DialogText.Get(If(animationColors, "形・色を補間", "形状のみ補間")))
            End If
            Return DialogText.Format("変形表示：{0:G5}倍", deformation)
        End Get
    End Property

    Private displayedBody As Integer
    Private rebuildBodies As Boolean

    Public Property SourceTitle() As String
    Public Property SourceHint() As String

    ''' <summary>
    ''' A Nothing outline becomes an empty array, so DrawAssemblyOutline can read its length without
    ''' a null check.
    ''' </summary>
    Public Sub ShowAssemblySelection(ByVal bodies As IEnumerable(Of Integer), Optional ByVal outline As Double()() = Nothing)
        highlightedBodies = New HashSet(Of Integer)(bodies)
        contactOutline = If(outline, New Double()() {})
        Invalidate()
    End Sub

    ''' <summary>
    ''' Selecting the already displayed body is a no-op. Otherwise bodies are flagged for rebuild
    ''' and the selection is cleared before the data is reloaded; the mesh is passed as Nothing
    ''' while the source is shown.
    ''' </summary>
    Public Sub ShowBody(ByVal body As Integer)
        If displayedBody = body Then
            Return
        End If
        displayedBody = body
        rebuildBodies = True
        ClearSelection(False)
        SetData(If(showingSource, Nothing, meshData), resultData, field, deformation)
    End Sub

    ''' <summary>
    ''' The outline is read as consecutive point pairs, each one segment, so an odd trailing point
    ''' is never drawn. Points are always projected as 3D and use the same screen mapping as the
    ''' mesh.
    ''' </summary>
    Private Sub DrawAssemblyOutline(ByVal g As Graphics)
        If contactOutline.Length < 2 Then
            Return
        End If
        Using pen As New Pen(Color.Orange, 3.0F)
            For i As Integer = 0 To contactOutline.Length - 2 Step 2
                Dim points As PointF() = New PointF(1) {}
                For j As Integer = 0 To 1
                    Dim p As Double() = contactOutline(i + j)
                    Dim vector As GeoVector = camera.Project(p(0) - geometryCenter(0), p(1) - geometryCenter(1),
                        p(2) - geometryCenter(2), 3)
                    points(j) = New PointF(CSng(PlotBounds.Width / 2 + panOffset.X + projectionScale * (vector.x - projectionCenter.Item1)),
                        CSng(Height / 2 + panOffset.Y + projectionScale * (vector.y - projectionCenter.Item2)))
                Next
                g.DrawLine(pen, points(0), points(1))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Sequential layout matches the GDI TRIVERTEX record: integer position, then 16-bit colour and
    ''' alpha channels.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure GradientVertex
        Public X As Integer
        Public Y As Integer
        Public R As UShort
        Public G As UShort
        Public B As UShort
        Public Alpha As UShort
    End Structure

    ''' <summary>
    ''' Three indices into the vertex array, matching GRADIENT_TRIANGLE.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure GradientTriangle
        Public A As Integer
        Public B As Integer
        Public C As Integer
    End Structure

    Private Declare Function GradientFill Lib "msimg32.dll" (ByVal hdc As IntPtr,
        <Runtime.InteropServices.In()> ByVal vertices() As GradientVertex, ByVal vertexCount As Integer,
        <Runtime.InteropServices.In()> ByVal triangles() As GradientTriangle, ByVal triangleCount As Integer,
        ByVal mode As Integer) As Boolean

    ''' <summary>
    ''' SaveDC and RestoreDC bracket the clip change so it does not outlive the GradientFill call.
    ''' </summary>
    Private Declare Function SaveDC Lib "gdi32.dll" (ByVal hdc As IntPtr) As Integer

    Private Declare Function RestoreDC Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal saved As Integer) As Boolean

    Private Declare Function IntersectClipRect Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal left As Integer,
        ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer) As Integer

    ''' <summary>
    ''' Cache keys for PrepareSmoothContours: nodal values are rebuilt only when the mesh or result
    ''' reference, the field or the displayed body changes.
    ''' </summary>
    Private contourMesh As AnalysisMesh
    Private contourResult As AnalysisResult
    Private contourField As String
    Private contourBody As Integer
    Private contourMinimum As Double
    Private contourMaximum As Double
    ''' <summary>
    ''' Number of entries in use in the reusable vertex and triangle buffers for the current paint.
    ''' </summary>
    Private gradientVertexCount As Integer
    Private gradientTriangleCount As Integer

    ''' <summary>
    ''' Smooth contours apply only with mesh lines hidden, a result field shown (not "反力"), and
    ''' exactly one nonzero-length value per mesh point.
    ''' </summary>
    Private ReadOnly Property UsesSmoothContours() As Boolean
        Get
            Return Not meshLinesVisible AndAlso Not showingSource AndAlso ResultFieldAvailable AndAlso
                field <> "反力" AndAlso contourValues.Length = meshData.Points.Length AndAlso contourValues.Length > 0
        End Get
    End Property

    Private Sub PrepareSmoothContours()
        If contourMesh Is meshData AndAlso contourResult Is resultData AndAlso
            contourField = field AndAlso contourBody = displayedBody Then Return

        contourMesh = meshData
        contourResult = resultData
        contourField = field
        contourBody = displayedBody
        ' Starts empty so that when no values are built, UsesSmoothContours fails its length test.
        contourValues = {}
        If Not showingSource AndAlso ResultFieldAvailable AndAlso field <> "反力" Then
            ReDim contourValues(meshData.Points.Length - 1)
            If field = "変位" OrElse field = "温度" Then
                For i As Integer = 0 To contourValues.Length - 1
                    ' Displacement uses the Euclidean length of the vector, and temperature its
                    ' first component.
                    contourValues(i) = If(field <> "温度",
                        Math.Sqrt(resultData.Values(i).Sum(Function(v) v * v)), resultData.Values(i)(0))
                Next
            Else
                ' Element-derived fields are averaged onto nodes over every element that uses the
                ' node. A node in no element keeps 0.
                Dim count(contourValues.Length - 1) As Integer
                For element As Integer = 0 To meshData.Elements.Length - 1
                    Dim value As Double = ElementScalar(element)
                    For Each node As Integer In meshData.Elements(element)
                        contourValues(node) += value
                        count(node) += 1
                    Next
                Next
                For node As Integer = 0 To contourValues.Length - 1
                    If count(node) > 0 Then contourValues(node) /= count(node)
                Next
            End If
            contourMinimum = contourValues.Min()
            contourMaximum = contourValues.Max()
            ' By default each render vertex is its own mesh node, and faces index it directly.
            renderNodes = Enumerable.Range(0, contourValues.Length).ToArray()
            renderValues = contourValues
            For Each preview As PreviewFace In faces
                preview.ContourNodes = preview.Nodes
            Next

            ' With several bodies, element fields get per-body node copies. A node shared by two
            ' bodies then carries each body's own average, and colours do not blend across the
            ' interface.
            If meshData.BodyNames.Length > 1 AndAlso field <> "変位" AndAlso field <> "温度" Then
                Dim sums As New Dictionary(Of (Node As Integer, Body As Integer), (Total As Double, Count As Integer))
                For element As Integer = 0 To meshData.Elements.Length - 1
                    Dim body As Integer = meshData.ElementBodies(element)
                    Dim value As Double = ElementScalar(element)
                    For Each node As Integer In meshData.Elements(element)
                        Dim key As (Node As Integer, Body As Integer) = (node, body)
                        Dim current As (Total As Double, Count As Integer)
                        ' On a miss TryGetValue leaves (0, 0), so the first element of a pair
                        ' stores (value, 1).
                        sums.TryGetValue(key, current)
                        sums(key) = (current.Total + value, current.Count + 1)
                    Next
                Next

                Dim replicas As New Dictionary(Of (Node As Integer, Body As Integer), Integer)
                Dim nodeCopy As New List(Of Integer)
                Dim valueCopy As New List(Of Double)
                For Each preview As PreviewFace In faces
                    Dim body As Integer = meshData.ElementBodies(preview.Owner)
                    ' Replicas are numbered densely in the order faces first use them. renderNodes
                    ' maps each replica back to its mesh node for the screen lookup.
                    preview.ContourNodes = preview.Nodes.Select(
                        Function(node As Integer) As Integer
                            Dim key As (Node As Integer, Body As Integer) = (node, body)
                            Dim replica As Integer
                            If replicas.TryGetValue(key, replica) Then Return replica
                            Dim current As (Total As Double, Count As Integer)
                            sums.TryGetValue(key, current)
                            replica = nodeCopy.Count
                            replicas.Add(key, replica)
                            nodeCopy.Add(node)
                            valueCopy.Add(If(current.Count > 0, current.Total / current.Count, 0.0R))
                            Return replica
                        End Function).ToArray()
                Next
                renderNodes = nodeCopy.ToArray()
                renderValues = valueCopy.ToArray()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Face values set the range by default. Smooth displacement and temperature use the nodal
    ''' extremes instead, because nodal values can exceed the face values. A fixed thermal scale
    ''' overrides both, but only when minimum and maximum are both set.
    ''' </summary>
    Private Sub UpdateContourRange()
        If faces.Count > 0 Then
            minimum = faces.Min(Function(f) f.Value)
            maximum = faces.Max(Function(f) f.Value)
            If UsesSmoothContours AndAlso (field = "変位" OrElse field = "温度") Then
                minimum = contourMinimum
                maximum = contourMaximum
            End If
        End If
        If field = "温度" AndAlso resultData IsNot Nothing AndAlso
            resultData.ThermalScaleMinimum.HasValue AndAlso resultData.ThermalScaleMaximum.HasValue Then
            minimum = resultData.ThermalScaleMinimum.Value
            maximum = resultData.ThermalScaleMaximum.Value
        End If
        UpdateResultRangeDisplay()
    End Sub

    ''' <summary>
    ''' Coordinates are clamped so CInt cannot overflow for far off-screen points. Channels are
    ''' 8-bit values times 256. t = 0 gives (35, 80, 230), t = 0.5 gives (142.5, 180, 135) and t = 1
    ''' gives (250, 80, 40). Green peaks at 0.5 while red and blue change linearly.
    ''' </summary>
    Private Shared Function ColoredVertex(ByVal x As Double, ByVal y As Double, ByVal fraction As Double) As GradientVertex
        Dim t As Double = Math.Clamp(fraction, 0, 1)
        Return New GradientVertex() With {
            .X = CInt(Math.Clamp(x, -10000000, 10000000)),
            .Y = CInt(Math.Clamp(y, -10000000, 10000000)),
            .R = CUShort((35 + 215 * t) * 256),
            .G = CUShort((80 + 100 * (1 - Math.Abs(2 * t - 1))) * 256),
            .B = CUShort((230 - 190 * t) * 256)}
    End Function

    Private Sub AddGradientTriangle(ByVal a As Integer, ByVal b As Integer, ByVal c As Integer)
        gradientTriangles(gradientTriangleCount) = New GradientTriangle() With {.A = a, .B = b, .C = c}
        gradientTriangleCount += 1
    End Sub

    ''' <summary>
    ''' Adds a vertex where the edge from a to b crosses fraction 0.5. For fractions 0.2 and 0.8, r
    ''' = 0.5 and the vertex is halfway. Callers pass edges whose ends lie on opposite sides of 0.5,
    ''' so the denominator is not zero.
    ''' </summary>
    Private Function PaletteMidpoint(ByVal a As Integer, ByVal b As Integer) As Integer
        Dim r As Double = (0.5 - gradientFractions(a)) / (gradientFractions(b) - gradientFractions(a))
        Dim first As GradientVertex = gradientVertices(a), second As GradientVertex = gradientVertices(b)
        Dim vertex As Integer = gradientVertexCount
        gradientVertices(vertex) = ColoredVertex(first.X + r * (second.X - first.X),
            first.Y + r * (second.Y - first.Y), 0.5)
        gradientVertexCount += 1
        Return vertex
    End Function

    ''' <summary>
    ''' Sorts the three corners by fraction so a ≤ b ≤ c.
    ''' </summary>
    Private Sub AddContourTriangle(ByVal a As Integer, ByVal b As Integer, ByVal c As Integer)
        If gradientFractions(a) > gradientFractions(b) Then
            Dim swap As Integer = a
            a = b
            b = swap
        End If
        If gradientFractions(b) > gradientFractions(c) Then
            Dim swap As Integer = b
            b = c
            c = swap
        End If
        If gradientFractions(a) > gradientFractions(b) Then
            Dim swap As Integer = a
            a = b
            b = swap
        End If

        ' Linear interpolation would miss the green peak at 0.5, so a triangle spanning 0.5 is
        ' split along the 0.5 line. Each piece then lies on one side of the peak. Fewer than two
        ' midpoints are needed otherwise.
        If gradientFractions(a) < 0.5 AndAlso gradientFractions(c) > 0.5 Then
            Dim middleLow As Integer = PaletteMidpoint(a, c)
            ' With b at or below 0.5, the crossing lies on edges a–c and b–c: a quadrilateral
            ' below (two triangles) and one triangle above.
            If gradientFractions(b) <= 0.5 Then
                Dim middleHigh As Integer = PaletteMidpoint(b, c)
                AddGradientTriangle(a, b, middleLow)
                AddGradientTriangle(b, middleHigh, middleLow)
                AddGradientTriangle(middleLow, middleHigh, c)
            Else
                ' With b above 0.5, the crossing lies on edges a–c and a–b: one triangle below and
                ' a quadrilateral above.
                Dim middleHigh As Integer = PaletteMidpoint(a, b)
                AddGradientTriangle(a, middleHigh, middleLow)
                AddGradientTriangle(middleHigh, b, c)
                AddGradientTriangle(middleHigh, c, middleLow)
            End If
        Else
            AddGradientTriangle(a, b, c)
        End If
    End Sub

    ''' <summary>
    ''' Returns False when smooth contours do not apply or the device context cannot be saved;
    ''' otherwise returns the GradientFill result.
    ''' </summary>
    Private Function DrawSmoothContours(ByVal g As Graphics) As Boolean
        If Not UsesSmoothContours OrElse faces.Count = 0 Then Return False
        Dim pointCount As Integer = renderNodes.Length
        ' Each face gives up to two triangles, each adding at most two midpoints (4 extra
        ' vertices) and three triangles (6). The buffers only grow and are reused.
        If gradientVertices.Length < pointCount + faces.Count * 4 Then
            ReDim gradientVertices(pointCount + faces.Count * 4 - 1)
        End If
        If gradientTriangles.Length < faces.Count * 6 Then ReDim gradientTriangles(faces.Count * 6 - 1)
        If gradientFractions.Length <> pointCount Then ReDim gradientFractions(pointCount - 1)

        Using transform As Drawing2D.Matrix = g.Transform
            Dim matrix() As Single = transform.Elements
            For i As Integer = 0 To pointCount - 1
                Dim point As PointF = projected(renderNodes(i))
                Dim fraction As Double = Math.Clamp(DisplayColorFraction(renderValues(i)), 0, 1)
                gradientFractions(i) = fraction
                ' The HDC does not apply the Graphics world transform, so points are mapped by
                ' hand with the matrix elements [m11, m12, m21, m22, dx, dy].
                gradientVertices(i) = ColoredVertex(point.X * matrix(0) + point.Y * matrix(2) + matrix(4),
                    point.X * matrix(1) + point.Y * matrix(3) + matrix(5), fraction)
            Next
            gradientVertexCount = pointCount
            gradientTriangleCount = 0
            For Each preview As PreviewFace In faces
                ' Quads are split along the 0–2 diagonal into two triangles.
                AddContourTriangle(preview.ContourNodes(0), preview.ContourNodes(1), preview.ContourNodes(2))
                If preview.ContourNodes.Length = 4 Then
                    AddContourTriangle(preview.ContourNodes(0), preview.ContourNodes(2), preview.ContourNodes(3))
                End If
            Next

            Dim bounds As RectangleF = PlotBounds
            ' The plot rectangle is transformed the same way and rounded outward to device pixels
            ' for the GDI clip.
            Dim clip() As PointF = {New PointF(bounds.Left, bounds.Top),
                New PointF(bounds.Right, bounds.Bottom)}
            transform.TransformPoints(clip)

            Dim hdc As IntPtr = g.GetHdc()
            Dim savedDc As Integer = 0
            Try
                savedDc = SaveDC(hdc)
                ' If the state cannot be saved, nothing is drawn and the Finally block still
                ' releases the HDC.
                If savedDc = 0 Then Return False
                IntersectClipRect(hdc, CInt(Math.Floor(clip(0).X)), CInt(Math.Floor(clip(0).Y)),
                    CInt(Math.Ceiling(clip(1).X)), CInt(Math.Ceiling(clip(1).Y)))
                ' Mode 2 is GRADIENT_FILL_TRIANGLE, which interpolates vertex colours over each
                ' triangle.
                Return GradientFill(hdc, gradientVertices, gradientVertexCount, gradientTriangles,
                    gradientTriangleCount, 2)
            Finally
                If savedDc <> 0 Then RestoreDC(hdc, savedDc)
                g.ReleaseHdc(hdc)
            End Try
        End Using
    End Function

    Private originalOutlineVisible As Boolean
    Private originalOutlinePath As Drawing2D.GraphicsPath
    Private originalOutlineEdges As List(Of OriginalEdge)
    Private originalFaceNormals() As GeoVector

    ''' <summary>
    ''' The undeformed outline is offered only when animation is possible and the field is "変位".
    ''' </summary>
    Public ReadOnly Property CanShowOriginalOutline() As Boolean
        Get
            Return CanAnimateDeformation AndAlso field = "変位"
        End Get
    End Property

    Private ReadOnly Property DrawsOriginalOutline() As Boolean
        Get
            Return originalOutlineVisible AndAlso CanShowOriginalOutline
        End Get
    End Property

    Public Sub ShowOriginalOutline(ByVal visible As Boolean)
        If originalOutlineVisible = visible Then Return
        originalOutlineVisible = visible
        Reproject()
    End Sub

    ''' <summary>
    ''' Disposes the cached path so the next build creates it again.
    ''' </summary>
    Private Sub InvalidateOriginalOutline()
        originalOutlinePath?.Dispose()
        originalOutlinePath = Nothing
    End Sub

    Private Sub ResetOriginalOutlineMesh()
        InvalidateOriginalOutline()
        originalOutlineEdges = Nothing
        originalFaceNormals = Nothing
    End Sub

    ''' <summary>
    ''' A pan shifts the cached path instead of rebuilding it; with no path there is nothing to
    ''' move.
    ''' </summary>
    Private Sub PanOriginalOutline(ByVal dx As Single, ByVal dy As Single)
        If originalOutlinePath Is Nothing Then Return
        Using matrix As New Drawing2D.Matrix()
            matrix.Translate(dx, dy)
            originalOutlinePath.Transform(matrix)
        End Using
    End Sub

    ''' <summary>
    ''' Widens the caller's running bounds by the undeformed projected points, so the fitted view
    ''' also contains the outline. Does nothing when the outline is not drawn.
    ''' </summary>
    Private Sub IncludeOriginalBounds(ByRef xmin As Double, ByRef xmax As Double,
        ByRef ymin As Double, ByRef ymax As Double)
        If Not DrawsOriginalOutline Then Return
        For Each p As Double() In meshData.Points
            Dim v As GeoVector = camera.Project(p(0) - geometryCenter(0),
                p(1) - geometryCenter(1), p(2) - geometryCenter(2), meshData.Dimension)
            xmin = Math.Min(xmin, v.x)
            xmax = Math.Max(xmax, v.x)
            ymin = Math.Min(ymin, v.y)
            ymax = Math.Max(ymax, v.y)
        Next
    End Sub

End Class
