' Builds the model-editing part of the ribbon and wires each control to its handler. Five triple
' containers are created first. Buttons are then configured and placed into them: three Boolean
' push buttons, shell and hole push buttons, and four split buttons that each carry a dropdown
' menu. A canvas double-click handler for holes is attached along the way. The split-button
' captions are refreshed, and the containers are finally appended to one existing ribbon group in
' a fixed order.
Imports System.Runtime.Intrinsics
Imports CyneVia.Info
Imports CyneVia.Setting
Imports CyneVia.UserControls
Imports RalveLin
Imports RalveLin.AutoSave
Imports RalveLin.Forms
Imports RalveLin.UserInterface

Partial Public Class fmMain
    Inherits Krypton.Toolkit.KryptonForm
    Implements IHoleEditorHost, ICommandHandler

    Friend Sub MENU_LOAD4()
        ' Both indexes are zero-based, so this is the fourth group of the second ribbon tab. That
        ' tab and group must already exist when this runs, because every container built below
        ' ends up in this one group.
        Dim Tab = KryptonRibbon1.RibbonTabs(1).Groups(3)

        ' Setting the minimum and maximum size to the same Medium value keeps the three Boolean
        ' buttons at medium size whatever the ribbon width is. The other triples are pinned to
        ' Large in the same way.
        Dim RibbonGroupTriple_GP3_Model1 As New Krypton.Ribbon.KryptonRibbonGroupTriple With {
            .MaximumSize = Krypton.Ribbon.GroupItemSize.Medium,
            .MinimumSize = Krypton.Ribbon.GroupItemSize.Medium
        }
        Dim RibbonGroupTriple_GP3_Model2 As New Krypton.Ribbon.KryptonRibbonGroupTriple With {
            .MaximumSize = Krypton.Ribbon.GroupItemSize.Large,
            .MinimumSize = Krypton.Ribbon.GroupItemSize.Large
        }
        Dim RibbonGroupTriple_GP3_Section As New Krypton.Ribbon.KryptonRibbonGroupTriple With {
            .MaximumSize = Krypton.Ribbon.GroupItemSize.Large,
            .MinimumSize = Krypton.Ribbon.GroupItemSize.Large
        }
        Dim RibbonGroupTriple_GP3_MEN3D As New Krypton.Ribbon.KryptonRibbonGroupTriple With {
            .MaximumSize = Krypton.Ribbon.GroupItemSize.Large,
            .MinimumSize = Krypton.Ribbon.GroupItemSize.Large
        }
        Dim RibbonGroupTriple_DANMEN3D As New Krypton.Ribbon.KryptonRibbonGroupTriple With {
            .MaximumSize = Krypton.Ribbon.GroupItemSize.Large,
            .MinimumSize = Krypton.Ribbon.GroupItemSize.Large
        }

        '処理種類
        With GP3_btnModelEdit1
            ' The three Boolean buttons are existing fields that are configured here, not created.
            ' They must therefore be non-Nothing before this method runs, or the property
            ' assignments in these With blocks would fail.
            .TextLine1 = RibbonText.Text("Label.Union")
            .TextLine2 = ""
            .ButtonType = Krypton.Ribbon.GroupButtonType.Push
            .ImageLarge = My.Resources.ブーリアン和48
            .ImageSmall = My.Resources.ブーリアン和24
            ' These buttons start disabled, and nothing in this method enables them. The shell and
            ' hole buttons below start enabled instead.
            .Enabled = False
            AddHandler .Click, AddressOf GP3_btnModelEdit1_Click
        End With
        RibbonGroupTriple_GP3_Model1.Items.Add(GP3_btnModelEdit1)

        With GP3_btnModelEdit2
            .TextLine1 = RibbonText.Text("Label.Subtract")
            .TextLine2 = ""
            .ButtonType = Krypton.Ribbon.GroupButtonType.Push
            .ImageLarge = My.Resources.ブーリアン差48
            .ImageSmall = My.Resources.ブーリアン差24
            .Enabled = False
            AddHandler .Click, AddressOf GP3_btnModelEdit2_Click
        End With
        RibbonGroupTriple_GP3_Model1.Items.Add(GP3_btnModelEdit2)

        With GP3_btnModelEdit3
            .TextLine1 = RibbonText.Text("Label.Intersect")
            .TextLine2 = ""
            .ButtonType = Krypton.Ribbon.GroupButtonType.Push
            .ImageLarge = My.Resources.ブーリアン交差48
            .ImageSmall = My.Resources.ブーリアン交差24
            .Enabled = False
            AddHandler .Click, AddressOf GP3_btnModelEdit3_Click
        End With
        RibbonGroupTriple_GP3_Model1.Items.Add(GP3_btnModelEdit3)

        ' Unlike the Boolean buttons, the shell, hole and four split buttons are created fresh
        ' here and stored in their fields. Calling this method again would replace those fields
        ' with new instances. The shell click goes to GP3_btnModelEdit4_Click.
        _btnSHELL = New Krypton.Ribbon.KryptonRibbonGroupButton
        With _btnSHELL
            .TextLine1 = RibbonText.Text("Label.Shell")
            .TextLine2 = ""
            .ButtonType = Krypton.Ribbon.GroupButtonType.Push
            .ImageLarge = My.Resources.シェル48
            .ImageSmall = My.Resources.シェル24
            .Enabled = True
            AddHandler .Click, AddressOf GP3_btnModelEdit4_Click
        End With
        RibbonGroupTriple_GP3_Model2.Items.Add(_btnSHELL)

        _btnHOLE = New Krypton.Ribbon.KryptonRibbonGroupButton With {
            .TextLine1 = RibbonText.Text("Label.Hole"),
            .TextLine2 = "",
            .ButtonType = Krypton.Ribbon.GroupButtonType.Push,
            .ImageLarge = My.Resources.穴形状48,
            .ImageSmall = My.Resources.穴形状48,
            .Enabled = True
        }
        ' The double-click handler is guarded twice. Only the left button counts, and the
        ' null-conditional check quietly skips the edit when there is no frame or no active view.
        ' Because AddHandler runs on every call, calling this method twice would make one
        ' double-click start two edits, so it is meant to run once per form.
        AddHandler _btnHOLE.Click, AddressOf HoleButtonClick
        ' A double click on a placed hole opens the hole window on it (HoleEditing.Pick finds its group).
        AddHandler CadCanvas1.MouseDoubleClick, Sub(s, e) If e.Button = MouseButtons.Left AndAlso myFrame?.ActiveView IsNot Nothing Then BeginHoleEdit(HoleEditing.Pick(myFrame.ActiveView, e.Location))
        RibbonGroupTriple_GP3_Model2.Items.Add(_btnHOLE)

        '断面線作成
        _btnSECTION = New Krypton.Ribbon.KryptonRibbonGroupButton
        ' The split-button pattern is the same for all four split buttons. Clicking the main part
        ' raises Click, which here goes to SECTION_MainClick. The arrow part opens the
        ' KryptonContextMenu assigned below, and each entry in that menu carries its own handler.
        With _btnSECTION
            .TextLine1 = RibbonText.Text("Label.SectionCurve")
            .ButtonType = Krypton.Ribbon.GroupButtonType.Split
            .ImageLarge = My.Resources.断面線作成48
            .ImageSmall = My.Resources.断面線作成24
            AddHandler .Click, AddressOf SECTION_MainClick

            ' These locals are scoped to the enclosing With block. The same names can therefore be
            ' declared again for each split button, and each button gets its own separate menu
            ' object.
            Dim menu As Krypton.Toolkit.KryptonContextMenu
            Dim Commands0 As Krypton.Toolkit.KryptonContextMenuItems

            'Define the Menu structure (list of items)
            menu = New Krypton.Toolkit.KryptonContextMenu
            Commands0 = New Krypton.Toolkit.KryptonContextMenuItems
            With Commands0.Items
                ' Entries appear top to bottom in the order they are added. For example,
                ' "SplitSolidByFaces" is the second entry and runs SECTION2_Click.
                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.SectionCurve"), My.Resources.断面線作成24, AddressOf SECTION1_Click))
                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.SplitSolidByFaces"), My.Resources.ソリッド分割24, AddressOf SECTION2_Click))
                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.SolidInterferenceCheck"), My.Resources.干渉チェック24, AddressOf SECTION3_Click))
            End With
            menu.Items.Add(Commands0)
            .KryptonContextMenu = menu
        End With
        RibbonGroupTriple_GP3_Section.Items.Add(_btnSECTION)

        'フィレット作成
        _btnFILLET3D = New Krypton.Ribbon.KryptonRibbonGroupButton
        With _btnFILLET3D
            .TextLine1 = RibbonText.Text("Label.Fillet")
            .ButtonType = Krypton.Ribbon.GroupButtonType.Split
            .ImageLarge = My.Resources._3Dフィレット48
            .ImageSmall = My.Resources._3Dフィレット24
            AddHandler .Click, AddressOf FILLET3D_MainClick

            Dim menu As Krypton.Toolkit.KryptonContextMenu
            Dim Commands0 As Krypton.Toolkit.KryptonContextMenuItems

            'Define the Menu structure (list of items)
            menu = New Krypton.Toolkit.KryptonContextMenu
            Commands0 = New Krypton.Toolkit.KryptonContextMenuItems
            With Commands0.Items
                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Fillet"), My.Resources._3Dフィレット24, AddressOf FILLET3D1_Click))
                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Chamfer"), My.Resources._3D面取り24, AddressOf FILLET3D2_Click))
                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.RemoveFillet"), My.Resources._3Dフィレット削除24, AddressOf FILLET3D3_Click))
                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.ResizeFillet"), My.Resources.フィレット変更24, AddressOf FILLET3D4_Click))
            End With
            menu.Items.Add(Commands0)
            .KryptonContextMenu = menu
        End With
        ' The fillet button goes into the same triple as the section button, so that container
        ' holds two large buttons side by side.
        RibbonGroupTriple_GP3_Section.Items.Add(_btnFILLET3D)

        '面編集
        _btnMEN3D = New Krypton.Ribbon.KryptonRibbonGroupButton
        With _btnMEN3D
            .TextLine1 = RibbonText.Text("Label.EditFaces")
            .ButtonType = Krypton.Ribbon.GroupButtonType.Split
            .ImageLarge = My.Resources.面の削除48
            .ImageSmall = My.Resources.面の削除24
            AddHandler .Click, AddressOf MEN3D_MainClick

            Dim menu As Krypton.Toolkit.KryptonContextMenu
            Dim Commands0 As Krypton.Toolkit.KryptonContextMenuItems

            'Define the Menu structure (list of items)
            menu = New Krypton.Toolkit.KryptonContextMenu
            Commands0 = New Krypton.Toolkit.KryptonContextMenuItems
            With Commands0.Items
                ' Handler numbers do not follow menu position. The third entry runs MEN3D8_Click,
                ' while the fourth through eighth entries run MEN3D3_Click through MEN3D7_Click.
                ' Reordering entries without checking the handler names would therefore swap
                ' behaviours.
                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.RemoveFaces"), My.Resources.面の削除24, AddressOf MEN3D1_Click))
                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.MoveFacesStretch"), My.Resources.面の移動24, AddressOf MEN3D2_Click))
                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.MoveFaceFeatures"), My.Resources.[面の移動224], AddressOf MEN3D8_Click))
                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.RotateFeatures"), My.Resources.面の3D回転24, AddressOf MEN3D3_Click))
                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.CopyFeatures"), My.Resources.面の複写24, AddressOf MEN3D4_Click))
                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.OffsetFaces"), My.Resources.面のオフセット24, AddressOf MEN3D5_Click))

                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.TaperFaces"), My.Resources.面のテーパー24, AddressOf MEN3D6_Click))
                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.ProjectCurvesOntoFaces"), My.Resources.曲線を面へ投影24, AddressOf MEN3D7_Click))
            End With
            menu.Items.Add(Commands0)
            .KryptonContextMenu = menu
        End With
        RibbonGroupTriple_GP3_MEN3D.Items.Add(_btnMEN3D)

        '断面作成_1
        _btnDANMEN3D = New Krypton.Ribbon.KryptonRibbonGroupButton
        With _btnDANMEN3D
            .TextLine1 = RibbonText.Text("Label.SectionView")
            .ButtonType = Krypton.Ribbon.GroupButtonType.Split
            .ImageLarge = My.Resources.断面平面を作成48
            .ImageSmall = My.Resources.断面平面を作成24

            ' The main part of the section-view button runs DANMEN3D_MainClick. Its four menu
            ' entries run DANMEN3D1_Click through DANMEN3D4_Click in order.
            AddHandler .Click, AddressOf DANMEN3D_MainClick

            Dim menu As Krypton.Toolkit.KryptonContextMenu
            Dim Commands0 As Krypton.Toolkit.KryptonContextMenuItems

            'Define the Menu structure (list of items)
            menu = New Krypton.Toolkit.KryptonContextMenu
            Commands0 = New Krypton.Toolkit.KryptonContextMenuItems
            With Commands0.Items
                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.CreateSectionPlane"), My.Resources.断面平面を作成24, AddressOf DANMEN3D1_Click))
                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.ToggleLiveSection"), My.Resources.一時断面表示24, AddressOf DANMEN3D2_Click))
                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.SectionCurvesToXYPlane"), My.Resources.断面線をXY平面24, AddressOf DANMEN3D3_Click))
                .Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.SectionCurveSettings"), My.Resources.断面線設定24, AddressOf DANMEN3D4_Click))
            End With
            menu.Items.Add(Commands0)
            .KryptonContextMenu = menu
        End With
        RibbonGroupTriple_DANMEN3D.Items.Add(_btnDANMEN3D)
        ' The four caption refreshes are called only after all four split buttons, with their
        ' menus and handlers, have been created and assigned to their fields.
        UpdateMEN3DButtonCaption()
        UpdateSECTIONButtonCaption()
        UpdateFILLET3DButtonCaption()
        UpdateDANMEN3DButtonCaption()
        ' The triples are not shown until they are appended here, and the order of these Add calls
        ' sets their left-to-right placement in the group. The sequence is: Boolean buttons, then
        ' shell and hole, then section and fillet, then face editing, then section view.
        Tab.Items.Add(RibbonGroupTriple_GP3_Model1)
        Tab.Items.Add(RibbonGroupTriple_GP3_Model2)
        Tab.Items.Add(RibbonGroupTriple_GP3_Section)
        Tab.Items.Add(RibbonGroupTriple_GP3_MEN3D)
        Tab.Items.Add(RibbonGroupTriple_DANMEN3D)

    End Sub

End Class
