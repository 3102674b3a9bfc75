' Builds two parts of the main form's ribbon and routes their clicks to the drawing canvas.
' MENU_LOAD5 fills a group on the second ribbon tab with split buttons for text, dimensions,
' leaders and the parts list. TAB2_MENU_LOAD fills the first group of the third tab with insert,
' import and block manager buttons. Every command handler checks myFrame and then passes a command
' id string to CadCanvas1.ExecuteRepeatableCommand. The block handlers share _currentBlockMode: a
' dropdown choice stores the mode, refreshes the _btnblock caption and runs the command, and a
' later click on the button face reruns whichever mode was stored last.
Imports RalveLin
Imports RalveLin.Forms
Imports RalveLin.UserInterface
Imports Krypton.Ribbon
Imports Krypton.Toolkit


''' <summary>
''' 2026-01-29 寸法、文字列 ボタンドロップ　配置し直し
''' </summary>
Partial Public Class fmMain
    Inherits KryptonForm
    Implements IHoleEditorHost, ICommandHandler

    ' ★ブロックの状態を保持

    ''' <summary>
    ''' 2026-01-27  文字列のボタン
    ''' 2026-01-29 寸法、バルーンのボタン
    ''' </summary>
    Friend Sub MENU_LOAD5()

        ' Tabs and groups are picked by zero-based position, so index 1 is the second tab and 4 is
        ' its fifth group. The ribbon must already hold at least that many when this runs, and
        ' reordering tabs or groups in the designer moves these buttons to a different place.
        With KryptonRibbon1.RibbonTabs(1).Groups(4)

            '寸法工具 独立グループ（3分割）
            Dim newGroup3dim As New KryptonRibbonGroupTriple With {
                .MaximumSize = GroupItemSize.Large,
                .MinimumSize = GroupItemSize.Large
            }

            '寸法、引き出し線、部品表（小アイコン）
            Dim newGroupDimSmall As New KryptonRibbonGroupTriple With {
                .MaximumSize = GroupItemSize.Small,
                .MinimumSize = GroupItemSize.Small
            }

            '------------------------------
            '文字列
            'Create a split ribbon button with dropdown menu.
            ' ★ 文字列ボタン（ドロップダウンボタンに変更）
            Dim btnTEXT As New KryptonRibbonGroupButton() With {
                        .TextLine1 = RibbonText.Text("Label.EnterText"),
                        .ButtonType = GroupButtonType.Split,
                        .ImageLarge = My.Resources.文字48,
                        .ImageSmall = My.Resources.文字24
                    }
            ' With the Split type, a click on the button face raises Click and goes to
            ' TEXT_MainClick, while the arrow part opens the KryptonContextMenu attached below.
            ' The face and the menu therefore reach different handlers.
            AddHandler btnTEXT.Click, AddressOf TEXT_MainClick
            ' Keeping the button in a form field makes it reachable after this method returns and
            ' its locals are gone. The caption updates near the end of this method run only after
            ' this assignment and the matching ones for the other buttons.
            _btnTEXT = btnTEXT

            ' ★ 文字列のドロップダウンメニュー
            Dim km_TEXT As New KryptonContextMenu
            ' Krypton context menus hold item containers rather than bare items, so the entries go
            ' into a KryptonContextMenuItems that is then added to the menu.
            Dim kms_TEXT As New KryptonContextMenuItems()

            ' Each item carries its own click delegate, so choosing an entry calls TEXT1_Click
            ' through TEXT4_Click directly and does not pass through TEXT_MainClick.
            kms_TEXT.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.EnterText"), My.Resources.文字24, AddressOf TEXT1_Click))
            kms_TEXT.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.TextByTwoPoints"), My.Resources.文字2点24, AddressOf TEXT2_Click))
            kms_TEXT.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.TextToOutlines"), My.Resources.文字輪郭パス化24, AddressOf TEXT3_Click))
            kms_TEXT.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.MultilineText"), My.Resources.MTEXT24, AddressOf TEXT4_Click))
            km_TEXT.Items.Add(kms_TEXT)
            btnTEXT.KryptonContextMenu = km_TEXT
            ' The text button goes into the large-size triple ahead of the auto dimension button,
            ' so it is drawn with its large image.
            newGroup3dim.Items.Add(btnTEXT)

            '-------------
            '寸法(自動)

            Dim btna1 As New KryptonRibbonGroupButton With {
                .TextLine1 = RibbonText.Text("Label.AutoDimension"),
                .TextLine2 = "",
                .ButtonType = GroupButtonType.Push,
                .ImageLarge = My.Resources.寸法線48,
                .ImageSmall = My.Resources.寸法線24,
                .Enabled = True
            }
            ' This is a plain push button with no dropdown, so every click goes to
            ' GP4_btnDIM1_Click.
            AddHandler btna1.Click, AddressOf GP4_btnDIM1_Click
            newGroup3dim.Items.Add(btna1)
            ' The heading and description only appear because EnableToolTips is switched on in the
            ' same block.
            With btna1.ToolTipValues
                .Heading = RibbonText.Text("Label.AutoDimension")
                .Description = RibbonText.Text("Tip.ChooseTheDimensionTypeAutomaticallyFromTheInputMethodAndSelectedObjects")
                .EnableToolTips = True
            End With

            ' ★ ドロップボタン（全種類対応）
            Dim btnDIM As New KryptonRibbonGroupButton() With {
                        .TextLine1 = RibbonText.Text("Label.Horizontal"),
                        .TextLine2 = "",
                        .ButtonType = GroupButtonType.Split,
                        .ImageLarge = My.Resources.DIM1_48,
                        .ImageSmall = My.Resources.DIM1_24
                    }
            ' The face of this split button goes to DIM_MainClick3, and the arrow opens the
            ' ten-entry menu built below. Its starting caption and image are the Horizontal ones,
            ' the same as the first menu entry.
            AddHandler btnDIM.Click, AddressOf DIM_MainClick3
            _btn3DIM = btnDIM

            Dim km_DIM As New KryptonContextMenu
            Dim kms_DIM As New KryptonContextMenuItems()
            ' ★ ドロップダウンメニュー
            With kms_DIM
                Dim km1 As New KryptonContextMenuItem(RibbonText.Text("Label.Horizontal"), My.Resources.DIM1_24, AddressOf DIM1_Click3)
                Dim km2 As New KryptonContextMenuItem(RibbonText.Text("Label.Vertical"), My.Resources.垂直寸法24, AddressOf DIM2_Click3)
                Dim km3 As New KryptonContextMenuItem(RibbonText.Text("Label.Length"), My.Resources.DIM2_24, AddressOf DIM3_Click3)
                Dim km4 As New KryptonContextMenuItem(RibbonText.Text("Label.BetweenObjects"), My.Resources.要素間寸法24, AddressOf DIM4_Click3)
                Dim km5 As New KryptonContextMenuItem(RibbonText.Text("Label.Radius"), My.Resources.DIM4_24, AddressOf DIM5_Click3)
                Dim km6 As New KryptonContextMenuItem(RibbonText.Text("Label.Diameter"), My.Resources.DIM5_24, AddressOf DIM6_Click3)
                Dim km7 As New KryptonContextMenuItem(RibbonText.Text("Label.AngleBetweenObjects"), My.Resources.要素間角度24, AddressOf DIM7_Click3)
                Dim km8 As New KryptonContextMenuItem(RibbonText.Text("Label.ThreePointAngle"), My.Resources._3点角度24, AddressOf DIM8_Click3)
                Dim km9 As New KryptonContextMenuItem(RibbonText.Text("Label.FourPointAngle"), My.Resources._4点角度24, AddressOf DIM9_Click3)
                Dim km10 As New KryptonContextMenuItem(RibbonText.Text("Label.ChamferDimension"), My.Resources.面取り寸法24, AddressOf DIM10_Click3)
                ' All entries are added in one AddRange call in the order km1 to km10, which is
                ' the order they show in the dropdown. For example, km1 is Horizontal and km10 is
                ' Chamfer.
                kms_DIM.Items.AddRange(New KryptonContextMenuItemBase() _
            {
                km1,
                km2,
                km3,
                km4,
                km5,
                km6,
                km7,
                km8,
                km9,
                km10
            })
            End With
            km_DIM.Items.Add(kms_DIM)
            btnDIM.KryptonContextMenu = km_DIM

            ' Unlike the text button, the dimension split button goes into the small-size triple,
            ' together with the leader and parts list buttons.
            newGroupDimSmall.Items.Add(btnDIM)

            '-----------
            'バルーン
            ' ★ 引き出し線ボタン（ドロップダウンボタンに変更）
            Dim btnLD As New KryptonRibbonGroupButton() With {
                .TextLine1 = "",
                .TextLine2 = "",
                .ButtonType = GroupButtonType.Split,
                .ImageLarge = My.Resources.引き出し線48,
                .ImageSmall = My.Resources.引き出し線24
            }
            ' The leader button is created with empty captions. Its text depends on
            ' UpdateLDButtonCaption, which is called only after all four buttons exist.
            AddHandler btnLD.Click, AddressOf LD_MainClick
            _btnLD = btnLD

            ' ★ 引き出し線のドロップダウンメニュー
            Dim km_LD As New KryptonContextMenu
            Dim kms_LD As New KryptonContextMenuItems()
            kms_LD.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.Leader"), My.Resources.引き出し線24, AddressOf LD1_Click))
            kms_LD.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.CoordinateLeader"), My.Resources.座標寸法24, AddressOf LD2_Click))
            kms_LD.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.Balloon"), My.Resources.バルーン24, AddressOf LD3_Click))
            kms_LD.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.Marker"), My.Resources.マーカー24, AddressOf LD4_Click))
            kms_LD.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.GeometricTolerance"), My.Resources.幾何公差24, AddressOf LD5_Click))
            kms_LD.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.Datum"), My.Resources.データム24, AddressOf LD6_Click))
            kms_LD.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.SurfaceFinish"), My.Resources.仕上げ記号24, AddressOf LD7_Click))
            ' This entry reads its caption from StringTable.GetString rather than RibbonText.Text,
            ' and its handler name does not follow the LD1 to LD7 numbering.
            kms_LD.Items.Add(New KryptonContextMenuItem(StringTable.GetString("MenuId.Constr.SurfaceLabel"), My.Resources.ラベル貼り付け24, AddressOf SurfaceLabel_Click))
            km_LD.Items.Add(kms_LD)
            btnLD.KryptonContextMenu = km_LD
            newGroupDimSmall.Items.Add(btnLD)


            '部品表
            Dim btnPR As New KryptonRibbonGroupButton() With {
                 .TextLine1 = "",
                 .TextLine2 = "",
                 .ButtonType = GroupButtonType.Split,
                 .ImageLarge = My.Resources.部品表48,
                 .ImageSmall = My.Resources.部品表24
             }
            AddHandler btnPR.Click, AddressOf PR_MainClick
            _btnpr = btnPR

            ' ★ ドロップダウンメニュー
            Dim km_PR As New KryptonContextMenu
            Dim kms_PR As New KryptonContextMenuItems()
            ' The parts list dropdown holds a single entry wired to PR1_Click, while a click on
            ' the face goes to PR_MainClick.
            kms_PR.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.PartsList"), My.Resources.部品表24, AddressOf PR1_Click))
            km_PR.Items.Add(kms_PR)
            btnPR.KryptonContextMenu = km_PR
            newGroupDimSmall.Items.Add(btnPR)

            ' LDボタンのキャプションを更新
            UpdateLDButtonCaption()

            '寸法工具のボタンキャプションを更新
            Update3DIMButtonCaption()

            ' TEXTボタンのキャプションを更新
            UpdateTEXTButtonCaption()

            ' 寸法工具グループを最後に追加
            .Items.Add(newGroup3dim)
            ' The large triple is added before the small one. After this, the group ends with the
            ' text and auto dimension buttons, followed by the dimension, leader and parts list
            ' buttons.
            .Items.Add(newGroupDimSmall)

        End With
    End Sub
    ''' <summary>
    ''' 2025-11-03　
    ''' </summary>
    Private Sub TAB2_btnInsert_Click(sender As Object, e As EventArgs)
        ' When myFrame is Nothing, the click returns silently: no command runs and no message is
        ' shown.
        If myFrame Is Nothing Then Return
        CadCanvas1.ExecuteRepeatableCommand("MenuId.Insert") ' 描画以外で実行されるコマンドは、repeatableコをつけれ
    End Sub


    ''' <summary>
    ''' 2026-01-24 ブロック管理ボタン作成
    ''' </summary>
    Private Sub TAB2_btnBlockManager_Click(sender As Object, e As EventArgs)
        If myFrame Is Nothing Then Return
        ' The block manager command id comes from BlockManagerCommandId rather than a string
        ' literal like its neighbours.
        CadCanvas1.ExecuteRepeatableCommand(BlockManagerCommandId)
    End Sub

    ''' <summary>
    ''' 2025-11-03　
    ''' </summary>
    Private Sub TAB2_btnInsertCAD_Click(sender As Object, e As EventArgs)
        If myFrame Is Nothing Then Return
        CadCanvas1.ExecuteRepeatableCommand("MenuId.Import") ' 描画以外で実行されるコマンドは、repeatableコをつけれ
    End Sub

    ''' <summary>
    ''' This uses the same guard-then-execute pattern as the other import handlers, with the SVG
    ''' import id.
    ''' </summary>
    Private Sub TAB2_btnInsertSVG_Click(sender As Object, e As EventArgs)
        If myFrame Is Nothing Then Return
        CadCanvas1.ExecuteRepeatableCommand("MenuId.Import.SVG")
    End Sub


    ''' <summary>
    ''' 2026-01-24  ブロックの状態
    ''' </summary>
    Private Sub Block_MainClick(sender As Object, e As EventArgs)
        ' Reruns the mode last picked from the dropdown without changing it. Before any dropdown
        ' choice, this is whatever _currentBlockMode holds at that point.
        StartBLOCKCommand(_currentBlockMode)
    End Sub
    Private Sub BLOCK1_Click(sender As Object, e As EventArgs) ' Block作成
        ' Each dropdown handler follows the same three steps: store the mode, refresh the caption,
        ' then start the command through the shared mode value.
        _currentBlockMode = BLOCKMode.BLOCK1
        UpdateBLOCKButtonCaption()
        StartBLOCKCommand(_currentBlockMode)
    End Sub
    Private Sub BLOCK2_Click(sender As Object, e As EventArgs) ' Block書出し
        ' The order matters here. The mode is stored and the caption refreshed before the command
        ' starts. So even when myFrame is Nothing and StartBLOCKCommand does nothing, the button
        ' still switches to the export caption, and a later face click sends MenuId.WBlock.
        _currentBlockMode = BLOCKMode.BLOCK2
        UpdateBLOCKButtonCaption()
        StartBLOCKCommand(_currentBlockMode)
    End Sub
    Private Sub BLOCK3_Click(sender As Object, e As EventArgs) ' ダイナミックブロック作成
        _currentBlockMode = BLOCKMode.BLOCK3
        UpdateBLOCKButtonCaption()
        StartBLOCKCommand(_currentBlockMode)
    End Sub
    Private Sub BLOCK4_Click(sender As Object, e As EventArgs) ' ダイナミックブロック作成・編集
        _currentBlockMode = BLOCKMode.BLOCK4
        UpdateBLOCKButtonCaption()
        StartBLOCKCommand(_currentBlockMode)
    End Sub
    Private Sub BLOCK5_Click(sender As Object, e As EventArgs) ' ブロック集計
        _currentBlockMode = BLOCKMode.BLOCK5
        UpdateBLOCKButtonCaption()
        StartBLOCKCommand(_currentBlockMode)
    End Sub
    Private Sub StartBLOCKCommand(mode As BLOCKMode)
        ' Maps each mode to one command id. For example, BLOCK3 sends DynamicBlock.Create and
        ' BLOCK5 sends MenuId.BlockCount. The Select has no Case Else, so a mode value outside
        ' BLOCK1 to BLOCK5 runs nothing.
        Select Case mode
            Case BLOCKMode.BLOCK1 ' ブロック作成
                ' The myFrame check sits inside each case, so it only takes effect for a listed
                ' mode.
                If myFrame Is Nothing Then Return
                CadCanvas1.ExecuteRepeatableCommand("MenuId.Block") ' 描画のカーソルをもちいず、コマンドを起動する
            Case BLOCKMode.BLOCK2 ' Wブロック
                If myFrame Is Nothing Then Return
                CadCanvas1.ExecuteRepeatableCommand("MenuId.WBlock") ' 描画のカーソルをもちいず、コマンドを起動する
            Case BLOCKMode.BLOCK3 ' ダイナミックブロック作成
                If myFrame Is Nothing Then Return
                CadCanvas1.ExecuteRepeatableCommand("DynamicBlock.Create") ' 描画のカーソルをもちいず、コマンドを起動する
            Case BLOCKMode.BLOCK4 ' ダイナミックブロック作成・編集
                If myFrame Is Nothing Then Return
                CadCanvas1.ExecuteRepeatableCommand("DynamicBlock.EditDefinition") ' 描画のカーソルをもちいず、コマンドを起動する
            Case BLOCKMode.BLOCK5 ' ブロック集計
                If myFrame Is Nothing Then Return
                CadCanvas1.ExecuteRepeatableCommand("MenuId.BlockCount")
        End Select
    End Sub

    Private Sub UpdateBLOCKButtonCaption()
        ' If _btnblock is Nothing, the stored mode still changes but nothing visible changes.
        If _btnblock IsNot Nothing Then
            Select Case _currentBlockMode
                Case BLOCKMode.BLOCK1
                    _btnblock.TextLine1 = RibbonText.Text("Label.CreateBlock")
                    ' Each mode replaces only TextLine1 and ImageLarge, so ImageSmall keeps its
                    ' earlier value.
                    _btnblock.ImageLarge = My.Resources.Block作成48
                Case BLOCKMode.BLOCK2
                    _btnblock.TextLine1 = RibbonText.Text("Label.ExportBlock")
                    _btnblock.ImageLarge = My.Resources.Wblock48
                Case BLOCKMode.BLOCK3
                    _btnblock.TextLine1 = RibbonText.Text("Label.DefineDynamicBlock")
                    _btnblock.ImageLarge = My.Resources.ダイナミックブロック48
                Case BLOCKMode.BLOCK4
                    _btnblock.TextLine1 = RibbonText.Text("Label.EditDynamicBlock")
                    _btnblock.ImageLarge = My.Resources.ダイナミックブロック修正48
                Case BLOCKMode.BLOCK5
                    _btnblock.TextLine1 = RibbonText.Text("Label.CountBlocks")
                    _btnblock.ImageLarge = My.Resources.ブロック集計48
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Starts the attribute definition command under the block menu id. Like the other TAB2
    ''' handlers, it does nothing while myFrame is Nothing.
    ''' </summary>
    Private Sub TAB2_btnATTDEF_Click(sender As Object, e As EventArgs)
        If myFrame Is Nothing Then Return
        CadCanvas1.ExecuteRepeatableCommand("MenuId.Constr.Block.AttributeDefinition") ' 描画以外で実行されるコマンドは、repeatableコをつけれ
    End Sub


    Private Sub TAB2_btnExportCAD_Click(sender As Object, e As EventArgs)
        If myFrame Is Nothing Then Return
        CadCanvas1.ExecuteRepeatableCommand("MenuId.Export.Selection")
    End Sub

    Private Sub TAB2_btnExportSVG_Click(sender As Object, e As EventArgs)
        If myFrame Is Nothing Then Return
        CadCanvas1.ExecuteRepeatableCommand("MenuId.Export.SVG") ' 描画以外で実行されるコマンドは、repeatableコをつけれ
    End Sub

    Private Sub TAB2_btnExportLayout2D_Click(sender As Object, e As EventArgs)
        If myFrame Is Nothing Then Return
        CadCanvas1.ExecuteRepeatableCommand("MenuId.LayoutView.Export2D")
    End Sub

    ''' <summary>
    ''' The IFC export id comes from IfcExportCommandId, a named value, not a literal.
    ''' </summary>
    Private Sub TAB2_btnExportIFC_Click(sender As Object, e As EventArgs)
        If myFrame Is Nothing Then Return
        CadCanvas1.ExecuteRepeatableCommand(IfcExportCommandId)
    End Sub

    Private Sub TAB2_btnRefAttach_Click(sender As Object, e As EventArgs)
        If myFrame Is Nothing Then Return
        CadCanvas1.ExecuteRepeatableCommand("MenuId.ExternalReference.Attach")
    End Sub


    ''' <summary>
    ''' 2025-1-21　メニューの設定
    ''' 2025-10-21　参照追加
    ''' 2025-11-03　複合部品追加
    ''' </summary>
    Public Sub TAB2_MENU_LOAD()
        ' This targets the third tab (index 2) and its first group. As in MENU_LOAD5, that group
        ' must already exist before this runs.
        With KryptonRibbon1.RibbonTabs(2).Groups(0)
            '拡張複数行

            Dim newGroup50 As New KryptonRibbonGroupTriple With {
                .MaximumSize = GroupItemSize.Large,
                .MinimumSize = GroupItemSize.Large
            }
            ' The insert, CAD import and SVG import buttons share one large triple and are stacked
            ' in the order they are added.
            Dim btnInsert1 As New KryptonRibbonGroupButton With {
                .TextLine1 = RibbonText.Text("Label.InsertBlock"),
                .ButtonType = GroupButtonType.Push,
                .ImageLarge = My.Resources.INSERT48,
                .ImageSmall = My.Resources.INSERT24
            }
            With btnInsert1.ToolTipValues
                .Heading = RibbonText.Text("Label.InsertBlock")
                .Description = RibbonText.Text("Tip.InsertABlockOrDrawing")
                .EnableToolTips = True
            End With
            AddHandler btnInsert1.Click, AddressOf TAB2_btnInsert_Click
            newGroup50.Items.Add(btnInsert1)

            Dim btnImportCAD1 As New KryptonRibbonGroupButton With {
                .TextLine1 = RibbonText.Text("Label.ImportCAD"),
                .ButtonType = GroupButtonType.Push,
                .ImageLarge = My.Resources.CAD_読み込み48,
                .ImageSmall = My.Resources.CAD_読み込み24
            }
            With btnImportCAD1.ToolTipValues
                .Heading = RibbonText.Text("Label.ImportCAD")
                .Description = RibbonText.Text("Tip.InsertCADGeometryFromJDCDWGDXFJWWSTEPSATSTLOr")
                .EnableToolTips = True
            End With
            AddHandler btnImportCAD1.Click, AddressOf TAB2_btnInsertCAD_Click
            newGroup50.Items.Add(btnImportCAD1)

            Dim btnImportSVG1 As New KryptonRibbonGroupButton With {
                .TextLine1 = RibbonText.Text("Label.ImportSVG"),
                .ButtonType = GroupButtonType.Push,
                .ImageLarge = My.Resources.SVG_IN48,
                .ImageSmall = My.Resources.SVG_IN24
            }
            With btnImportSVG1.ToolTipValues
                .Heading = RibbonText.Text("Label.ImportSVG")
                .Description = RibbonText.Text("Tip.InsertGeometryFromAnSVGFile")
                .EnableToolTips = True
            End With
            AddHandler btnImportSVG1.Click, AddressOf TAB2_btnInsertSVG_Click
            newGroup50.Items.Add(btnImportSVG1)

            Dim newGroup40 As New KryptonRibbonGroupTriple With {
                .MaximumSize = GroupItemSize.Large,
                .MinimumSize = GroupItemSize.Large
            }
            'ブロックマネージャー
            Dim btnB_Manager1 As New KryptonRibbonGroupButton With {
                .TextLine1 = RibbonText.Text("Label.Block"),
                .TextLine2 = RibbonText.Text("Label.Manager"),
                .ButtonType = GroupButtonType.Push,
                .ImageLarge = My.Resources.ブロックマネージャー48,
                .ImageSmall = My.Resources.ブロックマネージャー24
            }
            ' The tooltip heading uses the single BlockManager string, while the face splits the
            ' name across TextLine1 and TextLine2.
            With btnB_Manager1.ToolTipValues
                .Heading = RibbonText.Text("Label.BlockManager")
                .Description = RibbonText.Text("Tip.PreviewAndInsertJDCBlocksFromAFolderLibrary")
                .EnableToolTips = True
            End With
            AddHandler btnB_Manager1.Click, AddressOf TAB2_btnBlockManager_Click
            newGroup40.Items.Add(btnB_Manager1)

            ' newGroup50 is added before newGroup40, so the insert and import buttons come before
            ' the block manager in this group.
            .Items.Add(newGroup50)
            .Items.Add(newGroup40)

        End With
    End Sub

End Class
