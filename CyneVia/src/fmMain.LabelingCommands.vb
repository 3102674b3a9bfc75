' Ribbon handlers for three split buttons that place labels, dimensions and parts lists on the
' canvas. Clicking a dropdown item stores the chosen mode in a shared field, such as
' _currentLDMode. It then refreshes the main button's caption and image from that field and starts
' the matching repeatable command on CadCanvas1. Clicking the main button reruns whichever mode
' was stored last. Commands start only while myFrame is set, and the 3DIM group here has only a
' caption refresh.
#Region "Imports"

Imports RalveLin
Imports RalveLin.Forms
Imports RalveLin.UserInterface
Imports Krypton.Ribbon

#End Region

Partial Public Class fmMain
    Inherits Krypton.Toolkit.KryptonForm
    Implements IHoleEditorHost, ICommandHandler

#Region "LD Group"

    ''' <summary>
    ''' The main button takes no mode of its own. It repeats the mode last stored in _currentLDMode,
    ''' so the first click before any item is chosen runs whatever value that field starts with.
    ''' </summary>
    Private Sub LD_MainClick(sender As Object, e As EventArgs)
        StartLDCommand(_currentLDMode)
    End Sub

    Private Sub LD1_Click(sender As Object, e As EventArgs)
        ' The field must be set before UpdateLDButtonCaption is called, because that method reads
        ' _currentLDMode rather than taking a parameter. Swapping the two lines would leave the
        ' previous mode's caption on the button.
        _currentLDMode = LDMode.LD1
        UpdateLDButtonCaption()
        ' The command still starts even when the caption refresh did nothing because _btnLD is
        ' Nothing.
        StartLDCommand(_currentLDMode)
    End Sub

    Private Sub LD2_Click(sender As Object, e As EventArgs)
        _currentLDMode = LDMode.LD2
        UpdateLDButtonCaption()
        StartLDCommand(_currentLDMode)
    End Sub

    Private Sub LD3_Click(sender As Object, e As EventArgs)
        _currentLDMode = LDMode.LD3
        UpdateLDButtonCaption()
        StartLDCommand(_currentLDMode)
    End Sub

    Private Sub LD4_Click(sender As Object, e As EventArgs)
        _currentLDMode = LDMode.LD4
        UpdateLDButtonCaption()
        StartLDCommand(_currentLDMode)
    End Sub

    Private Sub LD5_Click(sender As Object, e As EventArgs)
        _currentLDMode = LDMode.LD5
        UpdateLDButtonCaption()
        StartLDCommand(_currentLDMode)
    End Sub

    Private Sub LD6_Click(sender As Object, e As EventArgs)
        _currentLDMode = LDMode.LD6
        UpdateLDButtonCaption()
        StartLDCommand(_currentLDMode)
    End Sub

    Private Sub LD7_Click(sender As Object, e As EventArgs)
        _currentLDMode = LDMode.LD7
        UpdateLDButtonCaption()
        StartLDCommand(_currentLDMode)
    End Sub

    ''' <summary>
    ''' This item follows the same pattern as LD1 to LD7, so the main button will repeat the surface
    ''' label command afterward.
    ''' </summary>
    Private Sub SurfaceLabel_Click(sender As Object, e As EventArgs)
        _currentLDMode = LDMode.SurfaceLabel
        UpdateLDButtonCaption()
        StartLDCommand(_currentLDMode)
    End Sub

    ''' <summary>
    ''' Maps each mode to a command identifier string and passes it to
    ''' CadCanvas1.ExecuteRepeatableCommand. Each branch returns early when myFrame is Nothing. In
    ''' that case no command runs, but the caller has already changed the mode and caption.
    ''' </summary>
    Private Sub StartLDCommand(mode As LDMode)
        Select Case mode
            Case LDMode.LD1
                If myFrame Is Nothing Then
                    Return
                End If
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Labeling.Dimension")

            Case LDMode.LD2
                If myFrame Is Nothing Then
                    Return
                End If
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Point.Dimension")
            Case LDMode.LD3
                If myFrame Is Nothing Then
                    Return
                End If
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Labeling.Balloon")

            Case LDMode.LD4
                If myFrame Is Nothing Then
                    Return
                End If
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Labeling.Marker")

            Case LDMode.LD5
                If myFrame Is Nothing Then
                    Return
                End If
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.GeometricTolerance")

            Case LDMode.LD6
                If myFrame Is Nothing Then
                    Return
                End If
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.DatumIdentifier")

            Case LDMode.LD7
                If myFrame Is Nothing Then
                    Return
                End If
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.SurfaceFinish")

            Case LDMode.SurfaceLabel
                If myFrame Is Nothing Then
                    Return
                End If
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.SurfaceLabel")

            ' Any mode not listed falls here and starts nothing.
            Case Else

        End Select
    End Sub


    ''' <summary>
    ''' Sets both the caption and the small image from the current mode, and does nothing at all
    ''' until _btnLD exists. Most captions come from RibbonText keys.
    ''' </summary>
    Private Sub UpdateLDButtonCaption()
        If _btnLD IsNot Nothing Then
            Select Case _currentLDMode
                Case LDMode.LD1
                    _btnLD.TextLine1 = RibbonText.Text("Label.Leader")
                    _btnLD.ImageSmall = My.Resources.引き出し線24
                Case LDMode.LD2
                    _btnLD.TextLine1 = RibbonText.Text("Label.CoordinateLeader")
                    _btnLD.ImageSmall = My.Resources.座標寸法24
                Case LDMode.LD3
                    _btnLD.TextLine1 = RibbonText.Text("Label.Balloon")
                    _btnLD.ImageSmall = My.Resources.バルーン24
                Case LDMode.LD4
                    _btnLD.TextLine1 = RibbonText.Text("Label.Marker")
                    _btnLD.ImageSmall = My.Resources.マーカー24
                Case LDMode.LD5
                    _btnLD.TextLine1 = RibbonText.Text("Label.GeometricTolerance")
                    _btnLD.ImageSmall = My.Resources.幾何公差24
                Case LDMode.LD6
                    _btnLD.TextLine1 = RibbonText.Text("Label.Datum")
                    _btnLD.ImageSmall = My.Resources.データム24
                Case LDMode.LD7
                    _btnLD.TextLine1 = RibbonText.Text("Label.SurfaceFinish")
                    _btnLD.ImageSmall = My.Resources.仕上げ記号24
                Case LDMode.SurfaceLabel
                    ' Unlike the other modes, this caption is read from the menu string table with
                    ' the same identifier that StartLDCommand executes. The button text therefore
                    ' matches that command's menu entry.
                    _btnLD.TextLine1 = RalveLin.UserInterface.StringTable.GetString("MenuId.Constr.SurfaceLabel", StringTable.Category.Menu)
                    _btnLD.ImageSmall = My.Resources.ラベル貼り付け24
                ' An unlisted mode leaves the button's previous caption and image in place.
                Case Else

            End Select

        End If
    End Sub

#End Region

#Region "DIM Group"

    ''' <summary>
    ''' Works like UpdateLDButtonCaption, but for the ten DIMMode3 values held in _current3DIMMode.
    ''' It pairs each value with a RibbonText key and an image, and skips everything when _btn3DIM
    ''' is Nothing.
    ''' </summary>
    Private Sub Update3DIMButtonCaption()
        If _btn3DIM IsNot Nothing Then
            Select Case _current3DIMMode
                Case DIMMode3.DIM1
                    _btn3DIM.TextLine1 = RibbonText.Text("Label.Horizontal")
                    _btn3DIM.ImageSmall = My.Resources.DIM1_24
                Case DIMMode3.DIM2
                    _btn3DIM.TextLine1 = RibbonText.Text("Label.Vertical")
                    _btn3DIM.ImageSmall = My.Resources.垂直寸法24
                Case DIMMode3.DIM3
                    _btn3DIM.TextLine1 = RibbonText.Text("Label.Length")
                    _btn3DIM.ImageSmall = My.Resources.DIM2_24
                Case DIMMode3.DIM4
                    _btn3DIM.TextLine1 = RibbonText.Text("Label.BetweenObjects")
                    _btn3DIM.ImageSmall = My.Resources.要素間寸法24
                Case DIMMode3.DIM5
                    _btn3DIM.TextLine1 = RibbonText.Text("Label.Radius")
                    _btn3DIM.ImageSmall = My.Resources.DIM4_24
                Case DIMMode3.DIM6
                    _btn3DIM.TextLine1 = RibbonText.Text("Label.Diameter")
                    _btn3DIM.ImageSmall = My.Resources.DIM5_24
                Case DIMMode3.DIM7
                    _btn3DIM.TextLine1 = RibbonText.Text("Label.AngleBetweenObjects")
                    _btn3DIM.ImageSmall = My.Resources.要素間角度24
                Case DIMMode3.DIM8
                    _btn3DIM.TextLine1 = RibbonText.Text("Label.ThreePointAngle")
                    _btn3DIM.ImageSmall = My.Resources._3点角度24
                Case DIMMode3.DIM9
                    _btn3DIM.TextLine1 = RibbonText.Text("Label.FourPointAngle")
                    _btn3DIM.ImageSmall = My.Resources._4点角度24
                Case DIMMode3.DIM10
                    _btn3DIM.TextLine1 = RibbonText.Text("Label.ChamferDimension")
                    _btn3DIM.ImageSmall = My.Resources.面取り寸法24
                Case Else

            End Select

        End If
    End Sub

