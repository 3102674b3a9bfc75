' Turns ribbon split-button clicks into drawing commands for ellipses, elliptical arcs, hatching
' and images, splines and clothoids, points, solid primitives, solid and surface sweeps, and WP.
' Each group keeps its chosen sub-command in a _current…Mode field. A sub-item handler writes that
' field, refreshes the group's button from it, and then starts the command. A main-click handler
' replays the stored mode without touching the button. Commands run only while myFrame is
' assigned. Most are started by passing a command ID string to
' CadCanvas1.ExecuteRepeatableCommand, while the divide-point mode hands a new ConstrDivide action
' to myFrame.
Imports System.ComponentModel
Imports CyneVia.JdcAdd
Imports RalveLin
Imports RalveLin.DocumentAggregate
Imports RalveLin.Actions
Imports RalveLin.Entities
Imports RalveLin.Forms
Imports RalveLin.Geometry
Imports RalveLin.Model
Imports RalveLin.Selection
Imports RalveLin.UserInterface
Imports RalveLin.UserInterface.UiCommand
Imports RalveLin.Surfaces
Imports Krypton.Toolkit
Imports Krypton.Ribbon

Partial Public Class fmMain
	Inherits KryptonForm

	Implements IHoleEditorHost, ICommandHandler

#Region "ELL Command Mode Management"

	''' <summary>
	''' The mode field must be written before UpdateELLButtonCaption runs, because that method reads
	''' _currentELLMode rather than taking a parameter. If the order were swapped, the button would
	''' show the previous mode while the new command starts. Every sub-item handler below keeps this
	''' same assign, update, start order.
	''' </summary>
	Private Sub ELL2_Click(sender As Object, e As EventArgs)
		_currentELLMode = ELLMode.ELL2
		UpdateELLButtonCaption()
		StartELLCommand(_currentELLMode)
	End Sub

	' Method to start commands for all ELL modes

	Private Sub StartELLCommand(mode As ELLMode)
		' Maps the mode to a command ID string for CadCanvas1. Although the command goes to
		' CadCanvas1, the guard tests myFrame, so nothing starts while myFrame is Nothing. There
		' is no Case Else, so a mode value not listed here is silently ignored.
		Select Case mode
			Case ELLMode.ELL1
				If myFrame IsNot Nothing Then CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Ellipse.CenterRadius")
			Case ELLMode.ELL2
				If myFrame IsNot Nothing Then CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Ellipse.2PointsDirections")
		End Select
	End Sub

	' Method to update the button caption based on the selected mode
	Private Sub UpdateELLButtonCaption()
		' The button can be missing while the mode field has already changed, so the next main
		' click still runs the newly chosen mode even though nothing was redrawn.
		If _btnELL IsNot Nothing Then
			' Get localized mode names
			Dim modeText As String = ""
			Dim tooltipText As String = ""

			Select Case _currentELLMode
				Case ELLMode.ELL1
					_btnELL.TextLine1 = ""
					' The ellipse button uses 24-pixel small images and clears TextLine1, so on
					' the ribbon the mode is shown only by the icon and then named in the tooltip.
					_btnELL.ImageSmall = My.Resources.楕円長編短編指示24
					modeText = RibbonText.Text("Label.MajorAndMinorAxes")
					tooltipText = RibbonText.Text("Tip.CreateAnEllipseBySpecifyingItsMajorAndMinorAxes")
				Case ELLMode.ELL2
					_btnELL.TextLine1 = ""
					_btnELL.ImageSmall = My.Resources.楕円_2点と2方向24
					modeText = RibbonText.Text("Label.TwoPointsTwoDirections")
					tooltipText = RibbonText.Text("Tip.CreateAnEllipseUsingTwoPointsAndTwoDirections")
			End Select

			' Update ToolTip with the current mode information and tooltip
			With _btnELL.ToolTipValues
				' Heading receives the short mode label and Description the longer hint, both
				' fetched through RibbonText. Tooltips are re-enabled on every refresh, so the
				' button shows them after any mode change.
				.Heading = modeText
				.Description = tooltipText
				.EnableToolTips = True
			End With
		End If
	End Sub

