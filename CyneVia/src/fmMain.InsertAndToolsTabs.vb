' Builds part of the ribbon for the main form and holds the snap-mode helpers for the toolbar.
' Each TAB*_MENU_LOAD method looks up an existing group by fixed tab and group index, creates
' buttons, wires their clicks and adds them to that group. Most click handlers pass a command id
' string to CadCanvas1.ExecuteRepeatableCommand, and most of them do so only when myFrame is set.
' Some buttons are also kept in form fields (_btnblock, _btnExportCAD and others) so that code
' outside these builders can enable them or relabel them later. The snap helpers read and change
' the FrameImpl SnapMode bit flags and copy their state into the toolbar toggle buttons.
Imports CyneVia.IxviToCommon
Imports RalveLin
Imports RalveLin.GeoObject
Imports RalveLin.Controls
Imports RalveLin.Dialogs
Imports RalveLin.UserInterface
Imports RalveLin.Forms
Imports Krypton.Ribbon

Partial Public Class fmMain
    Inherits Krypton.Toolkit.KryptonForm
    Implements IHoleEditorHost
    Implements ICommandHandler

#Region "タブ分け追加による機能追加"
    'Tab2-2 編集メニューの追加
    Public Sub TAB2_MENU_LOAD2()
        ' The tab and group are reached by position, so tab 2 must already hold at least two
        ' groups when this runs. Nothing here creates them, and a missing index fails before any
        ' button is built.
        Dim group As Krypton.Ribbon.KryptonRibbonGroup = Me.KryptonRibbon1.RibbonTabs(2).Groups(1) 'タブの追加
        'ブロック
        Dim TripleItemGroup6 As New Krypton.Ribbon.KryptonRibbonGroupTriple
        ' Setting the maximum and minimum size to the same Large value pins the triple to large
        ' buttons, so it never shrinks to medium or small icons when the ribbon gets narrow.
        TripleItemGroup6.MaximumSize = Krypton.Ribbon.GroupItemSize.Large
        TripleItemGroup6.MinimumSize = Krypton.Ribbon.GroupItemSize.Large

        'ブロック定義(2012/7/17 実装)
        Dim btnBLOCK As New KryptonRibbonGroupButton
        btnBLOCK.TextLine1 = RibbonText.Text("Label.BlockDefinition")
        ' A split button has two click targets. Clicking the main face runs Block_MainClick.
        ' Clicking the arrow opens the context menu attached further down with the five block
        ' commands.
        btnBLOCK.ButtonType = GroupButtonType.Split
        btnBLOCK.ImageLarge = My.Resources.Block作成48
        btnBLOCK.ImageSmall = My.Resources.Block作成24
        AddHandler btnBLOCK.Click, AddressOf Block_MainClick
        ' The button is kept in a field so that UpdateBLOCKButtonCaption and other code can reach
        ' it after this method returns.
        _btnblock = btnBLOCK
        Dim btnBlockMenu As New Krypton.Toolkit.KryptonContextMenu
        Dim mnuBlock As New Krypton.Toolkit.KryptonContextMenuItems
        ' Each menu item constructor takes the display text, a 24-pixel icon and its own click
        ' handler, so every entry runs independently of Block_MainClick.
        mnuBlock.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.CreateBlock"), My.Resources.Block作成24, AddressOf Me.BLOCK1_Click))
        mnuBlock.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.ExportBlock"), My.Resources.Wblock24, AddressOf Me.BLOCK2_Click))
        mnuBlock.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.DefineDynamicBlock"), My.Resources.ダイナミックブロック24, AddressOf Me.BLOCK3_Click))
        mnuBlock.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.EditDynamicBlock"), My.Resources.ダイナミックブロック修正24, AddressOf Me.BLOCK4_Click))
        mnuBlock.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(RibbonText.Text("Label.CountBlocks"), My.Resources.ブロック集計24, AddressOf Me.BLOCK5_Click))
        btnBlockMenu.Items.Add(mnuBlock)
        btnBLOCK.KryptonContextMenu = btnBlockMenu
        TripleItemGroup6.Items.Add(btnBLOCK)

        'タグ定義
        Dim btnATTDEF As New KryptonRibbonGroupButton
        btnATTDEF.TextLine1 = RibbonText.Text("Label.AttributeDefinition")
        btnATTDEF.ButtonType = GroupButtonType.Push
        btnATTDEF.ImageLarge = My.Resources.属性設定48
        btnATTDEF.ImageSmall = My.Resources.属性設定24
        btnATTDEF.ToolTipValues.Heading = RibbonText.Text("Label.AttributeDefinition")
        btnATTDEF.ToolTipValues.Description = RibbonText.Text("Tip.CreateAttributesToIncludeInABlock")
        btnATTDEF.ToolTipValues.EnableToolTips = True
        AddHandler btnATTDEF.Click, AddressOf TAB2_btnATTDEF_Click
        TripleItemGroup6.Items.Add(btnATTDEF)

        ' This must come after _btnblock is assigned above, because the caption update works
        ' through that field rather than through the local variable.
        UpdateBLOCKButtonCaption()
        group.Items.Add(TripleItemGroup6)
    End Sub

    'Tab2-3 工程メニューの追加
    Public Sub TAB2_MENU_LOAD3()
        ' This uses the third group of the same tab as the edit menu, so the group layout of tab 2
        ' is fixed by these three indices (1, 2 and 3).
        Dim group As Krypton.Ribbon.KryptonRibbonGroup = Me.KryptonRibbon1.RibbonTabs(2).Groups(2) 'タブの追加
        Dim TripleItemGroup8 As New Krypton.Ribbon.KryptonRibbonGroupTriple
        TripleItemGroup8.MaximumSize = Krypton.Ribbon.GroupItemSize.Large
        TripleItemGroup8.MinimumSize = Krypton.Ribbon.GroupItemSize.Large

        'CAD書き出し
        Dim btnEXPORT_CAD As New KryptonRibbonGroupButton
        btnEXPORT_CAD.TextLine1 = RibbonText.Text("Label.ExportCAD")
        btnEXPORT_CAD.ButtonType = GroupButtonType.Push
        btnEXPORT_CAD.ImageLarge = My.Resources.CAD_書き出し48
        btnEXPORT_CAD.ImageSmall = My.Resources.CAD_書き出し24
        btnEXPORT_CAD.ToolTipValues.Heading = RibbonText.Text("Label.ExportCAD")
        btnEXPORT_CAD.ToolTipValues.Description = RibbonText.Text("Tip.ExportTheSelectedObjects")
        btnEXPORT_CAD.ToolTipValues.EnableToolTips = True
        AddHandler btnEXPORT_CAD.Click, AddressOf TAB2_btnExportCAD_Click
        ' Export buttons start disabled. The field reference is the only way other code can turn
        ' them on later, because nothing in this method enables them again.
        btnEXPORT_CAD.Enabled = False
        _btnExportCAD = btnEXPORT_CAD
        TripleItemGroup8.Items.Add(btnEXPORT_CAD)

        'SVG書き出し
        Dim btnEXPORT_SVG As New KryptonRibbonGroupButton
        btnEXPORT_SVG.TextLine1 = RibbonText.Text("Label.ExportSVG")
        btnEXPORT_SVG.ButtonType = GroupButtonType.Push
        btnEXPORT_SVG.ImageLarge = My.Resources.SVG_OUT48
        btnEXPORT_SVG.ImageSmall = My.Resources.SVG_OUT24
        btnEXPORT_SVG.ToolTipValues.Heading = RibbonText.Text("Label.ExportSVG")
        btnEXPORT_SVG.ToolTipValues.Description = RibbonText.Text("Tip.ExportSelected2DObjectsToAnSVGFile")
        btnEXPORT_SVG.ToolTipValues.EnableToolTips = True
        AddHandler btnEXPORT_SVG.Click, AddressOf TAB2_btnExportSVG_Click
        ' This has the same pattern as CAD export: it starts disabled and is reachable later only
        ' through _btnExportSVG.
        btnEXPORT_SVG.Enabled = False
        _btnExportSVG = btnEXPORT_SVG
        TripleItemGroup8.Items.Add(btnEXPORT_SVG)

        'DXF/DWG/JWW
        Dim btnEXPORT_2D As New KryptonRibbonGroupButton
        btnEXPORT_2D.TextLine1 = RibbonText.Text("Label.LayoutTo")
        btnEXPORT_2D.TextLine2 = RibbonText.Text("Label.2DExport")
        btnEXPORT_2D.ButtonType = GroupButtonType.Push
        btnEXPORT_2D.ImageLarge = My.Resources.CAD_書き出し48
        btnEXPORT_2D.ImageSmall = My.Resources.CAD_書き出し24
        btnEXPORT_2D.ToolTipValues.Heading = RibbonText.Text("Label.ExportLayoutTo2D")
        btnEXPORT_2D.ToolTipValues.Description = RibbonText.Text("Tip.ExportTheCurrentLayoutAsA2DDrawingToJDCDWGDXF")
        btnEXPORT_2D.ToolTipValues.EnableToolTips = True
        AddHandler btnEXPORT_2D.Click, AddressOf TAB2_btnExportLayout2D_Click
        ' The enabled state is taken once, when the ribbon is built. After that, it follows the
        ' layout view only if other code updates it through _btnExportLayout2D.
        btnEXPORT_2D.Enabled = IsLayoutViewActive()
        _btnExportLayout2D = btnEXPORT_2D
        TripleItemGroup8.Items.Add(btnEXPORT_2D)

        group.Items.Add(TripleItemGroup8)

        '図面ビュー: 基本図・投影図・断面図・補助投影図。2D 書き出しと同じく、レイアウト表示の間だけ有効
        Dim TripleItemGroupViews As New Krypton.Ribbon.KryptonRibbonGroupTriple
        TripleItemGroupViews.MaximumSize = Krypton.Ribbon.GroupItemSize.Large
        TripleItemGroupViews.MinimumSize = Krypton.Ribbon.GroupItemSize.Large
        Dim btnVIEWS As New KryptonRibbonGroupButton
        btnVIEWS.TextLine1 = RibbonText.Text("Label.DrawingView")
        ' A DropDown button has no separate main click. Any click opens the menu, so no Click
        ' handler is added and each view command comes from a menu item.
        btnVIEWS.ButtonType = GroupButtonType.DropDown
        Dim mnuViews As New Krypton.Toolkit.KryptonContextMenuItems
        ' Each lambda captures id. A For Each loop gets a fresh variable on every pass, so each of
        ' the four items runs its own command id and not the last one in the array.
        For Each id As String In {"MenuId.ViewBase", "MenuId.ViewProject", "MenuId.ViewSection", "MenuId.ViewAuxiliary"}
            ' The label comes from StringTable under the same id that is run as the command, and
            ' the item has no image. Unlike the TAB3 handlers, this lambda does not check myFrame
            ' first.
            mnuViews.Items.Add(New Krypton.Toolkit.KryptonContextMenuItem(StringTable.GetString(id), Nothing, Sub(s, e) CadCanvas1.ExecuteRepeatableCommand(id)))
        Next
        ' The context menu is created and assigned before items are added, so the items go
        ' straight into the menu the button owns.
        btnVIEWS.KryptonContextMenu = New Krypton.Toolkit.KryptonContextMenu
        btnVIEWS.KryptonContextMenu.Items.Add(mnuViews)
        ' Like 2D export, the drawing-view drop-down takes its enabled state from
        ' IsLayoutViewActive once, when the ribbon is built. Later changes go through
        ' _btnDrawingViews.
        btnVIEWS.Enabled = IsLayoutViewActive()
        _btnDrawingViews = btnVIEWS
        TripleItemGroupViews.Items.Add(btnVIEWS)
        group.Items.Add(TripleItemGroupViews)

        'IFCライブラリ(2022/5/4)
        Dim TripleItemGroup45 As New Krypton.Ribbon.KryptonRibbonGroupTriple
        TripleItemGroup45.MaximumSize = Krypton.Ribbon.GroupItemSize.Large
        TripleItemGroup45.MinimumSize = Krypton.Ribbon.GroupItemSize.Large

        Dim btnEXPORT_IFC As New KryptonRibbonGroupButton
        btnEXPORT_IFC.TextLine1 = RibbonText.Text("Label.IFCLibrary")
        btnEXPORT_IFC.TextLine2 = RibbonText.Text("Label.Export")
        btnEXPORT_IFC.ButtonType = GroupButtonType.Push
        btnEXPORT_IFC.ImageLarge = My.Resources.IFCライブラリ48
        btnEXPORT_IFC.ImageSmall = My.Resources.IFCライブラリ24
        btnEXPORT_IFC.ToolTipValues.Heading = RibbonText.Text("Label.ExportIFCLibrarySTDOrHigher")
        btnEXPORT_IFC.ToolTipValues.Description = RibbonText.Text("Tip.SetTheComponentClassificationPropertiesAndPortsOfSelectedSolidsThenExport")
        btnEXPORT_IFC.ToolTipValues.EnableToolTips = True
        AddHandler btnEXPORT_IFC.Click, AddressOf TAB2_btnExportIFC_Click
        ' IFC export also starts disabled. It is kept in _btnExportIFC so other code can enable
        ' it.
        btnEXPORT_IFC.Enabled = False
        _btnExportIFC = btnEXPORT_IFC
        TripleItemGroup45.Items.Add(btnEXPORT_IFC)

        group.Items.Add(TripleItemGroup45)
    End Sub

    'Tab2-4 機能メニューの追加
    Public Sub TAB2_MENU_LOAD4()
        ' This is the fourth group of tab 2. It must exist beforehand, just like the groups used
        ' by the two methods above.
        Dim group As Krypton.Ribbon.KryptonRibbonGroup = Me.KryptonRibbon1.RibbonTabs(2).Groups(3) 'タブの追加

        Dim TripleItemGroup4 As New Krypton.Ribbon.KryptonRibbonGroupTriple
        TripleItemGroup4.MaximumSize = Krypton.Ribbon.GroupItemSize.Large
        TripleItemGroup4.MinimumSize = Krypton.Ribbon.GroupItemSize.Large

        'アタッチ
        Dim btnREF_ATTACH As New KryptonRibbonGroupButton
        btnREF_ATTACH.TextLine1 = RibbonText.Text("Label.Attach")
        btnREF_ATTACH.ButtonType = GroupButtonType.Push
        btnREF_ATTACH.ImageLarge = My.Resources.アタッチ48
        btnREF_ATTACH.ImageSmall = My.Resources.アタッチ24
        btnREF_ATTACH.ToolTipValues.Heading = RibbonText.Text("Label.Attach")
        btnREF_ATTACH.ToolTipValues.Description = RibbonText.Text("Tip.LoadAnExternalReferenceDrawing")
        btnREF_ATTACH.ToolTipValues.EnableToolTips = True
        AddHandler btnREF_ATTACH.Click, AddressOf TAB2_btnRefAttach_Click
        TripleItemGroup4.Items.Add(btnREF_ATTACH)

        group.Items.Add(TripleItemGroup4)
    End Sub