#End Region

#Region "PR Group"

    ''' <summary>
    ''' Like LD_MainClick, this reruns the mode stored in _currentPRMode.
    ''' </summary>
    Private Sub PR_MainClick(sender As Object, e As EventArgs)
        StartPRCommand(_currentPRMode)
    End Sub

    Private Sub PR1_Click(sender As Object, e As EventArgs)
        ' As in the LD group, the mode is stored before the caption refresh because
        ' UpdatePRButtonCaption reads the field.
        _currentPRMode = PRMode.PR1
        UpdatePRButtonCaption()
        StartPRCommand(_currentPRMode)
    End Sub

    ''' <summary>
    ''' Only PR1 maps to a command, the parts list. It uses the same myFrame guard as the LD modes,
    ''' and any other value does nothing.
    ''' </summary>
    Private Sub StartPRCommand(mode As PRMode)
        Select Case mode
            Case PRMode.PR1
                If myFrame Is Nothing Then
                    Return
                End If
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Labeling.PartsList")
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' There is no Case Else, so any value other than PR1 leaves _btnpr unchanged. Nothing happens
    ''' until _btnpr exists.
    ''' </summary>
    Private Sub UpdatePRButtonCaption()
        If _btnpr IsNot Nothing Then
            Select Case _currentPRMode
                Case PRMode.PR1
                    _btnpr.TextLine1 = RibbonText.Text("Label.PartsList")
                    _btnpr.ImageSmall = My.Resources.部品表24

            End Select

        End If
    End Sub


#End Region


End Class