#End Region

#Region "EARC Command Mode Management"

	''' <summary>
	''' The main click reuses _currentEARCMode as it is and skips the caption update, because the
	''' button already reflects that mode from the last sub-item click.
	''' </summary>
	Private Sub EARC_MainClick(sender As Object, e As EventArgs)
		StartEARCCommand(_currentEARCMode)
	End Sub

	Private Sub EARC1_Click(sender As Object, e As EventArgs)
		_currentEARCMode = EARCMode.ELLA1
		UpdateEARCButtonCaption()
		StartEARCCommand(_currentEARCMode)
	End Sub

	Private Sub EARC2_Click(sender As Object, e As EventArgs)
		_currentEARCMode = EARCMode.ELLA2
		UpdateEARCButtonCaption()
		StartEARCCommand(_currentEARCMode)
	End Sub

	' Method to start commands for all EARC modes

	Private Sub StartEARCCommand(mode As EARCMode)
		' Mirrors StartELLCommand with the elliptical-arc IDs: ELLA1 pairs with the CenterRadius
		' variant and ELLA2 with the 2PointsDirections variant.
		Select Case mode
			Case EARCMode.ELLA1
				If myFrame IsNot Nothing Then CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Ellipsearc.CenterRadius")
			Case EARCMode.ELLA2
				If myFrame IsNot Nothing Then CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Ellipsearc.2PointsDirections")
		End Select
	End Sub

	' Method to update the button caption based on the selected mode
	Private Sub UpdateEARCButtonCaption()
		' Same layout as the ellipse button: a small image, an empty first text line, and the mode
		' name and hint in the tooltip.
		If _btnEARC IsNot Nothing Then
			' Get localized mode names
			Dim modeText As String = ""
			Dim tooltipText As String = ""

			Select Case _currentEARCMode
				Case EARCMode.ELLA1
					_btnEARC.TextLine1 = ""
					_btnEARC.ImageSmall = My.Resources.楕円弧長編短編指示24
					modeText = RibbonText.Text("Label.MajorMinorAxes")
					tooltipText = RibbonText.Text("Tip.CreateAnEllipticalArcUsingMajorAndMinorAxesAndStartAnd")
				Case EARCMode.ELLA2
					_btnEARC.TextLine1 = ""
					_btnEARC.ImageSmall = My.Resources.楕円弧_2点と2方向24
					modeText = RibbonText.Text("Label.TwoPointsTwoDirections")
					tooltipText = RibbonText.Text("Tip.CreateAnEllipticalArcUsingTwoPointsTwoDirectionsAndStartAnd")
			End Select

			' Update ToolTip with the current mode information and tooltip
			With _btnEARC.ToolTipValues
				.Heading = modeText
				.Description = tooltipText
				.EnableToolTips = True
			End With
		End If
	End Sub

#End Region

