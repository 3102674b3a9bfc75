<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LayerManagerDialog
    Inherits System.Windows.Forms.Form

    'Form はコンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso cards IsNot Nothing Then
                ClearCards()
            End If
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LayerManagerDialog))
        Me.mainLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.tools = New System.Windows.Forms.FlowLayoutPanel()
        Me.search = New System.Windows.Forms.TextBox()
        Me.newButton = New System.Windows.Forms.Button()
        Me.showAllButton = New System.Windows.Forms.Button()
        Me.hideAllButton = New System.Windows.Forms.Button()
        Me.showButton = New System.Windows.Forms.Button()
        Me.hideButton = New System.Windows.Forms.Button()
        Me.lockButton = New System.Windows.Forms.Button()
        Me.unlockButton = New System.Windows.Forms.Button()
        Me.currentButton = New System.Windows.Forms.Button()
        Me.tabs = New System.Windows.Forms.TabControl()
        Me.listPage = New System.Windows.Forms.TabPage()
        Me.grid = New System.Windows.Forms.DataGridView()
        Me.currentColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.nameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.visibleColumn = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.lockedColumn = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colorColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.patternColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.widthColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.countColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.imagePage = New System.Windows.Forms.TabPage()
        Me.cards = New System.Windows.Forms.FlowLayoutPanel()
        Me.imageTools = New System.Windows.Forms.FlowLayoutPanel()
        Me.previousPageButton = New System.Windows.Forms.Button()
        Me.nextPageButton = New System.Windows.Forms.Button()
        Me.renderImagesButton = New System.Windows.Forms.Button()
        Me.edit = New System.Windows.Forms.FlowLayoutPanel()
        Me.selectedLayerLabel = New System.Windows.Forms.Label()
        Me.nameBox = New System.Windows.Forms.TextBox()
        Me.colorLabel = New System.Windows.Forms.Label()
        Me.colors = New System.Windows.Forms.ComboBox()
        Me.patternLabel = New System.Windows.Forms.Label()
        Me.patterns = New System.Windows.Forms.ComboBox()
        Me.widthLabel = New System.Windows.Forms.Label()
        Me.widths = New System.Windows.Forms.ComboBox()
        Me.chooseColorButton = New System.Windows.Forms.Button()
        Me.applyAttributesButton = New System.Windows.Forms.Button()
        Me.hintLabel = New System.Windows.Forms.Label()
        Me.bottomPanel = New System.Windows.Forms.Panel()
        Me.status = New System.Windows.Forms.Label()
        Me.closeButton = New System.Windows.Forms.Button()
        Me.mainLayout.SuspendLayout()
        Me.tools.SuspendLayout()
        Me.tabs.SuspendLayout()
        Me.listPage.SuspendLayout()
        CType(Me.grid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.imagePage.SuspendLayout()
        Me.imageTools.SuspendLayout()
        Me.edit.SuspendLayout()
        Me.bottomPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'mainLayout
        '
        resources.ApplyResources(Me.mainLayout, "mainLayout")
        Me.mainLayout.Controls.Add(Me.tools, 0, 0)
        Me.mainLayout.Controls.Add(Me.tabs, 0, 1)
        Me.mainLayout.Controls.Add(Me.edit, 0, 2)
        Me.mainLayout.Controls.Add(Me.bottomPanel, 0, 3)
        Me.mainLayout.Name = "mainLayout"
        '
        'tools
        '
        Me.tools.Controls.Add(Me.search)
        Me.tools.Controls.Add(Me.newButton)
        Me.tools.Controls.Add(Me.showAllButton)
        Me.tools.Controls.Add(Me.hideAllButton)
        Me.tools.Controls.Add(Me.showButton)
        Me.tools.Controls.Add(Me.hideButton)
        Me.tools.Controls.Add(Me.lockButton)
        Me.tools.Controls.Add(Me.unlockButton)
        Me.tools.Controls.Add(Me.currentButton)
        resources.ApplyResources(Me.tools, "tools")
        Me.tools.Name = "tools"
        '
        'search
        '
        resources.ApplyResources(Me.search, "search")
        Me.search.Name = "search"
        '
        'newButton
        '
        resources.ApplyResources(Me.newButton, "newButton")
        Me.newButton.Name = "newButton"
        Me.newButton.UseVisualStyleBackColor = True
        '
        'showAllButton
        '
        resources.ApplyResources(Me.showAllButton, "showAllButton")
        Me.showAllButton.Name = "showAllButton"
        Me.showAllButton.UseVisualStyleBackColor = True
        '
        'hideAllButton
        '
        resources.ApplyResources(Me.hideAllButton, "hideAllButton")
        Me.hideAllButton.Name = "hideAllButton"
        Me.hideAllButton.UseVisualStyleBackColor = True
        '
        'showButton
        '
        resources.ApplyResources(Me.showButton, "showButton")
        Me.showButton.Name = "showButton"
        Me.showButton.UseVisualStyleBackColor = True
        '
        'hideButton
        '
        resources.ApplyResources(Me.hideButton, "hideButton")
        Me.hideButton.Name = "hideButton"
        Me.hideButton.UseVisualStyleBackColor = True
        '
        'lockButton
        '
        resources.ApplyResources(Me.lockButton, "lockButton")
        Me.lockButton.Name = "lockButton"
        Me.lockButton.UseVisualStyleBackColor = True
        '
        'unlockButton
        '
        resources.ApplyResources(Me.unlockButton, "unlockButton")
        Me.unlockButton.Name = "unlockButton"
        Me.unlockButton.UseVisualStyleBackColor = True
        '
        'currentButton
        '
        resources.ApplyResources(Me.currentButton, "currentButton")
        Me.currentButton.Name = "currentButton"
        Me.currentButton.UseVisualStyleBackColor = True
        '
        'tabs
        '
        Me.tabs.Controls.Add(Me.listPage)
        Me.tabs.Controls.Add(Me.imagePage)
        resources.ApplyResources(Me.tabs, "tabs")
        Me.tabs.Name = "tabs"
        Me.tabs.SelectedIndex = 0
        '
        'listPage
        '
        Me.listPage.Controls.Add(Me.grid)
        resources.ApplyResources(Me.listPage, "listPage")
        Me.listPage.Name = "listPage"
        Me.listPage.UseVisualStyleBackColor = True
        '
        'grid
        '
        Me.grid.AllowUserToAddRows = False
        Me.grid.AllowUserToDeleteRows = False
        Me.grid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.grid.BackgroundColor = System.Drawing.Color.White
        Me.grid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.currentColumn, Me.nameColumn, Me.visibleColumn, Me.lockedColumn, Me.colorColumn, Me.patternColumn, Me.widthColumn, Me.countColumn})
        resources.ApplyResources(Me.grid, "grid")
        Me.grid.Name = "grid"
        Me.grid.RowHeadersVisible = False
        Me.grid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'currentColumn
        '
        Me.currentColumn.FillWeight = 40.0!
        resources.ApplyResources(Me.currentColumn, "currentColumn")
        Me.currentColumn.Name = "currentColumn"
        Me.currentColumn.ReadOnly = True
        '
        'nameColumn
        '
        Me.nameColumn.FillWeight = 150.0!
        resources.ApplyResources(Me.nameColumn, "nameColumn")
        Me.nameColumn.Name = "nameColumn"
        Me.nameColumn.ReadOnly = True
        '
        'visibleColumn
        '
        Me.visibleColumn.FillWeight = 45.0!
        resources.ApplyResources(Me.visibleColumn, "visibleColumn")
        Me.visibleColumn.Name = "visibleColumn"
        '
        'lockedColumn
        '
        Me.lockedColumn.FillWeight = 45.0!
        resources.ApplyResources(Me.lockedColumn, "lockedColumn")
        Me.lockedColumn.Name = "lockedColumn"
        '
        'colorColumn
        '
        resources.ApplyResources(Me.colorColumn, "colorColumn")
        Me.colorColumn.Name = "colorColumn"
        Me.colorColumn.ReadOnly = True
        '
        'patternColumn
        '
        resources.ApplyResources(Me.patternColumn, "patternColumn")
        Me.patternColumn.Name = "patternColumn"
        Me.patternColumn.ReadOnly = True
        '
        'widthColumn
        '
        resources.ApplyResources(Me.widthColumn, "widthColumn")
        Me.widthColumn.Name = "widthColumn"
        Me.widthColumn.ReadOnly = True
        '
        'countColumn
        '
        resources.ApplyResources(Me.countColumn, "countColumn")
        Me.countColumn.Name = "countColumn"
        Me.countColumn.ReadOnly = True
        '
        'imagePage
        '
        Me.imagePage.Controls.Add(Me.cards)
        Me.imagePage.Controls.Add(Me.imageTools)
        resources.ApplyResources(Me.imagePage, "imagePage")
        Me.imagePage.Name = "imagePage"
        Me.imagePage.UseVisualStyleBackColor = True
        '
        'cards
        '
        resources.ApplyResources(Me.cards, "cards")
        Me.cards.Name = "cards"
        '
        'imageTools
        '
        Me.imageTools.Controls.Add(Me.previousPageButton)
        Me.imageTools.Controls.Add(Me.nextPageButton)
        Me.imageTools.Controls.Add(Me.renderImagesButton)
        resources.ApplyResources(Me.imageTools, "imageTools")
        Me.imageTools.Name = "imageTools"
        '
        'previousPageButton
        '
        resources.ApplyResources(Me.previousPageButton, "previousPageButton")
        Me.previousPageButton.Name = "previousPageButton"
        Me.previousPageButton.UseVisualStyleBackColor = True
        '
        'nextPageButton
        '
        resources.ApplyResources(Me.nextPageButton, "nextPageButton")
        Me.nextPageButton.Name = "nextPageButton"
        Me.nextPageButton.UseVisualStyleBackColor = True
        '
        'renderImagesButton
        '
        resources.ApplyResources(Me.renderImagesButton, "renderImagesButton")
        Me.renderImagesButton.Name = "renderImagesButton"
        Me.renderImagesButton.UseVisualStyleBackColor = True
        '
        'edit
        '
        Me.edit.Controls.Add(Me.selectedLayerLabel)
        Me.edit.Controls.Add(Me.nameBox)
        Me.edit.Controls.Add(Me.colorLabel)
        Me.edit.Controls.Add(Me.colors)
        Me.edit.Controls.Add(Me.patternLabel)
        Me.edit.Controls.Add(Me.patterns)
        Me.edit.Controls.Add(Me.widthLabel)
        Me.edit.Controls.Add(Me.widths)
        Me.edit.Controls.Add(Me.chooseColorButton)
        Me.edit.Controls.Add(Me.applyAttributesButton)
        Me.edit.Controls.Add(Me.hintLabel)
        resources.ApplyResources(Me.edit, "edit")
        Me.edit.Name = "edit"
        '
        'selectedLayerLabel
        '
        resources.ApplyResources(Me.selectedLayerLabel, "selectedLayerLabel")
        Me.selectedLayerLabel.Name = "selectedLayerLabel"
        '
        'nameBox
        '
        resources.ApplyResources(Me.nameBox, "nameBox")
        Me.nameBox.Name = "nameBox"
        '
        'colorLabel
        '
        resources.ApplyResources(Me.colorLabel, "colorLabel")
        Me.colorLabel.Name = "colorLabel"
        '
        'colors
        '
        Me.colors.DisplayMember = "Name"
        Me.colors.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.colors.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.colors.DropDownWidth = 280
        resources.ApplyResources(Me.colors, "colors")
        Me.colors.Name = "colors"
        '
        'patternLabel
        '
        resources.ApplyResources(Me.patternLabel, "patternLabel")
        Me.patternLabel.Name = "patternLabel"
        '
        'patterns
        '
        Me.patterns.DisplayMember = "Name"
        Me.patterns.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.patterns.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.patterns.DropDownWidth = 280
        resources.ApplyResources(Me.patterns, "patterns")
        Me.patterns.Name = "patterns"
        '
        'widthLabel
        '
        resources.ApplyResources(Me.widthLabel, "widthLabel")
        Me.widthLabel.Name = "widthLabel"
        '
        'widths
        '
        Me.widths.DisplayMember = "Name"
        Me.widths.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.widths.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.widths.DropDownWidth = 280
        resources.ApplyResources(Me.widths, "widths")
        Me.widths.Name = "widths"
        '
        'chooseColorButton
        '
        resources.ApplyResources(Me.chooseColorButton, "chooseColorButton")
        Me.chooseColorButton.Name = "chooseColorButton"
        Me.chooseColorButton.UseVisualStyleBackColor = True
        '
        'applyAttributesButton
        '
        resources.ApplyResources(Me.applyAttributesButton, "applyAttributesButton")
        Me.applyAttributesButton.Name = "applyAttributesButton"
        Me.applyAttributesButton.UseVisualStyleBackColor = True
        '
        'hintLabel
        '
        resources.ApplyResources(Me.hintLabel, "hintLabel")
        Me.hintLabel.Name = "hintLabel"
        '
        'bottomPanel
        '
        Me.bottomPanel.Controls.Add(Me.status)
        Me.bottomPanel.Controls.Add(Me.closeButton)
        resources.ApplyResources(Me.bottomPanel, "bottomPanel")
        Me.bottomPanel.Name = "bottomPanel"
        '
        'status
        '
        resources.ApplyResources(Me.status, "status")
        Me.status.Name = "status"
        '
        'closeButton
        '
        Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.OK
        resources.ApplyResources(Me.closeButton, "closeButton")
        Me.closeButton.Name = "closeButton"
        Me.closeButton.UseVisualStyleBackColor = True
        '
        'LayerManagerDialog
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.CancelButton = Me.closeButton
        resources.ApplyResources(Me, "$this")
        Me.Controls.Add(Me.mainLayout)
        Me.Name = "LayerManagerDialog"
        Me.mainLayout.ResumeLayout(False)
        Me.tools.ResumeLayout(False)
        Me.tools.PerformLayout()
        Me.tabs.ResumeLayout(False)
        Me.listPage.ResumeLayout(False)
        CType(Me.grid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.imagePage.ResumeLayout(False)
        Me.imageTools.ResumeLayout(False)
        Me.imageTools.PerformLayout()
        Me.edit.ResumeLayout(False)
        Me.edit.PerformLayout()
        Me.bottomPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents mainLayout As Windows.Forms.TableLayoutPanel
    Friend WithEvents tools As Windows.Forms.FlowLayoutPanel
    Friend WithEvents search As Windows.Forms.TextBox
    Friend WithEvents newButton As Windows.Forms.Button
    Friend WithEvents showAllButton As Windows.Forms.Button
    Friend WithEvents hideAllButton As Windows.Forms.Button
    Friend WithEvents showButton As Windows.Forms.Button
    Friend WithEvents hideButton As Windows.Forms.Button
    Friend WithEvents lockButton As Windows.Forms.Button
    Friend WithEvents unlockButton As Windows.Forms.Button
    Friend WithEvents currentButton As Windows.Forms.Button
    Friend WithEvents tabs As Windows.Forms.TabControl
    Friend WithEvents listPage As Windows.Forms.TabPage
    Friend WithEvents imagePage As Windows.Forms.TabPage
    Friend WithEvents grid As Windows.Forms.DataGridView
    Friend WithEvents currentColumn As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents nameColumn As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents visibleColumn As Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents lockedColumn As Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colorColumn As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents patternColumn As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents widthColumn As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents countColumn As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents imageTools As Windows.Forms.FlowLayoutPanel
    Friend WithEvents previousPageButton As Windows.Forms.Button
    Friend WithEvents nextPageButton As Windows.Forms.Button
    Friend WithEvents renderImagesButton As Windows.Forms.Button
    Friend WithEvents cards As Windows.Forms.FlowLayoutPanel
    Friend WithEvents edit As Windows.Forms.FlowLayoutPanel
    Friend WithEvents selectedLayerLabel As Windows.Forms.Label
    Friend WithEvents nameBox As Windows.Forms.TextBox
    Friend WithEvents colorLabel As Windows.Forms.Label
    Friend WithEvents colors As Windows.Forms.ComboBox
    Friend WithEvents patternLabel As Windows.Forms.Label
    Friend WithEvents patterns As Windows.Forms.ComboBox
    Friend WithEvents widthLabel As Windows.Forms.Label
    Friend WithEvents widths As Windows.Forms.ComboBox
    Friend WithEvents chooseColorButton As Windows.Forms.Button
    Friend WithEvents applyAttributesButton As Windows.Forms.Button
    Friend WithEvents hintLabel As Windows.Forms.Label
    Friend WithEvents bottomPanel As Windows.Forms.Panel
    Friend WithEvents status As Windows.Forms.Label
    Friend WithEvents closeButton As Windows.Forms.Button
End Class