#End Region

#Region "タブ分け追加による機能追加3"

    'Tab4-1
#Region "クリックメソッド1"
    ''' <summary>
    ''' When no frame is loaded, the click is ignored and nothing is sent to the canvas. The same
    ''' guard appears in each TAB3 handler.
    ''' </summary>
    Private Sub TAB3_btnPurge_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            ' The purge command id comes from PurgeCommandId, while the other handlers here pass a
            ' literal string.
            CadCanvas1.ExecuteRepeatableCommand(PurgeCommandId)
        End If
    End Sub
    Private Sub TAB3_btnRefMg_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            ' This opens the external reference manager by command id. It is the only handler in
            ' this region that does not use the measurement commands.
            CadCanvas1.ExecuteRepeatableCommand("MenuId.ExternalReference.Manager")
        End If
    End Sub
#End Region
    'Tab4-4　測定
#Region "クリックメソッド4"
    ''' <summary>
    ''' Each measurement handler maps one button to one fixed command id. Renaming an id here
    ''' without renaming it where commands are registered leaves the button doing nothing useful.
    ''' </summary>
    Private Sub TAB3_btn3D2P_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            CadCanvas1.ExecuteRepeatableCommand("MenuId.Measure.Calculate.Distance3D")
        End If
    End Sub
    ''' <summary>
    ''' The K2 to K7 handlers pair with the btnK2 to btnK7 buttons built in TAB3_MENU_LOAD2. The
    ''' number in each handler name must match the button it is attached to.
    ''' </summary>
    Private Sub TAB3_btnK2_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            CadCanvas1.ExecuteRepeatableCommand("MenuId.Measure.Calculate.UcsAngle")
        End If
    End Sub
    Private Sub TAB3_btnK3_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            CadCanvas1.ExecuteRepeatableCommand("MenuId.Measure.Calculate.FaceAngle")
        End If
    End Sub
    Private Sub TAB3_btnK4_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            CadCanvas1.ExecuteRepeatableCommand("MenuId.Measure.Calculate.Perimeter")
        End If
    End Sub
    Private Sub TAB3_btnK5_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            CadCanvas1.ExecuteRepeatableCommand("MenuId.Measure.Calculate.SectionProperties")
        End If
    End Sub
    Private Sub TAB3_btnK6_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            CadCanvas1.ExecuteRepeatableCommand("MenuId.Measure.Calculate.FaceDistance")
        End If
    End Sub
    Private Sub TAB3_btnK7_Click(sender As Object, e As EventArgs)
        If myFrame IsNot Nothing Then
            ' Solid mass properties is the only measurement placed alone in a large triple, but
            ' its handler works the same way as the others.
            CadCanvas1.ExecuteRepeatableCommand("MenuId.Measure.Calculate.SolidMassProperties")
        End If
    End Sub