#Region "HAT Command Mode Management"

	' Constant for closed contour check command

	Private Sub HAT_MainClick(sender As Object, e As EventArgs)
		' Replays whichever of the six hatch-group modes was picked last. With HAT6 this means the
		' selection condition in StartHATCommand is checked again on every main click.
		StartHATCommand(_currentHATMode)
	End Sub

	Private Sub HAT1_Click(sender As Object, e As EventArgs)
		_currentHATMode = HATMode.HAT1
		UpdateHATButtonCaption()
		StartHATCommand(_currentHATMode)
	End Sub

	Private Sub HAT2_Click(sender As Object, e As EventArgs)
		_currentHATMode = HATMode.HAT2
		UpdateHATButtonCaption()
		StartHATCommand(_currentHATMode)
	End Sub

	Private Sub HAT3_Click(sender As Object, e As EventArgs)
		_currentHATMode = HATMode.HAT3
		UpdateHATButtonCaption()
		StartHATCommand(_currentHATMode)
	End Sub

	Private Sub HAT4_Click(sender As Object, e As EventArgs)
		_currentHATMode = HATMode.HAT4
		UpdateHATButtonCaption()
		StartHATCommand(_currentHATMode)
	End Sub

	Private Sub HAT5_Click(sender As Object, e As EventArgs)
		_currentHATMode = HATMode.HAT5
		UpdateHATButtonCaption()
		StartHATCommand(_currentHATMode)
	End Sub

	Private Sub HAT6_Click(sender As Object, e As EventArgs)
		_currentHATMode = HATMode.HAT6
		UpdateHATButtonCaption()
		StartHATCommand(_currentHATMode)
	End Sub

	' Method to start commands for all HAT modes

	Private Sub StartHATCommand(mode As HATMode)
		' HAT1 to HAT5 differ only in the ID they send. HAT4 and HAT5 place pictures rather than
		' hatches, but they share this button and its mode field.
		Select Case mode
			Case HATMode.HAT1
				If myFrame IsNot Nothing Then CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Hatch.WithHoles")
			Case HATMode.HAT2
				If myFrame IsNot Nothing Then CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Hatch.Inside")
			Case HATMode.HAT3
				If myFrame IsNot Nothing Then CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Boundary")
			Case HATMode.HAT4
				If myFrame IsNot Nothing Then CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Picture.RefPointWidthHeight")
			Case HATMode.HAT5
				If myFrame IsNot Nothing Then CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Picture.RefPoint2Directions")
			' The closed-contour check runs only when a select action exists and holds at least
			' one selected object. AndAlso stops before GetSelectedObjects is called when
			' currentSelectAction is Nothing. With an empty selection the click does nothing, yet
			' HAT6_Click has already stored the mode and switched the caption. The ID comes from
			' ClosedContourCheckCommandId instead of a literal string.
			Case HATMode.HAT6
				' 閉図形チェックはコマンドID経由で実行します。
				If myFrame IsNot Nothing AndAlso currentSelectAction IsNot Nothing AndAlso
					currentSelectAction.GetSelectedObjects().Count <> 0 Then
					CadCanvas1.ExecuteRepeatableCommand(ClosedContourCheckCommandId)
				End If
		End Select
	End Sub

	' Method to update the button caption based on the selected mode
	Private Sub UpdateHATButtonCaption()
		' Same pattern as the ellipse button, extended to six cases. Each case sets the small
		' image, clears the text, and loads the label and tip keys for the tooltip.
		If _btnHAT IsNot Nothing Then
			' Get localized mode names
			Dim modeText As String = ""
			Dim tooltipText As String = ""

			Select Case _currentHATMode
				Case HATMode.HAT1
					_btnHAT.TextLine1 = ""
					_btnHAT.ImageSmall = My.Resources.ハッチング24
					modeText = RibbonText.Text("Label.Hatch")
					tooltipText = RibbonText.Text("Tip.FindAClosedRegionAroundTheSelectedPointAndHatchItExcluding")
				Case HATMode.HAT2
					_btnHAT.TextLine1 = ""
					_btnHAT.ImageSmall = My.Resources.単純ハッチング24
					modeText = RibbonText.Text("Label.SolidRegionHatch")
					tooltipText = RibbonText.Text("Tip.FindAClosedRegionAroundTheSelectedPointAndHatchItsOutermost")
				Case HATMode.HAT3
					_btnHAT.TextLine1 = ""
					_btnHAT.ImageSmall = My.Resources.境界線24
					modeText = RibbonText.Text("Label.Boundary")
					tooltipText = RibbonText.Text("Tip.CreateTheBoundaryOfAClosedRegionAroundTheSelectedPoint")
				Case HATMode.HAT4
					_btnHAT.TextLine1 = ""
					_btnHAT.ImageSmall = My.Resources.イメージ24
					modeText = RibbonText.Text("Label.Image")
					tooltipText = RibbonText.Text("Tip.PlaceAnImage")
				Case HATMode.HAT5
					_btnHAT.TextLine1 = ""
					_btnHAT.ImageSmall = My.Resources.イメージ2点指示24
					modeText = RibbonText.Text("Label.ImageByTwoPoints")
					tooltipText = RibbonText.Text("Tip.PlaceAnImageBySelectingTwoPoints")
				Case HATMode.HAT6
					_btnHAT.TextLine1 = ""
					_btnHAT.ImageSmall = My.Resources.閉図形チェック24
					modeText = RibbonText.Text("Label.CheckClosedProfile")
					tooltipText = RibbonText.Text("Tip.CheckWhetherTheSelectedObjectsFormAClosedProfile")
			End Select

			' Update ToolTip with the current mode information and tooltip
			With _btnHAT.ToolTipValues
				.Heading = modeText
				.Description = tooltipText
				.EnableToolTips = True
			End With
		End If
	End Sub

