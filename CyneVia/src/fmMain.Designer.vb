Partial Class fmMain
    Inherits Krypton.Toolkit.KryptonForm

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fmMain))
        Me.KryptonRibbon1 = New Krypton.Ribbon.KryptonRibbon()
        Me.KryptonRibbonTab1 = New Krypton.Ribbon.KryptonRibbonTab()
        Me.KryptonRibbonTab2 = New Krypton.Ribbon.KryptonRibbonTab()
        Me.KryptonRibbonGroup1 = New Krypton.Ribbon.KryptonRibbonGroup()
        Me.KryptonRibbonGroup3 = New Krypton.Ribbon.KryptonRibbonGroup()
        Me.KryptonRibbonGroup2 = New Krypton.Ribbon.KryptonRibbonGroup()
        Me.KryptonRibbonGroup4 = New Krypton.Ribbon.KryptonRibbonGroup()
        Me.KryptonRibbonGroup5 = New Krypton.Ribbon.KryptonRibbonGroup()
        Me.KryptonRibbonTab3 = New Krypton.Ribbon.KryptonRibbonTab()
        Me.KryptonRibbonGroup7 = New Krypton.Ribbon.KryptonRibbonGroup()
        Me.KryptonRibbonGroup8 = New Krypton.Ribbon.KryptonRibbonGroup()
        Me.KryptonRibbonGroup10 = New Krypton.Ribbon.KryptonRibbonGroup()
        Me.KryptonRibbonGroup11 = New Krypton.Ribbon.KryptonRibbonGroup()
        Me.KryptonRibbonTab4 = New Krypton.Ribbon.KryptonRibbonTab()
        Me.KryptonRibbonGroup9 = New Krypton.Ribbon.KryptonRibbonGroup()
        Me.KryptonRibbonGroup6 = New Krypton.Ribbon.KryptonRibbonGroup()
        Me.DrawPanel = New Krypton.Toolkit.KryptonPanel()
        Me.SplitContainer1 = New SplitContainer()
        Me.CadCanvas1 = New RalveLin.Forms.CadCanvas()
        Me.PropertiesExplorer1 = New RalveLin.Forms.PropertiesExplorer()
        Me.Panel2 = New Panel()
        Me.ToolStrip2 = New ToolStrip()
        Me.WorkPlaneONOFF = New ToolStripButton()
        Me.WCS_ON_OFF = New ToolStripButton()
        Me.UCS_ON_OFF = New ToolStripButton()
        Me.AcLayer_not1 = New ToolStripButton()
        Me.ISOMETO_ON_OFF = New ToolStripButton()
        Me.StatusStrip1 = New StatusStrip()
        Me.ST_LA3 = New ToolStripStatusLabel()
        Me.ST_LA4 = New ToolStripStatusLabel()
        Me.ST_LA5 = New ToolStripStatusLabel()
        Me.PROG_XT = New ToolStripStatusLabel()
        Me.PROG1 = New ToolStripProgressBar()
        Me.Panel1 = New Panel()
        Me.btn_LayerALL_OFF = New Button()
        Me.btn_LayerALL_ON = New Button()
        Me.yazict = New PictureBox()
        Me.LAY_LA1 = New Label()
        Me.LAY_IC2 = New PictureBox()
        Me.LAY_IC1 = New PictureBox()
        Me.PicLayer = New PictureBox()
        Me.CB3 = New ComboBox()
        Me.CB2 = New ComboBox()
        Me.CB1 = New ComboBox()
        Me.btn_color = New Button()
        Me.ToolStrip3 = New ToolStrip()
        Me.tbtn_grid = New ToolStripButton()
        Me.tbtn_or = New ToolStripButton()
        Me.tbtn_sp = New ToolStripButton()
        Me.tbtn_on = New ToolStripButton()
        Me.tbtn_cen = New ToolStripButton()
        Me.tbtn_tan = New ToolStripButton()
        Me.tbtn_in = New ToolStripButton()
        Me.tbtn_surf = New ToolStripButton()
        Me.ToolStrip1 = New ToolStrip()
        Me.ToolStripButton10 = New ToolStripButton()
        Me.ToolStripButton11 = New ToolStripButton()
        Me.ToolStripButton1 = New ToolStripButton()
        Me.ToolStripButton9 = New ToolStripButton()
        Me.ToolStripSeparator1 = New ToolStripSeparator()
        Me.ToolStripButton2 = New ToolStripButton()
        Me.ToolStripButton3 = New ToolStripButton()
        Me.ToolStripSeparator2 = New ToolStripSeparator()
        Me.ToolStripButton8 = New ToolStripButton()
        Me.ToolStripButton4 = New ToolStripButton()
        Me.ToolStripButton5 = New ToolStripButton()
        Me.ToolStripButton6 = New ToolStripButton()
        Me.ToolStripButton7 = New ToolStripButton()
        Me.ToolStripSeparator3 = New ToolStripSeparator()
        Me.Z_AX1 = New ToolStripButton()
        Me.ToolStripButton12 = New ToolStripButton()
        Me.ToolStripButton13 = New ToolStripButton()
        Me.ToolStripSplitButton1 = New ToolStripSplitButton()
        Me.TOP_ToolStripMenuItem = New ToolStripMenuItem()
        Me.FRONT_ToolStripMenuItem = New ToolStripMenuItem()
        Me.RIGHT_ToolStripMenuItem = New ToolStripMenuItem()
        Me.LEFT_ToolStripMenuItem = New ToolStripMenuItem()
        Me.ISO_ToolStripMenuItem = New ToolStripMenuItem()
        Me.ISO2_ToolStripMenuItem = New ToolStripMenuItem()
        Me.ISO3_ToolStripMenuItem = New ToolStripMenuItem()
        Me.ISO4_ToolStripMenuItem = New ToolStripMenuItem()
        Me.WorkPlane_ToolStripMenuItem = New ToolStripMenuItem()
        Me.ToolStripSeparator4 = New ToolStripSeparator()
        Me.UCS_Z_FILIP = New ToolStripButton()
        Me.UCS_X_PT = New ToolStripButton()
        Me.UCS_BASE = New ToolStripButton()
        Me.ToolStripSeparator5 = New ToolStripSeparator()
        Me.ToolTip1 = New ToolTip(Me.components)
        Me.btn_about = New Button()
        Me.btn_support = New Button()
        Me.btn_help = New Button()
        Me.btn_update = New Button()
        Me.lbl_updateAvailable = New Label()
        Me.FIlePanel = New Panel()
        Me.SplitContainer2 = New SplitContainer()
        Me.Licence = New Button()
        Me.Button6 = New Button()
        Me.Button5 = New Button()
        Me.Button4 = New Button()
        Me.Button3 = New Button()
        Me.Button2 = New Button()
        Me.Button1 = New Button()
        Me.btn_home = New Button()
        Me.btn_back = New Button()
        Me.Panel3 = New Panel()
        Me.SplitContainer3 = New SplitContainer()
        Me.LA_LICENCE2 = New Label()
        Me.LA_LICENCE1 = New Label()
        Me.PictureBox3 = New PictureBox()
        Me.PictureBox2 = New PictureBox()
        Me.btn_LayerLest = New Button()
        CType(Me.KryptonRibbon1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DrawPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.DrawPanel.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.ToolStrip2.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.yazict, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LAY_IC2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LAY_IC1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PicLayer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ToolStrip3.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.FIlePanel.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        CType(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'KryptonRibbon1
        '
        Me.KryptonRibbon1.HideRibbonSize = New System.Drawing.Size(200, 250)
        Me.KryptonRibbon1.Name = "KryptonRibbon1"
        Me.KryptonRibbon1.PaletteMode = CType(30, Krypton.Toolkit.PaletteMode)
        resources.ApplyResources(Me.KryptonRibbon1, "KryptonRibbon1")
        Me.KryptonRibbon1.RibbonFileAppButton.AppButtonVisible = False
        Me.KryptonRibbon1.RibbonFileAppTab.FileAppTabText = resources.GetString("KryptonRibbon1.RibbonFileAppTab.FileAppTabText")
        Me.KryptonRibbon1.RibbonTabs.AddRange(New Krypton.Ribbon.KryptonRibbonTab() {Me.KryptonRibbonTab1, Me.KryptonRibbonTab2, Me.KryptonRibbonTab3, Me.KryptonRibbonTab4})
        Me.KryptonRibbon1.SelectedTab = Me.KryptonRibbonTab2
        '
        'KryptonRibbonTab1
        '
        resources.ApplyResources(Me.KryptonRibbonTab1, "KryptonRibbonTab1")
        '
        'KryptonRibbonTab2
        '
        Me.KryptonRibbonTab2.Groups.AddRange(New Krypton.Ribbon.KryptonRibbonGroup() {Me.KryptonRibbonGroup1, Me.KryptonRibbonGroup3, Me.KryptonRibbonGroup2, Me.KryptonRibbonGroup4, Me.KryptonRibbonGroup5})
        resources.ApplyResources(Me.KryptonRibbonTab2, "KryptonRibbonTab2")
        '
        'KryptonRibbonGroup1
        '
        resources.ApplyResources(Me.KryptonRibbonGroup1, "KryptonRibbonGroup1")
        '
        'KryptonRibbonGroup3
        '
        resources.ApplyResources(Me.KryptonRibbonGroup3, "KryptonRibbonGroup3")
        '
        'KryptonRibbonGroup2
        '
        resources.ApplyResources(Me.KryptonRibbonGroup2, "KryptonRibbonGroup2")
        '
        'KryptonRibbonGroup4
        '
        resources.ApplyResources(Me.KryptonRibbonGroup4, "KryptonRibbonGroup4")
        '
        'KryptonRibbonGroup5
        '
        resources.ApplyResources(Me.KryptonRibbonGroup5, "KryptonRibbonGroup5")
        '
        'KryptonRibbonTab3
        '
        Me.KryptonRibbonTab3.Groups.AddRange(New Krypton.Ribbon.KryptonRibbonGroup() {Me.KryptonRibbonGroup7, Me.KryptonRibbonGroup8, Me.KryptonRibbonGroup10, Me.KryptonRibbonGroup11})
        resources.ApplyResources(Me.KryptonRibbonTab3, "KryptonRibbonTab3")
        '
        'KryptonRibbonGroup7
        '
        resources.ApplyResources(Me.KryptonRibbonGroup7, "KryptonRibbonGroup7")
        '
        'KryptonRibbonGroup8
        '
        resources.ApplyResources(Me.KryptonRibbonGroup8, "KryptonRibbonGroup8")
        '
        'KryptonRibbonGroup10
        '
        resources.ApplyResources(Me.KryptonRibbonGroup10, "KryptonRibbonGroup10")
        '
        'KryptonRibbonGroup11
        '
        resources.ApplyResources(Me.KryptonRibbonGroup11, "KryptonRibbonGroup11")
        '
        'KryptonRibbonTab4
        '
        Me.KryptonRibbonTab4.Groups.AddRange(New Krypton.Ribbon.KryptonRibbonGroup() {Me.KryptonRibbonGroup9, Me.KryptonRibbonGroup6})
        resources.ApplyResources(Me.KryptonRibbonTab4, "KryptonRibbonTab4")
        '
        'KryptonRibbonGroup9
        '
        resources.ApplyResources(Me.KryptonRibbonGroup9, "KryptonRibbonGroup9")
        '
        'KryptonRibbonGroup6
        '
        resources.ApplyResources(Me.KryptonRibbonGroup6, "KryptonRibbonGroup6")
        '
        'DrawPanel
        '
        Me.DrawPanel.Controls.Add(Me.SplitContainer1)
        Me.DrawPanel.Controls.Add(Me.StatusStrip1)
        Me.DrawPanel.Controls.Add(Me.Panel1)
        resources.ApplyResources(Me.DrawPanel, "DrawPanel")
        Me.DrawPanel.Name = "DrawPanel"
        '
        'SplitContainer1
        '
        resources.ApplyResources(Me.SplitContainer1, "SplitContainer1")
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.CadCanvas1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.PropertiesExplorer1)
        Me.SplitContainer1.Panel2.Controls.Add(Me.Panel2)
        '
        'CadCanvas1
        '
        resources.ApplyResources(Me.CadCanvas1, "CadCanvas1")
        Me.CadCanvas1.Frame = Nothing
        Me.CadCanvas1.LastRepeatableCommandId = Nothing
        Me.CadCanvas1.Name = "CadCanvas1"
        '
        'PropertiesExplorer1
        '
        Me.PropertiesExplorer1.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(249, Byte), Integer), CType(CType(251, Byte), Integer))
        resources.ApplyResources(Me.PropertiesExplorer1, "PropertiesExplorer1")
        Me.PropertiesExplorer1.Frame = Nothing
        Me.PropertiesExplorer1.Name = "PropertiesExplorer1"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.ToolStrip2)
        resources.ApplyResources(Me.Panel2, "Panel2")
        Me.Panel2.Name = "Panel2"
        '
        'ToolStrip2
        '
        resources.ApplyResources(Me.ToolStrip2, "ToolStrip2")
        Me.ToolStrip2.GripStyle = ToolStripGripStyle.Hidden
        Me.ToolStrip2.Items.AddRange(New ToolStripItem() {Me.WorkPlaneONOFF, Me.WCS_ON_OFF, Me.UCS_ON_OFF, Me.AcLayer_not1, Me.ISOMETO_ON_OFF})
        Me.ToolStrip2.Name = "ToolStrip2"
        Me.ToolStrip2.RenderMode = ToolStripRenderMode.System
        '
        'WorkPlaneONOFF
        '
        resources.ApplyResources(Me.WorkPlaneONOFF, "WorkPlaneONOFF")
        Me.WorkPlaneONOFF.DisplayStyle = ToolStripItemDisplayStyle.Image
        Me.WorkPlaneONOFF.Name = "WorkPlaneONOFF"
        '
        'WCS_ON_OFF
        '
        Me.WCS_ON_OFF.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.WCS_ON_OFF, "WCS_ON_OFF")
        Me.WCS_ON_OFF.Name = "WCS_ON_OFF"
        '
        'UCS_ON_OFF
        '
        Me.UCS_ON_OFF.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.UCS_ON_OFF, "UCS_ON_OFF")
        Me.UCS_ON_OFF.Name = "UCS_ON_OFF"
        '
        'AcLayer_not1
        '
        Me.AcLayer_not1.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.AcLayer_not1, "AcLayer_not1")
        Me.AcLayer_not1.Name = "AcLayer_not1"
        '
        'ISOMETO_ON_OFF
        '
        Me.ISOMETO_ON_OFF.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ISOMETO_ON_OFF, "ISOMETO_ON_OFF")
        Me.ISOMETO_ON_OFF.Name = "ISOMETO_ON_OFF"
        '
        'StatusStrip1
        '
        resources.ApplyResources(Me.StatusStrip1, "StatusStrip1")
        Me.StatusStrip1.Items.AddRange(New ToolStripItem() {Me.ST_LA3, Me.ST_LA4, Me.ST_LA5, Me.PROG_XT, Me.PROG1})
        Me.StatusStrip1.Name = "StatusStrip1"
        '
        'ST_LA3
        '
        resources.ApplyResources(Me.ST_LA3, "ST_LA3")
        Me.ST_LA3.BorderSides = ToolStripStatusLabelBorderSides.Left Or ToolStripStatusLabelBorderSides.Top Or ToolStripStatusLabelBorderSides.Right Or ToolStripStatusLabelBorderSides.Bottom
        Me.ST_LA3.Name = "ST_LA3"
        '
        'ST_LA4
        '
        resources.ApplyResources(Me.ST_LA4, "ST_LA4")
        Me.ST_LA4.BorderSides = ToolStripStatusLabelBorderSides.Left Or ToolStripStatusLabelBorderSides.Top Or ToolStripStatusLabelBorderSides.Right Or ToolStripStatusLabelBorderSides.Bottom
        Me.ST_LA4.Name = "ST_LA4"
        '
        'ST_LA5
        '
        resources.ApplyResources(Me.ST_LA5, "ST_LA5")
        Me.ST_LA5.BorderSides = ToolStripStatusLabelBorderSides.Left Or ToolStripStatusLabelBorderSides.Top Or ToolStripStatusLabelBorderSides.Right Or ToolStripStatusLabelBorderSides.Bottom
        Me.ST_LA5.Name = "ST_LA5"
        '
        'PROG_XT
        '
        resources.ApplyResources(Me.PROG_XT, "PROG_XT")
        Me.PROG_XT.BorderSides = ToolStripStatusLabelBorderSides.Left Or ToolStripStatusLabelBorderSides.Top Or ToolStripStatusLabelBorderSides.Right Or ToolStripStatusLabelBorderSides.Bottom
        Me.PROG_XT.Name = "PROG_XT"
        Me.PROG_XT.Spring = True
        '
        'PROG1
        '
        Me.PROG1.Name = "PROG1"
        resources.ApplyResources(Me.PROG1, "PROG1")
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        Me.Panel1.Controls.Add(Me.btn_LayerLest)
        Me.Panel1.Controls.Add(Me.btn_LayerALL_OFF)
        Me.Panel1.Controls.Add(Me.btn_LayerALL_ON)
        Me.Panel1.Controls.Add(Me.yazict)
        Me.Panel1.Controls.Add(Me.LAY_LA1)
        Me.Panel1.Controls.Add(Me.LAY_IC2)
        Me.Panel1.Controls.Add(Me.LAY_IC1)
        Me.Panel1.Controls.Add(Me.PicLayer)
        Me.Panel1.Controls.Add(Me.CB3)
        Me.Panel1.Controls.Add(Me.CB2)
        Me.Panel1.Controls.Add(Me.CB1)
        Me.Panel1.Controls.Add(Me.btn_color)
        Me.Panel1.Controls.Add(Me.ToolStrip3)
        Me.Panel1.Controls.Add(Me.ToolStrip1)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'btn_LayerALL_OFF
        '
        resources.ApplyResources(Me.btn_LayerALL_OFF, "btn_LayerALL_OFF")
        Me.btn_LayerALL_OFF.Name = "btn_LayerALL_OFF"
        Me.ToolTip1.SetToolTip(Me.btn_LayerALL_OFF, resources.GetString("btn_LayerALL_OFF.ToolTip"))
        Me.btn_LayerALL_OFF.UseVisualStyleBackColor = True
        '
        'btn_LayerALL_ON
        '
        resources.ApplyResources(Me.btn_LayerALL_ON, "btn_LayerALL_ON")
        Me.btn_LayerALL_ON.Name = "btn_LayerALL_ON"
        Me.ToolTip1.SetToolTip(Me.btn_LayerALL_ON, resources.GetString("btn_LayerALL_ON.ToolTip"))
        Me.btn_LayerALL_ON.UseVisualStyleBackColor = True
        '
        'yazict
        '
        resources.ApplyResources(Me.yazict, "yazict")
        Me.yazict.Name = "yazict"
        Me.yazict.TabStop = False
        '
        'LAY_LA1
        '
        Me.LAY_LA1.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.LAY_LA1, "LAY_LA1")
        Me.LAY_LA1.Name = "LAY_LA1"
        '
        'LAY_IC2
        '
        Me.LAY_IC2.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.LAY_IC2, "LAY_IC2")
        Me.LAY_IC2.Name = "LAY_IC2"
        Me.LAY_IC2.TabStop = False
        '
        'LAY_IC1
        '
        Me.LAY_IC1.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.LAY_IC1, "LAY_IC1")
        Me.LAY_IC1.Name = "LAY_IC1"
        Me.LAY_IC1.TabStop = False
        '
        'PicLayer
        '
        Me.PicLayer.BackColor = System.Drawing.Color.White
        Me.PicLayer.BorderStyle = BorderStyle.FixedSingle
        resources.ApplyResources(Me.PicLayer, "PicLayer")
        Me.PicLayer.Name = "PicLayer"
        Me.PicLayer.TabStop = False
        '
        'CB3
        '
        Me.CB3.DrawMode = DrawMode.OwnerDrawFixed
        Me.CB3.DropDownStyle = ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.CB3, "CB3")
        Me.CB3.FormattingEnabled = True
        Me.CB3.Name = "CB3"
        '
        'CB2
        '
        Me.CB2.DrawMode = DrawMode.OwnerDrawFixed
        Me.CB2.DropDownStyle = ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.CB2, "CB2")
        Me.CB2.FormattingEnabled = True
        Me.CB2.Name = "CB2"
        '
        'CB1
        '
        Me.CB1.DrawMode = DrawMode.OwnerDrawFixed
        Me.CB1.DropDownStyle = ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.CB1, "CB1")
        Me.CB1.FormattingEnabled = True
        Me.CB1.Name = "CB1"
        '
        'btn_color
        '
        resources.ApplyResources(Me.btn_color, "btn_color")
        Me.btn_color.Name = "btn_color"
        Me.ToolTip1.SetToolTip(Me.btn_color, resources.GetString("btn_color.ToolTip"))
        Me.btn_color.UseVisualStyleBackColor = True
        '
        'ToolStrip3
        '
        Me.ToolStrip3.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.ToolStrip3, "ToolStrip3")
        Me.ToolStrip3.GripStyle = ToolStripGripStyle.Hidden
        Me.ToolStrip3.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ToolStrip3.Items.AddRange(New ToolStripItem() {Me.tbtn_grid, Me.tbtn_or, Me.tbtn_sp, Me.tbtn_on, Me.tbtn_cen, Me.tbtn_tan, Me.tbtn_in, Me.tbtn_surf})
        Me.ToolStrip3.Name = "ToolStrip3"
        Me.ToolStrip3.RenderMode = ToolStripRenderMode.System
        '
        'tbtn_grid
        '
        Me.tbtn_grid.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.tbtn_grid, "tbtn_grid")
        Me.tbtn_grid.Name = "tbtn_grid"
        '
        'tbtn_or
        '
        Me.tbtn_or.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.tbtn_or, "tbtn_or")
        Me.tbtn_or.Name = "tbtn_or"
        '
        'tbtn_sp
        '
        Me.tbtn_sp.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.tbtn_sp, "tbtn_sp")
        Me.tbtn_sp.Name = "tbtn_sp"
        '
        'tbtn_on
        '
        Me.tbtn_on.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.tbtn_on, "tbtn_on")
        Me.tbtn_on.Name = "tbtn_on"
        '
        'tbtn_cen
        '
        Me.tbtn_cen.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.tbtn_cen, "tbtn_cen")
        Me.tbtn_cen.Name = "tbtn_cen"
        '
        'tbtn_tan
        '
        Me.tbtn_tan.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.tbtn_tan, "tbtn_tan")
        Me.tbtn_tan.Name = "tbtn_tan"
        '
        'tbtn_in
        '
        Me.tbtn_in.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.tbtn_in, "tbtn_in")
        Me.tbtn_in.Name = "tbtn_in"
        '
        'tbtn_surf
        '
        Me.tbtn_surf.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.tbtn_surf, "tbtn_surf")
        Me.tbtn_surf.Name = "tbtn_surf"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.BackColor = System.Drawing.SystemColors.GradientInactiveCaption
        resources.ApplyResources(Me.ToolStrip1, "ToolStrip1")
        Me.ToolStrip1.GripStyle = ToolStripGripStyle.Hidden
        Me.ToolStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ToolStrip1.Items.AddRange(New ToolStripItem() {Me.ToolStripButton10, Me.ToolStripButton11, Me.ToolStripButton1, Me.ToolStripButton9, Me.ToolStripSeparator1, Me.ToolStripButton2, Me.ToolStripButton3, Me.ToolStripSeparator2, Me.ToolStripButton8, Me.ToolStripButton4, Me.ToolStripButton5, Me.ToolStripButton6, Me.ToolStripButton7, Me.ToolStripSeparator3, Me.Z_AX1, Me.ToolStripButton12, Me.ToolStripButton13, Me.ToolStripSplitButton1, Me.ToolStripSeparator4, Me.UCS_Z_FILIP, Me.UCS_X_PT, Me.UCS_BASE, Me.ToolStripSeparator5})
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.RenderMode = ToolStripRenderMode.System
        '
        'ToolStripButton10
        '
        Me.ToolStripButton10.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButton10, "ToolStripButton10")
        Me.ToolStripButton10.Name = "ToolStripButton10"
        '
        'ToolStripButton11
        '
        Me.ToolStripButton11.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButton11, "ToolStripButton11")
        Me.ToolStripButton11.Name = "ToolStripButton11"
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButton1, "ToolStripButton1")
        Me.ToolStripButton1.Name = "ToolStripButton1"
        '
        'ToolStripButton9
        '
        Me.ToolStripButton9.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButton9, "ToolStripButton9")
        Me.ToolStripButton9.Name = "ToolStripButton9"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        resources.ApplyResources(Me.ToolStripSeparator1, "ToolStripSeparator1")
        '
        'ToolStripButton2
        '
        Me.ToolStripButton2.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButton2, "ToolStripButton2")
        Me.ToolStripButton2.Name = "ToolStripButton2"
        '
        'ToolStripButton3
        '
        Me.ToolStripButton3.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButton3, "ToolStripButton3")
        Me.ToolStripButton3.Name = "ToolStripButton3"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        resources.ApplyResources(Me.ToolStripSeparator2, "ToolStripSeparator2")
        '
        'ToolStripButton8
        '
        Me.ToolStripButton8.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButton8, "ToolStripButton8")
        Me.ToolStripButton8.Name = "ToolStripButton8"
        '
        'ToolStripButton4
        '
        Me.ToolStripButton4.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButton4, "ToolStripButton4")
        Me.ToolStripButton4.Name = "ToolStripButton4"
        '
        'ToolStripButton5
        '
        Me.ToolStripButton5.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButton5, "ToolStripButton5")
        Me.ToolStripButton5.Name = "ToolStripButton5"
        '
        'ToolStripButton6
        '
        Me.ToolStripButton6.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButton6, "ToolStripButton6")
        Me.ToolStripButton6.Name = "ToolStripButton6"
        '
        'ToolStripButton7
        '
        Me.ToolStripButton7.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButton7, "ToolStripButton7")
        Me.ToolStripButton7.Name = "ToolStripButton7"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        resources.ApplyResources(Me.ToolStripSeparator3, "ToolStripSeparator3")
        '
        'Z_AX1
        '
        Me.Z_AX1.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.Z_AX1, "Z_AX1")
        Me.Z_AX1.Name = "Z_AX1"
        '
        'ToolStripButton12
        '
        Me.ToolStripButton12.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButton12, "ToolStripButton12")
        Me.ToolStripButton12.Name = "ToolStripButton12"
        '
        'ToolStripButton13
        '
        Me.ToolStripButton13.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.ToolStripButton13, "ToolStripButton13")
        Me.ToolStripButton13.Name = "ToolStripButton13"
        '
        'ToolStripSplitButton1
        '
        Me.ToolStripSplitButton1.DisplayStyle = ToolStripItemDisplayStyle.Image
        Me.ToolStripSplitButton1.DropDownItems.AddRange(New ToolStripItem() {Me.TOP_ToolStripMenuItem, Me.FRONT_ToolStripMenuItem, Me.RIGHT_ToolStripMenuItem, Me.LEFT_ToolStripMenuItem, Me.ISO_ToolStripMenuItem, Me.ISO2_ToolStripMenuItem, Me.ISO3_ToolStripMenuItem, Me.ISO4_ToolStripMenuItem, Me.WorkPlane_ToolStripMenuItem})
        resources.ApplyResources(Me.ToolStripSplitButton1, "ToolStripSplitButton1")
        Me.ToolStripSplitButton1.Name = "ToolStripSplitButton1"
        '
        'TOP_ToolStripMenuItem
        '
        resources.ApplyResources(Me.TOP_ToolStripMenuItem, "TOP_ToolStripMenuItem")
        Me.TOP_ToolStripMenuItem.Name = "TOP_ToolStripMenuItem"
        '
        'FRONT_ToolStripMenuItem
        '
        resources.ApplyResources(Me.FRONT_ToolStripMenuItem, "FRONT_ToolStripMenuItem")
        Me.FRONT_ToolStripMenuItem.Name = "FRONT_ToolStripMenuItem"
        '
        'RIGHT_ToolStripMenuItem
        '
        resources.ApplyResources(Me.RIGHT_ToolStripMenuItem, "RIGHT_ToolStripMenuItem")
        Me.RIGHT_ToolStripMenuItem.Name = "RIGHT_ToolStripMenuItem"
        '
        'LEFT_ToolStripMenuItem
        '
        resources.ApplyResources(Me.LEFT_ToolStripMenuItem, "LEFT_ToolStripMenuItem")
        Me.LEFT_ToolStripMenuItem.Name = "LEFT_ToolStripMenuItem"
        '
        'ISO_ToolStripMenuItem
        '
        resources.ApplyResources(Me.ISO_ToolStripMenuItem, "ISO_ToolStripMenuItem")
        Me.ISO_ToolStripMenuItem.Name = "ISO_ToolStripMenuItem"
        '
        'ISO2_ToolStripMenuItem
        '
        resources.ApplyResources(Me.ISO2_ToolStripMenuItem, "ISO2_ToolStripMenuItem")
        Me.ISO2_ToolStripMenuItem.Name = "ISO2_ToolStripMenuItem"
        '
        'ISO3_ToolStripMenuItem
        '
        resources.ApplyResources(Me.ISO3_ToolStripMenuItem, "ISO3_ToolStripMenuItem")
        Me.ISO3_ToolStripMenuItem.Name = "ISO3_ToolStripMenuItem"
        '
        'ISO4_ToolStripMenuItem
        '
        resources.ApplyResources(Me.ISO4_ToolStripMenuItem, "ISO4_ToolStripMenuItem")
        Me.ISO4_ToolStripMenuItem.Name = "ISO4_ToolStripMenuItem"
        '
        'WorkPlane_ToolStripMenuItem
        '
        Me.WorkPlane_ToolStripMenuItem.Name = "WorkPlane_ToolStripMenuItem"
        resources.ApplyResources(Me.WorkPlane_ToolStripMenuItem, "WorkPlane_ToolStripMenuItem")
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        resources.ApplyResources(Me.ToolStripSeparator4, "ToolStripSeparator4")
        '
        'UCS_Z_FILIP
        '
        Me.UCS_Z_FILIP.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.UCS_Z_FILIP, "UCS_Z_FILIP")
        Me.UCS_Z_FILIP.Name = "UCS_Z_FILIP"
        '
        'UCS_X_PT
        '
        Me.UCS_X_PT.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.UCS_X_PT, "UCS_X_PT")
        Me.UCS_X_PT.Name = "UCS_X_PT"
        '
        'UCS_BASE
        '
        Me.UCS_BASE.DisplayStyle = ToolStripItemDisplayStyle.Image
        resources.ApplyResources(Me.UCS_BASE, "UCS_BASE")
        Me.UCS_BASE.Name = "UCS_BASE"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        resources.ApplyResources(Me.ToolStripSeparator5, "ToolStripSeparator5")
        '
        'btn_about
        '
        resources.ApplyResources(Me.btn_about, "btn_about")
        Me.btn_about.ForeColor = System.Drawing.Color.Honeydew
        Me.btn_about.Name = "btn_about"
        Me.ToolTip1.SetToolTip(Me.btn_about, resources.GetString("btn_about.ToolTip"))
        Me.btn_about.UseVisualStyleBackColor = True
        '
        'btn_support
        '
        resources.ApplyResources(Me.btn_support, "btn_support")
        Me.btn_support.ForeColor = System.Drawing.Color.Honeydew
        Me.btn_support.Name = "btn_support"
        Me.ToolTip1.SetToolTip(Me.btn_support, resources.GetString("btn_support.ToolTip"))
        Me.btn_support.UseVisualStyleBackColor = True
        '
        'btn_help
        '
        resources.ApplyResources(Me.btn_help, "btn_help")
        Me.btn_help.ForeColor = System.Drawing.Color.Honeydew
        Me.btn_help.Name = "btn_help"
        Me.ToolTip1.SetToolTip(Me.btn_help, resources.GetString("btn_help.ToolTip"))
        Me.btn_help.UseVisualStyleBackColor = True
        '
        'btn_update
        '
        resources.ApplyResources(Me.btn_update, "btn_update")
        Me.btn_update.ForeColor = System.Drawing.Color.Honeydew
        Me.btn_update.Name = "btn_update"
        Me.btn_update.UseVisualStyleBackColor = True
        '
        'lbl_updateAvailable
        '
        Me.lbl_updateAvailable.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.lbl_updateAvailable, "lbl_updateAvailable")
        Me.lbl_updateAvailable.ForeColor = System.Drawing.Color.LightGoldenrodYellow
        Me.lbl_updateAvailable.Name = "lbl_updateAvailable"
        '
        'FIlePanel
        '
        Me.FIlePanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(22, Byte), Integer), CType(CType(75, Byte), Integer), CType(CType(139, Byte), Integer))
        Me.FIlePanel.Controls.Add(Me.SplitContainer2)
        resources.ApplyResources(Me.FIlePanel, "FIlePanel")
        Me.FIlePanel.Name = "FIlePanel"
        '
        'SplitContainer2
        '
        resources.ApplyResources(Me.SplitContainer2, "SplitContainer2")
        Me.SplitContainer2.FixedPanel = FixedPanel.Panel1
        Me.SplitContainer2.ForeColor = System.Drawing.Color.White
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.Licence)
        Me.SplitContainer2.Panel1.Controls.Add(Me.btn_update)
        Me.SplitContainer2.Panel1.Controls.Add(Me.lbl_updateAvailable)
        Me.SplitContainer2.Panel1.Controls.Add(Me.Button6)
        Me.SplitContainer2.Panel1.Controls.Add(Me.Button5)
        Me.SplitContainer2.Panel1.Controls.Add(Me.Button4)
        Me.SplitContainer2.Panel1.Controls.Add(Me.Button3)
        Me.SplitContainer2.Panel1.Controls.Add(Me.Button2)
        Me.SplitContainer2.Panel1.Controls.Add(Me.Button1)
        Me.SplitContainer2.Panel1.Controls.Add(Me.btn_home)
        Me.SplitContainer2.Panel1.Controls.Add(Me.btn_back)
        Me.SplitContainer2.Panel1.Controls.Add(Me.Panel3)
        resources.ApplyResources(Me.SplitContainer2.Panel1, "SplitContainer2.Panel1")
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.SplitContainer3)
        resources.ApplyResources(Me.SplitContainer2.Panel2, "SplitContainer2.Panel2")
        '
        'Licence
        '
        resources.ApplyResources(Me.Licence, "Licence")
        Me.Licence.ForeColor = System.Drawing.Color.Honeydew
        Me.Licence.Name = "Licence"
        Me.Licence.UseVisualStyleBackColor = True
        '
        'Button6
        '
        resources.ApplyResources(Me.Button6, "Button6")
        Me.Button6.ForeColor = System.Drawing.Color.Honeydew
        Me.Button6.Name = "Button6"
        Me.Button6.UseVisualStyleBackColor = True
        '
        'Button5
        '
        resources.ApplyResources(Me.Button5, "Button5")
        Me.Button5.ForeColor = System.Drawing.Color.Honeydew
        Me.Button5.Name = "Button5"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'Button4
        '
        resources.ApplyResources(Me.Button4, "Button4")
        Me.Button4.ForeColor = System.Drawing.Color.Honeydew
        Me.Button4.Name = "Button4"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Button3
        '
        resources.ApplyResources(Me.Button3, "Button3")
        Me.Button3.ForeColor = System.Drawing.Color.Honeydew
        Me.Button3.Name = "Button3"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button2
        '
        resources.ApplyResources(Me.Button2, "Button2")
        Me.Button2.ForeColor = System.Drawing.Color.Honeydew
        Me.Button2.Name = "Button2"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button1
        '
        resources.ApplyResources(Me.Button1, "Button1")
        Me.Button1.ForeColor = System.Drawing.Color.Honeydew
        Me.Button1.Name = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'btn_home
        '
        resources.ApplyResources(Me.btn_home, "btn_home")
        Me.btn_home.ForeColor = System.Drawing.Color.Honeydew
        Me.btn_home.Name = "btn_home"
        Me.btn_home.UseVisualStyleBackColor = True
        '
        'btn_back
        '
        resources.ApplyResources(Me.btn_back, "btn_back")
        Me.btn_back.ForeColor = System.Drawing.Color.FromArgb(CType(CType(22, Byte), Integer), CType(CType(75, Byte), Integer), CType(CType(139, Byte), Integer))
        Me.btn_back.Name = "btn_back"
        Me.btn_back.UseVisualStyleBackColor = True
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.Panel3, "Panel3")
        Me.Panel3.Name = "Panel3"
        '
        'SplitContainer3
        '
        Me.SplitContainer3.BorderStyle = BorderStyle.FixedSingle
        resources.ApplyResources(Me.SplitContainer3, "SplitContainer3")
        Me.SplitContainer3.FixedPanel = FixedPanel.Panel1
        Me.SplitContainer3.Name = "SplitContainer3"
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.Controls.Add(Me.btn_help)
        Me.SplitContainer3.Panel1.Controls.Add(Me.btn_support)
        Me.SplitContainer3.Panel1.Controls.Add(Me.LA_LICENCE2)
        Me.SplitContainer3.Panel1.Controls.Add(Me.LA_LICENCE1)
        Me.SplitContainer3.Panel1.Controls.Add(Me.btn_about)
        Me.SplitContainer3.Panel1.Controls.Add(Me.PictureBox3)
        Me.SplitContainer3.Panel1.Controls.Add(Me.PictureBox2)
        '
        'LA_LICENCE2
        '
        resources.ApplyResources(Me.LA_LICENCE2, "LA_LICENCE2")
        Me.LA_LICENCE2.ForeColor = System.Drawing.Color.Yellow
        Me.LA_LICENCE2.Name = "LA_LICENCE2"
        '
        'LA_LICENCE1
        '
        resources.ApplyResources(Me.LA_LICENCE1, "LA_LICENCE1")
        Me.LA_LICENCE1.Name = "LA_LICENCE1"
        '
        'PictureBox3
        '
        resources.ApplyResources(Me.PictureBox3, "PictureBox3")
        Me.PictureBox3.BackColor = System.Drawing.Color.White
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.TabStop = False
        '
        'PictureBox2
        '
        Me.PictureBox2.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.PictureBox2, "PictureBox2")
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.TabStop = False
        '
        'btn_LayerLest
        '
        resources.ApplyResources(Me.btn_LayerLest, "btn_LayerLest")
        Me.btn_LayerLest.Name = "btn_LayerLest"
        Me.ToolTip1.SetToolTip(Me.btn_LayerLest, resources.GetString("btn_LayerLest.ToolTip"))
        Me.btn_LayerLest.UseVisualStyleBackColor = True
        '
        'fmMain
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = AutoScaleMode.Dpi
        Me.CloseBox = False
        Me.Controls.Add(Me.FIlePanel)
        Me.Controls.Add(Me.DrawPanel)
        Me.Controls.Add(Me.KryptonRibbon1)
        Me.KeyPreview = True
        Me.Name = "fmMain"
        Me.PaletteMode = CType(31, Krypton.Toolkit.PaletteMode)
        Me.TransparencyKey = System.Drawing.Color.Empty
        CType(Me.KryptonRibbon1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DrawPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.DrawPanel.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.ToolStrip2.ResumeLayout(False)
        Me.ToolStrip2.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.yazict, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LAY_IC2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LAY_IC1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PicLayer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ToolStrip3.ResumeLayout(False)
        Me.ToolStrip3.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.FIlePanel.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel1.PerformLayout()
        CType(Me.SplitContainer3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer3.ResumeLayout(False)
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