#End Region

    Public Sub TAB3_MENU_LOAD()
        ' Tab 3 is filled starting at its first group. TAB3_MENU_LOAD2 fills the second group, so
        ' both groups must already exist.
        Dim group As Krypton.Ribbon.KryptonRibbonGroup = Me.KryptonRibbon1.RibbonTabs(3).Groups(0) 'タブの追加

        Dim TripleItemGroup9 As New Krypton.Ribbon.KryptonRibbonGroupTriple
        TripleItemGroup9.MaximumSize = Krypton.Ribbon.GroupItemSize.Large
        TripleItemGroup9.MinimumSize = Krypton.Ribbon.GroupItemSize.Large

        'ユーティリティ
        Dim btnPURGE As New KryptonRibbonGroupButton
        btnPURGE.TextLine1 = RibbonText.Text("Label.Purge")
        btnPURGE.ButtonType = GroupButtonType.Push
        btnPURGE.ImageLarge = My.Resources.名前削除48
        btnPURGE.ImageSmall = My.Resources.名前削除24
        btnPURGE.ToolTipValues.Heading = RibbonText.Text("Label.Purge")
        btnPURGE.ToolTipValues.Description = RibbonText.Text("Tip.RemoveUnusedBlockDefinitionsLayersAndOtherItemsFromTheDrawing")
        btnPURGE.ToolTipValues.EnableToolTips = True
        ' Purge goes through TAB3_btnPurge_Click, so it only runs while a frame is loaded.
        AddHandler btnPURGE.Click, AddressOf TAB3_btnPurge_Click
        TripleItemGroup9.Items.Add(btnPURGE)


        '   外部参照
        Dim btnREF_MG As New KryptonRibbonGroupButton
        btnREF_MG.TextLine1 = RibbonText.Text("Label.References")
        btnREF_MG.ButtonType = GroupButtonType.Push
        btnREF_MG.ImageLarge = My.Resources.外部参照管理48
        btnREF_MG.ImageSmall = My.Resources.外部参照管理24
        btnREF_MG.ToolTipValues.Heading = RibbonText.Text("Label.ExternalReferences")
        btnREF_MG.ToolTipValues.Description = RibbonText.Text("Tip.ManageExternalReferenceDrawingsCurrentlyInsertedInThisDrawing")
        btnREF_MG.ToolTipValues.EnableToolTips = True
        AddHandler btnREF_MG.Click, AddressOf TAB3_btnRefMg_Click
        TripleItemGroup9.Items.Add(btnREF_MG)

        'コマンドショートカットボタン（2012/10/3追加)
        TripleItemGroup9.Items.Add(CreateShortcutRibbonButton())

        ' The shortcut button from CreateShortcutRibbonButton is added last, so it sits after
        ' Purge and References in this triple.
        group.Items.Add(TripleItemGroup9)


    End Sub
    ''' <summary>
    ''' This lays out the measurement tools as two Medium triples, each holding three stacked
    ''' buttons, followed by one Large triple with the volume button. The size settings fix each
    ''' triple's look no matter how wide the ribbon is.
    ''' </summary>
    Public Sub TAB3_MENU_LOAD2()
        Dim group As Krypton.Ribbon.KryptonRibbonGroup = Me.KryptonRibbon1.RibbonTabs(3).Groups(1) 'タブの追加

        Dim TripleItemGroup4 As New Krypton.Ribbon.KryptonRibbonGroupTriple
        ' Setting Medium for both the maximum and the minimum keeps these three buttons at medium
        ' size, side by side with their labels, and never turns them into large icons.
        TripleItemGroup4.MaximumSize = Krypton.Ribbon.GroupItemSize.Medium
        TripleItemGroup4.MinimumSize = Krypton.Ribbon.GroupItemSize.Medium

        '   縦１段
        Dim TripleItemGroup5 As New Krypton.Ribbon.KryptonRibbonGroupTriple
        TripleItemGroup5.MaximumSize = Krypton.Ribbon.GroupItemSize.Medium
        TripleItemGroup5.MinimumSize = Krypton.Ribbon.GroupItemSize.Medium

        Dim TripleItemGroup6 As New Krypton.Ribbon.KryptonRibbonGroupTriple
        ' Only this triple is Large, so the volume and centroid button stands out beside the six
        ' medium measurement buttons.
        TripleItemGroup6.MaximumSize = Krypton.Ribbon.GroupItemSize.Large
        TripleItemGroup6.MinimumSize = Krypton.Ribbon.GroupItemSize.Large

        '２点間距離（3D）
        Dim btn3D2P As New KryptonRibbonGroupButton
        btn3D2P.TextLine1 = RibbonText.Text("Label.PointDistance")
        btn3D2P.ButtonType = GroupButtonType.Push
        btn3D2P.ImageLarge = My.Resources._３次元２点間距離48
        btn3D2P.ImageSmall = My.Resources._３次元２点間距離24
        btn3D2P.ToolTipValues.Heading = RibbonText.Text("Label.DistanceBetweenPoints")
        btn3D2P.ToolTipValues.Description = RibbonText.Text("Tip.MeasureTheDistanceBetweenTwoPointsIn3DSpace")
        btn3D2P.ToolTipValues.EnableToolTips = True
        AddHandler btn3D2P.Click, AddressOf TAB3_btn3D2P_Click
        ' btn3D2P, btnK2 and btnK3 go into TripleItemGroup4. btnK4, btnK5 and btnK6 go into
        ' TripleItemGroup5. Moving a button between triples changes which column it shows in.
        TripleItemGroup4.Items.Add(btn3D2P)

        '   UCS角度
        Dim btnK2 As New KryptonRibbonGroupButton
        btnK2.TextLine1 = RibbonText.Text("Label.UCSAngle")
        btnK2.ButtonType = GroupButtonType.Push
        btnK2.ImageLarge = My.Resources.UCS角度48
        btnK2.ImageSmall = My.Resources.UCS角度24
        btnK2.ToolTipValues.Heading = RibbonText.Text("Label.UCSAngle")
        btnK2.ToolTipValues.Description = RibbonText.Text("Tip.ProjectTheDirectionBetweenTwoPointsOntoTheCurrentUCSCalculateAn")
        btnK2.ToolTipValues.EnableToolTips = True
        AddHandler btnK2.Click, AddressOf TAB3_btnK2_Click
        TripleItemGroup4.Items.Add(btnK2)

        '面の角度
        Dim btnK3 As New KryptonRibbonGroupButton
        btnK3.TextLine1 = RibbonText.Text("Label.FaceAngle")
        btnK3.ButtonType = GroupButtonType.Push
        btnK3.ImageLarge = My.Resources.面の角度48
        btnK3.ImageSmall = My.Resources.面の角度24
        btnK3.ToolTipValues.Heading = RibbonText.Text("Label.FaceAngle")
        btnK3.ToolTipValues.Description = RibbonText.Text("Tip.CalculateTheAngleBetweenASelectedFaceAndTheCurrentUCSPlane")
        btnK3.ToolTipValues.EnableToolTips = True
        AddHandler btnK3.Click, AddressOf TAB3_btnK3_Click
        TripleItemGroup4.Items.Add(btnK3)

        '閉図形の周長
        Dim btnK4 As New KryptonRibbonGroupButton
        btnK4.TextLine1 = RibbonText.Text("Label.ClosedCurvePerimeter")
        btnK4.ButtonType = GroupButtonType.Push
        btnK4.ImageLarge = My.Resources.閉図形の周長48
        btnK4.ImageSmall = My.Resources.閉図形の周長24
        btnK4.ToolTipValues.Heading = RibbonText.Text("Label.ClosedCurvePerimeter")
        btnK4.ToolTipValues.Description = RibbonText.Text("Tip.ProjectAClosedCurveOntoTheCurrentUCSCalculateItsPerimeterAnd")
        btnK4.ToolTipValues.EnableToolTips = True
        AddHandler btnK4.Click, AddressOf TAB3_btnK4_Click
        TripleItemGroup5.Items.Add(btnK4)

        '   断面特性
        Dim btnK5 As New KryptonRibbonGroupButton

        btnK5.TextLine1 = RibbonText.Text("Label.AreaSectionProperties")
        btnK5.ButtonType = GroupButtonType.Push
        btnK5.ImageLarge = My.Resources.断面特性48
        btnK5.ImageSmall = My.Resources.断面特性24
        btnK5.ToolTipValues.Heading = RibbonText.Text("Label.AreaSectionProperties")
        btnK5.ToolTipValues.Description = RibbonText.Text("Tip.CalculateTheAreaCentroidAndSecondMomentsOfAreaAboutXAnd")
        btnK5.ToolTipValues.EnableToolTips = True
        AddHandler btnK5.Click, AddressOf TAB3_btnK5_Click
        TripleItemGroup5.Items.Add(btnK5)

        '   面と面の距離
        Dim btnK6 As New KryptonRibbonGroupButton

        btnK6.TextLine1 = RibbonText.Text("Label.FaceDistance")
        btnK6.ButtonType = GroupButtonType.Push
        btnK6.ImageLarge = My.Resources.面と面の距離48
        btnK6.ImageSmall = My.Resources.面と面の距離24
        btnK6.ToolTipValues.Heading = RibbonText.Text("Label.FaceDistance")
        btnK6.ToolTipValues.Description = RibbonText.Text("Tip.CalculateTheShortestDistanceBetweenTwoFacesAndDrawALineBetween")
        btnK6.ToolTipValues.EnableToolTips = True
        AddHandler btnK6.Click, AddressOf TAB3_btnK6_Click
        TripleItemGroup5.Items.Add(btnK6)

        '質量特性(2019/10/23)
        Dim btnK7 As New KryptonRibbonGroupButton
        btnK7.TextLine1 = RibbonText.Text("Label.VolumeCentroid")
        btnK7.ButtonType = GroupButtonType.Push
        btnK7.ImageLarge = My.Resources.ソリッド容積48
        btnK7.ImageSmall = My.Resources.ソリッド容積24
        btnK7.ToolTipValues.Heading = RibbonText.Text("Label.VolumeCentroid")
        btnK7.ToolTipValues.Description = RibbonText.Text("Tip.CalculateTheTotalVolumeAndCentroidOfOneOrMoreSolidsAnd")
        btnK7.ToolTipValues.EnableToolTips = True
        AddHandler btnK7.Click, AddressOf TAB3_btnK7_Click
        TripleItemGroup6.Items.Add(btnK7)

        ' Triples appear in the group in the order they are added. Reordering these three lines
        ' reorders the columns on screen.
        group.Items.Add(TripleItemGroup4)
        group.Items.Add(TripleItemGroup5)
        group.Items.Add(TripleItemGroup6)

    End Sub
#End Region

    Private Sub EnsureDefaultColorBlack()
        If projectB Is Nothing Then Return
        Dim colors = projectB.ColorList
    End Sub

    ''' <summary>
    ''' This copies the frame's current snap flags into the eight toolbar toggles. When there is no
    ''' frame it returns without touching them, so the buttons keep whatever state they had before.
    ''' </summary>
    Private Sub UpdateSnapButtonStates()
        If myFrame Is Nothing Then Return
        ' Each button reflects a single flag. Several can be checked at once, because SnapMode is
        ' a set of bits rather than one choice.
        tbtn_grid.Checked = Me.IsSnapModeOn(SnapPointFinder.SnapModes.GRID)
        tbtn_or.Checked = Me.IsSnapModeOn(SnapPointFinder.SnapModes.OR_POINT)
        tbtn_sp.Checked = Me.IsSnapModeOn(SnapPointFinder.SnapModes.SNAP_POINT)
        tbtn_on.Checked = Me.IsSnapModeOn(SnapPointFinder.SnapModes.ON_LINE)
        tbtn_cen.Checked = Me.IsSnapModeOn(SnapPointFinder.SnapModes.CENTER)
        tbtn_tan.Checked = Me.IsSnapModeOn(SnapPointFinder.SnapModes.TANGENT)
        tbtn_in.Checked = Me.IsSnapModeOn(SnapPointFinder.SnapModes.IN)
        tbtn_surf.Checked = Me.IsSnapModeOn(SnapPointFinder.SnapModes.SURFACE)
    End Sub

    ''' <summary>
    ''' This changes one snap flag without disturbing the others. For example, with current = GRID
    ''' Or CENTER, clearing CENTER leaves GRID, and setting GRID again leaves the value unchanged
    ''' because Or is idempotent.
    ''' </summary>
    Private Sub SetSnapMode(mode As SnapPointFinder.SnapModes, enabled As Boolean)
        If myFrame Is Nothing Then Return
        ' DirectCast requires myFrame to actually be a FrameImpl. Any other frame type throws here
        ' instead of being converted.
        Dim current = DirectCast(myFrame, FrameImpl).SnapMode
        If enabled Then
            current = current Or mode
        Else
            ' And Not mode clears only the bits in mode. Every other snap flag keeps its value.
            current = current And Not mode
        End If
        DirectCast(myFrame, FrameImpl).SnapMode = current
        ' The new value is written back first and the canvas is redrawn after, so the repaint sees
        ' the updated snap setting.
        If CadCanvas1 IsNot Nothing Then CadCanvas1.Invalidate()
    End Sub

    Private Function IsSnapModeOn(mode As SnapPointFinder.SnapModes) As Boolean
        If myFrame Is Nothing Then Return False
        ' The test is true when any bit of mode is set. If mode combines several flags, one of
        ' them being on is enough.
        Return (DirectCast(myFrame, FrameImpl).SnapMode And mode) <> 0
    End Function

    ''' <summary>
    ''' This flips one snap flag and sets the given button to match. The flag is read, inverted,
    ''' written back through SetSnapMode, and then the same new state is applied to btn.Checked.
    ''' </summary>
    Private Sub ToggleSnapButton(btn As ToolStripButton, mode As SnapPointFinder.SnapModes)
        ' The new state is computed from the frame's flags, not from btn.Checked, so a button that
        ' has drifted out of sync is corrected on the next click.
        Dim newState = Not IsSnapModeOn(mode)
        SetSnapMode(mode, newState)
        btn.Checked = newState
    End Sub

End Class