#End Region

#Region "Spline Command Mode Management"

	''' <summary>
	''' Replays the stored spline-group mode. The group covers a point-based B-spline, a helix and
	''' three clothoid variants.
	''' </summary>
	Private Sub Spline_MainClick(sender As Object, e As EventArgs)
		StartSplineCommand(_currentSPLINEMode)
	End Sub

	Private Sub SPline1_Click(sender As Object, e As EventArgs)
		_currentSPLINEMode = SplineMode.SPLINE1
		UpdateSplineButtonCaption()
		StartSplineCommand(_currentSPLINEMode)
	End Sub

	Private Sub SPline2_Click(sender As Object, e As EventArgs)
		_currentSPLINEMode = SplineMode.SPLINE2
		UpdateSplineButtonCaption()
		StartSplineCommand(_currentSPLINEMode)
	End Sub

	Private Sub SPline3_Click(sender As Object, e As EventArgs)
		_currentSPLINEMode = SplineMode.SPLINE3
		UpdateSplineButtonCaption()
		StartSplineCommand(_currentSPLINEMode)
	End Sub

	Private Sub SPline4_Click(sender As Object, e As EventArgs)
		_currentSPLINEMode = SplineMode.SPLINE4
		UpdateSplineButtonCaption()
		StartSplineCommand(_currentSPLINEMode)
	End Sub

	Private Sub SPline5_Click(sender As Object, e As EventArgs)
		_currentSPLINEMode = SplineMode.SPLINE5
		UpdateSplineButtonCaption()
		StartSplineCommand(_currentSPLINEMode)
	End Sub

	' Method to start commands for all Spline modes

	Private Sub StartSplineCommand(mode As SplineMode)
		' SPLINE3, SPLINE4 and SPLINE5 all start clothoid commands; they are told apart only by
		' the suffix on the ID string.
		Select Case mode
			Case SplineMode.SPLINE1
				If myFrame IsNot Nothing Then CadCanvas1.ExecuteRepeatableCommand("MenuID.Constr.BSpline.Points")
			Case SplineMode.SPLINE2
				If myFrame IsNot Nothing Then CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Helix")
			Case SplineMode.SPLINE3
				If myFrame IsNot Nothing Then CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Clothoid")
			Case SplineMode.SPLINE4
				If myFrame IsNot Nothing Then CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Clothoid.Basic")
			Case SplineMode.SPLINE5
				If myFrame IsNot Nothing Then CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Clothoid.Lines")
		End Select
	End Sub

	''' <summary>
	''' Unlike the ellipse and hatch buttons, this one never touches ToolTipValues, so its tooltip
	''' keeps whatever it held before. The mode is shown instead through TextLine1, which stays
	''' empty only for SPLINE1 and carries a localized label for the other four.
	''' </summary>
	Private Sub UpdateSplineButtonCaption()
		If _btnSpline IsNot Nothing Then
			Select Case _currentSPLINEMode
				Case SplineMode.SPLINE1
					_btnSpline.TextLine1 = ""
					_btnSpline.ImageSmall = My.Resources.すぷらいん24

				Case SplineMode.SPLINE2
					_btnSpline.TextLine1 = RibbonText.Text("Label.Helix")
					_btnSpline.ImageSmall = My.Resources.らせん24

				Case SplineMode.SPLINE3
					_btnSpline.TextLine1 = RibbonText.Text("Label.Clothoid")
					_btnSpline.ImageSmall = My.Resources.クロソイド曲線124

				Case SplineMode.SPLINE4
					_btnSpline.TextLine1 = RibbonText.Text("Label.BasicClothoidIP")
					_btnSpline.ImageSmall = My.Resources.クロソイド曲線224

				Case SplineMode.SPLINE5
					_btnSpline.TextLine1 = RibbonText.Text("Label.ClothoidNormalsTangentsAndCrossSections")
					_btnSpline.ImageSmall = My.Resources.クロソイド曲線324

			End Select
		End If
	End Sub

#End Region

#Region "TEN Command Mode Management"

	''' <summary>
	''' Replays the stored point mode, which may be either the plain point command or the divide
	''' action.
	''' </summary>
	Private Sub TEN_MainClick(sender As Object, e As EventArgs)
		StartTENCommand(_currentTENMode)
	End Sub

	Private Sub TEN1_Click(sender As Object, e As EventArgs)
		_currentTENMode = TenMode.POINT1
		UpdateTENButtonCaption()
		StartTENCommand(_currentTENMode)
	End Sub

	Private Sub TEN2_Click(sender As Object, e As EventArgs)
		_currentTENMode = TenMode.POINT2
		UpdateTENButtonCaption()
		StartTENCommand(_currentTENMode)
	End Sub

	' Method to start commands for all Point modes

	Private Sub StartTENCommand(mode As TenMode)
		Select Case mode
			Case TenMode.POINT1
				If myFrame IsNot Nothing Then CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Point")
			' POINT2 creates a fresh ConstrDivide on every call and passes it to
			' myFrame.SetAction. It goes straight to myFrame instead of through CadCanvas1 and a
			' command ID.
			Case TenMode.POINT2
				'点・ディバイド
				If myFrame IsNot Nothing Then
					myFrame.SetAction(New ConstrDivide)
				End If
		End Select
	End Sub

	''' <summary>
	''' Only the small image changes between the two point modes. TextLine1 is cleared in both and
	''' the tooltip is left alone.
	''' </summary>
	Private Sub UpdateTENButtonCaption()
		If _btnTEN IsNot Nothing Then
			Select Case _currentTENMode
				Case TenMode.POINT1
					_btnTEN.TextLine1 = ""
					_btnTEN.ImageSmall = My.Resources.点24

				Case TenMode.POINT2
					_btnTEN.TextLine1 = ""
					_btnTEN.ImageSmall = My.Resources.ディバイド24

			End Select
		End If
	End Sub

#End Region

#Region "BOX Command Mode Management"

	''' <summary>
	''' Replays the last chosen solid primitive: box, cylinder, cone, sphere or torus.
	''' </summary>
	Private Sub BOX_MainClick(sender As Object, e As EventArgs)
		StartBOXCommand(_currentBOXMode)
	End Sub

	Private Sub BOX1_Click(sender As Object, e As EventArgs)
		_currentBOXMode = BOXMode.BOX1
		UpdateBOXButtonCaption()
		StartBOXCommand(_currentBOXMode)
	End Sub

	Private Sub BOX2_Click(sender As Object, e As EventArgs)
		_currentBOXMode = BOXMode.BOX2
		UpdateBOXButtonCaption()
		StartBOXCommand(_currentBOXMode)
	End Sub

	Private Sub BOX3_Click(sender As Object, e As EventArgs)
		_currentBOXMode = BOXMode.BOX3
		UpdateBOXButtonCaption()
		StartBOXCommand(_currentBOXMode)
	End Sub

	Private Sub BOX4_Click(sender As Object, e As EventArgs)
		_currentBOXMode = BOXMode.BOX4
		UpdateBOXButtonCaption()
		StartBOXCommand(_currentBOXMode)
	End Sub

	Private Sub BOX5_Click(sender As Object, e As EventArgs)
		_currentBOXMode = BOXMode.BOX5
		UpdateBOXButtonCaption()
		StartBOXCommand(_currentBOXMode)
	End Sub

	' Method to start commands for all Box modes

	Private Sub StartBOXCommand(mode As BOXMode)
		' Each case wraps its call in a block If, but this behaves the same as the single-line
		' guards above: nothing runs without myFrame.
		Select Case mode
			Case BOXMode.BOX1
				If myFrame IsNot Nothing Then
					CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Box")
				End If
			Case BOXMode.BOX2
				If myFrame IsNot Nothing Then
					CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Cylinder")
				End If
			Case BOXMode.BOX3
				If myFrame IsNot Nothing Then
					CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Cone")
				End If
			Case BOXMode.BOX4
				If myFrame IsNot Nothing Then
					CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Sphere")
				End If
			Case BOXMode.BOX5
				If myFrame IsNot Nothing Then
					CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Torus")
				End If
		End Select
	End Sub

	''' <summary>
	''' This button uses 48-pixel large images together with a localized label, and no tooltip is
	''' set. The image shown on the ribbon therefore depends on which image slot the button
	''' displays.
	''' </summary>
	Private Sub UpdateBOXButtonCaption()
		If _btnBox IsNot Nothing Then
			Select Case _currentBOXMode
				Case BOXMode.BOX1
					_btnBox.TextLine1 = RibbonText.Text("Label.Box")
					_btnBox.ImageLarge = My.Resources.直方体48
				Case BOXMode.BOX2
					_btnBox.TextLine1 = RibbonText.Text("Label.Cylinder")
					_btnBox.ImageLarge = My.Resources.円柱48
				Case BOXMode.BOX3
					_btnBox.TextLine1 = RibbonText.Text("Label.Cone")
					_btnBox.ImageLarge = My.Resources.円錐48
				Case BOXMode.BOX4
					_btnBox.TextLine1 = RibbonText.Text("Label.Sphere")
					_btnBox.ImageLarge = My.Resources.球48
				Case BOXMode.BOX5
					_btnBox.TextLine1 = RibbonText.Text("Label.Torus")
					_btnBox.ImageLarge = My.Resources.円環体48
			End Select
		End If
	End Sub

#End Region

#Region "EX Command Mode Management"

	Private Sub EX_MainClick(sender As Object, e As EventArgs)
		StartEXCommand(_currentEXMode)
	End Sub

	''' <summary>
	''' Like every sub-item handler here, EX1 stores the mode, refreshes the large image and label,
	''' and then starts the solid command.
	''' </summary>
	Private Sub EX1_Click(sender As Object, e As EventArgs)
		_currentEXMode = EXMode.EX1
		UpdateEXButtonCaption()
		StartEXCommand(_currentEXMode)
	End Sub

	Private Sub EX2_Click(sender As Object, e As EventArgs)
		_currentEXMode = EXMode.EX2
		UpdateEXButtonCaption()
		StartEXCommand(_currentEXMode)
	End Sub

	Private Sub EX3_Click(sender As Object, e As EventArgs)
		_currentEXMode = EXMode.EX3
		UpdateEXButtonCaption()
		StartEXCommand(_currentEXMode)
	End Sub

	Private Sub EX4_Click(sender As Object, e As EventArgs)
		_currentEXMode = EXMode.EX4
		UpdateEXButtonCaption()
		StartEXCommand(_currentEXMode)
	End Sub

	Private Sub EX5_Click(sender As Object, e As EventArgs)
		_currentEXMode = EXMode.EX5
		UpdateEXButtonCaption()
		StartEXCommand(_currentEXMode)
	End Sub

	' Method to start commands for all EX modes

	Private Sub StartEXCommand(mode As EXMode)
		' The solid-sweep IDs live under MenuId.Constr.Solid and parallel the face IDs used by
		' StartMENCommand, except that there are no FromObject or NetworkSurface counterparts
		' here.
		Select Case mode
			Case EXMode.EX1
				If myFrame IsNot Nothing Then
					CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Solid.FaceExtrude")
				End If
			Case EXMode.EX2
				If myFrame IsNot Nothing Then
					CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Solid.FaceRotate")
				End If
			Case EXMode.EX3
				If myFrame IsNot Nothing Then
					CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Solid.RuledSolid")
				End If
			Case EXMode.EX4
				If myFrame IsNot Nothing Then
					CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Solid.Loft")
				End If
			Case EXMode.EX5
				If myFrame IsNot Nothing Then
					CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Solid.PathLoft")
				End If
		End Select
	End Sub

	Private Sub UpdateEXButtonCaption()
		If _btnEX IsNot Nothing Then
			Select Case _currentEXMode
				Case EXMode.EX1
					_btnEX.TextLine1 = RibbonText.Text("Label.Extrude")
					_btnEX.ImageLarge = My.Resources.押し出し48
				Case EXMode.EX2
					_btnEX.TextLine1 = RibbonText.Text("Label.Revolve")
					_btnEX.ImageLarge = My.Resources._3D回転48
				Case EXMode.EX3
					_btnEX.TextLine1 = RibbonText.Text("Label.Ruled")
					_btnEX.ImageLarge = My.Resources._3Dルールド48
				Case EXMode.EX4
					_btnEX.TextLine1 = RibbonText.Text("Label.Loft")
					' Loft reuses the Ruled image, so only the label tells EX3 and EX4 apart on
					' the button.
					_btnEX.ImageLarge = My.Resources._3Dルールド48
				Case EXMode.EX5
					_btnEX.TextLine1 = RibbonText.Text("Label.PathLoft")
					_btnEX.ImageLarge = My.Resources.ロフトスイープ48
			End Select
		End If
	End Sub

#End Region

#Region "MEN Command Mode Management"

	''' <summary>
	''' Replays the stored surface-creation mode, one of seven choices.
	''' </summary>
	Private Sub MEN_MainClick(sender As Object, e As EventArgs)
		StartMENCommand(_currentMENMode)
	End Sub

	Private Sub MEN1_Click(sender As Object, e As EventArgs)
		_currentMENMode = MENMode.MEN1
		UpdateMENButtonCaption()
		StartMENCommand(_currentMENMode)
	End Sub

	Private Sub MEN2_Click(sender As Object, e As EventArgs)
		_currentMENMode = MENMode.MEN2
		UpdateMENButtonCaption()
		StartMENCommand(_currentMENMode)
	End Sub

	Private Sub MEN3_Click(sender As Object, e As EventArgs)
		_currentMENMode = MENMode.MEN3
		UpdateMENButtonCaption()
		StartMENCommand(_currentMENMode)
	End Sub

	Private Sub MEN4_Click(sender As Object, e As EventArgs)
		_currentMENMode = MENMode.MEN4
		UpdateMENButtonCaption()
		StartMENCommand(_currentMENMode)
	End Sub

	Private Sub MEN5_Click(sender As Object, e As EventArgs)
		_currentMENMode = MENMode.MEN5
		UpdateMENButtonCaption()
		StartMENCommand(_currentMENMode)
	End Sub

	Private Sub MEN6_Click(sender As Object, e As EventArgs)
		_currentMENMode = MENMode.MEN6
		UpdateMENButtonCaption()
		StartMENCommand(_currentMENMode)
	End Sub

	Private Sub MEN7_Click(sender As Object, e As EventArgs)
		_currentMENMode = MENMode.MEN7
		UpdateMENButtonCaption()
		StartMENCommand(_currentMENMode)
	End Sub

	' Method to start commands for all MEN modes

	Private Sub StartMENCommand(mode As MENMode)
		' Uses the MenuId.Constr.Face IDs, which build surfaces from 2D objects instead of solids.
		' MEN4 and MEN7 have no counterpart in the solid group.
		Select Case mode
			Case MENMode.MEN1
				If myFrame IsNot Nothing Then
					CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Face.ObjectExtrude")
				End If
			Case MENMode.MEN2
				If myFrame IsNot Nothing Then
					CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Face.ObjectRotate")
				End If
			Case MENMode.MEN3
				If myFrame IsNot Nothing Then
					CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Face.RuledFace")
				End If
			Case MENMode.MEN4
				If myFrame IsNot Nothing Then
					CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Face.FromObject")
				End If
			Case MENMode.MEN5
				If myFrame IsNot Nothing Then
					CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Face.Loft")
				End If
			Case MENMode.MEN6
				If myFrame IsNot Nothing Then
					CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Face.PathLoft")
				End If
			Case MENMode.MEN7
				If myFrame IsNot Nothing Then
					CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Face.NetworkSurface")
				End If
		End Select
	End Sub

	''' <summary>
	''' This button combines both styles: TextLine1 is always the fixed Surface label beside a large
	''' image, and the specific mode appears only in the tooltip heading and description.
	''' </summary>
	Private Sub UpdateMENButtonCaption()
		If _btnMEN IsNot Nothing Then
			' Get localized mode names
			Dim modeText As String = ""
			Dim tooltipText As String = ""

			Select Case _currentMENMode
				Case MENMode.MEN1
					_btnMEN.TextLine1 = RibbonText.Text("Label.Surface")
					_btnMEN.ImageLarge = My.Resources.面の押し出し48
					modeText = RibbonText.Text("Label.Extrude")
					tooltipText = RibbonText.Text("Tip.Extrude2DObjectsSuchAsLinesToCreateSurfaces")
				Case MENMode.MEN2
					_btnMEN.TextLine1 = RibbonText.Text("Label.Surface")
					_btnMEN.ImageLarge = My.Resources.面の回転48
					modeText = RibbonText.Text("Label.Revolve")
					tooltipText = RibbonText.Text("Tip.Revolve2DObjectsSuchAsLinesToCreateSurfaces")
				Case MENMode.MEN3
					_btnMEN.TextLine1 = RibbonText.Text("Label.Surface")
					_btnMEN.ImageLarge = My.Resources.面ルールド48
					modeText = RibbonText.Text("Label.Ruled")
					tooltipText = RibbonText.Text("Tip.ConnectTwoObjectsSuchAsLinesToCreateARuledSurface")
				Case MENMode.MEN4
					_btnMEN.TextLine1 = RibbonText.Text("Label.Surface")
					_btnMEN.ImageLarge = My.Resources.面の作成48
					modeText = RibbonText.Text("Label.PlanarSurfaceFromOutline")
					tooltipText = RibbonText.Text("Tip.CreateAPlanarSurfaceFromAClosedBoundaryPath")
				Case MENMode.MEN5
					_btnMEN.TextLine1 = RibbonText.Text("Label.Surface")
					' Loft reuses the ruled-surface image, so MEN3 and MEN5 are distinguished by
					' the tooltip only.
					_btnMEN.ImageLarge = My.Resources.面ルールド48
					modeText = RibbonText.Text("Label.Loft")
					tooltipText = RibbonText.Text("Tip.CreateASmoothSurfaceThroughMultipleSectionsInSelectionOrder")
				Case MENMode.MEN6
					_btnMEN.TextLine1 = RibbonText.Text("Label.Surface")
					_btnMEN.ImageLarge = My.Resources.サーフェスロフトスイープ48
					modeText = RibbonText.Text("Label.PathLoft")
					tooltipText = RibbonText.Text("Tip.CreateASmoothSurfaceThroughMultipleSectionsAlongACenterPath")
				Case MENMode.MEN7
					_btnMEN.TextLine1 = RibbonText.Text("Label.Surface")
					_btnMEN.ImageLarge = My.Resources.ネットワークサーフェス48
					modeText = RibbonText.Text("Label.Network")
					tooltipText = RibbonText.Text("Tip.CreateASurfaceFromAnIntersectingNetworkOfCurvesInTwoDirections")
			End Select

			' Update ToolTip with the current mode information and tooltip
			With _btnMEN.ToolTipValues
				.Heading = modeText
				.Description = tooltipText
				.EnableToolTips = True
			End With
		End If
	End Sub

#End Region

#Region "WP Command Mode Management"

	''' <summary>
	''' Follows the same replay pattern as the other main clicks, passing the stored _currentWPMode
	''' to StartWPCommand.
	''' </summary>
	Private Sub WP_MainClick(sender As Object, e As EventArgs)
		StartWPCommand(_currentWPMode)
	End Sub

	''' <summary>
	''' Same assign, update, start order as the other groups, so UpdateWPButtonCaption sees WP1
	''' before the command starts.
	''' </summary>
	Private Sub WP1_Click(sender As Object, e As EventArgs)
		_currentWPMode = WPMode.WP1
		UpdateWPButtonCaption()
		StartWPCommand(_currentWPMode)
	End Sub

	Private Sub WP2_Click(sender As Object, e As EventArgs)
		_currentWPMode = WPMode.WP2
		UpdateWPButtonCaption()
		StartWPCommand(_currentWPMode)
	End Sub

#End Region

End Class
