Imports Krypton.Ribbon
Imports Krypton.Toolkit

Partial Class fmMain
    Inherits KryptonForm

    Friend WithEvents ToolStripButton13 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ST_LA3 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ST_LA4 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents KryptonRibbonTab3 As KryptonRibbonTab
    Friend WithEvents ISO2_ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ISO3_ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ISO4_ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WorkPlane_ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ST_LA5 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents KryptonRibbonGroup4 As KryptonRibbonGroup
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents ToolStrip2 As System.Windows.Forms.ToolStrip
    Friend WithEvents WorkPlaneONOFF As System.Windows.Forms.ToolStripButton
    Friend WithEvents btn_color As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents CB3 As ComboBox
    Friend WithEvents CB2 As ComboBox
    Friend WithEvents CB1 As ComboBox
    Friend WithEvents ToolStripButton11 As System.Windows.Forms.ToolStripButton
    Friend WithEvents KryptonRibbonGroup5 As KryptonRibbonGroup
    Friend WithEvents WCS_ON_OFF As System.Windows.Forms.ToolStripButton
    Friend WithEvents yazict As PictureBox
    Friend WithEvents LAY_LA1 As Label
    Friend WithEvents LAY_IC2 As PictureBox
    Friend WithEvents LAY_IC1 As PictureBox
    Friend WithEvents PicLayer As PictureBox
    Friend WithEvents AcLayer_not1 As ToolStripButton
    Friend WithEvents UCS_ON_OFF As ToolStripButton
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Friend WithEvents UCS_Z_FILIP As ToolStripButton
    Friend WithEvents UCS_X_PT As ToolStripButton
    Friend WithEvents UCS_BASE As ToolStripButton
    Friend WithEvents ISOMETO_ON_OFF As ToolStripButton
    Friend WithEvents KryptonRibbonGroup7 As KryptonRibbonGroup
    Friend WithEvents KryptonRibbonGroup8 As KryptonRibbonGroup
    Friend WithEvents KryptonRibbonTab4 As KryptonRibbonTab
    Friend WithEvents KryptonRibbonGroup9 As KryptonRibbonGroup
    Friend WithEvents KryptonRibbonGroup10 As KryptonRibbonGroup
    Friend WithEvents KryptonRibbonGroup11 As KryptonRibbonGroup
    Friend WithEvents KryptonRibbonGroup6 As KryptonRibbonGroup
    Friend WithEvents PROG_XT As ToolStripStatusLabel
    Friend WithEvents PROG1 As ToolStripProgressBar
    Friend WithEvents ToolStripSeparator5 As ToolStripSeparator
    Friend WithEvents FIlePanel As Panel
    Friend WithEvents SplitContainer2 As SplitContainer
    Friend WithEvents Button6 As Button
    Friend WithEvents Button5 As Button
    Friend WithEvents Button4 As Button
End Class
