' Draws a structural member model (nodes, members, supports, loads and an optional deformed shape)
' as a 2D or rotatable 3D preview and lets the user pick nodes with the mouse. SetData stores the
' model and result and calls Reproject, which turns model coordinates into screen points. Mouse,
' wheel and keyboard input then pan, zoom or rotate that projection, and OnPaint draws from the
' cached screen arrays. While a rotate drag holds mouse capture, the fit scale and center stay
' frozen. OnMouseCaptureChanged ends every drag and refits after a rotation.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports RalveLin
Imports RalveLin.Analysis
Imports RalveLin.UserInterface

Public Class AnalysisMemberPreviewControl
    Inherits Control
    Implements IAnalysisViewNavigation
    Implements IAnalysis3DViewNavigation

    Public Event NodeSelected(index As Integer)

    Private study As MemberProblem
    Private result As MemberResult
    Private magnification As Double
    Private projected() As PointF
    Private deformed() As PointF
    ''' <summary>
    ''' Index of the highlighted node; -1 matches no node, so nothing is drawn in lime.
    ''' </summary>
    Private selected As Integer = -1
    Private ReadOnly camera As New AnalysisViewCamera
    ''' <summary>
    ''' Midpoint of the model's bounding box on each axis, subtracted before projection so the
    ''' camera rotates about the model's middle.
    ''' </summary>
    Private geometryCenter(2) As Double
    ''' <summary>
    ''' Screen pixels per projected unit; Reproject recomputes it only when no rotate drag is
    ''' active.
    ''' </summary>
    Private projectionScale As Double = 1
    Private projectionCenter As (Double, Double)
    ''' <summary>
    ''' Set while rotating or zooming mid-rotation, so that releasing capture triggers one refit.
    ''' </summary>
    Private rotationChanged As Boolean
    Private zoom As Double = 1
    ''' <summary>
    ''' Last mouse position seen, so each move yields an incremental delta.
    ''' </summary>
    Private drag As Point
    Private dragButton As MouseButtons
    Private panDragging As Boolean
    ''' <summary>
    ''' Accumulated pan in screen pixels, added back by Reproject so panning survives a
    ''' reprojection.
    ''' </summary>
    Private panOffset As PointF
    ''' <summary>
    ''' Holds the Points array reference so that a new array on the same problem object still counts
    ''' as a geometry change.
    ''' </summary>
    Private sourcePoints()() As Double
    Private conditions As IEnumerable(Of MemberNodeCondition) = {}

    Public Sub New()
        DoubleBuffered = True
        BackColor = Color.FromArgb(20, 30, 49)
        ForeColor = Color.White
        SetStyle(ControlStyles.ResizeRedraw, True)
    End Sub

    Public Sub SetData(input As MemberProblem, output As MemberResult, scale As Double)
        ' Both tests use reference identity, so editing coordinates inside the same array does not
        ' reset the view.
        Dim geometryChanged = Not ReferenceEquals(study, input) OrElse Not ReferenceEquals(sourcePoints, input?.Points)
        study = input
        ' A null problem or null Conditions falls back to an empty list, so DrawConditions can
        ' always enumerate.
        conditions = If(input?.Conditions, New List(Of MemberNodeCondition))
        sourcePoints = input?.Points
        result = output
        magnification = scale
        If geometryChanged Then
            If input IsNot Nothing AndAlso input.Points.Length > 0 Then
                For i = 0 To 2
                    ' Reads three coordinates from every point, even for 2D models; x from 0 to
                    ' 6000 gives a center of 3000.
                    geometryCenter(i) = (input.Points.Min(Function(p) p(i)) + input.Points.Max(Function(p) p(i))) / 2
                Next
            End If
            zoom = 1
            panOffset = PointF.Empty
            ' Dropping capture ends any drag in progress through OnMouseCaptureChanged.
            Capture = False
        End If
        Reproject()
    End Sub

    Public Sub SetConditions(values As IEnumerable(Of MemberNodeCondition))
        ' Only repaints; conditions do not affect the fit, so no reprojection is needed.
        conditions = values
        Invalidate()
    End Sub

    Public Sub FitView() Implements IAnalysisViewNavigation.FitView
        Capture = False
        zoom = 1
        panOffset = PointF.Empty
        Reproject()
    End Sub

    Public Sub ResetView() Implements IAnalysis3DViewNavigation.ResetView
        SetView(AnalysisViewDirection.IsometricSE)
    End Sub

    Public Sub SetView(direction As AnalysisViewDirection) Implements IAnalysis3DViewNavigation.SetView
        ' 2D models ignore view directions; the check also passes when no data is loaded yet, so
        ' the camera can be set in advance.
        If study Is Nothing OrElse study.Dimension = 3 Then
            Capture = False
            camera.SetView(direction)
            FitView()
        End If
    End Sub

    Public Sub ZoomBy(factor As Double) Implements IAnalysisViewNavigation.ZoomBy
        If Not Double.IsFinite(factor) OrElse factor <= 0 Then Return
        ' Clamped to 0.1–20; zoom 19 times a factor of 1.15 gives 21.85, which is stored as 20.
        Dim newZoom = Math.Clamp(zoom * factor, 0.1, 20)
        ' During a rotate drag the frozen scale is adjusted directly, and the flag makes the
        ' release refit with the new zoom.
        If dragButton <> 0 AndAlso Not panDragging Then
            ' Reproject skips the fit during a rotate drag, so the frozen scale must be changed by
            ' the same ratio here, or the wheel would do nothing until release.
            projectionScale *= newZoom / zoom
            rotationChanged = True
        End If
        zoom = newZoom
        Reproject()
    End Sub

    Public Sub PanBy(dx As Single, dy As Single) Implements IAnalysisViewNavigation.PanBy
        If projected Is Nothing Then Return
        panOffset = New PointF(panOffset.X + dx, panOffset.Y + dy)
        ' Shifts the cached screen points directly instead of reprojecting, which keeps panning
        ' cheap; panOffset carries the shift into later reprojections.
        For i = 0 To projected.Length - 1
            projected(i) = New PointF(projected(i).X + dx, projected(i).Y + dy)
            If deformed IsNot Nothing Then deformed(i) = New PointF(deformed(i).X + dx, deformed(i).Y + dy)
        Next
        Invalidate()
    End Sub

    Public Sub Highlight(index As Integer)
        selected = index
        Invalidate()
    End Sub

    Private Sub Reproject()
        ' A null projected array is the empty state that OnPaint detects, shown for no data or a
        ' control too small to fit into.
        If study Is Nothing OrElse study.Points.Length = 0 OrElse Width < 2 OrElse Height < 2 Then
            projected = Nothing
            Invalidate()
            Return
        End If
        Dim projectPoint = Function(p As Double())
                               Dim geoPoint = camera.Project(p(0) - geometryCenter(0), p(1) - geometryCenter(1), p(2) - geometryCenter(2), study.Dimension)
                               Return New PointF(CSng(geoPoint.x), CSng(geoPoint.y))
                           End Function
        projected = study.Points.Select(projectPoint).ToArray()
        deformed = Nothing
        If result IsNot Nothing Then
            ' Each deformed point is the original plus displacement times magnification, on the
            ' first Dimension axes only, then projected with the same camera.
            deformed = study.Points.Select(Function(p, i)
                                               Dim q = CType(p.Clone(), Double())
                                               For a = 0 To study.Dimension - 1
                                                   q(a) += result.Displacements(i)(a) * magnification
                                               Next
                                               Return projectPoint(q)
                                           End Function).ToArray()
        End If
        ' The fit is skipped during a rotate drag so the model does not rescale or jump on every
        ' frame; pan drags still refit.
        If dragButton = 0 OrElse panDragging Then
            Dim bounds = If(deformed Is Nothing, projected, projected.Concat(deformed))
            Dim minX As Double = bounds.Min(Function(p) p.X), maxX As Double = bounds.Max(Function(p) p.X)
            Dim minY As Double = bounds.Min(Function(p) p.Y), maxY As Double = bounds.Max(Function(p) p.Y)
            projectionCenter = (minX + (maxX - minX) / 2, minY + (maxY - minY) / 2)
            ' Leaves a 50 px margin on each side; the 0.000001 floor stops division by zero when
            ' all points share a coordinate. With an 800x600 control, spans of 350 and 100 give
            ' min(700/350, 500/100) = 2, times zoom.
            projectionScale = zoom * Math.Min(Math.Max(1, Width - 100) / Math.Max(maxX - minX, 0.000001), Math.Max(1, Height - 100) / Math.Max(maxY - minY, 0.000001))
        End If
        ' Maps the projected box's center to the control's center plus the pan offset.
        Dim place = Function(p As PointF) New PointF(CSng(Width / 2 + panOffset.X + (p.X - projectionCenter.Item1) * projectionScale), CSng(Height / 2 + panOffset.Y + (p.Y - projectionCenter.Item2) * projectionScale))
        projected = projected.Select(place).ToArray()
        If deformed IsNot Nothing Then deformed = deformed.Select(place).ToArray()
        Invalidate()
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        Reproject()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        If projected Is Nothing Then
            g.DrawString(DialogText.Get("CADで部材を選択し、取り込んでください。"), Font, Brushes.White, 16, 16)
            Return
        End If
        Using pen As New Pen(Color.LightSteelBlue, 2)
            Using deformedPen As New Pen(Color.Orange, 2)
                ' Members hold two node indexes into projected and deformed; deformed lines use
                ' the same index pairs.
                For i = 0 To study.Members.Length - 1
                    Dim a = study.Members(i)(0), b = study.Members(i)(1)
                    g.DrawLine(pen, projected(a), projected(b))
                    If deformed IsNot Nothing Then g.DrawLine(deformedPen, deformed(a), deformed(b))
                    ' Member labels are shown only up to 120 members, and node numbers only up to
                    ' 200 nodes or for the selected node, to limit clutter.
                    If study.Members.Length <= 120 Then
                        g.DrawString("e" & (i + 1), Font, Brushes.LightSteelBlue,
                            (projected(a).X + projected(b).X) / 2, (projected(a).Y + projected(b).Y) / 2 + 6)
                    End If
                Next
            End Using
        End Using
        For i = 0 To projected.Length - 1
            Dim p = projected(i)
            g.FillEllipse(If(i = selected, Brushes.Lime, Brushes.White), p.X - 3, p.Y - 3, 6, 6)
            If projected.Length <= 200 OrElse i = selected Then
                g.DrawString((i + 1).ToString(), Font, If(i = selected, Brushes.Lime, Brushes.White), p.X + 5, p.Y - 19)
            End If
        Next
        DrawConditions(g)
        AnalysisConditionSymbols.Axes(g, Font, Width, Height, study.Dimension, camera, False)
        g.DrawString(DialogText.Get("左クリック：節点選択　ホイール：拡大・縮小") & vbCrLf &
            DialogText.Get("ホイールを押してドラッグ：移動　右ドラッグ：") &
            If(study.Dimension = 3, DialogText.Get("回転"), DialogText.Get("移動")),
            Font, Brushes.White, 12, 10)
        If deformed IsNot Nothing Then
            g.DrawString(DialogText.Format("橙：変形後の節点を直線で接続（{0:G}倍）。部材のたわみ曲線は表示していません。", magnification),
                Font, Brushes.Orange, 12, Height - 28)
        End If
    End Sub

    Private Sub DrawConditions(g As Graphics)
        For Each condition In conditions
            ' Conditions naming a node outside the model are skipped rather than throwing.
            If condition.Node < 0 OrElse condition.Node >= projected.Length Then Continue For
            Dim point = projected(condition.Node)
            ' Nodes more than 40 px outside the control are skipped, which also hides their
            ' labels.
            If point.X < -40 OrElse point.X > Width + 40 OrElse point.Y < -40 OrElse point.Y > Height + 40 Then Continue For
            Dim fixes As New List(Of String)
            If condition.FixX Then fixes.Add("X")
            If condition.FixY Then fixes.Add("Y")
            ' Z and the rotations about X and Y count only in 3D, and no rotation is listed for
            ' truss models.
            If condition.FixZ AndAlso study.Dimension = 3 Then fixes.Add("Z")
            If Not study.Truss Then
                If condition.FixRX AndAlso study.Dimension = 3 Then fixes.Add("Rx")
                If condition.FixRY AndAlso study.Dimension = 3 Then fixes.Add("Ry")
                If condition.FixRZ Then fixes.Add("Rz")
            End If
            If fixes.Count > 0 Then
                AnalysisConditionSymbols.Fixture(g, point, Color.LightGreen)
                g.DrawString(String.Join(",", fixes), Font, Brushes.LightGreen, point.X + 10, point.Y + 14)
            End If
            If condition.FX <> 0 OrElse condition.FY <> 0 OrElse (study.Dimension = 3 AndAlso condition.FZ <> 0) Then
                ' The force is projected through the camera so the arrow follows the current
                ' rotation; FZ is zeroed in 2D.
                Dim direction = AnalysisConditionSymbols.ProjectVector(condition.FX, condition.FY, If(study.Dimension = 3, condition.FZ, 0), study.Dimension, camera)
                AnalysisConditionSymbols.Arrow(g, point, direction, Color.Orange, 38)
                g.DrawString($"F=({condition.FX:G4},{condition.FY:G4}{If(study.Dimension = 3, String.Format(",{0:G4}", condition.FZ), "")}) N",
                    Font, Brushes.Orange, point.X + 10, point.Y - 40)
            End If
            If Not study.Truss AndAlso
               (condition.MZ <> 0 OrElse (study.Dimension = 3 AndAlso (condition.MX <> 0 OrElse condition.MY <> 0))) Then
                Dim moment = AnalysisConditionSymbols.ProjectVector(If(study.Dimension = 3, condition.MX, 0), If(study.Dimension = 3, condition.MY, 0), condition.MZ, study.Dimension, camera)
                ' The moment arrow starts 15 px left of the node so it does not overlap the force
                ' arrow.
                Dim momentBase = New PointF(point.X - 15, point.Y)
                AnalysisConditionSymbols.Arrow(g, momentBase, moment, Color.Violet, 32)
                g.DrawString($"{If(study.Dimension = 3, $"M=({condition.MX:G4},{condition.MY:G4},{condition.MZ:G4})", $"Mz={condition.MZ:G4}")} N·mm",
                    Font, Brushes.Violet, point.X + 10, point.Y - 58)
            End If
        Next
        If study.SimpleBeam AndAlso study.Section.UniformLoad <> 0 Then
            ' The load is negated on Y, so a positive UniformLoad draws downward arrows.
            Dim load = AnalysisConditionSymbols.ProjectVector(0, -study.Section.UniformLoad, 0, study.Dimension, camera)
            For Each member In study.Members
                Dim startPoint = projected(member(0)), endPoint = projected(member(1))
                ' Five arrows per member at 1/6 through 5/6 of its screen length.
                For i = 1 To 5
                    Dim r = i / 6
                    AnalysisConditionSymbols.Arrow(g, New PointF(CSng(startPoint.X + (endPoint.X - startPoint.X) * r), CSng(startPoint.Y + (endPoint.Y - startPoint.Y) * r)), load, Color.Orange, 25)
                Next
            Next
            g.DrawString(DialogText.Format("等分布荷重 w={0:G4} N/mm（下向きが正）", study.Section.UniformLoad), Font, Brushes.Orange, 12, Height - 48)
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Focus()
        drag = e.Location
        If projected IsNot Nothing AndAlso (e.Button = MouseButtons.Right OrElse e.Button = MouseButtons.Middle) Then
            dragButton = e.Button
            ' A pan is used for a middle drag, any 2D model, or a Shift+right drag; otherwise a
            ' right drag rotates.
            panDragging = e.Button = MouseButtons.Middle OrElse study.Dimension = 2 OrElse Control.ModifierKeys.HasFlag(Keys.Shift)
            Capture = True
            If panDragging Then Cursor = Cursors.SizeAll
            Return
        End If
        If e.Button <> MouseButtons.Left OrElse projected Is Nothing Then Return
        ' Picks the nearest node strictly within 20 px; on a tie the lower index wins. Only the
        ' event is raised; the highlight changes only through Highlight.
        Dim best = 20.0, index = -1
        For i = 0 To projected.Length - 1
            Dim distance = Math.Sqrt((projected(i).X - e.X) ^ 2 + (projected(i).Y - e.Y) ^ 2)
            If distance < best Then
                best = distance
                index = i
            End If
        Next
        If index >= 0 Then RaiseEvent NodeSelected(index)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' The bitwise test ends movement handling once the button that started the drag is no
        ' longer held.
        If projected Is Nothing OrElse dragButton = 0 OrElse (e.Button And dragButton) = 0 Then Return
        Dim dx = e.X - drag.X, dy = e.Y - drag.Y
        drag = e.Location
        If dx = 0 AndAlso dy = 0 Then Return
        If panDragging Then
            PanBy(dx, dy)
        ElseIf study IsNot Nothing AndAlso study.Dimension = 3 Then
            camera.Rotate(dx, dy)
            rotationChanged = True
            Reproject()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' Only clears capture; the drag state is reset in OnMouseCaptureChanged, which also runs
        ' when capture is lost elsewhere.
        If e.Button = dragButton Then Capture = False
    End Sub

    Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
        MyBase.OnMouseCaptureChanged(e)
        If Capture Then Return
        Dim rotated = rotationChanged
        rotationChanged = False
        dragButton = 0
        panDragging = False
        Cursor = Cursors.Default
        ' With dragButton now cleared, this Reproject recomputes the fit for the new rotation or
        ' zoom.
        If rotated Then Reproject()
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' One wheel notch (delta 120) zooms by 1.15; a notch the other way zooms by 1/1.15, about
        ' 0.87.
        ZoomBy(1.15 ^ (e.Delta / 120))
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        AnalysisViewToolbar.HandlePreviewKey(Me, e)
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        ' A middle-button double-click restores the fitted view, undoing zoom and pan.
        If e.Button = MouseButtons.Middle Then FitView()
    End Sub
End Class
