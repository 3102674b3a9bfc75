' Connects the ribbon's split buttons and plain edit buttons to drawing-canvas commands. The
' split-button groups (work plane, trim, fillet, array, section) share one pattern. A submenu
' click stores its choice in a per-group _current…Mode field, refreshes the group button's caption
' and image from that field, then starts the command. A main-part click only replays the stored
' mode. The Start… methods map each mode to a command-id string and pass it to
' CadCanvas1.ExecuteRepeatableCommand, and only do so while myFrame is set. Delete and Decompose,
' and the enable checks for Join and overlap removal, go through the canvas frame's
' ICommandHandler instead.
Imports CyneVia.Automation
Imports RalveLin
Imports RalveLin.Commands
Imports RalveLin.Documents
Imports RalveLin.Elements
Imports RalveLin.Forms
Imports RalveLin.Geometry
Imports RalveLin.Math
Imports RalveLin.Tools
Imports RalveLin.UserInterface
Imports Krypton.Ribbon
Imports Krypton.Toolkit
Imports Microsoft.Win32

Partial Public Class fmMain
    Inherits Krypton.Toolkit.KryptonForm

    ''' <summary>
    ''' Submenu handler for one work-plane entry. WP4_Click through WP18_Click repeat the same three
    ''' steps with their own enum value, so a new entry needs a matching case in both StartWPCommand
    ''' and UpdateWPButtonCaption.
    ''' </summary>
    Private Sub WP3_Click(sender As Object, e As EventArgs)
        ' The field must be assigned before the caption refresh, because UpdateWPButtonCaption
        ' takes no argument and reads _currentWPMode. StartWPCommand receives the mode as a
        ' parameter instead.
        _currentWPMode = WPMode.WP3
        ' The caption changes before the command starts and whether or not a frame exists. The
        ' button therefore shows the chosen entry even when StartWPCommand does nothing.
        UpdateWPButtonCaption()
        StartWPCommand(_currentWPMode)
    End Sub

    Private Sub WP4_Click(sender As Object, e As EventArgs)
        _currentWPMode = WPMode.WP4
        UpdateWPButtonCaption()
        StartWPCommand(_currentWPMode)
    End Sub

    Private Sub WP5_Click(sender As Object, e As EventArgs)
        _currentWPMode = WPMode.WP5
        UpdateWPButtonCaption()
        StartWPCommand(_currentWPMode)
    End Sub

    Private Sub WP6_Click(sender As Object, e As EventArgs)
        _currentWPMode = WPMode.WP6
        UpdateWPButtonCaption()
        StartWPCommand(_currentWPMode)
    End Sub

    Private Sub WP7_Click(sender As Object, e As EventArgs)
        _currentWPMode = WPMode.WP7
        UpdateWPButtonCaption()
        StartWPCommand(_currentWPMode)
    End Sub

    Private Sub WP8_Click(sender As Object, e As EventArgs)
        _currentWPMode = WPMode.WP8
        UpdateWPButtonCaption()
        StartWPCommand(_currentWPMode)
    End Sub

    Private Sub WP9_Click(sender As Object, e As EventArgs)
        _currentWPMode = WPMode.WP9
        UpdateWPButtonCaption()
        StartWPCommand(_currentWPMode)
    End Sub

    ''' <summary>
    ''' Same pattern as WP3_Click. The field value set here is what UpdateWPButtonCaption turns into
    ''' the PathAndCurvePlane label and image.
    ''' </summary>
    Private Sub WP10_Click(sender As Object, e As EventArgs)
        _currentWPMode = WPMode.WP10
        UpdateWPButtonCaption()
        StartWPCommand(_currentWPMode)
    End Sub

    Private Sub WP11_Click(sender As Object, e As EventArgs)
        _currentWPMode = WPMode.WP11
        UpdateWPButtonCaption()
        StartWPCommand(_currentWPMode)
    End Sub

    Private Sub WP12_Click(sender As Object, e As EventArgs)
        _currentWPMode = WPMode.WP12
        UpdateWPButtonCaption()
        StartWPCommand(_currentWPMode)
    End Sub

    Private Sub WP13_Click(sender As Object, e As EventArgs)
        _currentWPMode = WPMode.WP13
        UpdateWPButtonCaption()
        StartWPCommand(_currentWPMode)
    End Sub

    Private Sub WP14_Click(sender As Object, e As EventArgs)
        _currentWPMode = WPMode.WP14
        UpdateWPButtonCaption()
        StartWPCommand(_currentWPMode)
    End Sub

    Private Sub WP15_Click(sender As Object, e As EventArgs)
        _currentWPMode = WPMode.WP15
        UpdateWPButtonCaption()
        StartWPCommand(_currentWPMode)
    End Sub

    Private Sub WP16_Click(sender As Object, e As EventArgs)
        _currentWPMode = WPMode.WP16
        UpdateWPButtonCaption()
        StartWPCommand(_currentWPMode)
    End Sub

    Private Sub WP17_Click(sender As Object, e As EventArgs)
        _currentWPMode = WPMode.WP17
        UpdateWPButtonCaption()
        StartWPCommand(_currentWPMode)
    End Sub

    ''' <summary>
    ''' Last work-plane entry. Its case sits at the end of both Select blocks, and it dispatches the
    ''' UCS Z-angle id.
    ''' </summary>
    Private Sub WP18_Click(sender As Object, e As EventArgs)
        _currentWPMode = WPMode.WP18
        UpdateWPButtonCaption()
        StartWPCommand(_currentWPMode)
    End Sub

    ''' <summary>
    ''' Turns a work-plane mode into a command-id string and runs it on the canvas. There is no Case
    ''' Else, so a mode value not listed here starts nothing. Each case repeats the myFrame guard,
    ''' so the guard must be copied into any case added later.
    ''' </summary>
    Private Sub StartWPCommand(mode As WPMode)
        Select Case mode
            Case WPMode.WP1
                ' When myFrame is Nothing the request is dropped silently. The caller has already
                ' stored the mode and changed the caption, so a later run picks up the same
                ' choice.
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.StandardXY")
                End If
            Case WPMode.WP2
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.StandardXY.Offset")
                End If
            Case WPMode.WP3
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.StandardXZ")
                End If
            Case WPMode.WP4
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.StandardXZ.Offset")
                End If
            Case WPMode.WP5
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.StandardYZ")
                End If
            Case WPMode.WP6
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.StandardYZ.Offset")
                End If
            Case WPMode.WP7
                If myFrame IsNot Nothing Then
                    ' Unlike the Standard XY/XZ/YZ ids above, this id starts from the plane named
                    ' Current. Its caption is Label.OffsetWorkplane.
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.Current.Offset")
                End If
            Case WPMode.WP8
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.Tangential")
                End If
            Case WPMode.WP9
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.AngleToFace")
                End If
            Case WPMode.WP10
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.OfCurve")
                End If
            Case WPMode.WP11
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.Three.Points")
                End If
            Case WPMode.WP12
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.Path.Perpendicular")
                End If
            Case WPMode.WP13
                If myFrame IsNot Nothing Then
                    ' WP13 to WP18 map in order to the WCS X/Y/Z and UCS X/Y/Z angle ids. Their
                    ' captions use the matching RotateAbout labels.
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.WcsXAngle")
                End If
            Case WPMode.WP14
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.WcsYAngle")
                End If
            Case WPMode.WP15
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.WcsZAngle")
                End If
            Case WPMode.WP16
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.UcsXAngle")
                End If
            Case WPMode.WP17
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.UcsYAngle")
                End If
            Case WPMode.WP18
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.DrawingPlane.UcsZAngle")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Rewrites the work-plane button from _currentWPMode. The text comes from RibbonText.Text with
    ''' a label key, and the picture comes from a 48-pixel resource assigned to ImageLarge. The
    ''' trim, fillet and array buttons set ImageSmall with 24-pixel resources instead.
    ''' </summary>
    Private Sub UpdateWPButtonCaption()
        'ボタンが存在しない場合には即座にリターン
        If _btnWP Is Nothing Then Exit Sub

        ' With no Case Else, an unlisted mode leaves the previous caption and image on the button.
        ' The mode field itself was already changed by the caller.
        Select Case _currentWPMode
            Case WPMode.WP1
                _btnWP.TextLine1 = RibbonText.Text("Label.WorkplaneXY")
                _btnWP.ImageLarge = My.Resources.ワークプレーンXY48
            Case WPMode.WP2
                _btnWP.TextLine1 = RibbonText.Text("Label.OffsetXYWorkplane")
                _btnWP.ImageLarge = My.Resources.ワークプレーンXYオフセット48
            Case WPMode.WP3
                _btnWP.TextLine1 = RibbonText.Text("Label.WorkplaneXZ")
                _btnWP.ImageLarge = My.Resources.ワークプレーンXZ48
            Case WPMode.WP4
                _btnWP.TextLine1 = RibbonText.Text("Label.OffsetXZWorkplane")
                _btnWP.ImageLarge = My.Resources.ワークプレーンXZオフセット48
            Case WPMode.WP5
                _btnWP.TextLine1 = RibbonText.Text("Label.WorkplaneYZ")
                _btnWP.ImageLarge = My.Resources.ワークプレーンYZ48
            Case WPMode.WP6
                _btnWP.TextLine1 = RibbonText.Text("Label.OffsetYZWorkplane")
                _btnWP.ImageLarge = My.Resources.ワークプレーンYZオフセット48
            Case WPMode.WP7
                _btnWP.TextLine1 = RibbonText.Text("Label.OffsetWorkplane")
                _btnWP.ImageLarge = My.Resources.作業平面オフセット48
            Case WPMode.WP8
                _btnWP.TextLine1 = RibbonText.Text("Label.FaceOnModel")
                _btnWP.ImageLarge = My.Resources.作業平面要素上面48
            Case WPMode.WP9
                _btnWP.TextLine1 = RibbonText.Text("Label.FaceEdgeAndAngle")
                _btnWP.ImageLarge = My.Resources.作業平面面とエッジと角度48
            Case WPMode.WP10
                _btnWP.TextLine1 = RibbonText.Text("Label.PathAndCurvePlane")
                _btnWP.ImageLarge = My.Resources.作業平面パス曲線平面48
            Case WPMode.WP11
                _btnWP.TextLine1 = RibbonText.Text("Label.WorkplaneByThreePoints")
                _btnWP.ImageLarge = My.Resources.作業平面3点48
            Case WPMode.WP12
                _btnWP.TextLine1 = RibbonText.Text("Label.WorkplaneNormalToPath")
                _btnWP.ImageLarge = My.Resources.作業平面パスに垂直48
            Case WPMode.WP13
                _btnWP.TextLine1 = RibbonText.Text("Label.RotateAboutWCSX")
                _btnWP.ImageLarge = My.Resources.WCSX回転48
            Case WPMode.WP14
                _btnWP.TextLine1 = RibbonText.Text("Label.RotateAboutWCSY")
                _btnWP.ImageLarge = My.Resources.WCSY回転48
            Case WPMode.WP15
                _btnWP.TextLine1 = RibbonText.Text("Label.RotateAboutWCSZ")
                _btnWP.ImageLarge = My.Resources.WCSZ回転48
            Case WPMode.WP16
                _btnWP.TextLine1 = RibbonText.Text("Label.RotateAboutUCSX")
                _btnWP.ImageLarge = My.Resources.UCSX回転48
            Case WPMode.WP17
                _btnWP.TextLine1 = RibbonText.Text("Label.RotateAboutUCSY")
                _btnWP.ImageLarge = My.Resources.UCSY回転48
            Case WPMode.WP18
                _btnWP.TextLine1 = RibbonText.Text("Label.RotateAboutUCSZ")
                _btnWP.ImageLarge = My.Resources.UCSZ回転48
        End Select
    End Sub

    ''' <summary>
    ''' 接合コマンドが有効かどうか調べる
    ''' </summary>
    Private Function IsJoinCommandEnabled() As Boolean
        ' The cast is taken from CadCanvas1.Frame, not from myFrame. It returns False when the
        ' frame is Nothing or does not implement ICommandHandler.
        Dim h = TryCast(CadCanvas1.Frame, ICommandHandler)
        If h Is Nothing Then Return False

        ' A new CommandState is made on every call, so Enabled never carries over from an earlier
        ' query.
        Dim s = New CommandState()
        ' AndAlso means Enabled is only consulted when OnUpdateCommand returns True. If the
        ' handler does not recognise JoinCommandId, the result is False even if the state would
        ' say enabled.
        Return h.OnUpdateCommand(JoinCommandId, s) AndAlso s.Enabled
    End Function

    ''' <summary>
    ''' 重なる線除去コマンドが有効かどうか調べる
    ''' </summary>
    Private Function IsRemoveOverlappingCurvesCommandEnabled() As Boolean
        ' Same check as IsJoinCommandEnabled, against RemoveOverlappingCurvesCommandId.
        ' StartTRIMCommand calls it for TRIM8.
        Dim h = TryCast(CadCanvas1.Frame, ICommandHandler)
        If h Is Nothing Then Return False

        Dim s = New CommandState()
        Return h.OnUpdateCommand(RemoveOverlappingCurvesCommandId, s) AndAlso s.Enabled
    End Function

    ''' <summary>
    ''' Main-part click of the trim split button. It replays the stored mode and leaves the caption
    ''' alone. Before any submenu click it uses whatever value _currentTRIMMode already holds.
    ''' </summary>
    Private Sub TRIM_MainClick(sender As Object, e As EventArgs)
        StartTRIMCommand(_currentTRIMMode)
    End Sub

    ''' <summary>
    ''' Submenu handler. As with the work-plane entries, the mode is stored, the caption refreshed,
    ''' then the command started. TRIM2 to TRIM9 below differ only in their enum value.
    ''' </summary>
    Private Sub TRIM1_Click(sender As Object, e As EventArgs)
        _currentTRIMMode = TRIMMode.TRIM1
        UpdateTRIMButtonCaption()
        StartTRIMCommand(_currentTRIMMode)
    End Sub

    Private Sub TRIM2_Click(sender As Object, e As EventArgs)
        _currentTRIMMode = TRIMMode.TRIM2
        UpdateTRIMButtonCaption()
        StartTRIMCommand(_currentTRIMMode)
    End Sub

    Private Sub TRIM3_Click(sender As Object, e As EventArgs)
        _currentTRIMMode = TRIMMode.TRIM3
        UpdateTRIMButtonCaption()
        StartTRIMCommand(_currentTRIMMode)
    End Sub

    Private Sub TRIM4_Click(sender As Object, e As EventArgs)
        _currentTRIMMode = TRIMMode.TRIM4
        UpdateTRIMButtonCaption()
        StartTRIMCommand(_currentTRIMMode)
    End Sub

    Private Sub TRIM5_Click(sender As Object, e As EventArgs)
        _currentTRIMMode = TRIMMode.TRIM5
        UpdateTRIMButtonCaption()
        StartTRIMCommand(_currentTRIMMode)
    End Sub

    Private Sub TRIM6_Click(sender As Object, e As EventArgs)
        _currentTRIMMode = TRIMMode.TRIM6
        UpdateTRIMButtonCaption()
        StartTRIMCommand(_currentTRIMMode)
    End Sub

    Private Sub TRIM7_Click(sender As Object, e As EventArgs)
        _currentTRIMMode = TRIMMode.TRIM7
        UpdateTRIMButtonCaption()
        StartTRIMCommand(_currentTRIMMode)
    End Sub

    Private Sub TRIM8_Click(sender As Object, e As EventArgs)
        _currentTRIMMode = TRIMMode.TRIM8
        UpdateTRIMButtonCaption()
        StartTRIMCommand(_currentTRIMMode)
    End Sub

    Private Sub TRIM9_Click(sender As Object, e As EventArgs)
        _currentTRIMMode = TRIMMode.TRIM9
        UpdateTRIMButtonCaption()
        StartTRIMCommand(_currentTRIMMode)
    End Sub

    ''' <summary>
    ''' Maps each trim mode to a command id. Most cases only need myFrame. TRIM7 and TRIM8 also need
    ''' the frame's handler to report the command enabled.
    ''' </summary>
    Private Sub StartTRIMCommand(mode As TRIMMode)
        Select Case mode
            Case TRIMMode.TRIM1
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Trim")
                End If
            Case TRIMMode.TRIM2
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Trim.Split")
                End If
            Case TRIMMode.TRIM3
                If myFrame IsNot Nothing Then
                    ' TRIM3 shows Label.Extend on the button but dispatches the id MenuId.Expand,
                    ' so captions and ids cannot be matched by wording.
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Expand")
                End If
            Case TRIMMode.TRIM4
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.IxviTo.Modify.Envelope")
                End If
            Case TRIMMode.TRIM5
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.IxviTo.ClipCopy.Circle")
                End If
            Case TRIMMode.TRIM6
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.IxviTo.ClipCopy.Rectangle")
                End If
            Case TRIMMode.TRIM7
                ' Both conditions must hold. If Join is reported disabled, nothing runs and
                ' nothing is shown, yet the caption has already switched to Join. The id comes
                ' from JoinCommandId rather than a literal.
                If myFrame IsNot Nothing AndAlso IsJoinCommandEnabled() Then
                    CadCanvas1.ExecuteRepeatableCommand(JoinCommandId)
                End If
            Case TRIMMode.TRIM8
                ' Same extra gate as TRIM7, using IsRemoveOverlappingCurvesCommandEnabled and the
                ' RemoveOverlappingCurvesCommandId field.
                If myFrame IsNot Nothing AndAlso IsRemoveOverlappingCurvesCommandEnabled() Then
                    CadCanvas1.ExecuteRepeatableCommand(RemoveOverlappingCurvesCommandId)
                End If
            Case TRIMMode.TRIM9
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Face.SurfaceTrim")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Rewrites the trim button from _currentTRIMMode, using ImageSmall with 24-pixel resources.
    ''' Nine cases match the nine TRIMMode values used in StartTRIMCommand.
    ''' </summary>
    Private Sub UpdateTRIMButtonCaption()
        'ボタンが存在しない場合には即座にリターン
        If _btnTRIM Is Nothing Then Exit Sub

        Select Case _currentTRIMMode
            Case TRIMMode.TRIM1
                _btnTRIM.TextLine1 = RibbonText.Text("Label.Trim")
                _btnTRIM.ImageSmall = My.Resources.トリム24
            Case TRIMMode.TRIM2
                _btnTRIM.TextLine1 = RibbonText.Text("Label.Split")
                _btnTRIM.ImageSmall = My.Resources.切断24
            Case TRIMMode.TRIM3
                _btnTRIM.TextLine1 = RibbonText.Text("Label.Extend")
                _btnTRIM.ImageSmall = My.Resources.延長24
            Case TRIMMode.TRIM4
                _btnTRIM.TextLine1 = RibbonText.Text("Label.Envelope")
                _btnTRIM.ImageSmall = My.Resources.包絡24
            Case TRIMMode.TRIM5
                _btnTRIM.TextLine1 = RibbonText.Text("Label.CircularClip")
                _btnTRIM.ImageSmall = My.Resources.クリップ円形24
            Case TRIMMode.TRIM6
                _btnTRIM.TextLine1 = RibbonText.Text("Label.RectangularClip")
                _btnTRIM.ImageSmall = My.Resources.クリップ四角24
            Case TRIMMode.TRIM7
                _btnTRIM.TextLine1 = RibbonText.Text("Label.Join")
                _btnTRIM.ImageSmall = My.Resources.結合24
            Case TRIMMode.TRIM8
                _btnTRIM.TextLine1 = RibbonText.Text("Label.RemoveOverlaps")
                _btnTRIM.ImageSmall = My.Resources.重なり除去24
            Case TRIMMode.TRIM9
                _btnTRIM.TextLine1 = RibbonText.Text("Label.TrimSurface")
                _btnTRIM.ImageSmall = My.Resources.サーフェストリム24
        End Select
    End Sub

    ''' <summary>
    ''' Main-part click of the fillet split button. It replays _currentFILLETMode without changing
    ''' the caption.
    ''' </summary>
    Private Sub FILLET_MainClick(sender As Object, e As EventArgs)
        StartFILLETCommand(_currentFILLETMode)
    End Sub

    ''' <summary>
    ''' Submenu handler for the first fillet entry. FILLET2 to FILLET6 follow it with their own
    ''' values.
    ''' </summary>
    Private Sub FILLET1_Click(sender As Object, e As EventArgs)
        _currentFILLETMode = FILLETMode.FILLET1
        UpdateFILLETButtonCaption()
        StartFILLETCommand(_currentFILLETMode)
    End Sub

    Private Sub FILLET2_Click(sender As Object, e As EventArgs)
        _currentFILLETMode = FILLETMode.FILLET2
        UpdateFILLETButtonCaption()
        StartFILLETCommand(_currentFILLETMode)
    End Sub

    Private Sub FILLET3_Click(sender As Object, e As EventArgs)
        _currentFILLETMode = FILLETMode.FILLET3
        UpdateFILLETButtonCaption()
        StartFILLETCommand(_currentFILLETMode)
    End Sub

    Private Sub FILLET4_Click(sender As Object, e As EventArgs)
        _currentFILLETMode = FILLETMode.FILLET4
        UpdateFILLETButtonCaption()
        StartFILLETCommand(_currentFILLETMode)
    End Sub

    Private Sub FILLET5_Click(sender As Object, e As EventArgs)
        _currentFILLETMode = FILLETMode.FILLET5
        UpdateFILLETButtonCaption()
        StartFILLETCommand(_currentFILLETMode)
    End Sub

    Private Sub FILLET6_Click(sender As Object, e As EventArgs)
        _currentFILLETMode = FILLETMode.FILLET6
        UpdateFILLETButtonCaption()
        StartFILLETCommand(_currentFILLETMode)
    End Sub

    ''' <summary>
    ''' Maps fillet modes to ids. FILLET1 and FILLET2 use the Round ids, FILLET3 and FILLET4 the
    ''' Cut-off ids, and FILLET5 and FILLET6 the Fillet and Chamfer ids. For example, FILLET3 shows
    ''' Label.Chamfer but sends MenuId.Cut.Off, while FILLET6 shows Label.3DChamfer and sends
    ''' MenuId.Chamfer.
    ''' </summary>
    Private Sub StartFILLETCommand(mode As FILLETMode)
        Select Case mode
            Case FILLETMode.FILLET1
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Round.Off")
                End If
            Case FILLETMode.FILLET2
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.RoundMultiple")
                End If
            Case FILLETMode.FILLET3
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Cut.Off")
                End If
            Case FILLETMode.FILLET4
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.CutOffMultiple")
                End If
            Case FILLETMode.FILLET5
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Fillet")
                End If
            Case FILLETMode.FILLET6
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Chamfer")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Rewrites the fillet button from _currentFILLETMode. The cases follow the same order as
    ''' StartFILLETCommand, so a new mode needs an entry in both.
    ''' </summary>
    Private Sub UpdateFILLETButtonCaption()
        'ボタンが存在しない場合には即座にリターン
        If _btnFILLET Is Nothing Then Exit Sub

        Select Case _currentFILLETMode
            Case FILLETMode.FILLET1
                _btnFILLET.TextLine1 = RibbonText.Text("Label.Fillet")
                _btnFILLET.ImageSmall = My.Resources.フィレット24
            Case FILLETMode.FILLET2
                _btnFILLET.TextLine1 = RibbonText.Text("Label.FilletAllCorners")
                _btnFILLET.ImageSmall = My.Resources.全角フィレット24
            Case FILLETMode.FILLET3
                _btnFILLET.TextLine1 = RibbonText.Text("Label.Chamfer")
                _btnFILLET.ImageSmall = My.Resources.面取り24
            Case FILLETMode.FILLET4
                _btnFILLET.TextLine1 = RibbonText.Text("Label.ChamferAllCorners")
                _btnFILLET.ImageSmall = My.Resources.全角面取り24
            Case FILLETMode.FILLET5
                _btnFILLET.TextLine1 = RibbonText.Text("Label.3DFillet")
                _btnFILLET.ImageSmall = My.Resources._3Dフィレット24
            Case FILLETMode.FILLET6
                _btnFILLET.TextLine1 = RibbonText.Text("Label.3DChamfer")
                _btnFILLET.ImageSmall = My.Resources._3D面取り24
        End Select
    End Sub

    ''' <summary>
    ''' Main-part click of the array split button. It reruns the last chosen array mode.
    ''' </summary>
    Private Sub ARRAY_MainClick(sender As Object, e As EventArgs)
        StartARRAYCommand(_currentARRAYMode)
    End Sub

    ''' <summary>
    ''' Selecting an array entry stores it, so later main-part clicks repeat this matrix copy.
    ''' </summary>
    Private Sub ARRAY1_Click(sender As Object, e As EventArgs)
        _currentARRAYMode = ARRAYMode.ARRAY1
        UpdateARRAYButtonCaption()
        StartARRAYCommand(_currentARRAYMode)
    End Sub

    Private Sub ARRAY2_Click(sender As Object, e As EventArgs)
        _currentARRAYMode = ARRAYMode.ARRAY2
        UpdateARRAYButtonCaption()
        StartARRAYCommand(_currentARRAYMode)
    End Sub

    ''' <summary>
    ''' ARRAY1 sends the matrix copy id and ARRAY2 the circular copy id, each only while myFrame is
    ''' set.
    ''' </summary>
    Private Sub StartARRAYCommand(mode As ARRAYMode)
        Select Case mode
            Case ARRAYMode.ARRAY1
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Copy.Matrix")
                End If
            Case ARRAYMode.ARRAY2
                If myFrame IsNot Nothing Then
                    CadCanvas1.ExecuteRepeatableCommand("MenuId.Copy.Circular")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Rewrites the array button from _currentARRAYMode.
    ''' </summary>
    Private Sub UpdateARRAYButtonCaption()
        'ボタンが存在しない場合には即座にリターン
        If _btnARRAY Is Nothing Then Exit Sub

        Select Case _currentARRAYMode
            Case ARRAYMode.ARRAY1
                ' Both array modes set the same label key, so only the image (rectangular or
                ' circular) shows which mode is stored.
                _btnARRAY.TextLine1 = RibbonText.Text("Label.ArrayCopy")
                _btnARRAY.ImageSmall = My.Resources.矩形配列複写24
            Case ARRAYMode.ARRAY2
                _btnARRAY.TextLine1 = RibbonText.Text("Label.ArrayCopy")
                _btnARRAY.ImageSmall = My.Resources.円形配列複写24
        End Select
    End Sub

    ''' <summary>
    ''' Plain edit buttons GP2_btnEdit1 to 6 and 9 have no stored mode. Each sends one fixed id,
    ''' with the same myFrame guard as the split-button groups.
    ''' </summary>
    Private Sub GP2_btnEdit1_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            CadCanvas1.ExecuteRepeatableCommand("MenuId.IxviTo.Modify.Move")
        End If
    End Sub

    Private Sub GP2_btnEdit2_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            CadCanvas1.ExecuteRepeatableCommand("MenuId.IxviTo.Modify.Copy")
        End If
    End Sub

    Private Sub GP2_btnEdit3_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            CadCanvas1.ExecuteRepeatableCommand("MenuId.IxviTo.Modify.Stretch")
        End If
    End Sub

    Private Sub GP2_btnEdit4_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            CadCanvas1.ExecuteRepeatableCommand("MenuId.Object.Rotate")
        End If
    End Sub

    Private Sub GP2_btnEdit5_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            CadCanvas1.ExecuteRepeatableCommand("MenuId.Object.Reflect")
        End If
    End Sub

    Private Sub GP2_btnEdit6_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            CadCanvas1.ExecuteRepeatableCommand("MenuId.Object.Scale")
        End If
    End Sub

    ''' <summary>
    ''' Delete does not use ExecuteRepeatableCommand. It sends the id straight to the frame's
    ''' ICommandHandler.OnCommand, and the guard is the cast of CadCanvas1.Frame rather than
    ''' myFrame.
    ''' </summary>
    Private Sub GP2_btnEdit7_Click(sender As Object, e As EventArgs)
        Dim h = TryCast(CadCanvas1.Frame, ICommandHandler)
        If h Is Nothing Then Exit Sub

        ' The Boolean result of OnCommand is not read, so the click gives no feedback whether or
        ' not the handler acted.
        h.OnCommand("MenuId.Object.Delete")
    End Sub

    ''' <summary>
    ''' Decompose follows the same direct-handler path as Delete, sending the SelectedObjects id.
    ''' </summary>
    Private Sub GP2_btnEdit8_Click(sender As Object, e As EventArgs)
        Dim h = TryCast(CadCanvas1.Frame, ICommandHandler)
        If h Is Nothing Then Exit Sub

        h.OnCommand("MenuId.SelectedObjects.Decompose")
    End Sub

    ''' <summary>
    ''' Sends MenuId.Aequidist through the repeatable path, like the other guarded edit buttons.
    ''' </summary>
    Private Sub GP2_btnEdit9_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            CadCanvas1.ExecuteRepeatableCommand("MenuId.Aequidist")
        End If
    End Sub

    ''' <summary>
    ''' Solid model-edit buttons 1 to 4 send the Fuse, Difference, Intersect and Shell ids. Each
    ''' needs myFrame and keeps no mode.
    ''' </summary>
    Private Sub GP3_btnModelEdit1_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Solid.Fuse")
        End If
    End Sub

    Private Sub GP3_btnModelEdit2_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Solid.Difference")
        End If
    End Sub

    Private Sub GP3_btnModelEdit3_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Solid.Intersect")
        End If
    End Sub

    Private Sub GP3_btnModelEdit4_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Solid.Shell")
        End If
    End Sub

    ''' <summary>
    ''' Main-part click of the section split button. It replays _currentSECTIONMode through
    ''' StartSECTIONCommand.
    ''' </summary>
    Private Sub SECTION_MainClick(sender As Object, e As EventArgs)
        StartSECTIONCommand(_currentSECTIONMode)
    End Sub

    ''' <summary>
    ''' Submenu handler for the first section entry. It uses the same store, refresh caption, then
    ''' start order as the other split-button groups.
    ''' </summary>
    Private Sub SECTION1_Click(sender As Object, e As EventArgs)
        _currentSECTIONMode = SECTIONMode.SECTION1
        UpdateSECTIONButtonCaption()
        StartSECTIONCommand(_currentSECTIONMode)
    End Sub

End Class
