' MENU_LOAD fills the first group of the second ribbon tab with drawing commands, building every
' button and menu in code. Most commands are split buttons: clicking the main part runs a
' `*_MainClick` handler, and the drop-down opens a KryptonContextMenu whose items each call their
' own handler. Polyline is the one push button. The buttons go into four KryptonRibbonGroupTriple
' containers: the first two are large and the last two are small. Most buttons are also kept in
' form fields so that the `Update*ButtonCaption` methods can change their icon and text. The
' containers are added to the group only after those updates have run.
Imports Krypton.Ribbon
Imports Krypton.Toolkit
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports CyneVia.bmEDIT
Imports CyneVia.bmMENU

Partial Public Class fmMain
    Inherits KryptonForm
    Implements RalveLin.IHoleEditorHost, RalveLin.UserInterface.ICommandHandler


#Region "メニュー、ボタンの定義"

    ''' <summary>
    ''' Reads KryptonRibbon1.RibbonTabs(1).Groups(0), so the ribbon must already have at least two
    ''' tabs, and the second tab must have at least one group; otherwise the index throws before
    ''' anything is built. Nothing is cleared first, so a second call would add a second set of
    ''' containers to the group and point the `_btn*` fields at the new buttons.
    ''' </summary>
    Public Sub MENU_LOAD()
        '■DrawGroup
        '***** 作図 No.1 *****
        Dim WG1 = KryptonRibbon1.RibbonTabs(1).Groups(0)

        '-- 三段組み1 (下書き線、単線、ポリライン）
        Dim GP3_1 = New KryptonRibbonGroupTriple() With {.MaximumSize = GroupItemSize.Large, .MinimumSize = GroupItemSize.Large}

        ' 1-1 Krypton Line (Button)
        _btnKLine = New KryptonRibbonGroupButton With {
            .TextLine1 = RibbonText.Text("Label.Construction"),
              .TextLine2 = "",
              .ButtonType = GroupButtonType.Split,
            .ImageLarge = My.Resources.下書き線_クロス48,
            .ImageSmall = My.Resources.下書き線_クロス24
        }
        ' With ButtonType Split, this handler runs only for the main part of the button; the arrow
        ' part opens the KryptonContextMenu assigned below.
        AddHandler _btnKLine.Click, AddressOf KLine_MainClick
        ' 1-1 Krypton Line (Context Menu)
        Dim cmsKLine = New KryptonContextMenu
        ' A KryptonContextMenu does not take menu items directly. The items go into this
        ' KryptonContextMenuItems container, and the container is added to the menu further down.
        Dim cmisKLine = New KryptonContextMenuItems
        ' Each item is built from its caption, its small icon and its click handler. The captions
        ' come from RibbonText keys, so the text can differ from the names used here.
        Dim cmiKLine1 = New KryptonContextMenuItem(RibbonText.Text("Label.Cross"), My.Resources.下書き線_クロス24, AddressOf mKLine1_Click)
        Dim cmiKLine2 = New KryptonContextMenuItem(RibbonText.Text("Label.Horizontal"), My.Resources.下書き線_水平24, AddressOf mKLine2_Click)
        Dim cmiKLine3 = New KryptonContextMenuItem(RibbonText.Text("Label.Vertical"), My.Resources.下書き線_垂直24, AddressOf mKLine3_Click)
        Dim cmiKLine4 = New KryptonContextMenuItem(RibbonText.Text("Label.TwoPointAngle"), My.Resources.下書き線_２点24, AddressOf mKLine4_Click)
        Dim cmiKLine5 = New KryptonContextMenuItem(RibbonText.Text("Label.Angle"), My.Resources.下書き線_角度24, AddressOf mKLine5_Click)
        Dim cmiKLine6 = New KryptonContextMenuItem(RibbonText.Text("Label.RelativeAngle"), My.Resources.下書き線_参照角度24, AddressOf mKLine6_Click)
        Dim cmiKLine7 = New KryptonContextMenuItem(RibbonText.Text("Label.PointAndTangent"), My.Resources.下書き線_点と接物24, AddressOf mKLine7_Click)
        Dim cmiKLine8 = New KryptonContextMenuItem(RibbonText.Text("Label.TwoTangents"), My.Resources.下書き線_接物と接物24, AddressOf mKLine8_Click)
        Dim cmiKLine9 = New KryptonContextMenuItem(RibbonText.Text("Label.FixedReferenceObject"), My.Resources.下書き線_基準固定24, AddressOf mKLine9_Click)
        Dim cmiKLine10 = New KryptonContextMenuItem(RibbonText.Text("Label.MovingReferenceObject"), My.Resources.下書き線_基準移動24, AddressOf mKLine10_Click)
        Dim cmiKLine11 = New KryptonContextMenuItem(RibbonText.Text("Label.DeleteAll"), My.Resources.下書き線削除24, AddressOf mKLine11_Click)
        Dim cmiKLine12 = New KryptonContextMenuItem(RibbonText.Text("Label.ShowHide"), My.Resources.下書き線表示非表示24, AddressOf mKLine12_Click)
        ' AddRange sets the display order of the menu. For the construction-line menu this is
        ' cmiKLine1 through cmiKLine12 in order, so the first entry shows the same icon family as
        ' the button's initial image.
        cmisKLine.Items.AddRange(New KryptonContextMenuItemBase() {
            cmiKLine1,
            cmiKLine2,
            cmiKLine3,
            cmiKLine4,
            cmiKLine5,
            cmiKLine6,
            cmiKLine7,
            cmiKLine8,
            cmiKLine9,
            cmiKLine10,
            cmiKLine11,
            cmiKLine12
        })
        ' Attaching the filled container to the menu, and then the menu to the button, makes the
        ' items appear only in this button's drop-down.
        cmsKLine.Items.Add(cmisKLine)
        _btnKLine.KryptonContextMenu = cmsKLine

        ' GP3_1 is a large triple. It receives the construction-line, line and polyline buttons in
        ' that order, so they are stacked from top to bottom.
        GP3_1.Items.Add(_btnKLine)

        ' 1-2 Line (Button)
        _btnLine = New KryptonRibbonGroupButton With {.TextLine1 = RibbonText.Text("Label.LineSegment"), .TextLine2 = "", .ButtonType = GroupButtonType.Split,
           .ImageLarge = My.Resources.単線48, .ImageSmall = My.Resources.単線24}
        ' Stored in _btnLine, like _btnKLine, so UpdateLineButtonCaption can reach this button
        ' after it is built.
        AddHandler _btnLine.Click, AddressOf Line_MainClick

        ' 1-2 Line (Context Menu)
        Dim cmsLine = New KryptonContextMenu
        Dim cmisLine = New KryptonContextMenuItems

        ' The variable suffixes run from 3 to 16, but the handlers run from mLine1_Click to
        ' mLine12_Click. For the first twelve items the handler number is therefore the suffix
        ' minus two; go by the handler, not the variable name.
        Dim cmiLine3 = New KryptonContextMenuItem(RibbonText.Text("Label.SingleLine"), My.Resources.単線24, AddressOf mLine1_Click)
        Dim cmiLine4 = New KryptonContextMenuItem(RibbonText.Text("Label.ConnectedLines"), My.Resources.連続線24, AddressOf mLine2_Click)
        Dim cmiLine5 = New KryptonContextMenuItem(RibbonText.Text("Label.LengthAndAngle"), My.Resources.線_長さと角度24, AddressOf mLine3_Click)
        Dim cmiLine6 = New KryptonContextMenuItem(RibbonText.Text("Label.EndpointAndTangent"), My.Resources.線_端点と接物24, AddressOf mLine4_Click)
        Dim cmiLine7 = New KryptonContextMenuItem(RibbonText.Text("Label.TwoTangents"), My.Resources.線_接物と接物24, AddressOf mLine5_Click)
        Dim cmiLine8 = New KryptonContextMenuItem(RibbonText.Text("Label.TangentAndAngle"), My.Resources.線_接物と角度24, AddressOf mLine6_Click)
        Dim cmiLine9 = New KryptonContextMenuItem(RibbonText.Text("Label.PerpendicularBisector"), My.Resources.線_中点垂直24, AddressOf mLine7_Click)
        Dim cmiLine10 = New KryptonContextMenuItem(RibbonText.Text("Label.AngleBisector"), My.Resources.線_角度2等分24, AddressOf mLine8_Click)
        Dim cmiLine11 = New KryptonContextMenuItem(RibbonText.Text("Label.ParallelByDistance"), My.Resources.線_平行線_距離24, AddressOf mLine9_Click)
        Dim cmiLine12 = New KryptonContextMenuItem(RibbonText.Text("Label.ParallelThroughPoint"), My.Resources.線_平行線_点24, AddressOf mLine10_Click)
        Dim cmiLine13 = New KryptonContextMenuItem(RibbonText.Text("Label.PerpendicularThroughPoint"), My.Resources.線_垂線_点_要素24, AddressOf mLine11_Click)
        Dim cmiLine14 = New KryptonContextMenuItem(RibbonText.Text("Label.Multiline"), My.Resources.マルチライン24, AddressOf mLine12_Click)
        ' The last two entries of the line menu call the centre-line handlers, mCenterMark_Click
        ' and mCenterBetween_Click, not an mLine handler. So choosing either of them is handled
        ' outside the mLine sequence.
        Dim cmiLine15 = New KryptonContextMenuItem(RibbonText.Text("Label.CircleCenterlines"), My.Resources.中心線_円24, AddressOf mCenterMark_Click)
        Dim cmiLine16 = New KryptonContextMenuItem(RibbonText.Text("Label.CenterlineBetweenTwoLines"), My.Resources.中心線_2線間24, AddressOf mCenterBetween_Click)
        cmisLine.Items.AddRange(New KryptonContextMenuItemBase() {
            cmiLine3,
            cmiLine4,
            cmiLine5,
            cmiLine6,
            cmiLine7,
            cmiLine8,
            cmiLine9,
            cmiLine10,
            cmiLine11,
            cmiLine12,
            cmiLine13,
            cmiLine14,
            cmiLine15,
            cmiLine16})
        ' The menu lists the items in the same order as the variables, starting with the
        ' single-line item whose icon matches the button's starting image.
        cmsLine.Items.Add(cmisLine)
        _btnLine.KryptonContextMenu = cmsLine

        GP3_1.Items.Add(_btnLine)

        ' 1-3 Polyline (Button)
        Dim btnLine3 = New KryptonRibbonGroupButton() With {
                        .TextLine1 = RibbonText.Text("Label.Polyline"),
                        .ButtonType = GroupButtonType.Push,
                        .ImageLarge = My.Resources.ポリライン48,
                        .ImageSmall = My.Resources.ポリライン24}
        ' Only the polyline button sets ToolTipValues here. EnableToolTips must be True for the
        ' heading and description to appear.
        btnLine3.ToolTipValues.Heading = RibbonText.Text("Label.Polyline")
        btnLine3.ToolTipValues.Description = RibbonText.Text("Tip.CreateAPolylineThroughSuccessivePoints")
        btnLine3.ToolTipValues.EnableToolTips = True

        ' This push button has no context menu and is not stored in a field. After MENU_LOAD
        ' returns, it is reachable only through the ribbon's collections.
        AddHandler btnLine3.Click, AddressOf btnLine3_Click
        GP3_1.Items.Add(btnLine3)

        '-- 大きい円
        Dim btnCircle = New KryptonRibbonGroupButton With {.TextLine1 = RibbonText.Text("Label.Circle"),
            .ButtonType = GroupButtonType.Split,
                           .ImageLarge = My.Resources.円_半径と点48,
                           .ImageSmall = My.Resources.円_半径と点24}
        AddHandler btnCircle.Click, AddressOf Circle_MainClick
        ' The field is assigned after the handler is attached. UpdateCircleButtonCaption later
        ' works on this same object through _btnCircle.
        _btnCircle = btnCircle

        ' 2-1 Circle (Context Menu)
        Dim cmsCircle = New KryptonContextMenu
        Dim cmisCircle = New KryptonContextMenuItems
        ' The wiring must be read by handler, not by caption. The "CenterAndPoint" item calls
        ' Circle_CenterRadius_Click, and the "CenterAndRadius" item calls
        ' Circle_CenterDiameter_Click.
        Dim cmiCircle1 = New KryptonContextMenuItem(RibbonText.Text("Label.CenterAndPoint"), My.Resources.円_中心と点24, AddressOf Circle_CenterRadius_Click)
        Dim cmiCircle2 = New KryptonContextMenuItem(RibbonText.Text("Label.CenterAndRadius"), My.Resources.円_半径と点24, AddressOf Circle_CenterDiameter_Click)
        Dim cmiCircle3 = New KryptonContextMenuItem(RibbonText.Text("Label.2Points"), My.Resources.円_２点24, AddressOf Circle_2Point_Click)
        Dim cmiCircle4 = New KryptonContextMenuItem(RibbonText.Text("Label.ThreePoints"), My.Resources.円_３点24, AddressOf Circle_3Point_Click)
        Dim cmiCircle5 = New KryptonContextMenuItem(RibbonText.Text("Label.TwoPointsAndRadius"), My.Resources.円_２点と半径24, AddressOf Circle5_Click)
        Dim cmiCircle6 = New KryptonContextMenuItem(RibbonText.Text("Label.ThreeTangents"), My.Resources.円_3接物24, AddressOf Circle6_Click)
        Dim cmiCircle7 = New KryptonContextMenuItem(RibbonText.Text("Label.TwoTangentsAndPoint"), My.Resources.円_2接物と点24, AddressOf Circle7_Click)
        Dim cmiCircle8 = New KryptonContextMenuItem(RibbonText.Text("Label.TwoTangentsAndRadius"), My.Resources.円_2接物と半径24, AddressOf Circle8_Click)
        Dim cmiCircle9 = New KryptonContextMenuItem(RibbonText.Text("Label.TangentPointAndRadius"), My.Resources.円_接物と点と半径24, AddressOf Circle9_Click)
        Dim cmiCircle10 = New KryptonContextMenuItem(RibbonText.Text("Label.TangentCenterLocusAndRadius"), My.Resources.円_中心接物と接物と半径24, AddressOf CircleTangentCenterCurveRadius_Click)
        ' cmiCircle2 is placed before cmiCircle1. So the "CenterAndRadius" entry, whose icon is
        ' the same resource the button starts with, appears first in the drop-down. The rest
        ' follow in numeric order.
        cmisCircle.Items.AddRange(New KryptonContextMenuItemBase() {
            cmiCircle2,
                               cmiCircle1,
                               cmiCircle3,
                               cmiCircle4,
                               cmiCircle5,
                               cmiCircle6,
                               cmiCircle7,
                               cmiCircle8,
                               cmiCircle9,
                               cmiCircle10})
        cmsCircle.Items.Add(cmisCircle)
        btnCircle.KryptonContextMenu = cmsCircle
        ' This large triple holds only the circle and arc buttons, leaving its third slot empty.
        Dim cmg2_3 = New KryptonRibbonGroupTriple() With {
                .MaximumSize = GroupItemSize.Large,
                .MinimumSize = GroupItemSize.Large}
        cmg2_3.Items.Add(btnCircle)

        ' 3 Arc (Button)
        Dim bntArc = New KryptonRibbonGroupButton With {.TextLine1 = RibbonText.Text("Label.Arc"),
            .ButtonType = GroupButtonType.Split,
                           .ImageLarge = My.Resources.円弧_半径と点48,
                           .ImageSmall = My.Resources.円弧_半径と点24}
        AddHandler bntArc.Click, AddressOf Arc_MainClick
        ' Same pattern as the circle: the handler is attached first, then the button is stored in
        ' _btnArc for UpdateArcButtonCaption.
        _btnArc = bntArc

        ' 3 Arc (Context Menu)
        Dim cmsArc = New KryptonContextMenu
        Dim cmisArc = New KryptonContextMenuItems
        ' The arc menu reuses several caption keys from the circle menu. Each item is still tied
        ' to its own Arc handler, so the two menus stay independent.
        Dim cmiArc1 = New KryptonContextMenuItem(RibbonText.Text("Label.CenterAndPoint"), My.Resources.円弧_中心と点24, AddressOf Arc1_Click)
        Dim cmiArc2 = New KryptonContextMenuItem(RibbonText.Text("Label.CenterAndRadius"), My.Resources.円弧_半径と点24, AddressOf Arc2_Click)
        Dim cmiArc3 = New KryptonContextMenuItem(RibbonText.Text("Label.TwoPointsAndRadius"), My.Resources.円弧_２点と半径24, AddressOf Arc3_Click)
        Dim cmiArc4 = New KryptonContextMenuItem(RibbonText.Text("Label.ThreePoints"), My.Resources.円弧_３点24, AddressOf Arc4_Click)
        Dim cmiArc5 = New KryptonContextMenuItem(RibbonText.Text("Label.ThreeTangents"), My.Resources.円弧_3接物24, AddressOf Arc5_Click)
        Dim cmiArc6 = New KryptonContextMenuItem(RibbonText.Text("Label.TwoTangentsAndPoint"), My.Resources.円弧_2接物と点24, AddressOf Arc6_Click)
        Dim cmiArc7 = New KryptonContextMenuItem(RibbonText.Text("Label.TwoTangentsAndRadius"), My.Resources.円弧_2接物と半径24, AddressOf Arc7_Click)
        Dim cmiArc8 = New KryptonContextMenuItem(RibbonText.Text("Label.TangentPointAndRadius"), My.Resources.円弧_接物と点と半径24, AddressOf Arc8_Click)
        ' As in the circle menu, cmiArc2 comes before cmiArc1. The entry sharing the button's
        ' starting icon is therefore at the top.
        cmisArc.Items.AddRange(New KryptonContextMenuItemBase() {
            cmiArc2,
                                   cmiArc1,
                                   cmiArc3,
                                   cmiArc4,
                                   cmiArc5,
                                   cmiArc6,
                                   cmiArc7,
                                   cmiArc8})
        cmsArc.Items.Add(cmisArc)
        bntArc.KryptonContextMenu = cmsArc
        cmg2_3.Items.Add(bntArc)

        '4 対角矩形
        Dim btnRect = New KryptonRibbonGroupButton With {.TextLine1 = "",
            .ButtonType = GroupButtonType.Split,
            .ImageLarge = My.Resources.対角矩形48,
            .ImageSmall = My.Resources.対角矩形24}
        AddHandler btnRect.Click, AddressOf Rect_MainClick
        _btnRect = btnRect

        ' 4-1 Rect (Context Menu)
        Dim cmsRect = New KryptonContextMenu
        Dim cmisRect = New KryptonContextMenuItems()
        ' The rectangle items are added one by one in display order, but the handler numbers are
        ' not sequential: Rect1, Rect6, Rect2, Rect3, Rect4, Rect5. Reordering the lines changes
        ' only the menu order, not which handler each caption calls.
        cmisRect.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.RectangleByCorners"), My.Resources.対角矩形24, AddressOf Rect1_Click))
        cmisRect.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.CenterWidthAndHeight"), My.Resources.矩形_中心と幅高さ24, AddressOf Rect6_Click))
        cmisRect.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.WidthHeightAndAngle"), My.Resources.矩形_幅と高さと角度24, AddressOf Rect2_Click))
        cmisRect.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.TwoPointsAndHeight"), My.Resources.矩形_2点と高さ24, AddressOf Rect3_Click))
        cmisRect.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.Parallelogram"), My.Resources.矩形_平行四辺形24, AddressOf Rect4_Click))
        cmisRect.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.Polygon"), My.Resources.ポリゴン24, AddressOf Rect5_Click))
        cmsRect.Items.Add(cmisRect)
        btnRect.KryptonContextMenu = cmsRect

        ' Setting both MaximumSize and MinimumSize to Small keeps this triple in its small layout
        ' whatever the ribbon width. It holds the rectangle, ellipse and elliptical-arc buttons.
        Dim cmg4 = New KryptonRibbonGroupTriple() With {
           .MaximumSize = GroupItemSize.Small,
           .MinimumSize = GroupItemSize.Small}
        cmg4.Items.Add(btnRect)

        '5 一般楕円
        Dim bntELL = New KryptonRibbonGroupButton() With {.TextLine1 = "",
            .ButtonType = GroupButtonType.Split,
                           .ImageLarge = My.Resources.楕円長編短編指示48,
                           .ImageSmall = My.Resources.楕円長編短編指示24}
        ' The ellipse and elliptical-arc buttons are stored in _btnELL and _btnEARC. Only _btnELL
        ' is passed through a caption update below.
        AddHandler bntELL.Click, AddressOf ELL_MainClick
        _btnELL = bntELL

        ' 5-1 ELL (Button Context Menu)
        Dim cmsELL = New KryptonContextMenu
        Dim cmisELL = New KryptonContextMenuItems()
        ' The ellipse menu has two entries; the first uses the same small image as the button's
        ' starting icon.
        cmisELL.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.ThreePoints"), My.Resources.楕円長編短編指示24, AddressOf ELL1_Click))
        cmisELL.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.TwoPointsAndDirections"), My.Resources.楕円_2点と2方向24, AddressOf ELL2_Click))
        cmsELL.Items.Add(cmisELL)
        bntELL.KryptonContextMenu = cmsELL
        cmg4.Items.Add(bntELL)

        '6 一般楕円弧
        Dim bntEARC = New KryptonRibbonGroupButton() With {.TextLine1 = "",
            .ButtonType = GroupButtonType.Split,
                           .ImageLarge = My.Resources.楕円弧長編短編指示48,
                           .ImageSmall = My.Resources.楕円弧長編短編指示24}
        AddHandler bntEARC.Click, AddressOf EARC_MainClick
        _btnEARC = bntEARC

        ' 6-1 EARC (Button Context Menu)
        Dim cmsEARC = New KryptonContextMenu
        Dim cmiEARC = New KryptonContextMenuItems()
        ' The elliptical-arc menu mirrors the ellipse menu with the same two caption keys, but it
        ' calls EARC1_Click and EARC2_Click.
        cmiEARC.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.ThreePoints"), My.Resources.楕円弧長編短編指示24, AddressOf EARC1_Click))
        cmiEARC.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.TwoPointsAndDirections"), My.Resources.楕円弧_2点と2方向24, AddressOf EARC2_Click))
        cmsEARC.Items.Add(cmiEARC)
        bntEARC.KryptonContextMenu = cmsEARC
        cmg4.Items.Add(bntEARC)

        '7 スプライン
        Dim btnSpline = New KryptonRibbonGroupButton() With {.TextLine1 = "",
            .ButtonType = GroupButtonType.Split,
                           .ImageLarge = My.Resources.すぷらいん48,
                           .ImageSmall = My.Resources.すぷらいん24}
        AddHandler btnSpline.Click, AddressOf Spline_MainClick
        _btnSpline = btnSpline

        ' 7-1 Spline (Button Context Menu)
        Dim cmsSpline = New KryptonContextMenu
        Dim cmiSpline = New KryptonContextMenuItems()
        ' All five curve entries use SPline handlers numbered 1 to 5 in display order. This
        ' includes the helix and the three clothoid variants.
        cmiSpline.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.Spline"), My.Resources.すぷらいん24, AddressOf SPline1_Click))
        cmiSpline.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.Helix"), My.Resources.らせん24, AddressOf SPline2_Click))
        cmiSpline.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.Clothoid"), My.Resources.クロソイド曲線124, AddressOf SPline3_Click))
        cmiSpline.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.BasicClothoidIP"), My.Resources.クロソイド曲線224, AddressOf SPline4_Click))
        cmiSpline.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.ClothoidNormalsTangentsAndCrossSections"), My.Resources.クロソイド曲線324, AddressOf SPline5_Click))
        cmsSpline.Items.Add(cmiSpline)
        btnSpline.KryptonContextMenu = cmsSpline
        ' MaximumSize is set in the initializer and MinimumSize on the next line. The result is
        ' the same fixed small layout as cmg4; this triple holds the spline, point and hatch
        ' buttons.
        Dim cmg4_2 = New KryptonRibbonGroupTriple() With {
           .MaximumSize = GroupItemSize.Small}
        cmg4_2.MinimumSize = GroupItemSize.Small
        cmg4_2.Items.Add(btnSpline)

        '8-1 点
        Dim btnTEN = New KryptonRibbonGroupButton() With {.TextLine1 = "",
            .ButtonType = GroupButtonType.Split,
                           .ImageLarge = My.Resources.点48,
                           .ImageSmall = My.Resources.点24}
        AddHandler btnTEN.Click, AddressOf TEN_MainClick
        _btnTEN = btnTEN

        ' 8-1 点 (Context Menu)
        Dim cmsTEN = New KryptonContextMenu
        Dim cmisTEN = New KryptonContextMenuItems
        ' The point menu has two entries: a plain point and a divide command.
        cmisTEN.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.Point"), My.Resources.点24, AddressOf TEN1_Click))
        cmisTEN.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.Divide"), My.Resources.ディバイド24, AddressOf TEN2_Click))
        cmsTEN.Items.Add(cmisTEN)
        btnTEN.KryptonContextMenu = cmsTEN
        cmg4_2.Items.Add(btnTEN)

        ' 9 ハッチング
        Dim btnHAT = New KryptonRibbonGroupButton() With {.TextLine1 = "",
            .ButtonType = GroupButtonType.Split,
                           .ImageLarge = My.Resources.ハッチング48,
                           .ImageSmall = My.Resources.ハッチング24}
        AddHandler btnHAT.Click, AddressOf HAT_MainClick
        _btnHAT = btnHAT

        ' 9-1 Hatch (Context Menu)
        Dim cmsHAT = New KryptonContextMenu
        Dim cmisHAT = New KryptonContextMenuItems()
        cmisHAT.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.Hatch"), My.Resources.ハッチング24, AddressOf HAT1_Click))
        cmisHAT.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.SolidRegionHatch"), My.Resources.単純ハッチング24, AddressOf HAT2_Click))
        cmisHAT.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.Boundary"), My.Resources.境界線24, AddressOf HAT3_Click))
        ' The closed-profile check item is kept in _hatchClosedCheckMenuItem and starts with
        ' Enabled = False. The field lets the form switch it on later without searching the menu.
        ' It is added fourth, between the boundary item and the two image items.
        _hatchClosedCheckMenuItem = New KryptonContextMenuItem(RibbonText.Text("Label.CheckClosedProfile"), My.Resources.閉図形チェック24, AddressOf HAT6_Click) With {
            .Enabled = False
        }
        cmisHAT.Items.Add(_hatchClosedCheckMenuItem)
        ' The image and two-point image entries are also in the hatch menu. Their handlers,
        ' HAT4_Click and HAT5_Click, come after HAT6_Click in display order.
        cmisHAT.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.Image"), My.Resources.イメージ24, AddressOf HAT4_Click))
        cmisHAT.Items.Add(New KryptonContextMenuItem(RibbonText.Text("Label.ImageByTwoPoints"), My.Resources.イメージ2点指示24, AddressOf HAT5_Click))
        cmsHAT.Items.Add(cmisHAT)
        btnHAT.KryptonContextMenu = cmsHAT
        cmg4_2.Items.Add(btnHAT)

        ' アイコンとキャプションの更新
        UpdateLineButtonCaption()
        ' The caption updates run after every `_btn*` field used here has been assigned and before
        ' the triples join the group. The line, circle, arc, rectangle, ellipse, spline and point
        ' buttons are updated. _btnKLine, _btnEARC and _btnHAT are stored but not updated here, so
        ' they keep the images set above.
        UpdateCircleButtonCaption()
        UpdateArcButtonCaption()
        UpdateRectButtonCaption()
        UpdateELLButtonCaption()
        UpdateSplineButtonCaption()
        UpdateTENButtonCaption()

        ' The triples are added in the order GP3_1, cmg2_3, cmg4, cmg4_2, which sets their
        ' left-to-right order in the group. Because they are added last, the group receives fully
        ' built containers.
        WG1.Items.Add(GP3_1)
        WG1.Items.Add(cmg2_3)
        WG1.Items.Add(cmg4)
        WG1.Items.Add(cmg4_2)
    End Sub

#End Region

End Class
