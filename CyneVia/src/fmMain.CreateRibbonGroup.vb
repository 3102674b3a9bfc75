' Builds the 3D creation controls of one ribbon group at run time: two large-item triples, one
' holding the solid-primitive, solid and surface dropdown buttons, the other holding the workplane
' button. Each button gets its own main click handler and a Krypton context menu whose items carry
' localized text from RibbonText.Text, a small image and their own click handler. Each button is
' also kept in a form field so that other members of the partial class can reach it later. The
' caption-update routines run only once every button and menu exists, and the two triples are
' attached to the group last.
Partial Class fmMain
    Inherits Krypton.Toolkit.KryptonForm

    Friend Sub MENU_LOAD3()
        ' Both the tab and the group are picked by index 1 in their collections, so this relies on
        ' the ribbon already holding at least two tabs, with at least two groups in that tab,
        ' before MENU_LOAD3 runs; otherwise the indexer fails.
        With KryptonRibbon1.RibbonTabs(1).Groups(1) '作成タブを取得
            ' Setting the maximum and minimum size to Large keeps these items at full size when
            ' the ribbon narrows, instead of letting them collapse to medium or small.
            Dim tpCat As New Krypton.Ribbon.KryptonRibbonGroupTriple With {
                .MaximumSize = Krypton.Ribbon.GroupItemSize.Large,    '最大サイズを設定
                .MinimumSize = Krypton.Ribbon.GroupItemSize.Large     '最小サイズを設定
            }
            Dim tp3D As New Krypton.Ribbon.KryptonRibbonGroupTriple With {
                .MaximumSize = Krypton.Ribbon.GroupItemSize.Large,    '最大サイズを設定
                .MinimumSize = Krypton.Ribbon.GroupItemSize.Large     '最小サイズを設定
            }
            ' The DropDown button type attaches the KryptonContextMenu below to the button, while
            ' the Click handler added next runs for the button itself, separately from the menu
            ' item handlers.
            Dim aBtn_Box As New Krypton.Ribbon.KryptonRibbonGroupButton With {
                    .TextLine1 = RibbonText.Text("Label.Box"),
                    .ButtonType = Krypton.Ribbon.GroupButtonType.DropDown,
                    .ImageLarge = My.Resources.直方体48,
                    .ImageSmall = My.Resources.直方体24
                }
            AddHandler aBtn_Box.Click, AddressOf BOX_MainClick
            ' The button is stored in a field so that other code, such as the caption updates
            ' called at the end, can reach it after this method returns.
            _btnBox = aBtn_Box
            Dim cm = New Krypton.Toolkit.KryptonContextMenu()
            Dim cm1 = New Krypton.Toolkit.KryptonContextMenuItems()
            ' Each item is built from its localized text, its 24-pixel image and the handler run
            ' when that entry is picked; items appear in the order they are added.
            cm1.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Box"), My.Resources.直方体24, AddressOf BOX1_Click))
            cm1.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Cylinder"), My.Resources.円柱24, AddressOf BOX2_Click))
            cm1.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Cone"), My.Resources.円錐24, AddressOf BOX3_Click))
            cm1.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Sphere"), My.Resources.球24, AddressOf BOX4_Click))
            cm1.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Torus"), My.Resources.円環体24, AddressOf BOX5_Click))
            ' A KryptonContextMenu holds menu parts, so the items list is wrapped in it rather
            ' than added item by item.
            cm.Items.Add(cm1)
            aBtn_Box.KryptonContextMenu = cm
            tpCat.Items.Add(aBtn_Box)
            Dim aBtn_EX As New Krypton.Ribbon.KryptonRibbonGroupButton With {
                .TextLine1 = RibbonText.Text("Label.Solid"),
                .ButtonType = Krypton.Ribbon.GroupButtonType.DropDown,
                .ImageLarge = My.Resources.押し出し48,
                .ImageSmall = My.Resources.押し出し24
            }
            AddHandler aBtn_EX.Click, AddressOf EX_MainClick
            _btnEX = aBtn_EX
            ' Assigning a new menu to cm does not affect the box button, which still holds its own
            ' menu; each button ends up with a separate instance.
            cm = New Krypton.Toolkit.KryptonContextMenu()
            Dim cm2 = New Krypton.Toolkit.KryptonContextMenuItems()
            cm2.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Extrude"), My.Resources.押し出し24, AddressOf EX1_Click))
            cm2.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Revolve"), My.Resources._3D回転24, AddressOf EX2_Click))
            cm2.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Loft"), My.Resources._3Dルールド24, AddressOf EX4_Click))
            cm2.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.PathLoft"), My.Resources.ロフトスイープ24, AddressOf EX5_Click))
            cm.Items.Add(cm2)
            aBtn_EX.KryptonContextMenu = cm
            tpCat.Items.Add(aBtn_EX)
            Dim aBtn_Men As New Krypton.Ribbon.KryptonRibbonGroupButton With {
                .TextLine1 = RibbonText.Text("Label.Surface"),
                .ButtonType = Krypton.Ribbon.GroupButtonType.DropDown,
                .ImageLarge = My.Resources.面の押し出し48,
                .ImageSmall = My.Resources.面の押し出し24
            }
            AddHandler aBtn_Men.Click, AddressOf MEN_MainClick
            _btnMEN = aBtn_Men
            cm = New Krypton.Toolkit.KryptonContextMenu()
            ' The Extrude, Revolve, Loft and PathLoft labels reuse the same text keys as the solid
            ' menu, but the surface icons and MEN handlers tell the two menus apart.
            Dim cm8 = New Krypton.Toolkit.KryptonContextMenuItems
            cm8.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Extrude"), My.Resources.面の押し出し24, AddressOf MEN1_Click))
            cm8.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Revolve"), My.Resources.面の回転24, AddressOf MEN2_Click))
            cm8.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.PlanarSurface"), My.Resources.面の作成24, AddressOf MEN4_Click))
            cm8.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Loft"), My.Resources.面ルールド24, AddressOf MEN5_Click))
            cm8.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.PathLoft"), My.Resources.サーフェスロフトスイープ24, AddressOf MEN6_Click))
            cm8.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Network"), My.Resources.ネットワークサーフェス24, AddressOf MEN7_Click))

            cm.Items.Add(cm8)
            aBtn_Men.KryptonContextMenu = cm
            ' With this third button, tpCat now holds the box, solid and surface dropdowns, while
            ' the workplane button goes into its own triple.
            tpCat.Items.Add(aBtn_Men)
            Dim aBtn_WP As New Krypton.Ribbon.KryptonRibbonGroupButton With {
                .TextLine1 = RibbonText.Text("Label.SetWorkplane"),
                .ButtonType = Krypton.Ribbon.GroupButtonType.DropDown,
                .ImageLarge = My.Resources.ワークプレーンXY48,
                .ImageSmall = My.Resources.ワークプレーンXY24
            }
            AddHandler aBtn_WP.Click, AddressOf WP_MainClick
            _btnWP = aBtn_WP
            ' The workplane menu uses its own variables, cm5 and cm6, instead of reusing cm, so
            ' the earlier menus are left untouched.
            Dim cm5 = New Krypton.Toolkit.KryptonContextMenu()
            Dim cm6 = New Krypton.Toolkit.KryptonContextMenuItems
            cm6.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.WorkplaneXY"), My.Resources.ワークプレーンXY24, AddressOf WP1_Click))
            cm6.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.OffsetXYWorkplane"), My.Resources.ワークプレーンXYオフセット24, AddressOf WP2_Click))
            cm6.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.WorkplaneXZ"), My.Resources.ワークプレーンXZ24, AddressOf WP3_Click))
            cm6.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.OffsetXZWorkplane"), My.Resources.ワークプレーンXZオフセット24, AddressOf WP4_Click))
            cm6.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.WorkplaneYZ"), My.Resources.ワークプレーンYZ24, AddressOf WP5_Click))
            cm6.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.OffsetYZWorkplane"), My.Resources.ワークプレーンYZオフセット24, AddressOf WP6_Click))
            ' Entries seven to twelve appear, from their labels, to define the plane from an
            ' offset, model faces, a path or three points; the last six rotate about the WCS or
            ' UCS axes.
            cm6.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.OffsetWorkplane"), My.Resources.作業平面オフセット24, AddressOf WP7_Click))
            cm6.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.FaceOnModel"), My.Resources.作業平面要素上面24, AddressOf WP8_Click))
            cm6.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.FaceEdgeAndAngle"), My.Resources.作業平面面とエッジと角度24, AddressOf WP9_Click))
            cm6.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.PathAndCurvePlane"), My.Resources.作業平面パス曲線平面24, AddressOf WP10_Click))
            cm6.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.WorkplaneByThreePoints"), My.Resources.作業平面3点24, AddressOf WP11_Click))
            cm6.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.WorkplaneNormalToPath"), My.Resources.作業平面パスに垂直24, AddressOf WP12_Click))
            cm6.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.WCSXAngle"), My.Resources.WCSX回転24, AddressOf WP13_Click))
            cm6.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.WCSYAngle"), My.Resources.WCSY回転24, AddressOf WP14_Click))
            cm6.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.WCSZAngle"), My.Resources.WCSZ回転24, AddressOf WP15_Click))
            cm6.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.UCSXAngle"), My.Resources.UCSX回転24, AddressOf WP16_Click))
            cm6.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.UCSYAngle"), My.Resources.UCSY回転24, AddressOf WP17_Click))
            cm6.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.UCSZAngle"), My.Resources.UCSZ回転24, AddressOf WP18_Click))
            cm5.Items.Add(cm6)
            aBtn_WP.KryptonContextMenu = cm5
            ' tp3D receives only this button, so the workplane control sits alone in its triple
            ' beside the three creation buttons.
            tp3D.Items.Add(aBtn_WP)
            ' These calls come only after all four buttons are stored in their fields and given
            ' their menus, so anything they read from those fields finds the finished buttons.
            UpdateWPButtonCaption()
            UpdateMENButtonCaption()
            UpdateEXButtonCaption()
            UpdateBOXButtonCaption()
            ' The triples are added only after they are filled, and in this order, so tpCat comes
            ' before tp3D in the group.
            .Items.Add(tpCat)                     '両グループをグループコレクションに追加
            .Items.Add(tp3D)
        End With
    End Sub
End Class
