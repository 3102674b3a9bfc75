' Draws boundary-condition symbols and their labels over the preview plot, and declares the event
' delegate types and per-face and per-edge records used elsewhere in the class. DrawConditions
' walks the conditions array alongside conditionFaces, which holds the faces for the condition at
' the same index. For each face it samples, it averages the projected node positions to get a
' screen point. It then thins those points to one per screen cell and draws a symbol chosen by the
' condition's Kind string. After all conditions, it adds a colour legend at the bottom.
Imports System.Drawing.Drawing2D
Imports RalveLin.Analysis
Imports RalveLin.UserInterface

Partial Public Class AnalysisPreviewControl
    Inherits Control

    Public Delegate Sub BoundarySelectedEventHandler(group As Integer)
    Public Delegate Sub ContentAvailabilityChangedEventHandler()
    Public Delegate Sub RefinementSelectedEventHandler(region As AnalysisRefinement2D)
    Public Delegate Sub ResultDisplayChangedEventHandler()
    Public Delegate Sub SelectionCancelledEventHandler()
    Public Delegate Sub SelectionNoticeEventHandler(message As String)
    Public Delegate Sub TargetSelectedEventHandler(target As AnalysisCondition)

    Private Class PreviewFace
        Public Nodes As Integer()
        Public Group As Integer
        Public Owner As Integer
        Public Depth As Double
        Public Value As Double
        Public Polygon As PointF()
        Public ContourNodes As Integer()
        Public NeutralShade As Integer = 16
    End Class

    ''' <summary>
    ''' Holds the two end nodes of an edge, the face that first owns it, and a second face that
    ''' stays -1 until one is set.
    ''' </summary>
    Private Class OriginalEdge
        Public A As Integer
        Public B As Integer
        Public FirstFace As Integer
        Public SecondFace As Integer = -1
        Public Feature As Boolean
        ''' <summary>
        ''' Returns the opposite end; any node other than A, including one not on the edge, yields
        ''' A.
        ''' </summary>
        Public Function Other(node As Integer) As Integer
            Return If(node = A, B, A)
        End Function
    End Class

    ''' <summary>
    ''' Relies on projected, meshData, camera and PlotBounds already being prepared for the current
    ''' view; forOutput only moves the legend.
    ''' </summary>
    Private Sub DrawConditions(g As Graphics, fore As Brush, lightBackground As Boolean, forOutput As Boolean)
        Dim width = PlotBounds.Width
        For i = 0 To conditions.Length - 1
            Dim condition = conditions(i)
            Dim faces = conditionFaces(i)
            Dim drawn As New HashSet(Of (Integer, Integer))()
            ' Limits sampling to about 500 faces per condition; for example, 1200 faces give
            ' Ceiling(2.4) = 3, so every third face is used.
            Dim stride = Math.Max(1, CInt(Math.Ceiling(faces.Length / 500.0)))
            Dim useArrow = condition.Kind = "traction" OrElse condition.Kind = "lineforce" OrElse
                condition.Kind = "totalforce" OrElse condition.Kind = "force" OrElse condition.Kind = "flux"
            Dim symbolColor = If(condition.Kind = "fixed", Color.LightGreen, If(useArrow, Color.Orange, Color.Cyan))
            If lightBackground Then symbolColor = If(condition.Kind = "fixed", Color.ForestGreen, If(useArrow, Color.DarkOrange, Color.Teal))
            Dim direction = AnalysisConditionSymbols.ProjectVector(condition.X, condition.Y,
                If(meshData.Dimension = 3, condition.Z, 0.0), meshData.Dimension, camera)
            Dim labeled = False
            For j = 0 To faces.Length - 1 Step stride
                ' Uses the first 2 nodes in 2D, 3 for tetrahedral meshes and 4 otherwise, and
                ' their projected average is the symbol anchor.
                Dim sample = faces(j).Nodes.Take(If(meshData.Dimension = 2, 2, If(meshData.UsesTetrahedra, 3, 4))).ToArray()
                Dim sy = New PointF(sample.Average(Function(n) projected(n).X), sample.Average(Function(n) projected(n).Y))
                ' Skips anchors more than 32 px beyond the plot's sides, or inside the 55 px top
                ' band or the 50 px bottom band.
                If sy.X < -32 OrElse sy.X > width + 32 OrElse sy.Y < 55 OrElse sy.Y > Height - 50 Then Continue For
                ' Allows one symbol per 38-pixel grid cell; for example, (100, 200) falls in cell
                ' (2, 5), and any later anchor in that cell is skipped.
                If Not drawn.Add((CInt(Math.Floor(sy.X / 38)), CInt(Math.Floor(sy.Y / 38)))) Then Continue For
                Select Case condition.Kind
                    Case "fixed"
                        AnalysisConditionSymbols.Fixture(g, sy, symbolColor)
                    Case "traction", "lineforce", "totalforce", "force"
                        AnalysisConditionSymbols.Arrow(g, sy, direction, symbolColor, 32)
                    Case "displacement"
                        ' A displacement whose projected direction is all zero is drawn as a
                        ' fixture, and any other displacement is drawn as an arrow.
                        If direction.All(Function(v) v = 0) Then AnalysisConditionSymbols.Fixture(g, sy, symbolColor) Else AnalysisConditionSymbols.Arrow(g, sy, direction, symbolColor, 32)
                    Case "temperature", "flux", "convection", "insulated"
                        Using pen As New Pen(symbolColor, 1.6F)
                            g.DrawRectangle(pen, sy.X - 4, sy.Y - 4, 8, 8)
                        End Using
                End Select
                ' Only the first symbol drawn for each condition gets a text label.
                If Not labeled Then
                    Dim text = AnalysisSelection.Label(condition) & " "
                    Select Case condition.Kind
                        Case "fixed" : text &= DialogText.Get("固定")
                        Case "traction" : text &= $"({condition.X:G4}, {condition.Y:G4}" & If(meshData.Dimension = 3, $", {condition.Z:G4}", "") & ") N/mm²"
                        Case "lineforce" : text &= $"({condition.X:G4}, {condition.Y:G4}, {condition.Z:G4}) N/mm"
                        Case "force" : text &= $"({condition.X:G4}, {condition.Y:G4}" & If(meshData.Dimension = 3, $", {condition.Z:G4}", "") & ") N"
                        Case "totalforce"
                            Dim k = condition.ForceDisplayFactor
                            ' The total force is divided by ForceDisplayFactor so the numbers
                            ' match the unit shown in ForceDisplayUnit.
                            text &= DialogText.Format("合計 ({0:G4}, {1:G4}", New Object() {condition.X / k, condition.Y / k}) & If(meshData.Dimension = 3, $", {condition.Z / k:G4}", "") & ") " & condition.ForceDisplayUnit
                        Case "displacement" : text &= $"u=({condition.X:G4}, {condition.Y:G4}" & If(meshData.Dimension = 3, $", {condition.Z:G4}", "") & ") mm"
                        Case "temperature" : text &= $"{condition.X:G4} ℃"
                        Case "flux" : text &= $"{condition.X * 1000000.0:G4} W/m²"
                        Case "convection" : text &= DialogText.Format("放熱 h={0:G4} W/m²K　周囲 {1:G4} ℃", New Object() {condition.X * 1000000.0, condition.Y})
                        Case "insulated" : text &= DialogText.Get("断熱")
                    End Select
                    Dim s = g.MeasureString(text, Font)
                    ' Keeps the label on screen by clamping it 2 px inside the plot width and
                    ' between y = 55 and Height - 65.
                    Dim location = New PointF(Math.Max(2.0F, Math.Min(width - s.Width - 2.0F, sy.X + 12)), Math.Max(55.0F, Math.Min(Height - 65, sy.Y - 23)))
                    Using background As New SolidBrush(Color.FromArgb(215, If(lightBackground, Color.White, BackColor))), c As New SolidBrush(symbolColor)
                        g.FillRectangle(background, location.X, location.Y, s.Width, s.Height)
                        g.DrawString(text, Font, c, location)
                    End Using
                    labeled = True
                End If
                ' Stops once 80 cells are used for this condition, which caps the symbols drawn
                ' per condition.
                If drawn.Count >= 80 Then Exit For
            Next
        Next
        ' The legend appears only when there are conditions, and it sits lower when the drawing is
        ' for output.
        If conditions.Length > 0 Then g.DrawString(DialogText.Get("緑：固定　橙：荷重　水色：指定値　記号は大きさ一定・裏面も表示"), Font, fore, 12, Height - If(forOutput, 28, 64))
    End Sub

End Class
