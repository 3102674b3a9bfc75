Partial Class fmMain
    Inherits Krypton.Toolkit.KryptonForm

    Friend WithEvents KryptonRibbon1 As Krypton.Ribbon.KryptonRibbon
    Friend WithEvents KryptonRibbonTab1 As Krypton.Ribbon.KryptonRibbonTab
    Friend WithEvents KryptonRibbonTab2 As Krypton.Ribbon.KryptonRibbonTab
    Friend WithEvents KryptonRibbonGroup1 As Krypton.Ribbon.KryptonRibbonGroup
    Friend WithEvents DrawPanel As Krypton.Toolkit.KryptonPanel
    Friend WithEvents ToolStrip1 As ToolStrip
    Friend WithEvents ToolStripButton1 As ToolStripButton
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ToolStripButton2 As ToolStripButton
    Friend WithEvents ToolStripButton3 As ToolStripButton
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents ToolStripButton4 As ToolStripButton
    Friend WithEvents ToolStripButton5 As ToolStripButton
    Friend WithEvents ToolStripButton6 As ToolStripButton
    Friend WithEvents ToolStripButton7 As ToolStripButton
    Friend WithEvents ToolStripButton8 As ToolStripButton
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents CadCanvas1 As RalveLin.Forms.CadCanvas
    Friend WithEvents PropertiesExplorer1 As RalveLin.Forms.PropertiesExplorer
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents Panel1 As Panel
    Friend WithEvents ToolStrip3 As ToolStrip
    Friend WithEvents tbtn_grid As ToolStripButton
    Friend WithEvents tbtn_sp As ToolStripButton
    Friend WithEvents tbtn_or As ToolStripButton
    Friend WithEvents tbtn_on As ToolStripButton
    Friend WithEvents tbtn_cen As ToolStripButton
    Friend WithEvents tbtn_tan As ToolStripButton
    Friend WithEvents tbtn_in As ToolStripButton
    Friend WithEvents tbtn_surf As ToolStripButton
    Friend WithEvents ToolStripButton9 As ToolStripButton
    Friend WithEvents KryptonRibbonGroup2 As Krypton.Ribbon.KryptonRibbonGroup
    Friend WithEvents ToolStripButton10 As ToolStripButton
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents ToolStripSplitButton1 As ToolStripSplitButton
    Friend WithEvents KryptonRibbonGroup3 As Krypton.Ribbon.KryptonRibbonGroup
    Friend WithEvents Z_AX1 As ToolStripButton
    Friend WithEvents ToolStripButton12 As ToolStripButton
    Friend WithEvents TOP_ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FRONT_ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RIGHT_ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LEFT_ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ISO_ToolStripMenuItem As ToolStripMenuItem
End Class
