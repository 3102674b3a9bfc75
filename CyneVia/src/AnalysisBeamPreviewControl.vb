' Draws a beam as a horizontal line with marker shapes for its supports and loads, and for result
' modes above 0 it also draws one plotted result quantity as a diagram below the beam. Beam
' positions in mm are mapped to pixels by ScreenX, using the side margin, the pan offset and a
' zoom-scaled pixels-per-mm factor; PositionAt does the reverse mapping for clicks. Mouse input
' takes one of three paths: middle-button panning; pick mode, which collects clicks until
' PickCount is reached and then raises Placement; or hit-testing conditions to select and drag
' them. The control never changes the beam itself, because edits leave only as events and the
' drawn data changes only through SetData.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports RalveLin.Analysis
Imports RalveLin.UserInterface

''' <summary>
''' 梁計算の図：梁・支点・荷重と、選んだ結果の分布図。支点・荷重はクリックで選択、ドラッグで移動、
''' ダブルクリックで編集、Deleteで削除。PickCount が正の間はクリックした位置を梁上の位置として返します。
''' </summary>
Public Class AnalysisBeamPreviewControl
    Inherits Control
    Implements IAnalysisViewNavigation

    ''' <summary>Picked beam positions in mm from the start: one pick gives a = b.</summary>
    Public Event Placement(a As Double, b As Double)
    ''' <summary>
    ''' Every index argument in these events is a position in the beam's Conditions list.
    ''' </summary>
    Public Event ConditionEditRequested(index As Integer)
    ''' <summary>
    ''' The delta is in mm along the beam, converted from the dragged pixel distance.
    ''' </summary>
    Public Event ConditionMoveRequested(index As Integer, delta As Double)
    Public Event ConditionSelected(index As Integer)
    Public Event DeleteRequested(index As Integer)

    ''' <summary>Horizontal margin, in pixels, on each side of the beam at zoom 1.</summary>
    Private Const Margin As Single = 60
    ''' <summary>A marker is hit within this many pixels of its position.</summary>
    Private Const HitTolerance As Single = 8

    Private beam As BeamDefinition2D
    Private result As MemberResult
    ''' <summary>
    ''' The result mode index used by ResultTitle and ResultValue. Mode 0 draws only the beam and
    ''' its conditions, with the beam centred vertically.
    ''' </summary>
    Private mode As Integer
    Private zoom As Double = 1
    Private pan As PointF
    ''' <summary>
    ''' Holds the beam positions, in mm, clicked so far in the current pick.
    ''' </summary>
    Private ReadOnly picks As New List(Of Double)
    ''' <summary>
    ''' A value of -1 means no drag is in progress. The drag offset is only drawn and is never
    ''' applied to the condition here.
    ''' </summary>
    Private dragIndex As Integer = -1
    Private dragStartX As Integer
    Private dragCurrentX As Integer
    Private panStart As Point
    Private panning As Boolean
    Private pickCountValue As Integer
    Private selectedConditionValue As Integer = -1

    Public Sub New()
        DoubleBuffered = True
        BackColor = Color.FromArgb(20, 30, 47)
        ForeColor = Color.White
        SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
    End Sub

    ''' <summary>Number of clicks still expected for a placement; 0 ends picking.</summary>
    <DefaultValue(0)>
    Public Property PickCount As Integer
        Get
            Return pickCountValue
        End Get
        Set(value As Integer)
            ' Negative counts become 0. Every assignment clears the collected picks, so setting
            ' the property restarts picking even when the value is unchanged.
            pickCountValue = Math.Max(0, value)
            picks.Clear()
            Cursor = If(pickCountValue > 0, Cursors.Cross, Cursors.Default)
            Invalidate()
        End Set
    End Property

    ''' <summary>Index of the highlighted condition, -1 for none.</summary>
    <DefaultValue(-1)>
    Public Property SelectedCondition As Integer
        Get
            Return selectedConditionValue
        End Get
        Set(value As Integer)
            ' The value is not range-checked. An index that matches no condition simply highlights
            ' nothing.
            selectedConditionValue = value
            Invalidate()
        End Set
    End Property

    Public Sub SetData(definition As BeamDefinition2D, output As MemberResult, resultMode As Integer)
        beam = definition
        result = output
        mode = resultMode
        Invalidate()
    End Sub

    ''' <summary>Title of a result mode, as listed in the window's result combo.</summary>
    Public Shared Function ResultTitle(resultMode As Integer, dimension As Integer) As String
        If dimension = 3 Then
            Dim titles = {"支点・荷重", "変位量（3D変形） (mm)", "せん断力 Y (N)", "曲げモーメント Z (N·mm)", "垂直応力（絶対値） (N/mm²)", "変位 Y (mm)", "変位 Z (mm)",
                          "せん断力 Z (N)", "曲げモーメント Y (N·mm)", "ねじりモーメント X (N·mm)", "ねじれ角 X (rad)", "軸力 X (N)"}
            ' The mode is clamped to the title list, so -1 shows the first title and any mode
            ' above 11 shows the last one.
            Return DialogText.Get(titles(Math.Clamp(resultMode, 0, titles.Length - 1)))
        End If
        ' There are only five planar titles, so planar modes 5 to 11 all show the stress title.
        Dim planar = {"支点・荷重", "たわみ (mm)", "せん断力 (N)", "曲げモーメント (N·mm)", "垂直応力（絶対値） (N/mm²)"}
        Return DialogText.Get(planar(Math.Clamp(resultMode, 0, planar.Length - 1)))
    End Function

    ''' <summary>The value that a result mode plots for one diagram point; mode 0 has none.</summary>
    Public Shared Function ResultValue(item As BeamDiagramPoint, resultMode As Integer) As Double
        Select Case resultMode
            Case 1
                If item.Dimension = 3 Then
                    ' In 3D, mode 1 is the magnitude of the three displacements; for example,
                    ' components 3, 4 and 0 give 5.
                    Return Math.Sqrt(item.AxialDisplacement ^ 2 + item.Deflection ^ 2 + item.DeflectionZ ^ 2)
                End If
                Return item.Deflection
            Case 2 : Return item.Shear
            Case 3 : Return item.Moment
            Case 4 : Return Math.Abs(item.Stress)
            Case 5 : Return item.Deflection
            Case 6 : Return item.DeflectionZ
            Case 7 : Return item.ShearZ
            Case 8 : Return item.MomentY
            Case 9 : Return item.Torque
            Case 10 : Return item.Twist
            Case 11 : Return item.AxialForce
            Case Else : Return 0
        End Select
    End Function

    Public Sub FitView() Implements IAnalysisViewNavigation.FitView
        zoom = 1
        pan = PointF.Empty
        Invalidate()
    End Sub

    Public Sub ZoomBy(factor As Double) Implements IAnalysisViewNavigation.ZoomBy
        If Not Double.IsFinite(factor) OrElse factor <= 0 Then Return
        ' Zoom is kept between 0.2 and 20; for example, zoom 18 times 1.15 gives 20.7, which is
        ' clamped to 20.
        zoom = Math.Clamp(zoom * factor, 0.2, 20)
        Invalidate()
    End Sub

    Public Sub PanBy(dx As Single, dy As Single) Implements IAnalysisViewNavigation.PanBy
        pan = New PointF(pan.X + dx, pan.Y + dy)
        Invalidate()
    End Sub

    ''' <summary>Renders the current picture on a white background, at the control's size.</summary>
    Public Function CreateImage() As Bitmap
        ' Each dimension is at least 1, because a Bitmap cannot have zero width or height.
        Dim image As New Bitmap(Math.Max(1, Width), Math.Max(1, Height))
        Using g = Graphics.FromImage(image)
            g.Clear(Color.White)
            ' Text is drawn in black to suit the white background, while marker and diagram
            ' colours stay fixed.
            Render(g, Color.Black, New Size(image.Width, image.Height))
        End Using
        Return image
    End Function

    Private ReadOnly Property Length As Double
        Get
            Return If(beam Is Nothing, 0, beam.Length)
        End Get
    End Property

    Private Function PixelsPerMillimetre(size As Size) As Double
        ' A beam with no length returns 1 here, which avoids a division by zero.
        If Length <= 0 Then Return 1
        ' For example, a control 620 px wide leaves 500 px between the margins, so a 1000 mm beam
        ' at zoom 1 gives 0.5 px/mm. The Max keeps the scale positive on controls narrower than
        ' 120 px.
        Return Math.Max(1, size.Width - 2 * Margin) * zoom / Length
    End Function

    Private Function ScreenX(position As Double, size As Size) As Single
        ' Continuing that example, position 400 mm maps to 60 + 400 × 0.5 = 260 px when pan is
        ' zero.
        Return CSng(Margin + pan.X + position * PixelsPerMillimetre(size))
    End Function

    Private Function BeamY(size As Size) As Single
        ' With a result shown, the beam moves up to 30% of the height to leave room for the
        ' diagram baseline at 68%.
        Return CSng(size.Height * If(mode > 0, 0.3, 0.5) + pan.Y)
    End Function

    Private Function PositionAt(x As Integer) As Double
        ' This inverts ScreenX and clamps the result to the beam, so a click left of the beam
        ' gives 0 and a click right of it gives Length.
        Return Math.Clamp((x - Margin - pan.X) / PixelsPerMillimetre(Size), 0, Length)
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Render(e.Graphics, ForeColor, ClientSize)
    End Sub

    Private Sub Render(g As Graphics, fore As Color, size As Size)
        g.SmoothingMode = SmoothingMode.AntiAlias
        Using text As New SolidBrush(fore)
            ' Without a beam of positive length, only the prompt is drawn.
            If beam Is Nothing OrElse Length <= 0 Then
                g.DrawString(DialogText.Get("梁の始点と終点を指定してください。"), Font, text, 16, 16)
                Return
            End If
            g.DrawString(ResultTitle(mode, beam.Dimension), Font, text, 8, 6)
            Dim y = BeamY(size)
            Dim x0 = ScreenX(0, size), x1 = ScreenX(Length, size)
            Using beamPen As New Pen(Color.SteelBlue, 5)
                g.DrawLine(beamPen, x0, y, x1, y)
            End Using
            g.DrawString("0", Font, text, x0 - 4, y + 28)
            g.DrawString(Length.ToString("G6") & " mm", Font, text, x1 - 30, y + 28)
            For i = 0 To beam.Conditions.Count - 1
                Dim condition = beam.Conditions(i)
                ' A dragged marker is drawn shifted by the raw pixel offset, while the condition's
                ' stored position stays unchanged.
                Dim offset As Single = If(i = dragIndex, dragCurrentX - dragStartX, 0)
                ' The selection colour takes precedence over the support and load colours.
                Dim color = If(i = SelectedCondition, Drawing.Color.Lime, If(IsSupport(condition.Kind), Drawing.Color.Gold, Drawing.Color.OrangeRed))
                DrawCondition(g, condition, ScreenX(condition.Position, size) + offset, ScreenX(condition.End, size) + offset, y, color)
            Next
            For Each picked In picks
                Dim px = ScreenX(picked, size)
                g.DrawLine(Pens.Lime, px, y - 40, px, y + 40)
            Next
            If PickCount > 0 Then
                g.DrawString(DialogText.Get("梁の上をクリックして位置を指定してください（Escで中止）。"), Font, Brushes.Lime, 8, size.Height - 22)
            End If
            If mode > 0 AndAlso result?.Diagram IsNot Nothing Then DrawDiagram(g, text, size)
        End Using
    End Sub

    Private Shared Function IsSupport(kind As String) As Boolean
        ' Kinds are matched case-sensitively, and any kind not listed here is drawn as a load.
        Return {"support", "fixed", "pin", "roller", "rollerX", "guide"}.Contains(kind)
    End Function

    Private Sub DrawCondition(g As Graphics, condition As BeamCondition2D, x As Single, xEnd As Single, y As Single, color As Color)
        Using pen As New Pen(color, 2)
            Select Case condition.Kind
                Case "fixed"
                    g.DrawLine(pen, x, y - 22, x, y + 22)
                    ' The loop runs for k = -20, -12, -4, 4, 12 and 20, giving six hatch strokes.
                    For k = -20 To 20 Step 8
                        g.DrawLine(pen, x, y + k, x - 8, y + k + 6)
                    Next
                Case "support", "pin", "roller", "rollerX", "guide"
                    g.DrawPolygon(pen, {New PointF(x, y + 3), New PointF(x - 10, y + 20), New PointF(x + 10, y + 20)})
                    ' Pin and support get only the triangle; the other support kinds also get a
                    ' base line.
                    If condition.Kind <> "pin" AndAlso condition.Kind <> "support" Then g.DrawLine(pen, x - 12, y + 25, x + 12, y + 25)
                Case "moment"
                    g.DrawArc(pen, x - 16, y - 16, 32, 32, 200, 280)
                    g.DrawLine(pen, x + 14, y - 8, x + 16, y - 16)
                Case "distributed"
                    g.DrawRectangle(pen, Math.Min(x, xEnd), y - 34, Math.Abs(xEnd - x), 10)
                    ' Arrows are spaced an eighth of the span apart, but at least 12 px. A 200 px
                    ' span gives 25 px steps and nine arrows; the 0.5 px slack lets the last arrow
                    ' land on the end despite rounding.
                    Dim stepWidth = Math.Max(12.0F, Math.Abs(xEnd - x) / 8)
                    Dim ax = Math.Min(x, xEnd)
                    Do While ax <= Math.Max(x, xEnd) + 0.5F
                        DrawArrow(pen, g, ax, y - 24, y - 4)
                        ax += stepWidth
                    Loop
                Case Else
                    DrawArrow(pen, g, x, y - 40, y - 4)
            End Select
        End Using
    End Sub

    Private Shared Sub DrawArrow(pen As Pen, g As Graphics, x As Single, fromY As Single, toY As Single)
        g.DrawLine(pen, x, fromY, x, toY)
        g.DrawLine(pen, x, toY, x - 4, toY - 7)
        g.DrawLine(pen, x, toY, x + 4, toY - 7)
    End Sub

    Private Sub DrawDiagram(g As Graphics, text As Brush, size As Size)
        Dim points = result.Diagram.ToArray()
        If points.Length = 0 Then Return
        ' The values are computed once and shared by the scaling, the polylines and the labels.
        Dim values = points.Select(Function(p) ResultValue(p, mode)).ToArray()
        Dim largest = values.Select(Function(v) Math.Abs(v)).Max()
        Dim baseline = CSng(size.Height * 0.68 + pan.Y)
        ' The largest magnitude reaches a quarter of the height; an all-zero diagram stays flat.
        Dim scale = If(largest = 0, 0, size.Height * 0.25 / largest)
        g.DrawLine(Pens.Gray, ScreenX(0, size), baseline, ScreenX(Length, size), baseline)
        Using pen As New Pen(Color.DeepSkyBlue, 2)
            ' Points are grouped by Segment, and each group becomes its own polyline, so no line
            ' is drawn across a segment boundary. Groups with a single point are skipped.
            For Each segment In Enumerable.Range(0, points.Length).GroupBy(Function(i) points(i).Segment)
                Dim line = segment.Select(Function(i) New PointF(ScreenX(points(i).Position, size), CSng(baseline - values(i) * scale))).ToArray()
                If line.Length > 1 Then g.DrawLines(pen, line)
            Next
        End Using
        ' IndexOf takes the first occurrence of each extreme. Distinct writes only one label when
        ' the maximum and minimum share an index, as with a single point.
        Dim maxIndex = Array.IndexOf(values, values.Max()), minIndex = Array.IndexOf(values, values.Min())
        For Each i In {maxIndex, minIndex}.Distinct()
            g.DrawString(values(i).ToString("G5"), Font, text, ScreenX(points(i).Position, size) + 4, CSng(baseline - values(i) * scale) - 16)
        Next
    End Sub

    Private Function HitCondition(location As Point) As Integer
        If beam Is Nothing Then Return -1
        Dim y = BeamY(Size)
        ' Only clicks within 45 px above or below the beam line can hit a marker.
        If Math.Abs(location.Y - y) > 45 Then Return -1
        ' Searching from the last condition makes the one drawn on top win where markers overlap.
        For i = beam.Conditions.Count - 1 To 0 Step -1
            Dim condition = beam.Conditions(i)
            Dim x = ScreenX(condition.Position, Size)
            If condition.Kind = "distributed" Then
                ' A distributed load is hit anywhere across its span, widened by the tolerance on
                ' both ends.
                If location.X >= x - HitTolerance AndAlso location.X <= ScreenX(condition.End, Size) + HitTolerance Then Return i
            ElseIf Math.Abs(location.X - x) <= HitTolerance Then
                Return i
            End If
        Next
        Return -1
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Taking focus lets Escape and Delete reach OnKeyDown.
        Focus()
        If e.Button = MouseButtons.Middle Then
            panning = True
            panStart = e.Location
            Return
        End If
        If e.Button <> MouseButtons.Left OrElse beam Is Nothing OrElse Length <= 0 Then Return
        If PickCount > 0 Then
            picks.Add(PositionAt(e.X))
            If picks.Count >= PickCount Then
                ' Sorting the picks makes a ≤ b regardless of click order; for example, clicks at
                ' 700 and then 300 give (300, 700).
                Dim a = picks.Min(), b = picks.Max()
                ' PickCount is reset before the event is raised, which clears the picks and the
                ' cursor, so a handler can start a new pick.
                PickCount = 0
                RaiseEvent Placement(a, b)
            End If
            Invalidate()
            Return
        End If
        Dim hit = HitCondition(e.Location)
        ' A click on empty space sets -1, which clears the selection without raising
        ' ConditionSelected.
        SelectedCondition = hit
        If hit >= 0 Then
            RaiseEvent ConditionSelected(hit)
            dragIndex = hit
            dragStartX = e.X
            dragCurrentX = e.X
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If panning Then
            ' Each move pans by the distance since the previous event and then moves the anchor,
            ' so the pan accumulates step by step.
            PanBy(e.X - panStart.X, e.Y - panStart.Y)
            panStart = e.Location
        ElseIf dragIndex >= 0 Then
            dragCurrentX = e.X
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        panning = False
        If dragIndex < 0 Then Return
        Dim index = dragIndex
        ' The distance is measured from the mouse-down point; at 0.5 px/mm, a 50 px drag requests
        ' a 100 mm move.
        Dim pixels = e.X - dragStartX
        ' Drag state is cleared before the event, so the marker is redrawn at its stored position
        ' until new data arrives through SetData.
        dragIndex = -1
        Invalidate()
        ' A few pixels of jitter in a click is not a move.
        If Math.Abs(pixels) > 3 Then RaiseEvent ConditionMoveRequested(index, pixels / PixelsPerMillimetre(Size))
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        If e.Button = MouseButtons.Middle Then
            FitView()
            Return
        End If
        Dim hit = HitCondition(e.Location)
        ' Editing is blocked in pick mode. The first click of the double-click has already
        ' selected the condition in OnMouseDown.
        If hit >= 0 AndAlso PickCount = 0 Then RaiseEvent ConditionEditRequested(hit)
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' One notch (delta 120) multiplies the zoom by 1.15, a backward notch divides it by 1.15,
        ' and two notches give 1.3225.
        ZoomBy(1.15 ^ (e.Delta / 120))
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.KeyCode = Keys.Escape AndAlso PickCount > 0 Then
            PickCount = 0
            e.Handled = True
        ElseIf e.KeyCode = Keys.Delete AndAlso SelectedCondition >= 0 Then
            RaiseEvent DeleteRequested(SelectedCondition)
            e.Handled = True
        Else
            ' Keys not handled above are passed to the shared toolbar handler.
            AnalysisViewToolbar.HandlePreviewKey(Me, e)
        End If
    End Sub

End Class
