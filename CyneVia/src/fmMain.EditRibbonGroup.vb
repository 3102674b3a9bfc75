' Fills the ribbon group at index 2 of the tab at index 1 with nine editing commands arranged in
' four columns of three. Each plain push button gets a caption from RibbonText, a 48- and a
' 24-pixel icon, and a click handler. The trim, fillet and array buttons are split buttons whose
' drop-down menus list variant commands. Buttons are placed into their columns first, the three
' caption-update routines run next, and only then are the columns attached to the group. The
' ribbon must already have at least two tabs, and the second must have at least three groups, or
' the opening index lookup fails.
Partial Class fmMain
    Inherits Krypton.Toolkit.KryptonForm

    '******************* メニュー初期化 ***********************

    Friend Sub MENU_LOAD2()
        ' ホームタブ - 編集グループ（3列目）
        Dim gp2 As Krypton.Ribbon.KryptonRibbonGroup = KryptonRibbon1.RibbonTabs(1).Groups(2)

        ' 列1: 移動、複写、ストレッチ
        Dim triple1 As New Krypton.Ribbon.KryptonRibbonGroupTriple With {
            .MaximumSize = Krypton.Ribbon.GroupItemSize.Medium,
            .MinimumSize = Krypton.Ribbon.GroupItemSize.Medium
        }

        ' 列2: 回転、鏡象、尺度変更
        Dim triple2 As New Krypton.Ribbon.KryptonRibbonGroupTriple With {
            .MaximumSize = Krypton.Ribbon.GroupItemSize.Medium,
            .MinimumSize = Krypton.Ribbon.GroupItemSize.Medium
        }

        ' 列3: トリム、フィレット、配列複写
        Dim triple3 As New Krypton.Ribbon.KryptonRibbonGroupTriple With {
            .MaximumSize = Krypton.Ribbon.GroupItemSize.Medium,
            .MinimumSize = Krypton.Ribbon.GroupItemSize.Medium
        }

        ' 列4: 削除、分解、オフセット
        Dim triple4 As New Krypton.Ribbon.KryptonRibbonGroupTriple With {
            .MaximumSize = Krypton.Ribbon.GroupItemSize.Medium,
            .MinimumSize = Krypton.Ribbon.GroupItemSize.Medium
        }

        ' 移動
        GP2_btnEdit1.TextLine1 = RibbonText.Text("Label.Move")
        ' Clearing the second caption line keeps the label on one line; GP2_btnEdit2 to
        ' GP2_btnEdit6 leave TextLine2 as it already is.
        GP2_btnEdit1.TextLine2 = ""
        ' Push makes the whole button one click target with no drop-down part, unlike the Split
        ' buttons further down.
        GP2_btnEdit1.ButtonType = Krypton.Ribbon.GroupButtonType.Push
        ' Both image sizes are supplied, so Krypton has an icon whichever of its large or small
        ' images it draws.
        GP2_btnEdit1.ImageLarge = My.Resources.移動48
        GP2_btnEdit1.ImageSmall = My.Resources.移動24
        ' The handler is attached here in code rather than at design time, so clicks reach
        ' GP2_btnEdit1_Click only after this method has run.
        AddHandler GP2_btnEdit1.Click, AddressOf GP2_btnEdit1_Click
        ' Items added to a triple stack top to bottom, so move, copy and stretch appear in that
        ' order in the first column.
        triple1.Items.Add(GP2_btnEdit1)

        ' 複写
        GP2_btnEdit2.TextLine1 = RibbonText.Text("Label.Copy")
        GP2_btnEdit2.ButtonType = Krypton.Ribbon.GroupButtonType.Push
        GP2_btnEdit2.ImageLarge = My.Resources.複写48
        GP2_btnEdit2.ImageSmall = My.Resources.複写24
        AddHandler GP2_btnEdit2.Click, AddressOf GP2_btnEdit2_Click
        triple1.Items.Add(GP2_btnEdit2)

        ' ストレッチ
        GP2_btnEdit3.TextLine1 = RibbonText.Text("Label.2DStretch")
        GP2_btnEdit3.ButtonType = Krypton.Ribbon.GroupButtonType.Push
        GP2_btnEdit3.ImageLarge = My.Resources.ストレッチ48
        GP2_btnEdit3.ImageSmall = My.Resources.ストレッチ24
        AddHandler GP2_btnEdit3.Click, AddressOf GP2_btnEdit3_Click
        triple1.Items.Add(GP2_btnEdit3)

        ' 回転
        GP2_btnEdit4.TextLine1 = RibbonText.Text("Label.Rotate")
        GP2_btnEdit4.ButtonType = Krypton.Ribbon.GroupButtonType.Push
        GP2_btnEdit4.ImageLarge = My.Resources.回転48
        GP2_btnEdit4.ImageSmall = My.Resources.回転24
        AddHandler GP2_btnEdit4.Click, AddressOf GP2_btnEdit4_Click
        ' Rotate, mirror and scale form the second column.
        triple2.Items.Add(GP2_btnEdit4)

        ' 鏡象
        GP2_btnEdit5.TextLine1 = RibbonText.Text("Label.Mirror")
        GP2_btnEdit5.ButtonType = Krypton.Ribbon.GroupButtonType.Push
        GP2_btnEdit5.ImageLarge = My.Resources.鏡象48
        GP2_btnEdit5.ImageSmall = My.Resources.鏡象24
        AddHandler GP2_btnEdit5.Click, AddressOf GP2_btnEdit5_Click
        triple2.Items.Add(GP2_btnEdit5)

        ' 尺度変更
        GP2_btnEdit6.TextLine1 = RibbonText.Text("Label.Scale")
        GP2_btnEdit6.ButtonType = Krypton.Ribbon.GroupButtonType.Push
        GP2_btnEdit6.ImageLarge = My.Resources.尺度変更48
        GP2_btnEdit6.ImageSmall = My.Resources.尺度変更24
        AddHandler GP2_btnEdit6.Click, AddressOf GP2_btnEdit6_Click
        triple2.Items.Add(GP2_btnEdit6)

        ' トリム
        _btnTRIM = New Krypton.Ribbon.KryptonRibbonGroupButton()
        _btnTRIM.TextLine1 = RibbonText.Text("Label.Trim")
        ' Split divides the button into a main part that raises Click (TRIM_MainClick) and an
        ' arrow part that opens the KryptonContextMenu assigned below.
        _btnTRIM.ButtonType = Krypton.Ribbon.GroupButtonType.Split
        _btnTRIM.ImageLarge = My.Resources.トリム48
        _btnTRIM.ImageSmall = My.Resources.トリム24
        AddHandler _btnTRIM.Click, AddressOf TRIM_MainClick

        'トリムボタンのコンテキストメニューを設定
        Dim trimContextMenu = New Krypton.Toolkit.KryptonContextMenu()
        Dim trimCollection = New Krypton.Toolkit.KryptonContextMenuItems()

        ' Each menu item takes its caption, 24-pixel icon and click handler in one constructor
        ' call. Items appear in the order added, which is why the handler numbers are out of
        ' sequence: TRIM9 sits second and TRIM7 and TRIM8 sit fourth and fifth.
        trimCollection.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Trim"), My.Resources.トリム24, AddressOf TRIM1_Click))
        trimCollection.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.TrimSurface"), My.Resources.サーフェストリム24, AddressOf TRIM9_Click))
        trimCollection.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Split"), My.Resources.切断24, AddressOf TRIM2_Click))
        ' Join is held in a field rather than a local, so it can still be reached after this
        ' method returns; it starts disabled.
        _trimJoinMenuItem = New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Join"), My.Resources.結合24, AddressOf TRIM7_Click)
        _trimJoinMenuItem.Enabled = False
        trimCollection.Items.Add(_trimJoinMenuItem)
        ' Remove-overlaps is likewise held in a field and starts disabled, like Join.
        _trimRemoveOverlapsMenuItem = New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.RemoveOverlappingObjects"), My.Resources.重なり除去24, AddressOf TRIM8_Click)
        _trimRemoveOverlapsMenuItem.Enabled = False
        trimCollection.Items.Add(_trimRemoveOverlapsMenuItem)
        trimCollection.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Extend"), My.Resources.延長24, AddressOf TRIM3_Click))
        trimCollection.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Envelope"), My.Resources.包絡24, AddressOf TRIM4_Click))
        trimCollection.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.CircularClip"), My.Resources.クリップ円形24, AddressOf TRIM5_Click))
        trimCollection.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.RectangularClip"), My.Resources.クリップ四角24, AddressOf TRIM6_Click))

        ' A Krypton context menu holds item collections rather than bare items, so the list is
        ' wrapped in trimCollection before being added.
        trimContextMenu.Items.Add(trimCollection)
        ' Assigning the menu is what gives the split button's arrow part something to open.
        _btnTRIM.KryptonContextMenu = trimContextMenu

        ' Trim, fillet and array fill the third column in that order.
        triple3.Items.Add(_btnTRIM)

        ' フィレット
        _btnFILLET = New Krypton.Ribbon.KryptonRibbonGroupButton()
        _btnFILLET.TextLine1 = RibbonText.Text("Label.Fillet")
        _btnFILLET.ButtonType = Krypton.Ribbon.GroupButtonType.Split
        _btnFILLET.ImageLarge = My.Resources.フィレット48
        _btnFILLET.ImageSmall = My.Resources.フィレット24
        AddHandler _btnFILLET.Click, AddressOf FILLET_MainClick

        'フィレットボタンのコンテキストメニューを設定
        Dim filletContextMenu = New Krypton.Toolkit.KryptonContextMenu()
        Dim filletCollection = New Krypton.Toolkit.KryptonContextMenuItems()

        ' The first entry repeats the main fillet command, followed by all-corners, chamfer and
        ' the two 3D variants.
        filletCollection.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Fillet"), My.Resources.フィレット24, AddressOf FILLET1_Click))
        filletCollection.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.FilletAllCorners"), My.Resources.全角フィレット24, AddressOf FILLET2_Click))
        filletCollection.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.Chamfer"), My.Resources.面取り24, AddressOf FILLET3_Click))
        filletCollection.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.ChamferAllCorners"), My.Resources.全角面取り24, AddressOf FILLET4_Click))
        filletCollection.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.3DFillet"), My.Resources._3Dフィレット24, AddressOf FILLET5_Click))
        filletCollection.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.3DChamfer"), My.Resources._3D面取り24, AddressOf FILLET6_Click))

        filletContextMenu.Items.Add(filletCollection)
        _btnFILLET.KryptonContextMenu = filletContextMenu

        triple3.Items.Add(_btnFILLET)

        ' 配列複写
        _btnARRAY = btnARRAY
        _btnARRAY.TextLine1 = RibbonText.Text("Label.Array")
        _btnARRAY.ButtonType = Krypton.Ribbon.GroupButtonType.Split
        _btnARRAY.ImageLarge = My.Resources.矩形配列複写48
        _btnARRAY.ImageSmall = My.Resources.矩形配列複写24
        AddHandler _btnARRAY.Click, AddressOf ARRAY_MainClick

        '配列複写ボタンのコンテキストメニューを設定
        Dim arrayContextMenu = New Krypton.Toolkit.KryptonContextMenu()
        Dim arrayCollection = New Krypton.Toolkit.KryptonContextMenuItems()

        ' Only two variants are offered, rectangular and circular, each with its own handler.
        arrayCollection.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.RectangularArray"), My.Resources.矩形配列複写24, AddressOf ARRAY1_Click))
        arrayCollection.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.CircularArray"), My.Resources.円形配列複写24, AddressOf ARRAY2_Click))

        arrayContextMenu.Items.Add(arrayCollection)
        _btnARRAY.KryptonContextMenu = arrayContextMenu

        ' Array is added last, so it ends up at the bottom of the third column.
        triple3.Items.Add(_btnARRAY)

        ' 削除
        GP2_btnEdit7.TextLine1 = RibbonText.Text("Label.Delete")
        GP2_btnEdit7.TextLine2 = ""
        GP2_btnEdit7.ButtonType = Krypton.Ribbon.GroupButtonType.Push
        GP2_btnEdit7.ImageLarge = My.Resources.削除48
        GP2_btnEdit7.ImageSmall = My.Resources.削除24
        AddHandler GP2_btnEdit7.Click, AddressOf GP2_btnEdit7_Click
        triple4.Items.Add(GP2_btnEdit7)

        ' 分解
        GP2_btnEdit8.TextLine1 = RibbonText.Text("Label.Explode")
        GP2_btnEdit8.TextLine2 = ""
        GP2_btnEdit8.ButtonType = Krypton.Ribbon.GroupButtonType.Push
        GP2_btnEdit8.ImageLarge = My.Resources.分解48
        GP2_btnEdit8.ImageSmall = My.Resources.分解24
        AddHandler GP2_btnEdit8.Click, AddressOf GP2_btnEdit8_Click
        triple4.Items.Add(GP2_btnEdit8)

        ' オフセット
        GP2_btnEdit9.TextLine1 = RibbonText.Text("Label.Offset")
        GP2_btnEdit9.TextLine2 = ""
        GP2_btnEdit9.ButtonType = Krypton.Ribbon.GroupButtonType.Push
        GP2_btnEdit9.ImageLarge = My.Resources.オフセット48
        GP2_btnEdit9.ImageSmall = My.Resources.オフセット24
        AddHandler GP2_btnEdit9.Click, AddressOf GP2_btnEdit9_Click
        triple4.Items.Add(GP2_btnEdit9)

        ' These run only after all three split buttons exist and their menus are assigned, and
        ' before the columns are attached to the group.
        UpdateTRIMButtonCaption()
        UpdateFILLETButtonCaption()
        UpdateARRAYButtonCaption()

        ' グループにトリプルを追加
        gp2.Items.Add(triple1)
        gp2.Items.Add(triple2)
        gp2.Items.Add(triple3)
        gp2.Items.Add(triple4)
    End Sub


End Class
