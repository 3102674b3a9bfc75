' Ribbon split-button handlers for the form's line, circle, arc, rectangle and ellipse drawing
' tools. Each family keeps its last chosen mode in a `_current…Mode` field. Clicking a drop-down
' entry stores the new mode, redraws the main button's caption, image and tooltip from that field,
' and then starts the matching command. Clicking the main button just re-runs the stored mode.
' Commands go to `CadCanvas1.ExecuteRepeatableCommand` as menu-id strings, and only when `myFrame`
' is set; with no frame, a click changes the button face but draws nothing.
Imports Krypton.Ribbon
Imports RalveLin.UserInterface
Imports RalveLin.Forms

Partial Public Class fmMain
    Inherits Krypton.Toolkit.KryptonForm
    Implements RalveLin.IHoleEditorHost
    Implements RalveLin.UserInterface.ICommandHandler

#Region "ライン系"

    ''' <summary>
    ''' Rebuilds the line split button's face from `_currentLineMode`: first caption line, large
    ''' image, tooltip heading and tooltip description. It returns at once while `_btnLine` is
    ''' Nothing, so calling it before the ribbon exists does nothing.
    ''' </summary>
    Private Sub UpdateLineButtonCaption()
        If _btnLine Is Nothing = True Then Return
        ' Both locals start empty. If a mode matches no Case, the tooltip gets an empty heading
        ' and description but is still enabled, while the button text and image keep their
        ' previous values.
        Dim MainText As String = ""
        Dim smallText As String = ""
        Select Case _currentLineMode
            Case LineMode.Line1
                _btnLine.TextLine1 = RibbonText.Text("Label.Line")
                ' The second caption line is cleared in every branch so a label from an earlier
                ' mode cannot stay under the new one.
                _btnLine.TextLine2 = ""
                _btnLine.ImageLarge = My.Resources.単線48
                ' The tooltip heading repeats the button label for the line modes, unlike the
                ' circle and arc buttons, whose headings name the construction method.
                MainText = RibbonText.Text("Label.Line")
                smallText = RibbonText.Text("Tip.DrawAStraightLineBetweenTwoPoints")
            Case LineMode.Line2
                _btnLine.TextLine1 = RibbonText.Text("Label.ConnectedLines")
                _btnLine.TextLine2 = ""
                _btnLine.ImageLarge = My.Resources.連続線48
                MainText = RibbonText.Text("Label.ConnectedLines")
                smallText = RibbonText.Text("Tip.DrawConnectedLineSegmentsThroughSuccessivePoints")
            Case LineMode.Line3
                _btnLine.TextLine1 = RibbonText.Text("Label.LengthAndAngle")
                _btnLine.TextLine2 = ""
                _btnLine.ImageLarge = My.Resources.線_長さと角度48
                MainText = RibbonText.Text("Label.LengthAndAngle")
                smallText = RibbonText.Text("Tip.DrawALineBySpecifyingItsLengthAndAngle")
            Case LineMode.Line4
                _btnLine.TextLine1 = RibbonText.Text("Label.EndpointAndTangent")
                _btnLine.TextLine2 = ""
                _btnLine.ImageLarge = My.Resources.線_端点と接物48
                MainText = RibbonText.Text("Label.EndpointAndTangent")
                smallText = RibbonText.Text("Tip.DrawALineThroughAPointAndTangentToAnObject")
            Case LineMode.Line5
                _btnLine.TextLine1 = RibbonText.Text("Label.TwoTangents")
                _btnLine.TextLine2 = ""
                _btnLine.ImageLarge = My.Resources.線_接物と接物48
                MainText = RibbonText.Text("Label.TwoTangents")
                smallText = RibbonText.Text("Tip.DrawALineTangentToTwoObjects")
            Case LineMode.Line6
                _btnLine.TextLine1 = RibbonText.Text("Label.TangentAndAngle")
                _btnLine.TextLine2 = ""
                _btnLine.ImageLarge = My.Resources.線_接物と角度48
                MainText = RibbonText.Text("Label.TangentAndAngle")
                smallText = RibbonText.Text("Tip.DrawALineTangentToAnObjectAtTheSpecifiedAngle")
            Case LineMode.Line7
                _btnLine.TextLine1 = RibbonText.Text("Label.PerpendicularBisector")
                _btnLine.TextLine2 = ""
                _btnLine.ImageLarge = My.Resources.線_中点垂直48
                MainText = RibbonText.Text("Label.PerpendicularBisector")
                smallText = RibbonText.Text("Tip.DrawAPerpendicularLineThroughTheMidpointOfALineSegment")
            Case LineMode.Line8
                _btnLine.TextLine1 = RibbonText.Text("Label.AngleBisector")
                _btnLine.TextLine2 = ""
                _btnLine.ImageLarge = My.Resources.線_角度2等分48
                MainText = RibbonText.Text("Label.AngleBisector")
                smallText = RibbonText.Text("Tip.DrawALineBisectingTheAngleBetweenTwoLines")
            Case LineMode.Line9
                _btnLine.TextLine1 = RibbonText.Text("Label.ParallelDistance")
                _btnLine.TextLine2 = ""
                _btnLine.ImageLarge = My.Resources.線_平行線_距離48
                MainText = RibbonText.Text("Label.ParallelDistance")
                smallText = RibbonText.Text("Tip.DrawAParallelLineAtTheSpecifiedDistance")
            Case LineMode.Line10
                _btnLine.TextLine1 = RibbonText.Text("Label.ParallelPoint")
                _btnLine.TextLine2 = ""
                _btnLine.ImageLarge = My.Resources.線_平行線_点48
                MainText = RibbonText.Text("Label.ParallelPoint")
                smallText = RibbonText.Text("Tip.DrawAParallelLineThroughTheSelectedPoint")
            Case LineMode.Line11
                _btnLine.TextLine1 = RibbonText.Text("Label.PerpendicularPointAndObject")
                _btnLine.TextLine2 = ""
                _btnLine.ImageLarge = My.Resources.線_垂線_点_要素48
                MainText = RibbonText.Text("Label.PerpendicularPointAndObject")
                smallText = RibbonText.Text("Tip.DrawAPerpendicularLineUsingAPointAndAnObject")
            Case LineMode.Line12
                _btnLine.TextLine1 = RibbonText.Text("Label.Multiline")
                _btnLine.TextLine2 = ""
                _btnLine.ImageLarge = My.Resources.マルチライン48
                MainText = RibbonText.Text("Label.Multiline")
                ' `Line12` covers the multiline tool; its tooltip says it draws up to four
                ' parallel lines in one operation.
                smallText = RibbonText.Text("Tip.DrawUpToFourParallelLinesAtOnce")
            ' The two centerline modes are not numbered like the others but share the same line
            ' button and the same caption, image and tooltip layout.
            Case LineMode.CenterMark
                _btnLine.TextLine1 = RibbonText.Text("Label.CircleCenterlines")
                _btnLine.TextLine2 = ""
                _btnLine.ImageLarge = My.Resources.中心線_円48
                MainText = RibbonText.Text("Label.CircleCenterlines")
                smallText = RibbonText.Text("Tip.CreateCrossedCenterlinesForACircleOrArcLayoutAnd3DEdge")
            Case LineMode.CenterBetween
                ' The button label and the tooltip heading below are read with different text
                ' keys.
                _btnLine.TextLine1 = RibbonText.Text("Label.CenterlineBetweenLines")
                _btnLine.TextLine2 = ""
                _btnLine.ImageLarge = My.Resources.中心線_2線間48
                MainText = RibbonText.Text("Label.CenterlineBetweenTwoLines")
                smallText = RibbonText.Text("Tip.CreateACenterlineBetweenTwoParallelLinesLayoutAnd3DEdgeCenterlines")
        End Select

        ' The tooltip is written once after the Select, so every matched mode sets both heading
        ' and description together.
        _btnLine.ToolTipValues.Heading = MainText
        _btnLine.ToolTipValues.Description = smallText
        _btnLine.ToolTipValues.EnableToolTips = True
    End Sub

    ''' <summary>
    ''' Starts the polyline command directly, without touching `_currentLineMode` or calling
    ''' `UpdateLineButtonCaption`, so the line button keeps showing whatever mode it showed before.
    ''' </summary>
    Private Sub btnLine3_Click(sender As Object, e As EventArgs)
        ' With no `myFrame`, the canvas is not called and the click does nothing.
        If myFrame Is Nothing = True Then Exit Sub
        CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Polyline")
    End Sub

#End Region

#Region "円系"

    ''' <summary>
    ''' Re-runs the remembered circle mode without redrawing the caption, because the button face
    ''' already matches `_currentCircleMode`.
    ''' </summary>
    Private Sub Circle_MainClick(sender As Object, e As EventArgs)
        StartCircleCommand(_currentCircleMode)
    End Sub

    ''' <summary>
    ''' Every circle entry handler follows the same order: set the field, redraw the caption, start
    ''' the command. `UpdateCircleButtonCaption` reads the field rather than a parameter, so
    ''' swapping the first two steps would show the previous mode's image and tooltip.
    ''' </summary>
    Private Sub Circle_CenterRadius_Click(sender As Object, e As EventArgs)
        _currentCircleMode = CircleMode.Circle1
        UpdateCircleButtonCaption()
        StartCircleCommand(_currentCircleMode)
    End Sub

    ''' <summary>
    ''' For example, with `Circle1` current, choosing this entry sets `Circle2`. The caption then
    ''' shows the center-and-radius image and tooltip, and the command
    ''' `MenuId.Constr.Circle.CenterRadius` starts; a later main-button click repeats that same
    ''' command.
    ''' </summary>
    Private Sub Circle_CenterDiameter_Click(sender As Object, e As EventArgs)
        _currentCircleMode = CircleMode.Circle2
        UpdateCircleButtonCaption()
        StartCircleCommand(_currentCircleMode)
    End Sub

    ''' <summary>
    ''' `Circle3` maps to the two-point circle command.
    ''' </summary>
    Private Sub Circle_2Point_Click(sender As Object, e As EventArgs)
        _currentCircleMode = CircleMode.Circle3
        UpdateCircleButtonCaption()
        StartCircleCommand(_currentCircleMode)
    End Sub

    ''' <summary>
    ''' `Circle4` maps to the three-point circle command.
    ''' </summary>
    Private Sub Circle_3Point_Click(sender As Object, e As EventArgs)
        _currentCircleMode = CircleMode.Circle4
        UpdateCircleButtonCaption()
        StartCircleCommand(_currentCircleMode)
    End Sub

    ''' <summary>
    ''' `Circle5` through `Circle9` use numbered handler names; their meaning comes only from the
    ''' mapping in `StartCircleCommand` and the caption texts.
    ''' </summary>
    Private Sub Circle5_Click(sender As Object, e As EventArgs)
        _currentCircleMode = CircleMode.Circle5
        UpdateCircleButtonCaption()
        StartCircleCommand(_currentCircleMode)
    End Sub

    Private Sub Circle6_Click(sender As Object, e As EventArgs)
        _currentCircleMode = CircleMode.Circle6
        UpdateCircleButtonCaption()
        StartCircleCommand(_currentCircleMode)
    End Sub

    Private Sub Circle7_Click(sender As Object, e As EventArgs)
        _currentCircleMode = CircleMode.Circle7
        UpdateCircleButtonCaption()
        StartCircleCommand(_currentCircleMode)
    End Sub

    Private Sub Circle8_Click(sender As Object, e As EventArgs)
        _currentCircleMode = CircleMode.Circle8
        UpdateCircleButtonCaption()
        StartCircleCommand(_currentCircleMode)
    End Sub

    Private Sub Circle9_Click(sender As Object, e As EventArgs)
        _currentCircleMode = CircleMode.Circle9
        UpdateCircleButtonCaption()
        StartCircleCommand(_currentCircleMode)
    End Sub

    ''' <summary>
    ''' This mode has a named enum member instead of a number but is handled exactly like the
    ''' numbered circle modes.
    ''' </summary>
    Private Sub CircleTangentCenterCurveRadius_Click(sender As Object, e As EventArgs)
        _currentCircleMode = CircleMode.TangentCenterCurveRadius
        UpdateCircleButtonCaption()
        StartCircleCommand(_currentCircleMode)
    End Sub

    ''' <summary>
    ''' Translates a circle mode into a canvas menu id. Each branch checks `myFrame` separately
    ''' before calling the canvas, and a mode matching no Case runs nothing. The mode comes in as a
    ''' parameter, so the same mapping serves both the main button and the entry handlers.
    ''' </summary>
    Private Sub StartCircleCommand(mode As CircleMode)
        Select Case mode
            Case CircleMode.Circle1
                If myFrame Is Nothing = True Then Exit Sub
                ' `Circle1` starts the center-and-point command, while `Circle2` below starts the
                ' center-and-radius command.
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Circle.CenterPoint")
            Case CircleMode.Circle2
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Circle.CenterRadius")
            Case CircleMode.Circle3
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Circle.2Points")
            Case CircleMode.Circle4
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Circle.3Points")
            Case CircleMode.Circle5
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Circle.TwoPointsRadius")
            Case CircleMode.Circle6
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Circle.ThreeTangents")
            Case CircleMode.Circle7
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Circle.TwoTangentsPoint")
            Case CircleMode.Circle8
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Circle.TwoTangentsRadius")
            Case CircleMode.Circle9
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Circle.TangentPointRadius")
            Case CircleMode.TangentCenterCurveRadius
                If myFrame Is Nothing = True Then Exit Sub
                ' The menu id ends in the same name as the enum member, which keeps this one entry
                ' readable without the caption table.
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Circle.TangentCenterCurveRadius")
        End Select
    End Sub

    '円ボタンの更新
    Private Sub UpdateCircleButtonCaption()
        ' Redraws the circle button from `_currentCircleMode`, and returns early while
        ' `_btnCircle` is Nothing. The first caption line is `Label.Circle` in every case, so the
        ' modes differ on the button only by image; the tooltip heading and description name the
        ' construction method.
        If _btnCircle Is Nothing = True Then Return
        ' As in the line caption, these start empty so an unmatched mode ends up with a blank,
        ' enabled tooltip.
        Dim MainText As String = ""
        Dim smallText As String = ""
        Select Case _currentCircleMode
            Case CircleMode.Circle1
                _btnCircle.TextLine1 = RibbonText.Text("Label.Circle")
                _btnCircle.TextLine2 = ""
                _btnCircle.ImageLarge = My.Resources.円_中心と点48
                MainText = RibbonText.Text("Label.CenterPointAndPoint")
                smallText = RibbonText.Text("Tip.CreateACircleBySelectingItsCenterAndAPointOnIts")
            Case CircleMode.Circle2
                _btnCircle.TextLine1 = RibbonText.Text("Label.Circle")
                _btnCircle.TextLine2 = ""
                _btnCircle.ImageLarge = My.Resources.円_半径と点48
                MainText = RibbonText.Text("Label.CenterAndRadius")
                smallText = RibbonText.Text("Tip.CreateACircleBySelectingItsCenterAndEnteringItsRadius")
            Case CircleMode.Circle3
                _btnCircle.TextLine1 = RibbonText.Text("Label.Circle")
                _btnCircle.TextLine2 = ""
                _btnCircle.ImageLarge = My.Resources.円_２点48
                MainText = RibbonText.Text("Label.TwoPoints")
                smallText = RibbonText.Text("Tip.CreateACircleBySelectingTwoPointsOnItsCircumference")
            Case CircleMode.Circle4
                _btnCircle.TextLine1 = RibbonText.Text("Label.Circle")
                _btnCircle.TextLine2 = ""
                _btnCircle.ImageLarge = My.Resources.円_３点48
                MainText = RibbonText.Text("Label.ThreePoints")
                smallText = RibbonText.Text("Tip.CreateACircleThroughThreePointsOnItsCircumference")
            Case CircleMode.Circle5
                _btnCircle.TextLine1 = RibbonText.Text("Label.Circle")
                _btnCircle.TextLine2 = ""
                _btnCircle.ImageLarge = My.Resources.円_２点と半径48
                MainText = RibbonText.Text("Label.TwoPointsAndRadius")
                smallText = RibbonText.Text("Tip.CreateACircleThroughTwoPointsWithTheSpecifiedRadius")
            Case CircleMode.Circle6
                _btnCircle.TextLine1 = RibbonText.Text("Label.Circle")
                _btnCircle.TextLine2 = ""
                ' The three-tangent and other tangent modes assign resources whose names end in 24
                ' to `ImageLarge`, where the earlier modes use names ending in 48.
                _btnCircle.ImageLarge = My.Resources.円_3接物24
                MainText = RibbonText.Text("Label.ThreeTangents")
                smallText = RibbonText.Text("Tip.CreateACircleTangentToThreeObjects")
            Case CircleMode.Circle7
                _btnCircle.TextLine1 = RibbonText.Text("Label.Circle")
                _btnCircle.TextLine2 = ""
                _btnCircle.ImageLarge = My.Resources.円_2接物と点24
                MainText = RibbonText.Text("Label.TwoTangentsAndPoint")
                smallText = RibbonText.Text("Tip.CreateACircleTangentToTwoObjectsAndPassingThroughAPoint")
            Case CircleMode.Circle8
                _btnCircle.TextLine1 = RibbonText.Text("Label.Circle")
                _btnCircle.TextLine2 = ""
                _btnCircle.ImageLarge = My.Resources.円_2接物と半径24
                MainText = RibbonText.Text("Label.TwoTangentsAndRadius")
                smallText = RibbonText.Text("Tip.CreateACircleTangentToTwoObjectsWithTheSpecifiedRadius")
            Case CircleMode.Circle9
                _btnCircle.TextLine1 = RibbonText.Text("Label.Circle")
                _btnCircle.TextLine2 = ""
                _btnCircle.ImageLarge = My.Resources.円_接物と点と半径24
                MainText = RibbonText.Text("Label.TangentPointAndRadius")
                smallText = RibbonText.Text("Tip.CreateACircleTangentToAnObjectPassingThroughAPointWith")
            Case CircleMode.TangentCenterCurveRadius
                _btnCircle.TextLine1 = RibbonText.Text("Label.Circle")
                _btnCircle.TextLine2 = ""
                _btnCircle.ImageLarge = My.Resources.円_中心接物と接物と半径48
                MainText = RibbonText.Text("Label.TangentCenterLocusAndRadius")
                ' This tooltip asks for a tangent object and then an object that carries the
                ' center, which is the input order the command itself expects.
                smallText = RibbonText.Text("Tip.SelectATangentObjectAnObjectOnWhichToPlaceTheCenter")
        End Select

        ' Writing the tooltip after the Select keeps heading and description in step for every
        ' mode that matched.
        _btnCircle.ToolTipValues.Heading = MainText
        _btnCircle.ToolTipValues.Description = smallText
        _btnCircle.ToolTipValues.EnableToolTips = True
    End Sub

#End Region

#Region "円弧系"

    ''' <summary>
    ''' Repeats the last chosen arc mode; the caption already reflects `_currentArcMode`, so it is
    ''' not redrawn here.
    ''' </summary>
    Private Sub Arc_MainClick(sender As Object, e As EventArgs)
        StartArcCommand(_currentArcMode)
    End Sub

    ''' <summary>
    ''' Same order as the circle handlers: store `Arc1`, redraw from the field, then start; the
    ''' caption method reads the field, not a parameter.
    ''' </summary>
    Private Sub Arc1_Click(sender As Object, e As EventArgs)
        _currentArcMode = ArcMode.Arc1
        UpdateArcButtonCaption()
        StartArcCommand(_currentArcMode)
    End Sub

    ''' <summary>
    ''' `Arc2` maps to the center-radius arc command.
    ''' </summary>
    Private Sub Arc2_Click(sender As Object, e As EventArgs)
        _currentArcMode = ArcMode.Arc2
        UpdateArcButtonCaption()
        StartArcCommand(_currentArcMode)
    End Sub

    ''' <summary>
    ''' `Arc3` maps to the two-points-and-radius arc command.
    ''' </summary>
    Private Sub Arc3_Click(sender As Object, e As EventArgs)
        _currentArcMode = ArcMode.Arc3
        UpdateArcButtonCaption()
        StartArcCommand(_currentArcMode)
    End Sub

    ''' <summary>
    ''' `Arc4` maps to the three-point arc command.
    ''' </summary>
    Private Sub Arc4_Click(sender As Object, e As EventArgs)
        _currentArcMode = ArcMode.Arc4
        UpdateArcButtonCaption()
        StartArcCommand(_currentArcMode)
    End Sub

    ''' <summary>
    ''' `Arc5` to `Arc8` are the tangent-based arc variants, mirroring circle modes `Circle6` to
    ''' `Circle9`.
    ''' </summary>
    Private Sub Arc5_Click(sender As Object, e As EventArgs)
        _currentArcMode = ArcMode.Arc5
        UpdateArcButtonCaption()
        StartArcCommand(_currentArcMode)
    End Sub

    Private Sub Arc6_Click(sender As Object, e As EventArgs)
        _currentArcMode = ArcMode.Arc6
        UpdateArcButtonCaption()
        StartArcCommand(_currentArcMode)
    End Sub

    Private Sub Arc7_Click(sender As Object, e As EventArgs)
        _currentArcMode = ArcMode.Arc7
        UpdateArcButtonCaption()
        StartArcCommand(_currentArcMode)
    End Sub

    Private Sub Arc8_Click(sender As Object, e As EventArgs)
        _currentArcMode = ArcMode.Arc8
        UpdateArcButtonCaption()
        StartArcCommand(_currentArcMode)
    End Sub

    ''' <summary>
    ''' Maps an arc mode to its canvas menu id, checking `myFrame` in each branch; an unmatched mode
    ''' starts nothing.
    ''' </summary>
    Private Sub StartArcCommand(mode As ArcMode)
        Select Case mode
            Case ArcMode.Arc1
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Arc.CenterStartEnd")
            Case ArcMode.Arc2
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Arc.CenterRadius")
            Case ArcMode.Arc3
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Arc.2PointsRadius")
            Case ArcMode.Arc4
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Arc.3Points")
            Case ArcMode.Arc5
                If myFrame Is Nothing = True Then Exit Sub
                ' The tangent arc ids follow the same naming as the tangent circle ids, with `Arc`
                ' in place of `Circle`.
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Arc.ThreeTangents")
            Case ArcMode.Arc6
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Arc.TwoTangentsPoint")
            Case ArcMode.Arc7
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Arc.TwoTangentsRadius")
            Case ArcMode.Arc8
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Arc.TangentPointRadius") '接物点半径円弧
        End Select
    End Sub

    ''' <summary>
    ''' Redraws the arc button from `_currentArcMode`, and returns while `_btnArc` is Nothing. Only
    ''' `TextLine1` and `ImageLarge` are set on the button, so `TextLine2` keeps whatever value it
    ''' already had.
    ''' </summary>
    Private Sub UpdateArcButtonCaption()
        If _btnArc Is Nothing = True Then Return
        ' Empty defaults mean an unmatched arc mode leaves a blank but enabled tooltip.
        Dim MainText As String = ""
        Dim smallText As String = ""
        Select Case _currentArcMode
            Case ArcMode.Arc1
                ' `Label.Arc` is the caption in every branch; the image and tooltip are what tell
                ' the modes apart.
                _btnArc.TextLine1 = RibbonText.Text("Label.Arc")
                _btnArc.ImageLarge = My.Resources.円弧_中心と点48
                MainText = RibbonText.Text("Label.CenterAndPoint")
                smallText = RibbonText.Text("Tip.CreateAnArcUsingACenterAPointOnTheArcAnd")
            Case ArcMode.Arc2
                _btnArc.TextLine1 = RibbonText.Text("Label.Arc")
                _btnArc.ImageLarge = My.Resources.円弧_半径と点48
                MainText = RibbonText.Text("Label.CenterRadius")
                smallText = RibbonText.Text("Tip.CreateAnArcUsingACenterARadiusOrPointOnThe")
            Case ArcMode.Arc3
                _btnArc.TextLine1 = RibbonText.Text("Label.Arc")
                _btnArc.ImageLarge = My.Resources.円弧_２点と半径48
                MainText = RibbonText.Text("Label.TwoPointsRadius")
                smallText = RibbonText.Text("Tip.CreateAnArcUsingTwoPointsARadiusAndStartAndEnd")
            Case ArcMode.Arc4
                _btnArc.TextLine1 = RibbonText.Text("Label.Arc")
                _btnArc.ImageLarge = My.Resources.円弧_３点48
                MainText = RibbonText.Text("Label.ThreePoints")
                smallText = RibbonText.Text("Tip.CreateAnArcThroughThreePoints")
            Case ArcMode.Arc5
                _btnArc.TextLine1 = RibbonText.Text("Label.Arc")
                _btnArc.ImageLarge = My.Resources.円弧_3接物48
                MainText = RibbonText.Text("Label.ThreeTangents")
                smallText = RibbonText.Text("Tip.CreateAnArcTangentToThreeObjectsWithStartAndEndAngles")
            Case ArcMode.Arc6
                _btnArc.TextLine1 = RibbonText.Text("Label.Arc")
                _btnArc.ImageLarge = My.Resources.円弧_2接物と点48
                MainText = RibbonText.Text("Label.TwoTangentsPoint")
                smallText = RibbonText.Text("Tip.CreateAnArcTangentToTwoObjectsThroughAPointWithStart")
            Case ArcMode.Arc7
                _btnArc.TextLine1 = RibbonText.Text("Label.Arc")
                _btnArc.ImageLarge = My.Resources.円弧_2接物と半径48
                MainText = RibbonText.Text("Label.TwoTangentsRadius")
                smallText = RibbonText.Text("Tip.CreateAnArcTangentToTwoObjectsWithARadiusAndStart")
            Case ArcMode.Arc8
                _btnArc.TextLine1 = RibbonText.Text("Label.Arc")
                _btnArc.ImageLarge = My.Resources.円弧_接物と点と半径48
                MainText = RibbonText.Text("Label.TangentPointAndRadius")
                smallText = RibbonText.Text("Tip.CreateAnArcUsingATangentObjectAPointARadiusAnd")
        End Select

        ' The tooltip is updated after the Select, the same way as the other caption methods in
        ' this class.
        _btnArc.ToolTipValues.Heading = MainText
        _btnArc.ToolTipValues.Description = smallText
        _btnArc.ToolTipValues.EnableToolTips = True
    End Sub

#End Region

#Region "四角系"

    ''' <summary>
    ''' Re-runs the last chosen rectangle-group mode without redrawing the button.
    ''' </summary>
    Private Sub Rect_MainClick(sender As Object, e As EventArgs)
        StartRectCommand(_currentRectMode)
    End Sub

    ''' <summary>
    ''' Store the mode, redraw from the field, then start the command, in that order, as in the
    ''' other families.
    ''' </summary>
    Private Sub Rect1_Click(sender As Object, e As EventArgs)
        _currentRectMode = RectMode.Rect1
        UpdateRectButtonCaption()
        StartRectCommand(_currentRectMode)
    End Sub

    Private Sub Rect2_Click(sender As Object, e As EventArgs)
        _currentRectMode = RectMode.Rect2
        UpdateRectButtonCaption()
        StartRectCommand(_currentRectMode)
    End Sub

    ''' <summary>
    ''' `Rect3` maps to the two-points-and-height rectangle command.
    ''' </summary>
    Private Sub Rect3_Click(sender As Object, e As EventArgs)
        _currentRectMode = RectMode.Rect3
        UpdateRectButtonCaption()
        StartRectCommand(_currentRectMode)

    End Sub

    Private Sub Rect4_Click(sender As Object, e As EventArgs)
        _currentRectMode = RectMode.Rect4
        UpdateRectButtonCaption()
        StartRectCommand(_currentRectMode)
    End Sub

    ''' <summary>
    ''' `Rect5` lives on the rectangle button but starts the general polygon command, not a
    ''' rectangle command.
    ''' </summary>
    Private Sub Rect5_Click(sender As Object, e As EventArgs)
        _currentRectMode = RectMode.Rect5
        UpdateRectButtonCaption()
        StartRectCommand(_currentRectMode)
    End Sub

    ''' <summary>
    ''' `Rect6` maps to the center-width-height rectangle command.
    ''' </summary>
    Private Sub Rect6_Click(sender As Object, e As EventArgs)
        _currentRectMode = RectMode.Rect6
        UpdateRectButtonCaption()
        StartRectCommand(_currentRectMode)
    End Sub

    ''' <summary>
    ''' Maps a rectangle-group mode to its menu id, checking `myFrame` per branch. Four of the six
    ''' ids are under `MenuId.Constr.Rect`; `Rect5` goes to `MenuId.Constr.Polygon`.
    ''' </summary>
    Private Sub StartRectCommand(mode As RectMode)
        Select Case mode
            Case RectMode.Rect1
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Rect.2DiagonalPoints")
            Case RectMode.Rect2
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Rect.PointWidthHeightAngle")
            Case RectMode.Rect3
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Rect.2PointsHeight")
            Case RectMode.Rect4
                If myFrame Is Nothing = True Then Exit Sub
                ' The parallelogram is grouped with the rectangles and reached through `Rect4`.
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Rect.Parallelogram")
            Case RectMode.Rect5
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Polygon")
            Case RectMode.Rect6
                If myFrame Is Nothing = True Then Exit Sub
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Rect.CenterWidthHeight")
        End Select
    End Sub

    ''' <summary>
    ''' The rectangle button is icon-only: each branch clears `TextLine1` and sets `ImageSmall`,
    ''' where the other buttons set `ImageLarge`. The label and description therefore appear only in
    ''' the tooltip. It returns early while `_btnRect` is Nothing.
    ''' </summary>
    Private Sub UpdateRectButtonCaption()
        If _btnRect Is Nothing = True Then Return
        ' An unmatched mode leaves the icon unchanged and gives a blank, enabled tooltip.
        Dim MainText As String = ""
        Dim smallText As String = ""
        Select Case _currentRectMode
            Case RectMode.Rect1
                _btnRect.TextLine1 = ""
                _btnRect.ImageSmall = My.Resources.対角矩形24
                MainText = RibbonText.Text("Label.RectangleByCorners")
                smallText = RibbonText.Text("Tip.CreateARectangleBySelectingOppositeCorners")
            Case RectMode.Rect2
                _btnRect.TextLine1 = ""
                _btnRect.ImageSmall = My.Resources.矩形_幅と高さと角度24
                MainText = RibbonText.Text("Label.WidthHeightAndAngle")
                smallText = RibbonText.Text("Tip.CreateARectangleUsingWidthHeightAndAngle")
            Case RectMode.Rect3
                _btnRect.TextLine1 = ""
                _btnRect.ImageSmall = My.Resources.矩形_2点と高さ24
                MainText = RibbonText.Text("Label.TwoPointsAndHeight")
                smallText = RibbonText.Text("Tip.CreateARectangleUsingTwoPointsAndAHeight")
            Case RectMode.Rect4
                _btnRect.TextLine1 = ""
                _btnRect.ImageSmall = My.Resources.矩形_平行四辺形24
                MainText = RibbonText.Text("Label.Parallelogram")
                smallText = RibbonText.Text("Tip.CreateAParallelogramBySelectingPoints")
            Case RectMode.Rect5
                _btnRect.TextLine1 = ""
                _btnRect.ImageSmall = My.Resources.ポリゴン24
                MainText = RibbonText.Text("Label.Polygon")
                ' The polygon tooltip says the shape is inscribed or circumscribed, built from a
                ' center and a point.
                smallText = RibbonText.Text("Tip.CreateAnInscribedOrCircumscribedPolygonUsingACenterAndAPoint")
            Case RectMode.Rect6
                _btnRect.TextLine1 = ""
                _btnRect.ImageSmall = My.Resources.矩形_中心と幅高さ24
                MainText = RibbonText.Text("Label.CenterRectangle")
                smallText = RibbonText.Text("Tip.CreateARectangleUsingItsCenterWidthAndHeight")
        End Select

        ' Heading and description are set after the Select, so the tooltip is the only place the
        ' rectangle modes are named.
        _btnRect.ToolTipValues.Heading = MainText
        _btnRect.ToolTipValues.Description = smallText
        _btnRect.ToolTipValues.EnableToolTips = True
    End Sub

#End Region

#Region "楕円　"

    ''' <summary>
    ''' Repeats the stored ellipse mode, like the main-button handlers of the other families.
    ''' </summary>
    Private Sub ELL_MainClick(sender As Object, e As EventArgs)
        StartELLCommand(_currentELLMode)
    End Sub

    ''' <summary>
    ''' `ELL1` is the only ellipse entry handled here. It stores the mode, redraws the ellipse
    ''' button and starts the command, in the same order as the other families.
    ''' </summary>
    Private Sub ELL1_Click(sender As Object, e As EventArgs)
        _currentELLMode = ELLMode.ELL1
        UpdateELLButtonCaption()
        StartELLCommand(_currentELLMode)
    End Sub

#End Region

End Class
