''' <summary>
''' Draws boundary-condition and orientation symbols onto a GDI+ Graphics surface. Fixture draws a
''' support triangle over a hatched ground line. Arrow draws a 3D direction projected by the camera,
''' and falls back to a circle mark when the direction points mostly into or out of the screen. Axes
''' uses Arrow to draw a small X/Y(/Z) triad near the bottom-right corner.
''' </summary>
Friend Module AnalysisConditionSymbols
    Public Function ProjectVector(x As Double, y As Double, z As Double, dimension As Integer, camera As AnalysisViewCamera) As Double()
        Dim projected = camera.Project(x, y, z, dimension)
        ' Arrow reads elements 0 and 1 as the screen direction and the sign of element 2 for the
        ' into/out-of-screen mark.
        Return {projected.x, projected.y, projected.z}
    End Function

    Public Sub Fixture(g As Graphics, point As PointF, color As Color)
        Using pen As New Pen(color, 1.6F)
            ' The triangle's apex sits at point, with its 12 px wide base 10 px below.
            g.DrawPolygon(pen, {point, New PointF(point.X - 6.0F, point.Y + 10.0F), New PointF(point.X + 6.0F, point.Y + 10.0F)})
            g.DrawLine(pen, point.X - 9.0F, point.Y + 13.0F, point.X + 9.0F, point.Y + 13.0F)
            ' Offsets -8, -4, 0, 4 and 8 give five hatch strokes, each slanting 3 px down and to
            ' the left.
            For offset = -8 To 8 Step 4
                g.DrawLine(pen, point.X + offset, point.Y + 13.0F, point.X + offset - 3.0F, point.Y + 16.0F)
            Next
        End Using
    End Sub

    Public Sub Arrow(g As Graphics, tip As PointF, vector As Double(), color As Color, Optional length As Single = 32.0F)
        Dim magnitude = Math.Sqrt(vector.Sum(Function(v) v * v))
        ' A zero, NaN or infinite vector draws nothing.
        If Not Double.IsFinite(magnitude) OrElse magnitude <= 0.0 Then Return
        Dim ux = vector(0) / magnitude
        Dim uy = vector(1) / magnitude
        Using pen As New Pen(color, 1.8F), brush As New SolidBrush(color)
            ' Below 0.12 the direction is treated as along the view axis; for example (0.1, 0,
            ' 0.995) gives 0.1 and draws a circle with a dot.
            If Math.Sqrt(ux * ux + uy * uy) < 0.12 Then
                g.DrawEllipse(pen, tip.X - 5.0F, tip.Y - 5.0F, 10.0F, 10.0F)
                If vector(2) > 0.0 Then
                    g.FillEllipse(brush, tip.X - 1.5F, tip.Y - 1.5F, 3.0F, 3.0F)
                Else
                    g.DrawLine(pen, tip.X - 3.0F, tip.Y - 3.0F, tip.X + 3.0F, tip.Y + 3.0F)
                    g.DrawLine(pen, tip.X - 3.0F, tip.Y + 3.0F, tip.X + 3.0F, tip.Y - 3.0F)
                End If
                Return
            End If
            ' Renormalizing the on-screen part keeps the shaft exactly length pixels long, however
            ' steeply the vector is tilted.
            Dim screenScale = Math.Sqrt(ux * ux + uy * uy)
            ux /= screenScale
            uy /= screenScale
            Dim tail = New PointF(CSng(tip.X - length * ux), CSng(tip.Y - length * uy))
            g.DrawLine(pen, tail, tip)
            ' The head reaches 8 px back from the tip and 3.5 px to each side along the
            ' perpendicular (-uy, ux).
            g.FillPolygon(brush, {
                              tip,
                              New PointF(CSng(tip.X - 8.0 * ux - 3.5 * uy), CSng(tip.Y - 8.0 * uy + 3.5 * ux)),
                              New PointF(CSng(tip.X - 8.0 * ux + 3.5 * uy), CSng(tip.Y - 8.0 * uy - 3.5 * ux))})
        End Using
    End Sub

    Public Sub Axes(g As Graphics,
                    font As Font,
                    width As Integer,
                    height As Integer,
                    dimension As Integer,
                    camera As AnalysisViewCamera,
                    Optional lightBackground As Boolean = False)
        ' The triad origin sits 46 px from the right edge and 80 px from the bottom.
        Dim origin = New PointF(CSng(width - 46), CSng(height - 80))
        ' Dimension 2 draws X and Y; dimension 3 also draws Z.
        For axis = 0 To dimension - 1
            Dim unit(2) As Double
            unit(axis) = 1.0
            Dim vector = ProjectVector(unit(0), unit(1), unit(2), dimension, camera)
            ' The tip lies 24 px along the projected unit vector, and Arrow's length is also 24,
            ' so an axis lying in the screen plane starts exactly at origin.
            Dim tip = New PointF(CSng(origin.X + 24.0 * vector(0)), CSng(origin.Y + 24.0 * vector(1)))
            Dim axisColor = {Color.Salmon, Color.LightGreen, Color.LightSkyBlue}(axis)
            ' Darker shades are used instead when the background is light.
            If lightBackground Then axisColor = {Color.Firebrick, Color.ForestGreen, Color.RoyalBlue}(axis)
            Arrow(g, tip, vector, axisColor, 24.0F)
            Using brush As New SolidBrush(axisColor)
                g.DrawString({"X", "Y", "Z"}(axis), font, brush, tip.X + 3.0F, tip.Y - 7.0F)
            End Using
        Next
    End Sub
End Module
