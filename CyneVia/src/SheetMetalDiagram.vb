' Draws fixed schematic diagrams with GDI+ that explain sheet-metal commands and their parameters.
' They stand in for a true-to-scale preview. DrawWithRipParameters (and Draw, which calls it)
' picks a drawer from the command, and several drawers are also public for direct use. Most
' drawers follow the same pattern: save the Graphics state, turn on anti-aliasing, fit a fixed
' design canvas 560 units wide into the target area with one scale factor, draw at hard-coded
' design coordinates, and restore the state in Finally. Every caption goes through the caller's
' text callback, which maps a key to display text. DimensionDrawing holds the Graphics, the
' callback and the active field key so it can draw the active dimension in orange.
Imports RalveLin

''' <summary>
''' 板金コマンドに対応する新規作図の断面説明図を描画します。絶対寸法の実描画プレビューの代替であり、選択寸法に応じて強調表示します。
''' </summary>
Friend NotInheritable Class SheetMetalDiagram

    ''' <summary>
    ''' 寸法比のない抽象表として、曲げテーブルを描画します。
    ''' </summary>
    Public Shared Sub DrawBendTable(g As Graphics, area As Rectangle, text As Func(Of String, String))
        ' Saves the caller's transform and smoothing mode. The Finally block restores them even if
        ' drawing throws, so the translate and scale set here never reach the caller's later
        ' painting.
        Dim gs = g.Save()
        Try
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' Uses one scale for both axes so the 560×210 design canvas keeps its proportions. For
            ' example, an area 280 wide and 210 high gives Min(0.5, 1.0) = 0.5, so the diagram
            ' occupies 280×105.
            Dim scale As Single = CSng(Math.Min(area.Width / 560.0, area.Height / 210.0))
            ' Centers the scaled canvas inside area, including its X/Y position. With the 280×210
            ' example, the X offset is area.X + 0 and the Y offset is area.Y + (210 − 105) / 2 =
            ' area.Y + 52.5.
            g.TranslateTransform(area.X + (area.Width - 560 * scale) / 2, area.Y + (area.Height - 210 * scale) / 2)
            ' The scale is applied after the translate, so every coordinate below is in design
            ' units and the offset itself is not scaled.
            g.ScaleTransform(scale, scale)

            Dim ink As Color = Color.FromArgb(35, 72, 113)
            Dim fill As Color = Color.FromArgb(192, 218, 237)
            Dim active As Color = Color.FromArgb(255, 202, 130)
            ' The stacked Using blocks dispose the GDI+ brushes, pens, cap and fonts in reverse
            ' order when drawing ends, including on an exception.
            Using inkBrush As New SolidBrush(ink), fillBrush As New SolidBrush(fill), activeBrush As New SolidBrush(active), pen As New Pen(ink, 1.4F)
            Using centerPen As New Pen(Color.FromArgb(199, 86, 12), 2.0F) With {.DashStyle = Drawing2D.DashStyle.Dash}
            Using dimensionPen As New Pen(ink, 1.0F)
            ' One arrow cap object is shared by the dimension pen. It is attached as an end cap
            ' and later as a start cap, so the pen's cap state changes as drawing proceeds.
            Using arrow As New Drawing2D.AdjustableArrowCap(3, 4)
            Using note As New Font("Yu Gothic UI", 12, FontStyle.Regular, GraphicsUnit.Pixel)
            Using noteBold As New Font("Yu Gothic UI", 13, FontStyle.Bold, GraphicsUnit.Pixel)
                ' The folded view uses the left part of the canvas. The flat view starts at x =
                ' 304.
                g.DrawString(text("TableFolded"), noteBold, inkBrush, 12, 6)
                g.DrawString(text("TableFlat"), noteBold, inkBrush, 304, 6)

                ' The horizontal leg runs from x 35 to 125 with thickness 12 (y 128–140). The
                ' vertical leg spans x 165–177 and y 42–88, so it is also 12 thick.
                g.FillRectangle(fillBrush, 35, 128, 90, 12)
                g.DrawRectangle(pen, 35, 128, 90, 12)
                g.FillRectangle(fillBrush, 165, 42, 12, 46)
                g.DrawRectangle(pen, 165, 42, 12, 46)
                ' Both arcs share the center (125, 88). The inner arc has radius 40 and runs from
                ' (125,128) to (165,88). After a line across the leg end to (177,88), the outer
                ' arc of radius 52 returns to (125,140). CloseFigure then joins back to the start.
                ' The 12-unit ring matches the leg thickness.
                Using corner As New Drawing2D.GraphicsPath
                    corner.AddArc(85, 48, 80, 80, 90, -90)
                    corner.AddLine(165, 88, 177, 88)
                    corner.AddArc(73, 36, 104, 104, 0, 90)
                    corner.CloseFigure()
                    g.FillPath(activeBrush, corner)
                    g.DrawPath(pen, corner)
                End Using
                ' A dashed arc around the same center (125, 88) with radius 45, between the inner
                ' radius 40 and outer radius 52. It depicts a line inside the thickness of the
                ' bend.
                g.DrawArc(centerPen, 80, 43, 90, 90, 0, 90)
                g.DrawString("L1", noteBold, inkBrush, 69, 161)
                g.DrawString("L2", noteBold, inkBrush, 207, 51)
                ' Only the end cap is set, so the R leader has a single arrowhead.
                dimensionPen.CustomEndCap = arrow
                ' Runs from the arc center at 45° for about 38 units, stopping just inside the
                ' inner surface at radius 40.
                g.DrawLine(dimensionPen, 125, 88, 152, 115)
                g.DrawString("R", noteBold, inkBrush, 113, 79)
                ' A small 90° arc of radius 20 about the bend center marks the bend angle.
                g.DrawArc(pen, 105, 68, 40, 40, 0, 90)
                g.DrawString("90°", note, inkBrush, 89, 109)
                g.DrawLine(pen, 125, 88, 149, 88)
                g.DrawLine(pen, 125, 88, 125, 112)
                ' Adding the start cap now gives every following dimension line an arrowhead at
                ' both ends, until the start cap is reset below.
                dimensionPen.CustomStartCap = arrow
                ' L1 spans the flat leg (x 35–125), L2 spans the vertical leg (y 42–88), and the t
                ' dimension spans y 128–140, which is exactly the 12-unit thickness.
                g.DrawLine(dimensionPen, 35, 156, 125, 156)
                g.DrawLine(dimensionPen, 198, 42, 198, 88)
                g.DrawLine(dimensionPen, 22, 128, 22, 140)
                g.DrawString("t", noteBold, inkBrush, 11, 107)

                ' Assigning a standard LineCap replaces the custom start cap, so the unfold arrow
                ' that follows has an arrowhead only at its end.
                dimensionPen.StartCap = Drawing2D.LineCap.Flat
                g.DrawLine(dimensionPen, 222, 102, 275, 102)
                g.DrawString(text("TableUnfold"), note, inkBrush, 228, 77)
                ' The flat strip is drawn as three adjacent boxes: L1 90 wide, the bend allowance
                ' 66 wide (highlighted), and L2 69 wide. They run from x 307 to 532. The widths
                ' are illustrative, not proportional to the folded view.
                g.FillRectangle(fillBrush, 307, 93, 90, 16)
                g.DrawRectangle(pen, 307, 93, 90, 16)
                g.FillRectangle(activeBrush, 397, 93, 66, 16)
                g.DrawRectangle(pen, 397, 93, 66, 16)
                g.FillRectangle(fillBrush, 463, 93, 69, 16)
                g.DrawRectangle(pen, 463, 93, 69, 16)
                g.DrawString("L1", noteBold, inkBrush, 344, 69)
                g.DrawString("BA", noteBold, inkBrush, 419, 69)
                g.DrawString("L2", noteBold, inkBrush, 486, 69)
                ' Restores the start arrow that the flat reset removed, so the BA dimension is
                ' double-headed.
                dimensionPen.CustomStartCap = arrow
                g.DrawLine(dimensionPen, 397, 126, 463, 126)
                ' This literal is drawn directly and is not passed through the text callback.
                g.DrawString("Allowance = BA", noteBold, inkBrush, 370, 138)
                g.DrawString(text("TableLength"), note, inkBrush, 304, 163)
                g.DrawString(text("TableLegend"), note, inkBrush, 12, 185)
            End Using
            End Using
            End Using
            End Using
            End Using
            End Using
        Finally
            g.Restore(gs)
        End Try
    End Sub

    ''' <summary>
    ''' 抽象的なコーナー断面とピックの関係説明図を描画します。
    ''' kindが1のときは留め、それ以外は突き合わせです。
    ''' </summary>
    Public Shared Sub DrawCorner(g As Graphics, area As Rectangle, text As Func(Of String, String), kind As Integer)
        Dim gs = g.Save()
        Try
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' Same fit-and-center scheme as the other diagrams, but on a 560×270 design canvas,
            ' which leaves room for two wrapped caption blocks.
            Dim scale As Single = CSng(Math.Min(area.Width / 560.0, area.Height / 270.0))
            g.TranslateTransform(area.X + (area.Width - 560 * scale) / 2, area.Y + (area.Height - 270 * scale) / 2)
            g.ScaleTransform(scale, scale)

            Dim ink As Color = Color.FromArgb(35, 72, 113)
            Dim fill As Color = Color.FromArgb(192, 218, 237)
            Dim active As Color = Color.FromArgb(255, 202, 130)
            Using inkBrush As New SolidBrush(ink), fillBrush As New SolidBrush(fill), activeBrush As New SolidBrush(active), pen As New Pen(ink, 1.5F)
            Using auxiliaryPen As New Pen(Color.SlateGray, 1.0F) With {.DashStyle = Drawing2D.DashStyle.Dash}
            Using dimensionPen As New Pen(Color.FromArgb(199, 86, 12), 1.5F)
            Using arrow As New Drawing2D.AdjustableArrowCap(3, 4)
            Using note As New Font("Yu Gothic UI", 12, FontStyle.Regular, GraphicsUnit.Pixel)
            Using noteBold As New Font("Yu Gothic UI", 13, FontStyle.Bold, GraphicsUnit.Pixel)
                ' Only kind = 1 selects the miter drawing. Any other value, including 0 or
                ' negative numbers, takes the butt-joint branch.
                Dim rounded As Boolean = kind = 1
                g.DrawString(text(If(rounded, "CornerMiterTitle", "CornerButtTitle")), noteBold, inkBrush, 12, 5)
                ' Passing a RectangleF makes DrawString wrap the caption within 235×34 units
                ' instead of running it across the top view.
                g.DrawString(text(If(rounded, "CornerMiterPick", "CornerButtPick")), note, inkBrush,
                    New RectangleF(12, 29, 235, 34))
                g.DrawString(text("CornerTopView"), note, inkBrush, 263, 29)

                ' The three faces of an oblique box share vertices: the top face's far corner
                ' (117,112) is also a corner of the front and side walls. This keeps the faces
                ' joined edge to edge.
                Dim top() As PointF = {New PointF(24, 150), New PointF(123, 183), New PointF(216, 145), New PointF(117, 112)}
                Dim front() As PointF = {New PointF(24, 150), New PointF(117, 112), New PointF(117, 63), New PointF(24, 101)}
                Dim side() As PointF = {New PointF(117, 112), New PointF(216, 145), New PointF(216, 96), New PointF(117, 63)}
                g.FillPolygon(fillBrush, top)
                g.DrawPolygon(pen, top)
                ' In butt mode the whole front and side walls are highlighted. In miter mode they
                ' stay plain, and the narrow pick strips drawn below carry the highlight.
                g.FillPolygon(If(rounded, fillBrush, activeBrush), front)
                g.DrawPolygon(pen, front)
                g.FillPolygon(If(rounded, fillBrush, activeBrush), side)
                g.DrawPolygon(pen, side)

                If rounded Then
                    ' The pick strips run along the top edges of each wall. They stop 3 units
                    ' either side of the shared edge at x = 117 (at 114 and 120), so the two
                    ' strips appear as separate selections.
                    Dim frontPick() As PointF = {New PointF(24, 101), New PointF(114, 64), New PointF(114, 82), New PointF(47, 109)}
                    Dim sidePick() As PointF = {New PointF(120, 64), New PointF(216, 96), New PointF(193, 105), New PointF(120, 82)}
                    g.FillPolygon(activeBrush, frontPick)
                    g.DrawPolygon(pen, frontPick)
                    g.FillPolygon(activeBrush, sidePick)
                    g.DrawPolygon(pen, sidePick)
                    g.DrawString("A", noteBold, inkBrush, 70, 79)
                    g.DrawString("B", noteBold, inkBrush, 157, 77)
                Else
                    g.DrawString("A", noteBold, inkBrush, 66, 111)
                    g.DrawString("B", noteBold, inkBrush, 158, 109)
                End If
                g.DrawString(text("CornerBefore"), note, inkBrush, 275, 62)
                g.DrawString(text("CornerAfter"), note, inkBrush, 420, 62)

                ' Two top-view panels: i = 0 is the before state at x = 268, and i = 1 is the
                ' after state at 268 + 145 = 413.
                For i As Integer = 0 To 1
                    Dim x As Single = 268 + i * 145
                    Dim y As Single = 85
                    If rounded Then
                        ' The corner offset moves the 45° cut ends apart: 2 in the before panel
                        ' and 12 in the after panel, which shows the miter gap opening.
                        Dim corner As Single = If(i = 0, 2, 12)
                        ' Traced for i = 1: the body's cut edge runs from (x+27, y+12) to (x+49,
                        ' y+34), and the wall's cut edge runs from (x+15, y+24) to (x+37, y+46).
                        ' Both have slope 1:1, so they are parallel with a gap between them.
                        Dim body() As PointF = {New PointF(x + 15 + corner, y + 12), New PointF(x + 100, y + 12),
                            New PointF(x + 100, y + 34), New PointF(x + 37 + corner, y + 34)}
                        Dim wall() As PointF = {New PointF(x + 15, y + 12 + corner), New PointF(x + 37, y + 34 + corner),
                            New PointF(x + 37, y + 94), New PointF(x + 15, y + 94)}
                        g.FillPolygon(activeBrush, body)
                        g.DrawPolygon(pen, body)
                        g.FillPolygon(fillBrush, wall)
                        g.DrawPolygon(pen, wall)
                        If i = 1 Then
                            ' Both caps are set here, so the gap dimension has two arrowheads.
                            ' These caps stay on the pen after the loop.
                            dimensionPen.CustomStartCap = arrow
                            dimensionPen.CustomEndCap = arrow
                            ' The direction (−14, +14) is perpendicular to the 45° cut edges, so
                            ' the arrow measures the gap across the miter.
                            g.DrawLine(dimensionPen, x + 41, y + 24, x + 27, y + 38)
                            g.DrawLine(pen, x + 34, y + 31, x + 63, y + 62)
                            g.DrawString("g", noteBold, inkBrush, x + 65, y + 57)
                            g.DrawString("45°", note, inkBrush, x + 55, y + 79)
                        End If
                    Else
                        ' In the after panel both members are shortened by the same 16 units. The
                        ' wall loses 16 at its lower end and the base starts 16 further right.
                        ' Each shortening is labeled g/2.
                        Dim gap As Single = If(i = 0, 0, 16)
                        If i = 1 Then
                            ' Dashed outlines show each member's full original extent behind its
                            ' shortened shape.
                            g.DrawRectangle(auxiliaryPen, x + 10, y + 12, 14, 72)
                            g.DrawRectangle(auxiliaryPen, x + 24, y + 70, 76, 14)
                        End If
                        g.FillRectangle(activeBrush, x + 10, y + 12, 14, 72 - gap)
                        g.DrawRectangle(pen, x + 10, y + 12, 14, 72 - gap)
                        g.FillRectangle(fillBrush, x + 24 + gap, y + 70, 76 - gap, 14)
                        g.DrawRectangle(pen, x + 24 + gap, y + 70, 76 - gap, 14)
                        If i = 1 Then
                            dimensionPen.CustomStartCap = arrow
                            dimensionPen.CustomEndCap = arrow
                            ' The vertical dimension runs from y+68 to y+84, which spans 16 units:
                            ' the amount the wall was shortened.
                            g.DrawLine(dimensionPen, x + 2, y + 68, x + 2, y + 84)
                            g.DrawString("g/2", note, inkBrush, x - 14, y + 45)
                            g.DrawLine(dimensionPen, x + 24, y + 98, x + 40, y + 98)
                            g.DrawString("g/2", note, inkBrush, x + 49, y + 90)
                        End If
                    End If
                Next

                ' Resets the start cap that the loop may have left as an arrow, so the arrow
                ' between the panels is single-headed.
                dimensionPen.StartCap = Drawing2D.LineCap.Flat
                dimensionPen.CustomEndCap = arrow
                g.DrawLine(dimensionPen, 378, 132, 401, 132)
                g.DrawString(text("CornerPickLegend"), note, inkBrush, 12, 207)
                ' The gap explanation is wrapped in a 536×34 rectangle so long translations break
                ' onto a second line.
                g.DrawString(text(If(rounded, "CornerMiterGap", "CornerButtGap")), note, inkBrush,
                    New RectangleF(12, 230, 536, 34))
            End Using
            End Using
            End Using
            End Using
            End Using
            End Using
        Finally
            g.Restore(gs)
        End Try
    End Sub

    ''' <summary>
    ''' 断面が単純で操作体系の差が本質的でない特殊形状を描画します。
    ''' </summary>
    Public Shared Sub DrawLoft(g As Graphics, area As Rectangle, text As Func(Of String, String), kind As Integer, Optional smooth As Boolean = False)
        Dim gs = g.Save()
        Try
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' The design canvas here is 560×156.
            Dim scale As Single = CSng(Math.Min(area.Width / 560.0, area.Height / 156.0))
            g.TranslateTransform((area.Width - 560 * scale) / 2, (area.Height - 156 * scale) / 2)
            g.ScaleTransform(scale, scale)

            Using path As New Pen(Color.SteelBlue, 2.0F), dashed As New Pen(Color.DarkOrange, 1.0F)
            Using note As New SolidBrush(Color.FromArgb(35, 72, 113))
            Using font As New Font("Yu Gothic UI", 11, FontStyle.Regular, GraphicsUnit.Pixel)
                ' kind 4 draws a separate two-profile picture and skips the rest of the method.
                If kind = 4 Then
                    g.DrawString(text("LoftProfilesSection"), font, note, 14, 4)
                    g.DrawPolygon(path, {New PointF(50, 99), New PointF(230, 99), New PointF(265, 129), New PointF(85, 129)})
                    g.DrawPolygon(path, {New PointF(95, 45), New PointF(275, 45), New PointF(310, 75), New PointF(130, 75)})
                    g.DrawString(text("LoftProfile1"), font, note, 96, 109)
                    g.DrawString(text("LoftProfile2"), font, note, 143, 55)
                    g.DrawString(text("LoftProfilesAligned"), font, note, New RectangleF(337, 48, 203, 100))
                    ' Exit Try leaves the nested Using blocks, so the pens, brush and font are
                    ' disposed, and then the Finally block still restores the Graphics state.
                    Exit Try
                End If
                ' Picks the title in this order. kind 3 with smooth gives the rounded
                ' rectangle-to-rectangle title. kind 2 with smooth gives the rounded loft title.
                ' Any other smooth case, such as kind 1, gives the smooth loft title. Everything
                ' else gives the plain loft title.
                g.DrawString(text(If(kind = 3 AndAlso smooth, "RoundedRectRectSection", If(kind = 2 AndAlso smooth, "RoundedLoftSection", If(smooth, "SmoothLoftSection", "LoftSection")))), font, note, 14, 4)
                ' Bottom profile: kind 1 draws an ellipse. kind 2 or higher with smooth draws a
                ' rounded quadrilateral. All other cases, including kind 0, draw a sharp
                ' quadrilateral.
                If kind = 1 Then
                    g.DrawEllipse(path, 48, 105, 172, 30)
                Else
                    If kind >= 2 AndAlso smooth Then
                        Using body As New Drawing2D.GraphicsPath
                            ' The rounded quadrilateral alternates straight edges with Bezier
                            ' corners. Each Bezier starts where the previous line ends, so the
                            ' outline stays continuous.
                            body.AddLine(58, 110, 159, 95)
                            body.AddBezier(159, 95, 168, 94, 173, 96, 181, 99)
                            body.AddLine(181, 99, 211, 110)
                            body.AddBezier(211, 110, 223, 114, 219, 117, 210, 119)
                            body.AddLine(210, 119, 110, 135)
                            body.AddBezier(110, 135, 101, 137, 96, 135, 88, 132)
                            body.AddLine(88, 132, 58, 120)
                            body.AddBezier(58, 120, 46, 116, 47, 112, 58, 110)
                            body.CloseFigure()
                            g.DrawPath(path, body)
                        End Using
                        g.DrawString("R", font, note, 88, 137)
                    Else
                        g.DrawPolygon(path, {New PointF(48, 113), New PointF(100, 135), New PointF(220, 113), New PointF(168, 95)})
                    End If
                End If
                ' Top profile: only kind 3 gets a quadrilateral (rounded when smooth). Every other
                ' kind gets an ellipse on top.
                If kind = 3 AndAlso smooth Then
                    Using body As New Drawing2D.GraphicsPath
                        body.AddLine(119, 41, 172, 33)
                        body.AddBezier(172, 33, 178, 32, 180, 33, 185, 35)
                        body.AddLine(185, 35, 201, 40)
                        body.AddBezier(201, 40, 208, 42, 208, 44, 201, 45)
                        body.AddLine(201, 45, 148, 53)
                        body.AddBezier(148, 53, 143, 54, 140, 53, 136, 52)
                        body.AddLine(136, 52, 119, 46)
                        body.AddBezier(119, 46, 112, 44, 112, 42, 119, 41)
                        body.CloseFigure()
                        g.DrawPath(path, body)
                    End Using
                    g.DrawString("R", font, note, 181, 20)
                Else
                    If kind = 3 Then
                        g.DrawPolygon(path, {New PointF(114, 43), New PointF(143, 54), New PointF(207, 43), New PointF(178, 32)})
                    Else
                        g.DrawEllipse(path, 114, 32, 93, 22)
                    End If
                End If
                ' These silhouette lines join the bottom profile's extreme points (x 48 and 220 at
                ' y 113) to the top profile's extreme points (x 114 and 207 at y 43). The ellipses
                ' and quadrilaterals share those extremes, so the lines meet every variant.
                g.DrawLine(path, 48, 113, 114, 43)
                g.DrawLine(path, 220, 113, 207, 43)
                ' Dashed diagonals show the flat facets that divide the sides. They are drawn only
                ' in the non-smooth case.
                If Not smooth Then
                    g.DrawLine(dashed, 100, 135, 143, 54)
                    g.DrawLine(dashed, 100, 135, 207, 43)
                End If
                g.DrawString("H", font, note, 55, 66)
                g.DrawString("ΔX / ΔY", font, note, 218, 38)
                ' The right-hand panel shows the developed flat shape: two Bezier edges for a
                ' smooth loft, or a faceted strip for a plain one.
                If smooth Then
                    g.DrawBezier(path, New Point(305, 47), New Point(355, 20), New Point(470, 15), New Point(522, 65))
                    g.DrawBezier(path, New Point(322, 113), New Point(378, 63), New Point(456, 55), New Point(494, 119))
                    g.DrawLine(path, 305, 47, 322, 113)
                    g.DrawLine(path, 522, 65, 494, 119)
                    g.DrawString(text("SmoothLoftOutline"), font, note, 295, 132)
                Else
                    Dim p0 As New PointF(318, 47), p1 As New PointF(350, 113), p2 As New PointF(392, 34)
                    Dim p3 As New PointF(431, 110), p4 As New PointF(464, 34), p5 As New PointF(515, 111)
                    ' Vertex order: p0, p2 and p4 along the top, then p5, p3 and p1 back along the
                    ' bottom, which traces the outline. The dashed lines below zigzag between the
                    ' top and bottom points, splitting it into triangles.
                    g.DrawPolygon(path, {p0, p2, p4, p5, p3, p1})
                    g.DrawLine(dashed, p0, p1)
                    g.DrawLine(dashed, p1, p2)
                    g.DrawLine(dashed, p2, p3)
                    g.DrawLine(dashed, p3, p4)
                    g.DrawLine(dashed, p4, p5)
                    g.DrawString(text("LoftGuide"), font, note, 295, 132)
                End If
            End Using
            End Using
            End Using
        Finally
            g.Restore(gs)
        End Try
    End Sub

    ''' <summary>
    ''' 箱断面を展開して足掛けの変化を説明する図を描画します。
    ''' </summary>
    Public Shared Sub DrawBoxConversion(g As Graphics, area As Rectangle, text As Func(Of String, String))
        Dim gs = g.Save()
        Try
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' The design canvas here is 560×156.
            Dim scale As Single = CSng(Math.Min(area.Width / 560.0, area.Height / 156.0))
            g.TranslateTransform((area.Width - 560 * scale) / 2, (area.Height - 156 * scale) / 2)
            g.ScaleTransform(scale, scale)

            Dim blue As Color = Color.FromArgb(35, 72, 113)
            Using ink As New SolidBrush(blue), fill As New SolidBrush(Color.FromArgb(190, 215, 239)), accent As New SolidBrush(Color.FromArgb(255, 212, 154))
            Using thin As New Pen(blue, 1.3F), emphasis As New Pen(Color.DarkOrange, 3.0F), center As New Pen(Color.White, 3.0F)
            Using dimensionPen As New Pen(blue, 1.0F)
            Using arrow As New Drawing2D.AdjustableArrowCap(3, 4)
            Using note As New Font("Yu Gothic UI", 11, FontStyle.Regular, GraphicsUnit.Pixel)
                g.DrawString(text("BoxFolded"), note, ink, 14, 3)
                g.DrawString(text("BoxFlat"), note, ink, 302, 3)

                ' The top face is filled after the walls and outlined with the thick emphasis pen,
                ' so it reads as the selected bottom face.
                Dim top() As PointF = {New PointF(44, 92), New PointF(136, 119), New PointF(220, 86), New PointF(127, 61)}
                Dim front() As PointF = {New PointF(44, 92), New PointF(127, 61), New PointF(127, 27), New PointF(44, 58)}
                Dim side() As PointF = {New PointF(127, 61), New PointF(220, 86), New PointF(220, 52), New PointF(127, 27)}
                g.FillPolygon(fill, front)
                g.DrawPolygon(thin, front)
                g.FillPolygon(fill, side)
                g.DrawPolygon(thin, side)
                g.FillPolygon(accent, top)
                g.DrawPolygon(emphasis, top)
                g.DrawLine(center, 127, 28, 127, 59)
                ' Redraws the upper outline of the two wall faces in the thin pen.
                g.DrawLines(thin, {New PointF(44, 92), New PointF(44, 58), New PointF(136, 85), New PointF(220, 52), New PointF(220, 86)})
                g.DrawLine(thin, 134, 87, 134, 117)
                g.DrawLine(thin, 139, 87, 139, 117)
                g.DrawString("g", note, ink, 143, 103)
                g.DrawString("R", note, ink, 195, 94)
                g.DrawString(text("BoxBottom"), note, ink, 98, 80)

                dimensionPen.CustomEndCap = arrow
                g.DrawLine(dimensionPen, 251, 78, 288, 78)
                ' In the flat pattern the bottom is 104×36, and the four tabs around it are each
                ' set 5 units away. For example, the top tab ends at 25 + 31 = 56, and the bottom
                ' starts at 61.
                g.FillRectangle(accent, 370, 61, 104, 36)
                g.DrawRectangle(thin, 370, 61, 104, 36)
                ' The tab rectangles are listed in the order above, below, left and right of the
                ' bottom.
                Dim tabs() As Rectangle = {New Rectangle(370, 25, 104, 31), New Rectangle(370, 102, 104, 29),
                    New Rectangle(329, 61, 36, 36), New Rectangle(479, 61, 36, 36)}
                For Each tab As Rectangle In tabs
                    g.FillRectangle(fill, tab)
                    g.DrawRectangle(thin, tab)
                Next
                ' The emphasis lines sit inside the 5-unit gaps (y 58 and 100, x 368 and 477).
                ' They mark where each tab folds against the bottom.
                g.DrawLine(emphasis, 370, 58, 474, 58)
                g.DrawLine(emphasis, 370, 100, 474, 100)
                g.DrawLine(emphasis, 368, 61, 368, 97)
                g.DrawLine(emphasis, 477, 61, 477, 97)
                g.DrawString(text("BoxBottom"), note, ink, 403, 72)
                g.DrawString(text("BoxLegend"), note, ink, 14, 139)
            End Using
            End Using
            End Using
            End Using
            End Using
        Finally
            g.Restore(gs)
        End Try
    End Sub

    ''' <summary>
    ''' 板金コマンドに対応する新規作図の断面説明図を描画します。絶対寸法の実描画プレビューの代替であり、選択寸法に応じて強調表示します。
    ''' </summary>
    Public Shared Sub Draw(g As Graphics, area As Rectangle, command As Actions.SheetMetalCommand, text As Func(Of String, String), reliefType As Integer, activeField As String, Optional thicknessSide As Integer = 0)
        ' Uses rip type 0 and gap side 2 by default. Rip commands drawn through this entry point
        ' get the corner-edge picture, with the gap split between both legs.
        DrawWithRipParameters(g, area, command, text, reliefType, activeField, thicknessSide, 0, 2)
    End Sub

    ''' <summary>
    ''' 切れ込みの種類と隙間側を指定して、板金コマンドの説明図を描画します。
    ''' </summary>
    Public Shared Sub DrawWithRipParameters(g As Graphics, area As Rectangle, command As Actions.SheetMetalCommand, text As Func(Of String, String), reliefType As Integer, activeField As String, thicknessSide As Integer, ripType As Integer, gapSide As Integer)
        ' The checks run in order and each dedicated drawer returns at once. Only commands none of
        ' them claims reach the Select Case below.
        If command = Actions.SheetMetalCommand.CreateBead OrElse command = Actions.SheetMetalCommand.CreateChannel OrElse command = Actions.SheetMetalCommand.CreateDelta OrElse command = Actions.SheetMetalCommand.CreateRoll Then
            DrawProfile(g, area, command, text)
            Return
        End If
        If command = Actions.SheetMetalCommand.Forming Then
            DrawForming(g, area, text)
            Return
        End If
        If command = Actions.SheetMetalCommand.Rip Then
            DrawRip(g, area, text, ripType, gapSide)
            Return
        End If

        If command = Actions.SheetMetalCommand.EditBend Then
            DrawEditBend(g, area, text)
            Return
        End If
        If command = Actions.SheetMetalCommand.LineBend Then
            DrawLineBend(g, area, text)
            Return
        End If
        If command = Actions.SheetMetalCommand.FlangeRange Then
            ' The thicknessSide argument is passed as the flange extent, and the end shape is
            ' fixed at 0.
            DrawFlangeRange(g, area, text, thicknessSide, 0)
            Return
        End If
        ' For a base plate, thicknessSide selects which side of the profile the thickness goes on.
        If command = Actions.SheetMetalCommand.BasePlate Then
            DrawBasePlate(g, area, text, thicknessSide)
            Return
        End If
        If command = Actions.SheetMetalCommand.Recognition Then
            DrawRecognition(g, area, text)
            Return
        End If

        ' Section and ReliefRange are drawn with DimensionDrawing on a 560×278 canvas. Every other
        ' remaining command falls to the simplified DrawOperation sketch.
        Select Case command
            Case Actions.SheetMetalCommand.Section, Actions.SheetMetalCommand.ReliefRange
                ' Save/Restore brackets only this branch. The dedicated drawers above manage their
                ' own state.
                Dim gs = g.Save()
                Try
                    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    ' The 278-unit height fits the section drawing, the rule at y 146 and the
                    ' relief drawing below it.
                    Dim scale As Single = CSng(Math.Min(area.Width / 560.0, area.Height / 278.0))
                    g.TranslateTransform((area.Width - 560 * scale) / 2, (area.Height - 278 * scale) / 2)
                    g.ScaleTransform(scale, scale)
                    ' The helper draws through the already transformed g. Its Using disposes only
                    ' the helper's own fonts and brush.
                    Using diagram As New DimensionDrawing(g, text, activeField)
                        If command = Actions.SheetMetalCommand.Section Then
                            diagram.Section()
                            ' The relief block starts at y 151, just below the rule at y 146 that
                            ' the section drawing adds.
                            diagram.Relief(151, reliefType)
                        Else
                            ' With no section drawing, the relief moves up to y 46. The notes go
                            ' above it (y 12) and below it (y 183 and 211).
                            diagram.Note("SelectBendEnd", 18, 12)
                            diagram.Relief(46, reliefType)
                            diagram.Note("ReliefDepthBoth", 18, 183)
                            diagram.Note("NoNumericPreview", 18, 211)
                        End If
                    End Using
                Finally
                    g.Restore(gs)
                End Try
            Case Else
                ' The legend caption is looked up here and passed as a plain string, because
                ' inside DrawOperation the name text refers to a brush.
                DrawOperation(g, area, command, text("Legend"))
        End Select
    End Sub


    ''' <summary>
    ''' ビード・ロール・チャンネル・段曲げの断面と主要寸法を描画します。
    ''' </summary>
    Private Shared Sub DrawProfile(g As Graphics, area As Rectangle, command As Actions.SheetMetalCommand, text As Func(Of String, String))
        Dim gs = g.Save()
        Try
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim scale As Single = CSng(Math.Min(area.Width / 560.0, area.Height / 156.0))
            g.TranslateTransform((area.Width - 560 * scale) / 2, (area.Height - 156 * scale) / 2)
            g.ScaleTransform(scale, scale)
            ' Pens 6 units wide draw the sheet as a thick line, and the orange pen marks the
            ' bends.
            Using path As New Pen(Color.SteelBlue, 6.0F), jog As New Pen(Color.DarkOrange, 6.0F),
                dimension As New Pen(Color.FromArgb(35, 72, 113), 1.0F), note As New SolidBrush(Color.FromArgb(35, 72, 113)),
                font As New Font("Yu Gothic UI", 11, FontStyle.Regular, GraphicsUnit.Pixel)
                ' Only CreateRoll gets its own title. Bead, channel and delta share the profile
                ' title.
                g.DrawString(text(If(command = Actions.SheetMetalCommand.CreateRoll, "RollSection", "ProfileSection")), font, note, 14, 5)
                If command = Actions.SheetMetalCommand.CreateBead Then
                    g.DrawLine(path, 40, 108, 225, 108)
                    ' The arc's box is centered at (227, 81) with radius 27. It runs from the top
                    ' (227,54) through the right to the bottom (227,108), joining the two straight
                    ' runs. The 54-unit spacing is the arc's diameter, which matches the R = g / 2
                    ' label.
                    g.DrawArc(jog, 200, 54, 54, 54, -90, 180)
                    g.DrawLine(path, 225, 54, 105, 54)
                    g.DrawLine(dimension, 100, 64, 100, 98)
                    g.DrawString("g", font, note, 80, 73)
                    g.DrawString("L", font, note, 155, 33)
                    g.DrawString("180°", font, note, 276, 72)
                    g.DrawString("R = g / 2", font, note, 345, 72)
                ElseIf command = Actions.SheetMetalCommand.CreateRoll Then
                    ' A trapezoid profile with a vertical center line at x = 136.
                    g.DrawLines(path, {New PointF(55, 124), New PointF(94, 39), New PointF(179, 39), New PointF(216, 124)})
                    g.DrawLine(dimension, 136, 23, 136, 130)
                    g.DrawString("R1", font, note, 178, 128)
                    g.DrawString("R2", font, note, 149, 25)
                    g.DrawString("H", font, note, 40, 67)
                    ' Two arcs with their ends joined by short lines show the thickness band,
                    ' labeled K · t.
                    g.DrawArc(dimension, 300, 20, 185, 110, 10, 160)
                    g.DrawArc(dimension, 335, 52, 115, 46, 10, 160)
                    g.DrawLine(dimension, 301, 85, 336, 79)
                    g.DrawLine(dimension, 484, 85, 449, 79)
                    g.DrawString("K · t", font, note, 381, 118)
                Else
                    Dim points() As PointF
                    ' The channel profile has four points, which gives two interior bends. The
                    ' other profile has six points, which gives four.
                    points = If(command = Actions.SheetMetalCommand.CreateChannel,
                        {New PointF(38, 116), New PointF(139, 116), New PointF(174, 48), New PointF(296, 48)},
                        {New PointF(38, 116), New PointF(135, 116), New PointF(170, 55), New PointF(262, 55), New PointF(310, 104), New PointF(420, 104)})
                    g.DrawLines(path, points)
                    ' Only interior points get a bend circle. The first and last points are free
                    ' ends.
                    For i As Integer = 1 To points.Length - 2
                        g.DrawEllipse(jog, points(i).X - 3, points(i).Y - 3, 6, 6)
                    Next
                    g.DrawString("R", font, note, 139, 86)
                    g.DrawString("L", font, note, 215, 29)
                    g.DrawLine(dimension, 323, 53, 323, 111)
                    g.DrawString("H", font, note, 330, 74)
                    If command = Actions.SheetMetalCommand.CreateDelta Then
                        g.DrawString("+θ / −θ", font, note, 438, 66)
                    End If
                End If
            End Using
        Finally
            g.Restore(gs)
        End Try
    End Sub

    ''' <summary>
    ''' ドロー断面と、開口外形が四角または直径で与えられることを説明します。
    ''' </summary>
    Public Shared Sub DrawDraw(g As Graphics, area As Rectangle, text As Func(Of String, String), rectangular As Boolean)
        Dim gs = g.Save()
        Try
            ' Unlike most drawers, the transform is set before the smoothing mode. The order does
            ' not matter because both are restored together.
            Dim scale As Single = CSng(Math.Min(area.Width / 560.0, area.Height / 156.0))
            g.TranslateTransform((area.Width - 560 * scale) / 2, (area.Height - 156 * scale) / 2)
            g.ScaleTransform(scale, scale)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using ink As New SolidBrush(Color.FromArgb(35, 72, 113))
            Using path As New Pen(Color.SteelBlue, 7.0F), dimension As New Pen(Color.DarkOrange, 1.5F)
            Using font As New Font("Yu Gothic UI", 11, FontStyle.Regular, GraphicsUnit.Pixel)
            ' Both GraphicsPath objects are created up front. The opening path is used only in the
            ' rectangular case but is disposed either way.
            Using section As New Drawing2D.GraphicsPath
            Using opening As New Drawing2D.GraphicsPath
                g.DrawString(text("DrawSection"), font, ink, 15, 4)
                ' The section runs flange, Bezier corner, wall, Bezier corner, bottom, and back up
                ' the mirror side. It starts and ends at y = 38, so the H dimension spans y
                ' 38–115.
                section.AddLine(20, 38, 50, 38)
                section.AddBezier(50, 38, 67, 38, 75, 47, 75, 64)
                section.AddLine(75, 64, 75, 86)
                section.AddBezier(75, 86, 75, 104, 87, 115, 105, 115)
                section.AddLine(105, 115, 160, 115)
                section.AddBezier(160, 115, 178, 115, 190, 104, 190, 86)
                section.AddLine(190, 86, 190, 64)
                section.AddBezier(190, 64, 190, 47, 199, 38, 215, 38)
                section.AddLine(215, 38, 245, 38)
                g.DrawPath(path, section)
                g.DrawLine(dimension, 263, 38, 263, 115)
                g.DrawString("H", font, ink, 270, 70)
                ' Four 90° arcs, each 24 across, make the corners of a rounded rectangle from x
                ' 340–464 and y 35–112. CloseFigure adds the straight sides between the arcs.
                If rectangular Then
                    opening.AddArc(340, 35, 24, 24, 180, 90)
                    opening.AddArc(440, 35, 24, 24, 270, 90)
                    opening.AddArc(440, 88, 24, 24, 0, 90)
                    opening.AddArc(340, 88, 24, 24, 90, 90)
                    opening.CloseFigure()
                    ' Pens.SteelBlue is a shared stock pen, so it is not wrapped in Using.
                    g.DrawPath(Pens.SteelBlue, opening)
                    g.DrawString("W / L / R", font, ink, 368, 66)
                Else
                    ' In the round case, a 77-unit circle centered near (403, 73) stands for the
                    ' opening given by its diameter D.
                    g.DrawEllipse(Pens.SteelBlue, 365, 35, 77, 77)
                    g.DrawString("D", font, ink, 398, 65)
                End If
                g.DrawString(text("DrawFlat"), font, ink, 15, 136)
            End Using
            End Using
            End Using
            End Using
            End Using
        Finally
            g.Restore(gs)
        End Try
    End Sub

    ''' <summary>
    ''' ブリッジ断面と、断面幅Dと切り起こし高さHの配置を説明します。
    ''' </summary>
    Public Shared Sub DrawBridge(g As Graphics, area As Rectangle, text As Func(Of String, String))
        Dim gs = g.Save()
        Try
            Dim scale As Single = CSng(Math.Min(area.Width / 560.0, area.Height / 156.0))
            g.TranslateTransform((area.Width - 560 * scale) / 2, (area.Height - 156 * scale) / 2)
            g.ScaleTransform(scale, scale)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using ink As New SolidBrush(Color.FromArgb(35, 72, 113))
            Using path As New Pen(Color.SteelBlue, 8.0F), dimension As New Pen(Color.DarkOrange, 1.5F), slit As New Pen(Color.Firebrick, 2.0F)
            Using font As New Font("Yu Gothic UI", 11, FontStyle.Regular, GraphicsUnit.Pixel)
            Using section As New Drawing2D.GraphicsPath
                g.DrawString(text("BridgeSection"), font, ink, 15, 5)
                ' The raised middle runs from x 104 to 188 at y 43, with S-shaped Bezier ramps
                ' down to the base at y 104. The D and H dimensions below use those same
                ' coordinates.
                section.AddLine(20, 104, 62, 104)
                section.AddBezier(62, 104, 83, 104, 83, 43, 104, 43)
                section.AddLine(104, 43, 188, 43)
                section.AddBezier(188, 43, 209, 43, 209, 104, 230, 104)
                section.AddLine(230, 104, 273, 104)
                g.DrawPath(path, section)
                g.DrawLine(dimension, 104, 29, 188, 29)
                g.DrawString("D", font, ink, 142, 10)
                g.DrawLine(dimension, 290, 43, 290, 104)
                g.DrawString("H", font, ink, 296, 64)
                ' In the flat view, two red cuts at y 40 and 104 span x 353–483. The blue ends
                ' close the outline, and the L dimension covers the cut spacing, y 40–104.
                g.DrawLine(slit, 353, 40, 483, 40)
                g.DrawLine(slit, 353, 104, 483, 104)
                g.DrawLine(Pens.SteelBlue, 353, 40, 353, 104)
                g.DrawLine(Pens.SteelBlue, 483, 40, 483, 104)
                g.DrawEllipse(slit, 409, 63, 18, 18)
                g.DrawLine(dimension, 500, 40, 500, 104)
                g.DrawString("L", font, ink, 507, 64)
                g.DrawString(text("BridgeFlat"), font, ink, 15, 132)
            End Using
            End Using
            End Using
            End Using
        Finally
            g.Restore(gs)
        End Try
    End Sub

    ''' <summary>
    ''' ルーバー断面と切り起こし寸法、展開時の切り込みを示します。
    ''' </summary>
    Public Shared Sub DrawLouver(g As Graphics, area As Rectangle, text As Func(Of String, String))
        Dim gs = g.Save()
        Try
            Dim scale As Single = CSng(Math.Min(area.Width / 560.0, area.Height / 156.0))
            g.TranslateTransform((area.Width - 560 * scale) / 2, (area.Height - 156 * scale) / 2)
            g.ScaleTransform(scale, scale)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using ink As New SolidBrush(Color.FromArgb(35, 72, 113))
            Using path As New Pen(Color.SteelBlue, 8.0F), dimension As New Pen(Color.DarkOrange, 1.5F), slit As New Pen(Color.Firebrick, 2.0F)
            Using font As New Font("Yu Gothic UI", 11, FontStyle.Regular, GraphicsUnit.Pixel)
            Using section As New Drawing2D.GraphicsPath
                g.DrawString(text("LouverSection"), font, ink, 15, 5)
                ' The left base is a separate line, so a break is visible between it and the
                ' raised part, which starts at (80, 40).
                g.DrawLine(path, 22, 106, 80, 106)
                section.AddLine(80, 40, 142, 40)
                section.AddBezier(142, 40, 160, 40, 174, 52, 174, 68)
                section.AddLine(174, 68, 174, 80)
                section.AddBezier(174, 80, 174, 96, 190, 106, 206, 106)
                section.AddLine(206, 106, 252, 106)
                g.DrawPath(path, section)
                ' D spans the flat top of the raised part, x 80–142. H is measured on the right.
                g.DrawLine(dimension, 80, 25, 142, 25)
                g.DrawString("D", font, ink, 106, 9)
                g.DrawLine(dimension, 270, 40, 270, 102)
                g.DrawString("H", font, ink, 274, 66)
                g.DrawString("H - t", font, ink, 27, 67)

                ' In the flat view, the red vertical line is the cut. The blue arcs and line to
                ' its right outline the part formed next to it.
                g.DrawLine(slit, 350, 35, 350, 106)
                g.DrawArc(Pens.SteelBlue, 318, 35, 64, 32, -90, 90)
                g.DrawLine(Pens.SteelBlue, 382, 51, 382, 90)
                g.DrawArc(Pens.SteelBlue, 318, 74, 64, 32, 0, 90)
                g.DrawString(text("LouverSlit"), font, ink, 400, 56)
                g.DrawString(text("LouverFlat"), font, ink, 15, 132)
            End Using
            End Using
            End Using
            End Using
        Finally
            g.Restore(gs)
        End Try
    End Sub

    ''' <summary>
    ''' 成形断面と幅D・高さH・半径Rを説明します。
    ''' </summary>
    Private Shared Sub DrawForming(g As Graphics, area As Rectangle, text As Func(Of String, String))
        Dim gs = g.Save()
        Try
            Dim scale As Single = CSng(Math.Min(area.Width / 560.0, area.Height / 156.0))
            g.TranslateTransform((area.Width - 560 * scale) / 2, (area.Height - 156 * scale) / 2)
            g.ScaleTransform(scale, scale)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using ink As New SolidBrush(Color.FromArgb(35, 72, 113))
            Using path As New Pen(Color.SteelBlue, 9.0F), dimension As New Pen(Color.DarkOrange, 1.5F)
            Using font As New Font("Yu Gothic UI", 11, FontStyle.Regular, GraphicsUnit.Pixel)
                g.DrawString(text("FormSection"), font, ink, 15, 6)
                ' The first two polylines are mirror images around the opening, and D measures
                ' between them. The third is a raised shape with chamfered corners, labeled with
                ' the same R.
                g.DrawLines(path, {New PointF(25, 103), New PointF(87, 103), New PointF(100, 91), New PointF(100, 43)})
                g.DrawLines(path, {New PointF(160, 43), New PointF(160, 91), New PointF(173, 103), New PointF(230, 103)})
                g.DrawLines(path, {New PointF(307, 103), New PointF(350, 103), New PointF(365, 88), New PointF(365, 56), New PointF(378, 43), New PointF(450, 43), New PointF(463, 56), New PointF(463, 88), New PointF(478, 103), New PointF(535, 103)})
                g.DrawLine(dimension, 110, 31, 150, 31)
                g.DrawString("D", font, ink, 124, 14)
                g.DrawLine(dimension, 250, 43, 250, 103)
                g.DrawString("H", font, ink, 253, 65)
                g.DrawString("R", font, ink, 84, 76)
                g.DrawString("R", font, ink, 350, 35)
                g.DrawString(text("FormFlat"), font, ink, 15, 133)
            End Using
            End Using
            End Using
        Finally
            g.Restore(gs)
        End Try
    End Sub

    ''' <summary>
    ''' 曲げの基準面が板厚上面・下面・中面のどれであり、中心線と外形寸法の関係を示します。
    ''' </summary>
    Public Shared Sub DrawReferences(g As Graphics, area As Rectangle, text As Func(Of String, String), position As Integer, lengthReference As Integer)
        Dim gs = g.Save()
        Try
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim scale As Single = CSng(Math.Min(area.Width / 560.0, area.Height / 156.0))
            g.TranslateTransform((area.Width - 560 * scale) / 2, (area.Height - 156 * scale) / 2)
            g.ScaleTransform(scale, scale)
            Using ink As New SolidBrush(Color.FromArgb(35, 72, 113)), fill As New SolidBrush(Color.FromArgb(190, 215, 239))
            Using pen As New Pen(Color.FromArgb(35, 72, 113), 1.5F), thick As New Pen(Color.DarkOrange, 2.0F)
            Using dashed As New Pen(Color.Gray, 1.0F) With {.DashStyle = Drawing2D.DashStyle.Dash}
            Using font As New Font("Yu Gothic UI", 11, FontStyle.Regular, GraphicsUnit.Pixel)
            Using body As New Drawing2D.GraphicsPath
                ' The body is an L: a horizontal leg (y 90–104) and a vertical leg (x 210–224),
                ' each 14 thick. Both arcs are centered at (180, 60): the inner has radius 30 and
                ' the outer radius 44.
                body.AddLine(25, 90, 180, 90)
                body.AddArc(150, 30, 60, 60, 90, -90)
                body.AddLine(210, 60, 210, 20)
                body.AddLine(210, 20, 224, 20)
                body.AddLine(224, 20, 224, 60)
                body.AddArc(136, 16, 88, 88, 0, 90)
                body.AddLine(180, 104, 25, 104)
                body.CloseFigure()
                g.FillPath(fill, body)
                g.DrawPath(pen, body)
                ' The dashed lines extend the inner and outer surfaces to their sharp corners, at
                ' (210, 90) on the inside and (224, 104) on the outside. The reference lines use
                ' these corners.
                g.DrawLine(dashed, 180, 90, 210, 90)
                g.DrawLine(dashed, 210, 60, 210, 90)
                g.DrawLine(dashed, 180, 104, 224, 104)
                g.DrawLine(dashed, 224, 60, 224, 104)
                ' position 2 puts the reference at the outer face (x 224, labeled O), and 1 at the
                ' inner face (x 210, labeled I). Any other value uses x 180, where the bend begins
                ' (labeled S).
                Dim referenceX As Integer = If(position = 2, 224, If(position = 1, 210, 180))
                ' position 3 draws no reference line and shows the center-reference caption
                ' instead.
                If position <> 3 Then
                    g.DrawLine(thick, referenceX, 15, referenceX, 120)
                End If
                g.DrawString("S", font, ink, 170, 116)
                g.DrawString("I", font, ink, 207, 116)
                g.DrawString("O", font, ink, 225, 116)
                ' lengthReference 2 measures to the outer sharp corner (y 104), and 1 to the inner
                ' sharp corner (y 90). Any other value measures to the end of the arc tangent (y
                ' 60).
                Dim referenceY As Integer = If(lengthReference = 2, 104, If(lengthReference = 1, 90, 60))
                g.DrawLine(thick, 250, 20, 250, referenceY)
                g.DrawLine(pen, 241, 20, 258, 20)
                g.DrawLine(pen, 241, referenceY, 258, referenceY)
                ' Centers the L label on the dimension. For lengthReference 1, that is (90 + 20) /
                ' 2 − 7 = 48.
                g.DrawString("L", font, ink, 260, CSng((referenceY + 20) / 2 - 7))
                g.DrawString(text("ReferenceLegend"), font, ink, New RectangleF(290, 20, 257, 85))
                g.DrawString(text(If(position = 3, "ReferenceCenter", "ReferenceExample")), font, ink, 15, 138)
            End Using
            End Using
            End Using
            End Using
            End Using
        Finally
            g.Restore(gs)
        End Try
    End Sub

    ''' <summary>
    ''' 切り込み追加は板幅に一定幅の薄板を追加し、切断は材厚面同士の溝へ置き換えることを示します。
    ''' </summary>
    Private Shared Sub DrawRip(g As Graphics, area As Rectangle, text As Func(Of String, String), ripType As Integer, gapSide As Integer)
        ' Only rip type 3 draws the strip-removal picture here. Every other type is handed to
        ' DrawRipOpening.
        If ripType <> 3 Then
            DrawRipOpening(g, area, text, ripType, gapSide)
            Return
        End If
        Dim gs = g.Save()
        Try
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim scale As Single = CSng(Math.Min(area.Width / 560.0, area.Height / 156.0))
            g.TranslateTransform((area.Width - 560 * scale) / 2, (area.Height - 156 * scale) / 2)
            g.ScaleTransform(scale, scale)
            Using ink As New SolidBrush(Color.FromArgb(35, 72, 113)), fill As New SolidBrush(Color.FromArgb(190, 215, 239))
            Using accent As New Drawing2D.HatchBrush(Drawing2D.HatchStyle.ForwardDiagonal, Color.DarkOrange, Color.FromArgb(255, 239, 220))
            Using pen As New Pen(Color.FromArgb(35, 72, 113), 1.5F), thick As New Pen(Color.DarkOrange, 3.0F)
            Using dashed As New Pen(Color.Gray, 1.0F) With {.DashStyle = Drawing2D.DashStyle.Dash}
            Using dimensionPen As New Pen(Color.FromArgb(35, 72, 113), 1.0F)
            Using arrows As New Drawing2D.AdjustableArrowCap(3, 4)
            Using font As New Font("Yu Gothic UI", 11, FontStyle.Regular, GraphicsUnit.Pixel)
                g.DrawString(text("RipBefore"), font, ink, 14, 3)
                g.DrawString(text("RipAfter"), font, ink, 318, 3)
                ' In the before view, the hatched strip (x 178–209) is the right end of the plate
                ' (x 35–210). The thick line marks the plate's end edge.
                g.FillRectangle(fill, 35, 35, 175, 64)
                g.DrawRectangle(pen, 35, 35, 175, 64)
                g.FillRectangle(accent, 178, 36, 31, 62)
                g.DrawLine(thick, 210, 35, 210, 99)
                g.DrawString(text("RipStrip"), font, ink, 80, 111)
                ' In the after view, the plate is 32 units narrower (143 instead of 175). The
                ' dashed line at x 512 = 480 + 32 marks the former edge, and g is the difference.
                g.FillRectangle(fill, 337, 35, 143, 64)
                g.DrawRectangle(pen, 337, 35, 143, 64)
                g.DrawLine(dashed, 512, 30, 512, 112)
                g.DrawLine(dashed, 480, 99, 480, 112)
                dimensionPen.CustomStartCap = arrows
                dimensionPen.CustomEndCap = arrows
                g.DrawLine(dimensionPen, 480, 109, 512, 109)
                g.DrawString("g", font, ink, 493, 113)
                ' Removes the start arrow so the arrow between the two views points one way only.
                dimensionPen.StartCap = Drawing2D.LineCap.Flat
                g.DrawLine(dimensionPen, 244, 66, 286, 66)
                g.DrawString(text("RipLegend"), font, ink, 14, 137)
            End Using
            End Using
            End Using
            End Using
            End Using
            End Using
            End Using
        Finally
            g.Restore(gs)
        End Try
    End Sub

    ''' <summary>
    ''' スリット切れ込みでは切り口と隙間位置、コーナー切れ込みでは選択要素と隙間寸法を図で示します。
    ''' </summary>
    Private Shared Sub DrawRipOpening(g As Graphics, area As Rectangle, text As Func(Of String, String), ripType As Integer, gapSide As Integer)
        Dim gs = g.Save()
        Try
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim scale As Single = CSng(Math.Min(area.Width / 560.0, area.Height / 156.0))
            g.TranslateTransform((area.Width - 560 * scale) / 2, (area.Height - 156 * scale) / 2)
            g.ScaleTransform(scale, scale)
            Using ink As New SolidBrush(Color.FromArgb(35, 72, 113)), fill As New SolidBrush(Color.FromArgb(190, 215, 239)),
                orange As New Drawing2D.HatchBrush(Drawing2D.HatchStyle.ForwardDiagonal, Color.DarkOrange, Color.FromArgb(255, 239, 220))
            Using pen As New Pen(Color.FromArgb(35, 72, 113), 1.5F), thick As New Pen(Color.DarkOrange, 3.0F), marker As New Pen(Color.Magenta, 2.0F)
            Using dashed As New Pen(Color.Gray, 1.0F) With {.DashStyle = Drawing2D.DashStyle.Dash}
            Using dimensionPen As New Pen(Color.FromArgb(35, 72, 113), 1.0F)
            Using arrows As New Drawing2D.AdjustableArrowCap(3, 4)
            Using font As New Font("Yu Gothic UI", 11, FontStyle.Regular, GraphicsUnit.Pixel)
                ' Only the end cap is set at first, so the arrow between the panels and the A→B
                ' pick arrow are single-headed. The start cap is added later, just before the gap
                ' dimensions.
                dimensionPen.CustomEndCap = arrows
                g.DrawLine(dimensionPen, 248, 69, 292, 69)
                g.DrawString(text("RipResult"), font, ink, 327, 3)
                If ripType = 2 Then
                    g.DrawString(text("RipSlitPick"), font, ink, 14, 3)
                    g.FillRectangle(fill, 35, 34, 175, 72)
                    g.DrawRectangle(pen, 35, 34, 175, 72)
                    g.DrawLine(marker, 66, 68, 180, 68)
                    g.DrawString("A", font, ink, 57, 49)
                    g.DrawString("B", font, ink, 180, 49)
                    g.DrawLine(dimensionPen, 85, 53, 151, 53)
                    g.FillRectangle(fill, 328, 34, 180, 72)
                    g.DrawRectangle(pen, 328, 34, 180, 72)
                    ' The slit is 20 tall and the cut line is at y 68. gapSide 1 puts the slit
                    ' above the line (48–68), and 0 puts it below (68–88). Any other value centers
                    ' it on the line (58–78).
                    Dim slitY As Integer = If(gapSide = 1, 48, If(gapSide = 0, 68, 58))
                    ' The white fill removes the plate there, so the slit reads as an opening.
                    g.FillRectangle(Brushes.White, 355, slitY, 122, 20)
                    g.DrawRectangle(thick, 355, slitY, 122, 20)
                    g.DrawLine(marker, 355, 68, 477, 68)
                    dimensionPen.CustomStartCap = arrows
                    g.DrawLine(dimensionPen, 491, slitY, 491, slitY + 20)
                    g.DrawString("g", font, ink, 515, slitY + 3)
                    g.DrawString(text("RipSlitLegend"), font, ink, 14, 131)
                Else
                    g.DrawString(text(If(ripType = 0, "RipCornerEdgePick", "RipCornerFacesPick")), font, ink, 14, 3)
                    ' An L-shaped outline whose inside corner is at (60, 80). Its outer corner at
                    ' (40, 100) is where an edge pick would be.
                    Dim corner() As PointF = {New PointF(40, 30), New PointF(60, 30), New PointF(60, 80),
                        New PointF(205, 80), New PointF(205, 100), New PointF(40, 100)}
                    g.FillPolygon(fill, corner)
                    g.DrawPolygon(pen, corner)
                    ' Type 0 marks that corner with a dot and a leader. Other types highlight the
                    ' two outer faces and number them 1 and 2.
                    If ripType = 0 Then
                        g.FillEllipse(Brushes.DarkOrange, 35, 95, 10, 10)
                        g.DrawLine(thick, 16, 113, 40, 100)
                    Else
                        g.DrawLine(thick, 40, 30, 40, 100)
                        g.DrawLine(thick, 40, 100, 205, 100)
                        g.DrawString("1", font, ink, 23, 50)
                        g.DrawString("2", font, ink, 144, 108)
                    End If
                    ' gapSide 0 shortens only the vertical leg by 32. gapSide 1 shortens only the
                    ' horizontal leg by 32. gapSide 2 shortens each by 16. Any other value
                    ' shortens both by 32.
                    Dim gapX As Integer = If(gapSide = 2, 16, If(gapSide = 1, 0, 32))
                    Dim gapY As Integer = If(gapSide = 2, 16, If(gapSide = 0, 0, 32))
                    ' The vertical leg is shortened from below by gapX, and the horizontal leg
                    ' from the left by gapY. The dashed lines mark the original meeting lines.
                    g.FillRectangle(fill, 333, 30, 20, 50 - gapX)
                    g.DrawRectangle(pen, 333, 30, 20, 50 - gapX)
                    g.FillRectangle(fill, 353 + gapY, 80, 145 - gapY, 20)
                    g.DrawRectangle(pen, 353 + gapY, 80, 145 - gapY, 20)
                    g.DrawLine(dashed, 353, 30, 353, 110)
                    g.DrawLine(dashed, 320, 80, 510, 80)
                    dimensionPen.CustomStartCap = arrows
                    ' A gap dimension is drawn only for a leg that was actually shortened, so a
                    ' zero gap shows neither an arrow nor its g1 or g2 label.
                    If gapX > 0 Then
                        g.DrawLine(dimensionPen, 320, 80 - gapX, 320, 80)
                        g.DrawString("g1", font, ink, 298, 74 - gapX)
                    End If
                    If gapY > 0 Then
                        g.DrawLine(dimensionPen, 353, 115, 353 + gapY, 115)
                        g.DrawString("g2", font, ink, 356, 118)
                    End If
                    g.DrawString(text("RipCornerLegend"), font, ink, 14, 139)
                End If
            End Using
            End Using
            End Using
            End Using
            End Using
            End Using
        Finally
            g.Restore(gs)
        End Try
    End Sub

    ''' <summary>
    ''' 既存曲げの移動部と半径・角度の関係を示す断面図を描画します。
    ''' </summary>
    Private Shared Sub DrawEditBend(g As Graphics, area As Rectangle, text As Func(Of String, String))
        Dim gs = g.Save()
        Try
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim scale As Single = CSng(Math.Min(area.Width / 560.0, area.Height / 156.0))
            g.TranslateTransform((area.Width - 560 * scale) / 2, (area.Height - 156 * scale) / 2)
            g.ScaleTransform(scale, scale)
            Using ink As New SolidBrush(Color.FromArgb(35, 72, 113)), fillBrush As New SolidBrush(Color.FromArgb(190, 215, 239)), targetBrush As New SolidBrush(Color.FromArgb(248, 185, 104))
            Using pen As New Pen(Color.FromArgb(35, 72, 113), 1.5F)
            Using dashed As New Pen(Color.Gray, 1.0F) With {.DashStyle = Drawing2D.DashStyle.Dash}
            Using dimensionPen As New Pen(Color.DarkOrange, 1.5F)
            Using arrows As New Drawing2D.AdjustableArrowCap(3, 4)
            Using font As New Font("Yu Gothic UI", 11, FontStyle.Regular, GraphicsUnit.Pixel)
                g.DrawString(text("EditBendSection"), font, ink, 14, 3)
                Using fixedBody As New Drawing2D.GraphicsPath, movingBody As New Drawing2D.GraphicsPath
                    ' The fixed body is 8 thick. Both arcs are centered at (140, 68): the inner
                    ' has radius 35 and the outer radius 43. The inner arc ends at 30°, at (140 +
                    ' 35·cos30°, 68 + 35·sin30°) = (170.31, 85.5), where the straight flange
                    ' begins.
                    fixedBody.AddLine(35, 103, 140, 103)
                    fixedBody.AddArc(105, 33, 70, 70, 90, -60)
                    ' The flange runs at 60° to the horizontal, tangent to the arc end: the offset
                    ' (30, −51.96) has length 60. Its end cap (6.93, 4) has length 8, which
                    ' matches the thickness.
                    fixedBody.AddLine(170.31F, 85.5F, 200.31F, 33.54F)
                    fixedBody.AddLine(200.31F, 33.54F, 207.24F, 37.54F)
                    fixedBody.AddLine(207.24F, 37.54F, 177.24F, 89.5F)
                    fixedBody.AddArc(97, 25, 86, 86, 30, 60)
                    fixedBody.AddLine(140, 111, 35, 111)
                    fixedBody.CloseFigure()
                    g.FillPath(fillBrush, fixedBody)
                    g.DrawPath(pen, fixedBody)

                    ' The moving body reuses the two arcs. Joining the inner arc's end to the
                    ' outer arc's start and closing the path leaves only the bend zone, which is
                    ' filled as the moved part.
                    movingBody.AddArc(105, 33, 70, 70, 90, -60)
                    movingBody.AddArc(97, 25, 86, 86, 30, 60)
                    movingBody.CloseFigure()
                    g.FillPath(targetBrush, movingBody)
                    g.DrawPath(pen, movingBody)
                End Using
                dimensionPen.CustomEndCap = arrows
                ' A leader from the bend center at 45°. Its length of 24.7·√2 ≈ 35 reaches the
                ' inner arc, which gives R.
                g.DrawLine(dimensionPen, 140.0F, 68.0F, 164.7F, 92.7F)
                g.DrawString("R", font, ink, 125, 54)
                g.DrawLine(pen, 188, 94, 218, 42)
                g.DrawString("L", font, ink, 218, 64)
                g.DrawString(text("EditBendAngle"), font, ink, 328, 3)
                g.DrawLine(pen, 327, 108, 407, 108)
                ' The schematic angle line rises with the offset (45, −78), about 60°. The arc
                ' centered at (407, 108) sweeps −60° to mark θ.
                g.DrawLine(pen, 407, 108, 452, 30)
                g.DrawLine(dashed, 407, 108, 508, 108)
                g.DrawArc(dimensionPen, 360, 61, 94, 94, 0, -60)
                g.DrawString("θ", font, ink, 457, 69)
                g.DrawString(text("EditBendSelected"), font, ink, 14, 128)
                g.DrawString(text("EditBendSchematic"), font, ink, 328, 128)
            End Using
            End Using
            End Using
            End Using
            End Using
            End Using
        Finally
            g.Restore(gs)
        End Try
    End Sub

    ''' <summary>
    ''' 新規曲げの接続ルール、移動部、既存面の自動整列を図で説明します。
    ''' </summary>
    Private Shared Sub DrawLineBend(g As Graphics, area As Rectangle, text As Func(Of String, String))
        Dim gs = g.Save()
        Try
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim scale As Single = CSng(Math.Min(area.Width / 560.0, area.Height / 156.0))
            g.TranslateTransform((area.Width - 560 * scale) / 2, (area.Height - 156 * scale) / 2)
            g.ScaleTransform(scale, scale)
            Using ink As New SolidBrush(Color.FromArgb(35, 72, 113)), fixedBrush As New SolidBrush(Color.FromArgb(229, 234, 239)), fillBrush As New SolidBrush(Color.FromArgb(190, 215, 239))
            Using pen As New Pen(Color.DarkOrange, 1.5F), marker As New Pen(Color.Magenta, 2.0F), dimensionPen As New Pen(Color.FromArgb(35, 72, 113))
            Using arrows As New Drawing2D.AdjustableArrowCap(3, 4)
            Using font As New Font("Yu Gothic UI", 11, FontStyle.Regular, GraphicsUnit.Pixel)
                g.DrawString(text("LineBendPlan"), font, ink, 14, 3)
                ' The plan view draws the whole plate with the fixed color, then covers the moving
                ' part (x 157–276) with the fill color.
                g.FillRectangle(fixedBrush, 25, 34, 252, 63)
                g.DrawRectangle(pen, 25, 34, 252, 63)
                g.FillRectangle(fillBrush, 157, 35, 119, 61)
                dimensionPen.CustomEndCap = arrows
                ' The magenta bend line runs from A at the bottom to B at the top. The arrow
                ' inside it, from y 86 up to 47, shows the A-to-B direction.
                g.DrawLine(marker, 151, 97, 151, 34)
                g.DrawLine(dimensionPen, 151, 86, 151, 47)
                g.DrawString("A", font, ink, 141, 98)
                g.DrawString("B", font, ink, 141, 18)
                g.DrawString(text("LineBendFixed"), font, ink, 54, 56)
                g.DrawString(text("LineBendMoving"), font, ink, 179, 56)
                g.DrawString(text("LineBendSection"), font, ink, 324, 3)

                Using body As New Drawing2D.GraphicsPath, pattern As New Pen(Color.FromArgb(35, 72, 113))
                    ' The section's legs are 8 thick. The inner arc (radius 15) and outer arc
                    ' (radius 23) share the center (402, 75).
                    body.AddLine(335, 90, 402, 90)
                    body.AddArc(387, 60, 30, 30, 90, -90)
                    body.AddLine(417, 75, 417, 32)
                    body.AddLine(417, 32, 425, 32)
                    body.AddLine(425, 32, 425, 75)
                    body.AddArc(379, 52, 46, 46, 0, 90)
                    body.AddLine(402, 98, 335, 98)
                    body.CloseFigure()
                    g.FillPath(fillBrush, body)
                    g.DrawPath(pattern, body)
                End Using
                g.DrawString("R", font, ink, 395, 61)
                g.DrawString(text("LineBendExisting"), font, ink, 14, 118)
                g.DrawString(text("LineBendLegend"), font, ink, 14, 138)
            End Using
            End Using
            End Using
            End Using
        Finally
            g.Restore(gs)
        End Try
    End Sub

    ''' <summary>
    ''' 選択面から端面までのフランジ範囲と複数曲げ連続点移動の可否を示します。
    ''' </summary>
    Public Shared Sub DrawFlangeRange(g As Graphics, area As Rectangle, text As Func(Of String, String), extent As Integer, Optional endShape As Integer = 0)
        Dim gs = g.Save()
        Try
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim scale As Single = CSng(Math.Min(area.Width / 560.0, area.Height / 156.0))
            g.TranslateTransform((area.Width - 560 * scale) / 2, (area.Height - 156 * scale) / 2)
            g.ScaleTransform(scale, scale)
            Using ink As New SolidBrush(Color.FromArgb(35, 72, 113)), isolated As New SolidBrush(Color.FromArgb(211, 230, 191)), neighbor As New SolidBrush(Color.FromArgb(190, 215, 239))
            Using pen As New Pen(Color.FromArgb(35, 72, 113)), range As New Pen(Color.DarkOrange, 2.0F), link As New Pen(Color.Magenta, 3.0F)
            Using dimensionPen As New Pen(Color.FromArgb(35, 72, 113))
            Using dimensionArrows As New Drawing2D.AdjustableArrowCap(2, 3)
            Using font As New Font("Yu Gothic UI", 11, FontStyle.Regular, GraphicsUnit.Pixel)
                ' extent 0 covers the whole edge (x 28–292). Any other extent uses the inner span
                ' x 94–224.
                Dim left As Single = If(extent = 0, 28, 94)
                Dim right As Single = If(extent = 0, 292, 224)
                g.DrawString(text(If(extent = 0, "FlangeFull", "FlangeTitle")), font, ink, 12, 2)
                g.FillRectangle(isolated, 28, 67, 264, 30)
                g.DrawRectangle(pen, 28, 67, 264, 30)
                ' endShape 0 draws straight sides up to y 30. For other shapes, the top drops to y
                ' 45, so the side rise is 67 − 45 = 22, equal to the ±22 inset, which gives 45°
                ' sides. endShape 1 tapers inward and 2 flares outward.
                Dim shoulder As Single = If(endShape = 0, 30, 45)
                Dim inset As Single = If(endShape = 2, -22, If(endShape = 1, 22, 0))
                Dim trapezoid() As PointF = {New PointF(left, 67), New PointF(left + inset, shoulder),
                    New PointF(right - inset, shoulder), New PointF(right, 67)}
                g.FillPolygon(neighbor, trapezoid)
                g.DrawPolygon(pen, trapezoid)
                g.DrawLine(range, 28, 67, 292, 67)
                If extent <> 0 Then
                    ' In partial mode, the selected span is drawn over the full orange edge line
                    ' in magenta.
                    g.DrawLine(link, left, 67, right, 67)
                End If
                g.FillEllipse(Brushes.DarkTurquoise, 24, 63, 8, 8)
                g.FillEllipse(Brushes.DarkOrange, 288, 63, 8, 8)
                g.DrawString("A", font, ink, 12, 60)
                g.DrawString("B", font, ink, 297, 60)
                dimensionPen.CustomEndCap = dimensionArrows
                If extent <> 0 Then
                    ' Both the start and end offsets are measured from A (x 28). For example, the
                    ' s arrow runs from 28 to 94 and the e arrow from 28 to 224.
                    g.DrawLine(dimensionPen, 28, 105, left, 105)
                    g.DrawLine(dimensionPen, 28, 117, right, 117)
                    g.DrawString(text("FlangeStart"), font, ink, 323, 42)
                    g.DrawString(text("FlangeEnd"), font, ink, 323, 69)
                    g.DrawString("s", font, ink, 58, 92)
                    g.DrawString("e", font, ink, 145, 105)
                    g.DrawString("s", font, ink, 312, 42)
                    g.DrawString("e", font, ink, 312, 69)
                End If
                ' The L label is centered over the flange, lowered to y 48 when the top drops to y
                ' 45.
                g.DrawString("L", font, ink, (left + right) / 2, If(endShape = 0, 40, 48))
                If endShape <> 0 Then
                    g.DrawString("45°", font, ink, right + 4, 31)
                End If
                g.DrawString(text("FlangeEndpoints"), font, ink, 12, 124)
                g.DrawString(text("FlangeLegend"), font, ink, 12, 140)
            End Using
            End Using
            End Using
            End Using
            End Using
        Finally
            g.Restore(gs)
        End Try
    End Sub

    ''' <summary>
    ''' 基準プロファイル面に対して板厚をどちら側へ付けるかを、斜視図と断面図で描画します。
    ''' </summary>
    Private Shared Sub DrawBasePlate(g As Graphics, area As Rectangle, text As Func(Of String, String), sideIndex As Integer)
        Dim gs = g.Save()
        Try
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim scale As Single = CSng(Math.Min(area.Width / 560.0, area.Height / 278.0))
            Dim offsetX As Single = (area.Width - 560 * scale) / 2
            g.TranslateTransform(offsetX, (area.Height - 278 * scale) / 2)
            g.ScaleTransform(scale, scale)

            ' thickness is the plate thickness in design units. The offsets below say how much of
            ' it lies on each side of the base profile.
            Const thickness As Single = 38
            ' sideIndex 1 gives offsets 0..+38, with all the thickness below the profile on
            ' screen, away from the upward +n arrow. sideIndex 2 gives −19..+19. Any other value
            ' gives −38..0, with the thickness toward +n. Screen Y grows downward, so a negative
            ' offset means toward +n.
            Dim negativeOffset As Single = If(sideIndex = 1, 0, If(sideIndex = 2, -19, -38))
            Dim positiveOffset As Single = negativeOffset + thickness
            Const pictureOffset As Single = 132

            Using baseLine As New Pen(Color.FromArgb(35, 72, 113), 1.4F), planeFill As New SolidBrush(Color.FromArgb(214, 232, 245)), sectionFill As New SolidBrush(Color.FromArgb(166, 196, 219))
            Using ink As New SolidBrush(Color.FromArgb(35, 72, 113))
            Using centerLine As New Pen(Color.FromArgb(214, 91, 0), 2.0F) With {.DashStyle = Drawing2D.DashStyle.Dash}
            Using dimensionBrush As New SolidBrush(Color.FromArgb(214, 91, 0))
            Using thicknessPen As New Pen(Color.FromArgb(0, 128, 109), 1.2F)
            Using offsetPen As New Pen(Color.FromArgb(214, 91, 0), 2.0F)
            Using sectionPen As New Pen(Color.FromArgb(35, 72, 113), 0.8F)
            Using arrow As New Drawing2D.AdjustableArrowCap(3, 4)
            Using font As New Font("Yu Gothic UI", 11, FontStyle.Regular, GraphicsUnit.Pixel)
            Using emphasis As New Font("Yu Gothic UI", 12, FontStyle.Bold, GraphicsUnit.Pixel)
                g.DrawString(text(If(sideIndex = 2, "BaseSymmetric", If(sideIndex = 1, "BaseNegative", "BasePositive"))), emphasis, ink, 16, 9)
                g.DrawString(text("BaseSection"), font, ink, 332, 35)

                Dim profile() As PointF = {New PointF(38, 126), New PointF(150, 86), New PointF(254, 125), New PointF(142, 165)}
                ' Each profile vertex is shifted straight down or up by the offset, which makes
                ' the two surfaces of the plate in the oblique view.
                Dim negativeSection() As PointF = profile.Select(Function(p) New PointF(p.X, p.Y + negativeOffset)).ToArray()
                Dim positiveSection() As PointF = profile.Select(Function(p) New PointF(p.X, p.Y + positiveOffset)).ToArray()
                Dim frontFace() As PointF = {negativeSection(0), negativeSection(3), positiveSection(3), positiveSection(0)}
                Dim rightSide() As PointF = {negativeSection(3), negativeSection(2), positiveSection(2), positiveSection(3)}
                ' The front and right faces are filled before the surface facing +n, so that
                ' surface is drawn over them. The dashed base profile is drawn last so it stays
                ' visible.
                g.FillPolygon(sectionFill, frontFace)
                g.DrawPolygon(baseLine, frontFace)
                g.FillPolygon(sectionFill, rightSide)
                g.DrawPolygon(baseLine, rightSide)
                g.FillPolygon(planeFill, negativeSection)
                g.DrawPolygon(baseLine, negativeSection)
                g.DrawPolygon(centerLine, profile)

                thicknessPen.CustomEndCap = arrow
                offsetPen.CustomEndCap = arrow
                g.DrawLine(thicknessPen, 280, 130, 280, 64)
                g.DrawString("+n", font, ink, 288, 61)
                ' The offset arrows start at the profile's front corner (142, 165). sideIndex 0
                ' draws only the −38 arrow toward +n, and sideIndex 1 only the +38 arrow away from
                ' it. sideIndex 2 draws both ±19 arrows.
                If sideIndex <> 1 Then g.DrawLine(offsetPen, 142, 165, 142, 165 + negativeOffset)
                If sideIndex <> 0 Then g.DrawLine(offsetPen, 142, 165, 142, 165 + positiveOffset)

                ' In the section view, the base plane is at y 132. The plate rectangle starts at
                ' 132 + negativeOffset, so its position relative to the center line follows
                ' sideIndex the same way as the oblique view.
                Dim basePlaneDrawing As Single = pictureOffset
                Dim negativeDrawing As Single = basePlaneDrawing + negativeOffset
                Dim positiveDrawing As Single = basePlaneDrawing + positiveOffset
                g.FillRectangle(planeFill, 353, negativeDrawing, 124, thickness)
                g.DrawRectangle(baseLine, 353, negativeDrawing, 124, thickness)
                g.DrawLine(centerLine, 326, basePlaneDrawing, 492, basePlaneDrawing)
                g.DrawString(text("BaseProfilePlane"), font, dimensionBrush, 328, 182)
                g.DrawLine(thicknessPen, 338, 113, 338, 65)
                g.DrawString("+n", font, ink, 325, 49)
                If sideIndex <> 1 Then g.DrawLine(offsetPen, 418, basePlaneDrawing, 418, negativeDrawing)
                If sideIndex <> 0 Then g.DrawLine(offsetPen, 418, basePlaneDrawing, 418, positiveDrawing)

                g.DrawLine(baseLine, 478, negativeDrawing, 511, negativeDrawing)
                g.DrawLine(baseLine, 478, positiveDrawing, 511, positiveDrawing)
                sectionPen.CustomStartCap = arrow
                sectionPen.CustomEndCap = arrow
                g.DrawLine(sectionPen, 505, negativeDrawing, 505, positiveDrawing)
                ' Centers the t label between the two faces. For sideIndex 2 that is (113 + 151) /
                ' 2 − 8 = 124.
                g.DrawString("t", emphasis, ink, 516, (negativeDrawing + positiveDrawing) / 2 - 8)
                ' Only the symmetric case labels each half of the thickness t/2.
                If sideIndex = 2 Then
                    g.DrawString("t/2", font, ink, 438, negativeDrawing + 2)
                    g.DrawString("t/2", font, ink, 438, basePlaneDrawing + 2)
                End If

                g.DrawString(text("BaseLegend"), font, ink, 16, 215)
                g.DrawString(text("BaseNormal"), font, ink, 16, 238)
                g.DrawString(text("BaseSchematic"), font, ink, 16, 256)
            End Using
            End Using
            End Using
            End Using
            End Using
            End Using
            End Using
            End Using
            End Using
            End Using
        Finally
            g.Restore(gs)
        End Try
    End Sub

    ''' <summary>
    ''' 素材認識の候補を断面と板厚で示し、認識されたサーフェスを保持する意味を説明します。
    ''' </summary>
    Private Shared Sub DrawRecognition(g As Graphics, area As Rectangle, text As Func(Of String, String))
        Dim gs = g.Save()
        Try
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim scale As Single = CSng(Math.Min(area.Width / 560.0, area.Height / 155.0))
            g.TranslateTransform((area.Width - 560 * scale) / 2, (area.Height - 155 * scale) / 2)
            g.ScaleTransform(scale, scale)
            Using pen As New Pen(Color.FromArgb(35, 72, 113), 1.5F), fill As New SolidBrush(Color.FromArgb(214, 232, 245))
            Using shade As New SolidBrush(Color.FromArgb(166, 196, 219)), surface As New SolidBrush(Color.FromArgb(246, 188, 115))
            Using ink As New SolidBrush(Color.FromArgb(35, 72, 113))
            Using font As New Font("Yu Gothic UI", 11, FontStyle.Regular, GraphicsUnit.Pixel)
            Using thicknessPen As New Pen(Color.FromArgb(35, 72, 113), 0.8F)
            Using arrows As New Drawing2D.AdjustableArrowCap(3, 4)
                For i As Integer = 0 To 1
                    ' The second box is the first one shifted 275 units right. Only the fill of
                    ' its top face differs: plain for the body candidate, highlighted for the
                    ' surface candidate.
                    Dim x As Single = i * 275
                    Dim front() As PointF = {New PointF(35 + x, 77), New PointF(144 + x, 42), New PointF(234 + x, 76),
                        New PointF(125 + x, 111)}
                    Dim left() As PointF = {front(0), front(3), New PointF(125 + x, 125), New PointF(35 + x, 91)}
                    Dim right() As PointF = {front(3), front(2), New PointF(234 + x, 90), New PointF(125 + x, 125)}
                    g.FillPolygon(shade, left)
                    g.DrawPolygon(pen, left)
                    g.FillPolygon(shade, right)
                    g.DrawPolygon(pen, right)
                    g.FillPolygon(If(i = 0, fill, surface), front)
                    g.DrawPolygon(pen, front)
                    g.DrawString(text(If(i = 0, "RecognizeBody", "RecognizeFace")), font, ink, 16 + x, 10)
                Next
                thicknessPen.CustomStartCap = arrows
                thicknessPen.CustomEndCap = arrows
                ' The extension lines start at the right box's corners, which are 14 apart (y 76
                ' and 90), so the t dimension measures the box's edge height.
                g.DrawLine(pen, 509, 76, 529, 76)
                g.DrawLine(pen, 509, 90, 529, 90)
                g.DrawLine(thicknessPen, 524, 76, 524, 90)
                g.DrawString("t", font, ink, 533, 76)
                g.DrawString(text("RecognizeNote"), font, ink, 16, 138)
            End Using
            End Using
            End Using
            End Using
            End Using
            End Using
        Finally
            g.Restore(gs)
        End Try
    End Sub

    ''' <summary>
    ''' 板金コマンドに対応する単純化ボックス断面と曲げ半径の説明図を描画します。
    ''' </summary>
    Private Shared Sub DrawOperation(g As Graphics, area As Rectangle, command As Actions.SheetMetalCommand, legend As String)
        Dim gs = g.Save()
        Try
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' This drawer scales each axis separately to fill the area exactly (560×155 design
            ' units) and adds no translation, so the sketch may be stretched.
            g.ScaleTransform(CSng(area.Width / 560.0), CSng(area.Height / 155.0))
            Dim steel As Color = Color.FromArgb(35, 72, 113)
            ' Inside this method, text is a brush, not the caption callback. That is why the
            ' caption arrives already resolved as legend.
            Using ink As New Pen(steel, 2.0F),
                top As New SolidBrush(Color.FromArgb(173, 205, 234)),
                wall As New SolidBrush(Color.FromArgb(244, 154, 62)),
                marker As New Pen(Color.FromArgb(205, 102, 25), 2.0F),
                text As New SolidBrush(Color.FromArgb(35, 54, 73)),
                font As New Font("Segoe UI", 9.0F),
                markerCap As New Drawing2D.AdjustableArrowCap(4, 5)
                marker.CustomEndCap = markerCap
                Dim flange() As PointF = {New PointF(36, 90), New PointF(155, 54), New PointF(220, 85), New PointF(100, 122)}
                ' The box outline is an L-shaped section: a base from x 337 to 460 and a wall from
                ' x 443 to 460 rising to y 29.
                Dim box() As PointF = {New PointF(337, 108), New PointF(460, 108), New PointF(460, 29), New PointF(443, 29), New PointF(443, 91), New PointF(337, 91)}
                Select Case command
                    Case Actions.SheetMetalCommand.Unfold, Actions.SheetMetalCommand.ReverseBend, Actions.SheetMetalCommand.FlatPattern, Actions.SheetMetalCommand.ExportFlat
                        g.FillPolygon(top, flange)
                        g.DrawPolygon(ink, flange)
                        g.FillPolygon(top, box)
                        g.DrawPolygon(ink, box)
                        Using axis As New Pen(Color.FromArgb(206, 103, 25), 2.0F) With {.DashStyle = Drawing2D.DashStyle.Dash}
                            g.DrawLine(axis, 134, 60, 196, 92)
                        End Using
                        ' ReverseBend points the marker arrow left to right. The other unfold-type
                        ' commands point it right to left.
                        If command = Actions.SheetMetalCommand.ReverseBend Then
                            g.DrawLine(marker, 246, 77, 307, 77)
                        Else
                            g.DrawLine(marker, 307, 77, 246, 77)
                        End If
                        If command = Actions.SheetMetalCommand.ExportFlat Then g.DrawString("DXF / DWG", font, text, 230, 105)
                    Case Actions.SheetMetalCommand.FlangeRange, Actions.SheetMetalCommand.LineBend, Actions.SheetMetalCommand.EditBend
                        g.FillPolygon(top, flange) : g.DrawPolygon(ink, flange)
                        g.DrawLine(marker, 170, 54, 170, 18)
                        g.FillPolygon(top, box) : g.DrawPolygon(ink, box)
                        ' Highlights the box's wall, exactly over its vertical leg (x 443–460, y
                        ' 29–91).
                        g.FillRectangle(wall, 443, 29, 17, 62)
                        g.DrawArc(marker, 401, 52, 64, 64, 180, 90)
                        g.DrawString("R", font, text, 406, 66) : g.DrawString("L", font, text, 470, 54)
                    Case Actions.SheetMetalCommand.Rip, Actions.SheetMetalCommand.ReliefRange, Actions.SheetMetalCommand.Notch
                        g.FillPolygon(top, flange) : g.DrawPolygon(ink, flange)
                        g.FillRectangle(wall, 142, 73, 13, 28)
                        g.DrawLine(marker, 149, 34, 149, 68)
                        g.FillRectangle(top, 346, 33, 117, 85) : g.DrawRectangle(ink, 346, 33, 117, 85)
                        ' ReliefRange cuts a short white notch up from the bottom edge. Rip and
                        ' Notch cut a white slit the full height of the rectangle.
                        If command = Actions.SheetMetalCommand.ReliefRange Then
                            g.FillRectangle(Brushes.White, 391, 87, 18, 33)
                            g.DrawLines(ink, {New PointF(391, 118), New PointF(391, 87), New PointF(409, 87), New PointF(409, 118)})
                        Else
                            g.FillRectangle(Brushes.White, 399, 32, 12, 87)
                            g.DrawLine(ink, 399, 33, 399, 118) : g.DrawLine(ink, 411, 33, 411, 118)
                        End If
                    Case Else
                        g.FillPolygon(top, flange) : g.DrawPolygon(ink, flange)
                        ' A strip 10 units deep below the flange's front edge shows its thickness.
                        g.FillPolygon(wall, {New PointF(100, 122), New PointF(220, 85), New PointF(220, 95), New PointF(100, 132)})
                        g.DrawLine(marker, 232, 60, 232, 98) : g.DrawString("t", font, text, 239, 81)
                        g.FillPolygon(top, box) : g.DrawPolygon(ink, box)
                        g.DrawString("t", font, text, 375, 110) : g.DrawString("R", font, text, 422, 72)
                        If command = Actions.SheetMetalCommand.Validate Then
                            Using check As New Font("Segoe UI", 22.0F)
                                g.DrawString("✓", check, text, 478, 57)
                            End Using
                        End If
                End Select
                g.DrawString(legend, font, text, 12, 138)
            End Using
        Finally
            g.Restore(gs)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the dimensioned bend section and the relief sketch. Any caption, line or dimension
    ''' whose key equals the active field is drawn in orange and, for lines and dimensions, thicker.
    ''' It owns its fonts and fill brush and frees them in Dispose. The Graphics and the caption
    ''' callback belong to the caller.
    ''' </summary>
    Private NotInheritable Class DimensionDrawing
        Implements IDisposable

        ''' <summary>
        ''' active holds the field key to highlight, as given by the caller. Callers pass the same
        ''' strings as caption keys, such as "Radius".
        ''' </summary>
        Private ReadOnly g As Graphics : Private ReadOnly text As Func(Of String, String) : Private ReadOnly active As String
        ''' <summary>
        ''' These fonts and the fill brush below are created per instance and disposed in Dispose.
        ''' The Color fields are values and need no disposal.
        ''' </summary>
        Private ReadOnly font As New Font("Yu Gothic UI", 11, FontStyle.Regular, GraphicsUnit.Pixel)
        Private ReadOnly bold As New Font("Yu Gothic UI", 12, FontStyle.Bold, GraphicsUnit.Pixel)
        Private ReadOnly ink As Color = Color.FromArgb(35, 72, 113), orange As Color = Color.FromArgb(214, 91, 0)
        Private ReadOnly green As Color = Color.FromArgb(0, 128, 109), fill As New SolidBrush(Color.FromArgb(214, 232, 245))

        Public Sub New(graphics As Graphics, captions As Func(Of String, String), field As String)
            g = graphics : text = captions : active = field
        End Sub

        Public Sub Note(key As String, x As Single, y As Single, Optional emphasis As Boolean = False)
            ' Looks up the caption and passes its key along, so the caption turns orange when its
            ' key is the active field.
            Label(text(key), x, y, key, emphasis)
        End Sub

        Private Sub Label(value As String, x As Single, y As Single, Optional key As String = "", Optional emphasis As Boolean = False)
            ' An empty key is never highlighted, even if the active field is also empty. A new
            ' brush is made and disposed for each label.
            Using brush As New SolidBrush(If(key = active AndAlso key <> "", orange, ink))
                g.DrawString(value, If(emphasis, bold, font), brush, x, y)
            End Using
        End Sub

        Private Sub Line(x1 As Single, y1 As Single, x2 As Single, y2 As Single, Optional dimKey As String = "")
            ' Lines without a key, such as extension lines, stay thin (0.7) and use the ink color.
            ' A line whose key matches the active field becomes orange and 2.0 wide.
            Using pen As New Pen(If(dimKey = active AndAlso dimKey <> "", orange, ink)) With {.Width = If(dimKey = active AndAlso dimKey <> "", 2.0F, 0.7F)}
                g.DrawLine(pen, x1, y1, x2, y2)
            End Using
        End Sub

        Private Sub Dimension(x1 As Single, y1 As Single, x2 As Single, y2 As Single, key As String)
            ' A double-headed dimension arrow that is 1.6 wide and orange when its key is active,
            ' and 0.8 wide otherwise. The pen and cap are created and disposed for each call.
            Using pen As New Pen(If(key = active, orange, ink)) With {.Width = If(key = active, 1.6F, 0.8F)}, arrow As New Drawing2D.AdjustableArrowCap(3, 4)
                pen.CustomStartCap = arrow : pen.CustomEndCap = arrow : g.DrawLine(pen, x1, y1, x2, y2)
            End Using
        End Sub

        Private Sub Leader(x1 As Single, y1 As Single, x2 As Single, y2 As Single, key As String)
            Using pen As New Pen(If(key = active, orange, ink)) With {.Width = If(key = active, 1.6F, 0.8F)}, arrow As New Drawing2D.AdjustableArrowCap(3, 4)
                ' Same highlight rule as Dimension, but with an arrowhead only at the end point.
                pen.CustomEndCap = arrow : g.DrawLine(pen, x1, y1, x2, y2)
            End Using
        End Sub

        Public Sub Section()
            Note("SectionView", 16, 7, True)
            Using body As New Drawing2D.GraphicsPath, pen As New Pen(ink, 1.6F)
                ' The section is an L 24 units thick: the horizontal leg spans y 111–135 and the
                ' vertical leg x 211–235. Both arcs are centered at (171, 71): the inner has
                ' radius 40 and the outer radius 64.
                body.AddLine(60, 111, 171, 111) : body.AddArc(131, 31, 80, 80, 90, -90) : body.AddLine(211, 71, 211, 31)
                body.AddLine(211, 31, 235, 31) : body.AddLine(235, 31, 235, 71) : body.AddArc(107, 7, 128, 128, 0, 90)
                body.AddLine(171, 135, 60, 135) : body.CloseFigure()
                g.FillPath(fill, body) : g.DrawPath(pen, body)
            End Using
            ' Extension lines carry the plate's two faces out to the left, where the Thickness
            ' dimension spans them (y 111–135).
            Line(30, 111, 59, 111) : Line(30, 135, 59, 135)
            Dimension(37, 111, 37, 135, "Thickness") : Note("Thickness", 16, 87)
            ' A small cross marks the bend center (171, 71). The leader runs from it at 45° for
            ' 28.28·√2 = 40 units, reaching the inner surface.
            Line(165, 71, 177, 71, "Radius") : Line(171, 65, 171, 77, "Radius") : Leader(171, 71, 199.28F, 99.28F, "Radius") : Note("Radius", 63, 49)
            ' The dashed neutral line lies 10 units inside the inner surface: y 121 on the leg,
            ' radius 50 around the bend, and x 221 on the wall. It thickens when the KFactor field
            ' is active.
            Using dashed As New Pen(green, If(active = "KFactor", 2.0F, 1.1F)) With {.DashStyle = Drawing2D.DashStyle.Dash}
                g.DrawLine(dashed, 73, 121, 171, 121) : g.DrawArc(dashed, 121, 21, 100, 100, 0, 90) : g.DrawLine(dashed, 221, 71, 221, 39)
            End Using
            ' The a dimension spans y 111–121, so in this sketch a = 10 against t = 24. Every
            ' K-factor label shares the KFactor key, so they highlight together.
            Dimension(117, 111, 117, 121, "KFactor") : Label("a", 122, 97, "KFactor") : Note("KFactor", 292, 39) : Label("K = a / t", 292, 57, "KFactor", True)
            ' The leader ends at (216, 92), about 50 units from the bend center, so it points onto
            ' the neutral arc.
            Note("NeutralLayer", 292, 80) : Note("NeutralDistance", 292, 99) : Leader(285, 93, 216, 92, "KFactor")
            ' The light rule at y 146 separates this section from a relief drawing placed directly
            ' below it.
            Using rule As New Pen(Color.FromArgb(215, 223, 231)) : g.DrawLine(rule, 16, 146, 544, 146) : End Using
        End Sub

        Public Sub Relief(y As Single, shape As Integer)
            ' shape 2 means no relief and 1 a round relief. Any other value draws a rectangular
            ' relief.
            Note("ReliefView", 16, y, True) : Note(If(shape = 2, "ReliefNone", If(shape = 1, "ReliefRound", "ReliefRectangle")), 340, y)
            ' Every y coordinate comes from y. For y = 151: top is 187, neckY is 218, afterY is
            ' 230, and beforeY is 246. The relief is therefore 12 tall (afterY − neckY) and ends
            ' 28 above the bottom edge.
            Dim top As Single = y + 36, beforeY As Single = y + 95, neckY As Single = beforeY - 28, afterY As Single = neckY + 12
            Using pen As New Pen(ink), fillBrush As New SolidBrush(Color.FromArgb(246, 188, 115)), cut As New Pen(orange, 1.6F)
                ' The plate outline is a wide part (x 82–330) with a lower tab (x 330–430) below
                ' neckY. The orange band at x 206–266 marks the bend zone above the neck.
                Dim body() As PointF = {New PointF(82, top), New PointF(330, top), New PointF(330, neckY), New PointF(430, neckY), New PointF(430, beforeY), New PointF(82, beforeY)}
                g.FillPolygon(fill, body) : g.DrawPolygon(pen, body) : g.FillRectangle(fillBrush, 206, top, 60, neckY - top)
                Using auxiliary As New Pen(Color.FromArgb(178, 112, 34), 0.8F) With {.DashStyle = Drawing2D.DashStyle.Dash}
                    g.DrawLine(auxiliary, 206, top, 206, neckY) : g.DrawLine(auxiliary, 266, top, 266, neckY)
                End Using
                If shape <> 2 Then
                    Using profile As New Drawing2D.GraphicsPath
                        If shape = 1 Then
                            ' The round relief closes its left end with a semicircle of diameter
                            ' 12. The arc's box is centered at (186, neckY + 6) and runs from the
                            ' top point back through the left side to the bottom point.
                            profile.AddLine(350, neckY, 186, neckY) : profile.AddArc(180, neckY, 12, 12, 270, -180) : profile.AddLine(186, afterY, 350, afterY)
                        Else
                            profile.AddLines({New PointF(350, neckY), New PointF(180, neckY), New PointF(180, afterY), New PointF(350, afterY)})
                        End If
                        ' The cut outline is filled white so the relief reads as material removed,
                        ' then outlined in orange.
                        profile.CloseFigure() : g.FillPath(Brushes.White, profile) : g.DrawPath(cut, profile)
                    End Using
                    ' The width dimension spans the cut's height, from neckY to afterY.
                    Line(350, neckY, 382, neckY) : Line(350, afterY, 382, afterY) : Dimension(376, neckY, 376, afterY, "ReliefWidth")
                    ' Depth is shown on both sides of the band: 26 units on the left (x 180–206)
                    ' and 20 units on the right (x 330–350). Both labels share the ReliefDepth
                    ' key, so they highlight together.
                    Note("ReliefWidth", 388, neckY - 5) : Line(180, top - 1, 180, neckY - 3) : Dimension(180, top + 8, 206, top + 8, "ReliefDepth")
                    Dimension(330, top + 8, 350, top + 8, "ReliefDepth")
                    Line(350, top - 1, 350, neckY - 3) : Label("d", 187, top - 9, "ReliefDepth") : Label("d", 335, top - 9, "ReliefDepth") : Note("ReliefDepth", 80, y + 19) : Note("OpenEdge", 100, beforeY + 6)
                Else
                    Note("ReliefNoneNote", 82, beforeY + 6)
                End If
                Note("BendBand", 209, top + 9)
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Frees only what this class created. The Graphics and caption callback passed to the
            ' constructor are left to the caller.
            font.Dispose() : bold.Dispose() : fill.Dispose()
        End Sub
    End Class

End Class
