' Routes clicks from the ribbon's section, fillet, face-edit, section-view, text and dimension
' split buttons to CAD canvas commands, and maps interference-check colors onto the project's
' color list. In each group, a dropdown item handler stores its choice in the group's mode field,
' refreshes the big button's caption and image from that field, and then starts the command for
' the same mode. The main-click handlers re-run whatever mode was last stored, so the mode fields
' are the state shared between a group's handlers. Every command start is skipped while myFrame is
' Nothing, and a mode with no matching Case runs nothing. The color helpers read a color from
' global settings and then reuse an existing color-list entry or pick a name that does not clash
' with a differently colored one.
Imports System.IO
Imports CyneVia.Automation.Surface
Imports CyneVia.Api.NativeTypes
Imports Krypton.Ribbon
Imports RalveLin.UserInterface
Imports RalveLin

Partial Public Class fmMain
    Inherits Krypton.Toolkit.KryptonForm
    Implements IHoleEditorHost
    Implements RalveLin.UserInterface.ICommandHandler

    '-----------------------------------------------------------------------
    ' SECTION（断面）ボタンの現在のモードを保持する変数
    '-----------------------------------------------------------------------

    '-----------------------------------------------------------------------
    ' FILLET3D（一覧フィレットドロップダウンボタン）の現在のモードを保持する変数
    '-----------------------------------------------------------------------

    '-----------------------------------------------------------------------
    ' MEN3D（面上処理）ボタンの現在のモードを保持する変数
    '-----------------------------------------------------------------------

    '-----------------------------------------------------------------------
    ' DANMEN3D（断面図）ボタンの現在のモードを保持する変数
    '-----------------------------------------------------------------------

    '-----------------------------------------------------------------------
    ' TEXT（文字）ボタンの現在のモードを保持する変数
    '-----------------------------------------------------------------------

    '-----------------------------------------------------------------------
    ' 3DIM（寸法入力_3D）ボタンの現在のモードを保持する変数
    '-----------------------------------------------------------------------

    '-----------------------------------------------------------------------
    ' SECTION（断面）ボタン　ハンドラ
    '-----------------------------------------------------------------------
    Private Sub SECTION2_Click(sender As Object, e As EventArgs)
        ' Store the mode first, because UpdateSECTIONButtonCaption reads _currentSECTIONMode
        ' rather than taking a parameter. Assigning it after the call would leave the caption and
        ' image showing the previous choice while the new command runs.
        _currentSECTIONMode = SECTIONMode.SECTION2
        UpdateSECTIONButtonCaption()
        StartSECTIONCommand(_currentSECTIONMode)
    End Sub

    ''' <summary>
    ''' Same three-step sequence as SECTION2_Click. Afterwards the stored mode is SECTION3, so any
    ''' later read of _currentSECTIONMode selects the interference check.
    ''' </summary>
    Private Sub SECTION3_Click(sender As Object, e As EventArgs)
        _currentSECTIONMode = SECTIONMode.SECTION3
        UpdateSECTIONButtonCaption()
        StartSECTIONCommand(_currentSECTIONMode)
    End Sub

    ''' <summary>
    ''' SECTION ボタンで実行するコマンドを開始する
    ''' </summary>
    Private Sub StartSECTIONCommand(mode As SECTIONMode)
        Select mode
            ' The mode arrives as a parameter, but both callers in this file pass the current
            ' field value. A value with no Case here falls through the Select and starts nothing.
            Case SECTIONMode.SECTION1
                '断面スケッチ作成
                If Not myFrame Is Nothing Then
                    ' Each branch checks myFrame before it touches CadCanvas1, so a click made
                    ' while no frame is set is ignored, even though the caption has already
                    ' changed.
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.PlaneIntersection")
                End If
            Case SECTIONMode.SECTION2
                'ソリッドを面で分割
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Solid.SplitByFace")
                End If
            Case SECTIONMode.SECTION3
                '干渉チェック
                If Not myFrame Is Nothing Then
                    ' This branch takes its command id from InterferenceCheckCommandId, while the
                    ' other branches pass a literal string, so changing that member changes which
                    ' command this mode starts.
                    CadCanvas1.ExecuteRepeatableCommand(InterferenceCheckCommandId)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Returns the named global color setting, or fallback when GetValue gives Nothing or a value
    ''' that is not a ColorSetting. TryCast yields Nothing in both cases, so one check covers them.
    ''' For example, a setting stored as a plain string returns fallback instead of throwing.
    ''' </summary>
    Private Function GetInterferenceCheckSettingColor(settingName As String, fallback As Color) As Color
        Dim colorSetting As ColorSetting = TryCast(Settings.GlobalSettings.GetValue(settingName), ColorSetting)

        If colorSetting Is Nothing Then
            Return fallback
        End If

        Return colorSetting.Color
    End Function

    ''' <summary>
    ''' Resolves a color to a color-list entry in a fixed order. First, any entry that FindColor
    ''' matches is returned. Otherwise standardName is used, unless an entry with that name already
    ''' has different RGB; then customName is used, followed by a counter if that name is also
    ''' taken. The result is Nothing when no color list is reachable.
    ''' </summary>
    Private Function ResolveInterferenceCheckColor(colorValue As Color, standardName As String, customName As String) As RalveLin.Attribute.ColorDef
        ' The null-conditional chain yields Nothing when myFrame or its Project is Nothing.
        ' myFrame must be a FrameImpl or Nothing, because CType throws InvalidCastException for
        ' any other type.
        Dim colorList As RalveLin.Attribute.ColorList = CType(myFrame, RalveLin.FrameImpl)?.Project?.ColorList

        If colorList Is Nothing Then Return Nothing

        ' A match from FindColor is returned before any naming logic runs, so the standard and
        ' custom names play no part when the color is already present.
        Dim existingColor As RalveLin.Attribute.ColorDef = colorList.FindColor(colorValue)
        If Not existingColor Is Nothing Then Return existingColor

        ' desiredName starts as the standard name and is replaced only in the clash case below.
        Dim desiredName As String = standardName
        Dim standardColor As RalveLin.Attribute.ColorDef = colorList.Find(desiredName)

        ' The standard name is kept when no entry has it, or when its entry already has the same
        ' RGB. Only a name clash with a different color moves the choice to customName, so an
        ' unrelated color under the standard name is not handed back for this color.
        If Not standardColor Is Nothing AndAlso Not SameInterferenceRgb(standardColor.Color, colorValue) Then
            desiredName = customName
            ' Numbering starts at 2 because the bare customName counts as the first candidate.
            Dim suffix As Integer = 2

            ' Probing tries the bare customName, then adds suffixes counting up from 2 until Find
            ' returns Nothing. Example: with customName "Clash", if "Clash" and "Clash 2" exist
            ' but "Clash 3" does not, desiredName ends as "Clash 3" and suffix is left at 4.
            While Not colorList.Find(desiredName) Is Nothing
                desiredName = $"{customName} {suffix}"
                suffix += 1
            End While
        End If

        ' By this point desiredName is either a name with no entry, or the standard name whose
        ' entry already has matching RGB. CreateOrFind therefore never receives a name that is
        ' bound to a different RGB value.
        Return colorList.CreateOrFind(desiredName, colorValue)
    End Function

    ''' <summary>
    ''' Compares only the red, green and blue channels, so two colors that differ only in alpha
    ''' count as the same. For example, A=128 R=255 G=0 B=0 and A=255 R=255 G=0 B=0 return True.
    ''' </summary>
    Private Shared Function SameInterferenceRgb(first As Color, second As Color) As Boolean
        Return first.R = second.R AndAlso first.G = second.G AndAlso first.B = second.B
    End Function

    ''' <summary>
    ''' SECTION ボタンのキャプションとイメージを現在のモードに応じて更新する
    ''' </summary>
    Private Sub UpdateSECTIONButtonCaption()
        ' When _btnSECTION has not been assigned, only the visual update is skipped. The mode
        ' field has already been set by the caller, so the command still starts with the new mode.
        If _btnSECTION Is Nothing Then Exit Sub

        ' The caption text comes from RibbonText by key, and the image comes from project
        ' resources. A mode without a Case leaves the previous caption and image in place.
        Select Case _currentSECTIONMode
            Case SECTIONMode.SECTION1
                _btnSECTION.TextLine1 = RibbonText.Text("Label.SectionCurves")
                _btnSECTION.ImageLarge = My.Resources.断面線作成48
            Case SECTIONMode.SECTION2
                _btnSECTION.TextLine1 = RibbonText.Text("Label.SplitSolidByFaces")
                _btnSECTION.ImageLarge = My.Resources.ソリッド分割48
            Case SECTIONMode.SECTION3
                _btnSECTION.TextLine1 = RibbonText.Text("Label.SolidInterferenceCheck")
                _btnSECTION.ImageLarge = My.Resources.干渉チェック48
        End Select
    End Sub
    '-----------------------------------------------------------------------
    ' FILLET3D（一覧フィレットドロップダウンボタン）ハンドラ
    '-----------------------------------------------------------------------
    Private Sub FILLET3D_MainClick(sender As Object, e As EventArgs)
        ' This is the main part of the split button. It repeats the fillet mode chosen most
        ' recently from the dropdown, or the field's initial value if nothing has been chosen yet,
        ' and it leaves the caption unchanged.
        StartFILLET3DCommand(_currentFILLET3DMode)
    End Sub

    Private Sub FILLET3D1_Click(sender As Object, e As EventArgs)
        ' The mode is stored before the caption refresh because UpdateFILLET3DButtonCaption reads
        ' the field, not an argument. The three handlers that follow use the same order.
        _currentFILLET3DMode = FILLET3DMode.FILLET1
        UpdateFILLET3DButtonCaption()
        StartFILLET3DCommand(_currentFILLET3DMode)
    End Sub

    Private Sub FILLET3D2_Click(sender As Object, e As EventArgs)
        _currentFILLET3DMode = FILLET3DMode.FILLET2
        UpdateFILLET3DButtonCaption()
        StartFILLET3DCommand(_currentFILLET3DMode)
    End Sub

    Private Sub FILLET3D3_Click(sender As Object, e As EventArgs)
        _currentFILLET3DMode = FILLET3DMode.FILLET3
        UpdateFILLET3DButtonCaption()
        StartFILLET3DCommand(_currentFILLET3DMode)
    End Sub

    Private Sub FILLET3D4_Click(sender As Object, e As EventArgs)
        _currentFILLET3DMode = FILLET3DMode.FILLET4
        UpdateFILLET3DButtonCaption()
        StartFILLET3DCommand(_currentFILLET3DMode)
    End Sub

    ''' <summary>
    ''' FILLET3D ボタンで実行するコマンドを開始する
    ''' </summary>
    Private Sub StartFILLET3DCommand(mode As FILLET3DMode)
        Select mode
            ' The four modes map one-to-one to canvas command ids. The myFrame check is repeated
            ' inside each branch, so a new mode added here needs its own check to behave the same
            ' way.
            Case FILLET3DMode.FILLET1
                '3次元フィレット
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Fillet")
                End If
            Case FILLET3DMode.FILLET2
                'チャンファー
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Chamfer")
                End If
            Case FILLET3DMode.FILLET3
                '3次元フィレット削除
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Fillet.Remove")
                End If
            Case FILLET3DMode.FILLET4
                'フィレット変更
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Fillet.ChangeRadius")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' FILLET3D ボタンのキャプションとイメージを現在のモードに応じて更新する
    ''' </summary>
    Private Sub UpdateFILLET3DButtonCaption()
        ' If the button field is Nothing, the method exits before any assignment, and the stored
        ' mode still governs what the main click runs.
        If _btnFILLET3D Is Nothing Then Exit Sub

        ' Each Case sets both the caption text and the image together, so the two always describe
        ' the same mode after a matched refresh.
        Select Case _currentFILLET3DMode
            Case FILLET3DMode.FILLET1
                _btnFILLET3D.TextLine1 = RibbonText.Text("Label.Fillet")
                _btnFILLET3D.ImageLarge = My.Resources._3Dフィレット48
            Case FILLET3DMode.FILLET2
                _btnFILLET3D.TextLine1 = RibbonText.Text("Label.Chamfer")
                _btnFILLET3D.ImageLarge = My.Resources._3D面取り48
            Case FILLET3DMode.FILLET3
                _btnFILLET3D.TextLine1 = RibbonText.Text("Label.RemoveFillet")
                _btnFILLET3D.ImageLarge = My.Resources._3Dフィレット削除48
            Case FILLET3DMode.FILLET4
                _btnFILLET3D.TextLine1 = RibbonText.Text("Label.ResizeFillet")
                _btnFILLET3D.ImageLarge = My.Resources.フィレット変更48
        End Select
    End Sub
    '-----------------------------------------------------------------------
    ' MEN3D（面上処理）ボタン　ハンドラ
    '-----------------------------------------------------------------------
    Private Sub MEN3D_MainClick(sender As Object, e As EventArgs)
        ' Re-runs the stored face-edit mode; of the handlers in this group, only the dropdown
        ' items change it.
        StartMEN3DCommand(_currentMEN3DMode)
    End Sub

    Private Sub MEN3D1_Click(sender As Object, e As EventArgs)
        ' Like the other groups, this stores the mode, refreshes the button and then starts the
        ' command, in that order, so the button reflects the new mode before the command begins.
        _currentMEN3DMode = MEN3DMode.MEN3D1
        UpdateMEN3DButtonCaption()
        StartMEN3DCommand(_currentMEN3DMode)
    End Sub

    Private Sub MEN3D2_Click(sender As Object, e As EventArgs)
        _currentMEN3DMode = MEN3DMode.MEN3D2
        UpdateMEN3DButtonCaption()
        StartMEN3DCommand(_currentMEN3DMode)
    End Sub

    Private Sub MEN3D3_Click(sender As Object, e As EventArgs)
        _currentMEN3DMode = MEN3DMode.MEN3D3
        UpdateMEN3DButtonCaption()
        StartMEN3DCommand(_currentMEN3DMode)
    End Sub

    Private Sub MEN3D4_Click(sender As Object, e As EventArgs)
        _currentMEN3DMode = MEN3DMode.MEN3D4
        UpdateMEN3DButtonCaption()
        StartMEN3DCommand(_currentMEN3DMode)
    End Sub

    Private Sub MEN3D5_Click(sender As Object, e As EventArgs)
        _currentMEN3DMode = MEN3DMode.MEN3D5
        UpdateMEN3DButtonCaption()
        StartMEN3DCommand(_currentMEN3DMode)
    End Sub

    Private Sub MEN3D6_Click(sender As Object, e As EventArgs)
        _currentMEN3DMode = MEN3DMode.MEN3D6
        UpdateMEN3DButtonCaption()
        StartMEN3DCommand(_currentMEN3DMode)
    End Sub

    Private Sub MEN3D7_Click(sender As Object, e As EventArgs)
        _currentMEN3DMode = MEN3DMode.MEN3D7
        UpdateMEN3DButtonCaption()
        StartMEN3DCommand(_currentMEN3DMode)
    End Sub

    Private Sub MEN3D8_Click(sender As Object, e As EventArgs)
        _currentMEN3DMode = MEN3DMode.MEN3D8
        UpdateMEN3DButtonCaption()
        StartMEN3DCommand(_currentMEN3DMode)
    End Sub

    ''' <summary>
    ''' MEN3D ボタンで実行するコマンドを開始する
    ''' </summary>
    Private Sub StartMEN3DCommand(mode As MEN3DMode)
        Select mode
            ' There are eight modes, each mapped to one face or curve command id. A value outside
            ' them falls through, and the click does nothing.
            Case MEN3DMode.MEN3D1
                '面削除
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Face.Remove")
                End If
            Case MEN3DMode.MEN3D2
                '面移動
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Face.Move")
                End If
            Case MEN3DMode.MEN3D3
                '面Ｘ軸回転
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Face.Rotate")
                End If
            Case MEN3DMode.MEN3D4
                '面複写
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Face.Copy")
                End If
            Case MEN3DMode.MEN3D5
                '面オフセット
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Face.Offset")
                End If
            Case MEN3DMode.MEN3D6
                '面テーパー
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Face.Taper")
                End If
            Case MEN3DMode.MEN3D7
                '曲線を面へ投影
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Curve.ProjectToFace")
                End If
            Case MEN3DMode.MEN3D8
                '面に沿った移動
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Face.MoveFeature")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' MEN3D ボタンのキャプションとイメージを現在のモードに応じて更新する
    ''' </summary>
    Private Sub UpdateMEN3DButtonCaption()
        ' The guard returns before the tooltip is touched, so a missing button keeps no stale
        ' tooltip state from this method.
        If _btnMEN3D Is Nothing Then Exit Sub

        ' heading and description start empty because both are written to the tooltip after the
        ' Select. A mode without a Case therefore leaves a blank tooltip rather than the previous
        ' one.
        Dim heading As String = ""
        Dim description As String = ""

        Select Case _currentMEN3DMode
            Case MEN3DMode.MEN3D1
                ' Every Case sets the same caption key, so only the image and the tooltip tell the
                ' selected face operation apart on the button.
                _btnMEN3D.TextLine1 = RibbonText.Text("Label.EditFaces")
                _btnMEN3D.ImageLarge = My.Resources.面の削除48
                heading = RibbonText.Text("Label.RemoveFaces")
                description = RibbonText.Text("Tip.SelectAndRemoveHolesOrOpeningsInASolid")
            Case MEN3DMode.MEN3D2
                _btnMEN3D.TextLine1 = RibbonText.Text("Label.EditFaces")
                _btnMEN3D.ImageLarge = My.Resources.面の移動48
                heading = RibbonText.Text("Label.MoveFacesStretch")
                description = RibbonText.Text("Tip.StretchOrDeformASolidByMovingAlongTheDirectionDerivedFrom")
            Case MEN3DMode.MEN3D3
                _btnMEN3D.TextLine1 = RibbonText.Text("Label.EditFaces")
                _btnMEN3D.ImageLarge = My.Resources.面の3D回転48
                heading = RibbonText.Text("Label.RotateFeatures")
                description = RibbonText.Text("Tip.RotateHolesOrProtrusionsOnTheSameFaceOfASolid")
            Case MEN3DMode.MEN3D4
                _btnMEN3D.TextLine1 = RibbonText.Text("Label.EditFaces")
                _btnMEN3D.ImageLarge = My.Resources.面の複写48
                heading = RibbonText.Text("Label.CopyFeatures")
                description = RibbonText.Text("Tip.CopyHolesOrProtrusionsOnASolid")
            Case MEN3DMode.MEN3D5
                _btnMEN3D.TextLine1 = RibbonText.Text("Label.EditFaces")
                _btnMEN3D.ImageLarge = My.Resources.面のオフセット48
                heading = RibbonText.Text("Label.OffsetFaces")
                description = RibbonText.Text("Tip.OffsetSelectedFacesAlongTheirNormals")
            Case MEN3DMode.MEN3D6
                _btnMEN3D.TextLine1 = RibbonText.Text("Label.EditFaces")
                _btnMEN3D.ImageLarge = My.Resources.面のテーパー48
                heading = RibbonText.Text("Label.TaperFaces")
                description = RibbonText.Text("Tip.ApplyATaperToSelectedFaces")
            Case MEN3DMode.MEN3D7
                _btnMEN3D.TextLine1 = RibbonText.Text("Label.EditFaces")
                _btnMEN3D.ImageLarge = My.Resources.曲線を面へ投影48
                heading = RibbonText.Text("Label.ProjectCurvesOntoFaces")
                description = RibbonText.Text("Tip.ProjectClosedSketchCurvesOntoACurvedSurfaceAndSplitFacesAlong")
            Case MEN3DMode.MEN3D8
                _btnMEN3D.TextLine1 = RibbonText.Text("Label.EditFaces")
                _btnMEN3D.ImageLarge = My.Resources.面の移動248
                heading = RibbonText.Text("Label.MoveFaceFeatures")
                description = RibbonText.Text("Tip.MoveHolesOpeningsOrProtrusionsAlongASolidFaceOrOntoAnother")
        End Select

        ' Tooltips are turned on after every refresh, including the case where heading and
        ' description are still empty.
        _btnMEN3D.ToolTipValues.Heading = heading
        _btnMEN3D.ToolTipValues.Description = description
        _btnMEN3D.ToolTipValues.EnableToolTips = True
    End Sub
    '-----------------------------------------------------------------------
    ' DANMEN3D（断面図）ボタン　ハンドラ
    '-----------------------------------------------------------------------
    Private Sub DANMEN3D_MainClick(sender As Object, e As EventArgs)
        ' Repeats the last chosen section-view mode from _currentDANMEN3DMode without refreshing
        ' the caption.
        StartDANMEN3DCommand(_currentDANMEN3DMode)
    End Sub

    Private Sub DANMEN3D1_Click(sender As Object, e As EventArgs)
        ' The field is written before the caption refresh, which reads it, and before the command
        ' start, which receives the same value.
        _currentDANMEN3DMode = DANMEN3DMode.DANMEN3D1
        UpdateDANMEN3DButtonCaption()
        StartDANMEN3DCommand(_currentDANMEN3DMode)
    End Sub

    Private Sub DANMEN3D2_Click(sender As Object, e As EventArgs)
        _currentDANMEN3DMode = DANMEN3DMode.DANMEN3D2
        UpdateDANMEN3DButtonCaption()
        StartDANMEN3DCommand(_currentDANMEN3DMode)
    End Sub

    Private Sub DANMEN3D3_Click(sender As Object, e As EventArgs)
        _currentDANMEN3DMode = DANMEN3DMode.DANMEN3D3
        UpdateDANMEN3DButtonCaption()
        StartDANMEN3DCommand(_currentDANMEN3DMode)
    End Sub

    Private Sub DANMEN3D4_Click(sender As Object, e As EventArgs)
        _currentDANMEN3DMode = DANMEN3DMode.DANMEN3D4
        UpdateDANMEN3DButtonCaption()
        StartDANMEN3DCommand(_currentDANMEN3DMode)
    End Sub

    ''' <summary>
    ''' DANMEN3D ボタンで実行するコマンドを開始する
    ''' </summary>
    Private Sub StartDANMEN3DCommand(mode As DANMEN3DMode)
        Select mode
            ' The four section-plane commands map one-to-one to the modes, each guarded by the
            ' myFrame check.
            Case DANMEN3DMode.DANMEN3D1
                '断面平面作成
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.SectionPlane.Create")
                End If
            Case DANMEN3DMode.DANMEN3D2
                'ﾗｲﾌ断面表示
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.SectionPlane.Live")
                End If
            Case DANMEN3DMode.DANMEN3D3
                '断面線をXY平面へブロック化（2D用）
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.SectionPlane.Generate2D")
                End If
            Case DANMEN3DMode.DANMEN3D4
                '断面線設定
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.SectionPlane.Settings")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' DANMEN3D ボタンのキャプションとイメージを現在のモードに応じて更新する
    ''' </summary>
    Private Sub UpdateDANMEN3DButtonCaption()
        ' Returns early when _btnDANMEN3D is Nothing. The caller has already updated the mode, so
        ' later main clicks still use the new choice.
        If _btnDANMEN3D Is Nothing Then Exit Sub

        ' The empty defaults serve the same purpose as in the face-edit group: an unmatched mode
        ' clears the tooltip text instead of keeping the old one.
        Dim heading As String = ""
        Dim description As String = ""

        Select Case _currentDANMEN3DMode
            Case DANMEN3DMode.DANMEN3D1
                ' Every mode shares the SectionView caption key, so the image and tooltip carry
                ' the per-mode difference.
                _btnDANMEN3D.TextLine1 = RibbonText.Text("Label.SectionView")
                _btnDANMEN3D.ImageLarge = My.Resources.断面平面を作成48
                heading = RibbonText.Text("Label.CreateSectionPlane")
                description = RibbonText.Text("Tip.DefineACuttingPlaneForLiveSectionsOr2DSectionDrawings")
            Case DANMEN3DMode.DANMEN3D2
                _btnDANMEN3D.TextLine1 = RibbonText.Text("Label.SectionView")
                _btnDANMEN3D.ImageLarge = My.Resources.一時断面表示48
                heading = RibbonText.Text("Label.ToggleLiveSection")
                description = RibbonText.Text("Tip.EnableOrDisableTheLiveSection")
            Case DANMEN3DMode.DANMEN3D3
                _btnDANMEN3D.TextLine1 = RibbonText.Text("Label.SectionView")
                _btnDANMEN3D.ImageLarge = My.Resources.断面線をXY平面48
                heading = RibbonText.Text("Label.CreateSectionCurvesAsA2DBlockOnXY")
                description = RibbonText.Text("Tip.CreateSectionCurvesAndPlaceThemOnTheXYPlane")
            Case DANMEN3DMode.DANMEN3D4
                _btnDANMEN3D.TextLine1 = RibbonText.Text("Label.SectionView")
                _btnDANMEN3D.ImageLarge = My.Resources.断面線設定48
                heading = RibbonText.Text("Label.SectionSettings")
                description = RibbonText.Text("Tip.SetTheCuttingDirectionDisplayRangeAndOtherSectionOptions")
        End Select

        ' These three assignments run for every mode, after the Select has chosen the text.
        _btnDANMEN3D.ToolTipValues.Heading = heading
        _btnDANMEN3D.ToolTipValues.Description = description
        _btnDANMEN3D.ToolTipValues.EnableToolTips = True
    End Sub
    '-----------------------------------------------------------------------
    ' TEXT（文字）ボタン　ハンドラ
    '-----------------------------------------------------------------------
    Private Sub TEXT_MainClick(sender As Object, e As EventArgs)
        ' Repeats the last chosen text mode. Before any dropdown choice, this runs whatever value
        ' _currentTEXTMode starts with.
        StartTEXTCommand(_currentTEXTMode)
    End Sub

    Private Sub TEXT1_Click(sender As Object, e As EventArgs)
        ' Mode first, then caption, then command. The caption method reads the field, so
        ' reordering the first two lines would show the wrong label.
        _currentTEXTMode = TEXTMode.TEXT1
        UpdateTEXTButtonCaption()
        StartTEXTCommand(_currentTEXTMode)
    End Sub

    Private Sub TEXT2_Click(sender As Object, e As EventArgs)
        _currentTEXTMode = TEXTMode.TEXT2
        UpdateTEXTButtonCaption()
        StartTEXTCommand(_currentTEXTMode)
    End Sub

    Private Sub TEXT3_Click(sender As Object, e As EventArgs)
        _currentTEXTMode = TEXTMode.TEXT3
        UpdateTEXTButtonCaption()
        StartTEXTCommand(_currentTEXTMode)
    End Sub

    Private Sub TEXT4_Click(sender As Object, e As EventArgs)
        _currentTEXTMode = TEXTMode.TEXT4
        UpdateTEXTButtonCaption()
        StartTEXTCommand(_currentTEXTMode)
    End Sub

    ''' <summary>
    ''' TEXT ボタンで実行するコマンドを開始する
    ''' </summary>
    Private Sub StartTEXTCommand(mode As TEXTMode)
        Select mode
            ' Each mode maps to exactly one text command id, and each branch needs myFrame to be
            ' set.
            Case TEXTMode.TEXT1
                '１点文字配置
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Text.1Point")
                End If
            Case TEXTMode.TEXT2
                '２点文字配置
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Text.2Points")
                End If
            Case TEXTMode.TEXT3
                '文字選択　輪郭パス化
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.SelectedObjects.TextOutlinePath")
                End If
            Case TEXTMode.TEXT4
                'MText配置
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Text.MText")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' TEXT ボタンのキャプションとイメージを現在のモードに応じて更新する
    ''' </summary>
    Private Sub UpdateTEXTButtonCaption()
        ' A Nothing button skips the caption and image update, while the stored mode stays as set.
        If _btnTEXT Is Nothing Then Exit Sub

        ' Unlike the face-edit and section-view groups, this refresh sets no tooltip, only the
        ' caption and the large image.
        Select Case _currentTEXTMode
            Case TEXTMode.TEXT1
                _btnTEXT.TextLine1 = RibbonText.Text("Label.CreateText")
                _btnTEXT.ImageLarge = My.Resources.文字48
            Case TEXTMode.TEXT2
                _btnTEXT.TextLine1 = RibbonText.Text("Label.CreateTextByTwoPoints")
                _btnTEXT.ImageLarge = My.Resources.文字2点48
            Case TEXTMode.TEXT3
                _btnTEXT.TextLine1 = RibbonText.Text("Label.TextToOutlines")
                _btnTEXT.ImageLarge = My.Resources.文字輪郭パス化48
            Case TEXTMode.TEXT4
                _btnTEXT.TextLine1 = RibbonText.Text("Label.MultilineText")
                _btnTEXT.ImageLarge = My.Resources.MTEXT48
        End Select
    End Sub
    '-----------------------------------------------------------------------
    ' 寸法記入（平行）ボタン　ハンドラ（2D 寸法モード）
    '-----------------------------------------------------------------------
    Private Sub GP4_btnDIM1_Click(sender As Object, e As EventArgs)
        ' This standalone button has no mode field. It always launches the automatic dimension
        ' command, subject only to the myFrame check.
        If Not myFrame Is Nothing Then
            CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Automatic.Dimension")
        End If
    End Sub
    '-----------------------------------------------------------------------
    ' 3DIM（寸法入力_3D）ボタン　ハンドラ
    '-----------------------------------------------------------------------
    Private Sub DIM_MainClick3(sender As Object, e As EventArgs)
        ' Runs the last selected dimension mode from _current3DIMMode. The ten dropdown handlers
        ' below are the only code in this file that changes that field.
        Start3DIMCommand(_current3DIMMode)
    End Sub

    Private Sub DIM1_Click3(sender As Object, e As EventArgs)
        ' Each DIMn_Click3 handler sets its own mode, refreshes the caption and then starts the
        ' command. The number in the handler name matches the DIMMode3 member it stores.
        _current3DIMMode = DIMMode3.DIM1
        Update3DIMButtonCaption()
        Start3DIMCommand(_current3DIMMode)
    End Sub

    Private Sub DIM2_Click3(sender As Object, e As EventArgs)
        _current3DIMMode = DIMMode3.DIM2
        Update3DIMButtonCaption()
        Start3DIMCommand(_current3DIMMode)
    End Sub

    Private Sub DIM3_Click3(sender As Object, e As EventArgs)
        _current3DIMMode = DIMMode3.DIM3
        Update3DIMButtonCaption()
        Start3DIMCommand(_current3DIMMode)
    End Sub

    Private Sub DIM4_Click3(sender As Object, e As EventArgs)
        _current3DIMMode = DIMMode3.DIM4
        Update3DIMButtonCaption()
        Start3DIMCommand(_current3DIMMode)
    End Sub

    Private Sub DIM5_Click3(sender As Object, e As EventArgs)
        _current3DIMMode = DIMMode3.DIM5
        Update3DIMButtonCaption()
        Start3DIMCommand(_current3DIMMode)
    End Sub

    Private Sub DIM6_Click3(sender As Object, e As EventArgs)
        _current3DIMMode = DIMMode3.DIM6
        Update3DIMButtonCaption()
        Start3DIMCommand(_current3DIMMode)
    End Sub

    Private Sub DIM7_Click3(sender As Object, e As EventArgs)
        _current3DIMMode = DIMMode3.DIM7
        Update3DIMButtonCaption()
        Start3DIMCommand(_current3DIMMode)
    End Sub

    Private Sub DIM8_Click3(sender As Object, e As EventArgs)
        _current3DIMMode = DIMMode3.DIM8
        Update3DIMButtonCaption()
        Start3DIMCommand(_current3DIMMode)
    End Sub

    Private Sub DIM9_Click3(sender As Object, e As EventArgs)
        _current3DIMMode = DIMMode3.DIM9
        Update3DIMButtonCaption()
        Start3DIMCommand(_current3DIMMode)
    End Sub

    Private Sub DIM10_Click3(sender As Object, e As EventArgs)
        _current3DIMMode = DIMMode3.DIM10
        Update3DIMButtonCaption()
        Start3DIMCommand(_current3DIMMode)
    End Sub

    ''' <summary>
    ''' 3DIM ボタンで実行するコマンドを開始する
    ''' </summary>
    Private Sub Start3DIMCommand(mode As DIMMode3)
        Select mode
            ' There are ten modes mapped to ten dimension command ids. The three angle variants
            ' differ only in the suffix of their id, so the stored mode alone decides which one
            ' starts.
            Case DIMMode3.DIM1
                '横寸法
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Horizontal.Dimension")
                End If
            Case DIMMode3.DIM2
                '縦寸法
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Vertical.Dimension")
                End If
            Case DIMMode3.DIM3
                '斜寸法
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Sloping.Dimension")
                End If
            Case DIMMode3.DIM4
                '指示線寸法
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Distance.Dimension")
                End If
            Case DIMMode3.DIM5
                'ラジアス寸法
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Radius.Dimension")
                End If
            Case DIMMode3.DIM6
                '直径寸法
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Diameter.Dimension")
                End If
            Case DIMMode3.DIM7
                '角度寸法
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Angle.Dimension.Objects")
                End If
            Case DIMMode3.DIM8
                '角度（３点）寸法
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Angle.Dimension.3p")
                End If
            Case DIMMode3.DIM9
                '角度（４点）寸法
                If Not myFrame Is Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Angle.Dimension.4p")
                End If
            Case DIMMode3.DIM10
                'チャンファー寸法
                If Not myFrame Is Nothing Then
                    ' This is the last Case. A DIMMode3 value beyond DIM10 would match nothing,
                    ' and no command would start.
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Chamfer.Dimension")
                End If
        End Select
    End Sub
End Class
