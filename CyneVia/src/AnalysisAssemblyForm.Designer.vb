Imports RalveLin

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AnalysisAssemblyForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(AnalysisAssemblyForm))
        MainSplit = New SplitContainer()
        Tabs = New TabControl()
        MaterialsPage = New TabPage()
        MaterialsGrid = New DataGridView()
        DataGridViewTextBoxColumn1 = New DataGridViewTextBoxColumn()
        DataGridViewComboBoxColumn1 = New DataGridViewComboBoxColumn()
        ContactsPage = New TabPage()
        ContactsGrid = New DataGridView()
        DataGridViewCheckBoxColumn1 = New DataGridViewCheckBoxColumn()
        DataGridViewTextBoxColumn2 = New DataGridViewTextBoxColumn()
        DataGridViewTextBoxColumn3 = New DataGridViewTextBoxColumn()
        InfoLabel = New Label()
        Preview = New AnalysisPreviewControl()
        Toolbar = New AnalysisViewToolbar()
        Footer = New FlowLayoutPanel()
        CloseButton = New Button()
        ApplyButton = New Button()
        CType(MainSplit, ComponentModel.ISupportInitialize).BeginInit()
        MainSplit.Panel1.SuspendLayout()
        MainSplit.Panel2.SuspendLayout()
        MainSplit.SuspendLayout()
        Tabs.SuspendLayout()
        MaterialsPage.SuspendLayout()
        CType(MaterialsGrid, ComponentModel.ISupportInitialize).BeginInit()
        ContactsPage.SuspendLayout()
        CType(ContactsGrid, ComponentModel.ISupportInitialize).BeginInit()
        Footer.SuspendLayout()
        SuspendLayout()
        ' 
        ' MainSplit
        ' 
        MainSplit.Dock = DockStyle.Fill
        MainSplit.Location = New Point(0, 0)
        MainSplit.Name = "MainSplit"
        ' 
        ' MainSplit.Panel1
        ' 
        MainSplit.Panel1.Controls.Add(Tabs)
        MainSplit.Panel1.Controls.Add(InfoLabel)
        MainSplit.Panel1MinSize = 360
        ' 
        ' MainSplit.Panel2
        ' 
        MainSplit.Panel2.Controls.Add(Preview)
        MainSplit.Panel2.Controls.Add(Toolbar)
        MainSplit.Panel2MinSize = 300
        MainSplit.Size = New Size(1080, 576)
        MainSplit.SplitterDistance = 430
        MainSplit.TabIndex = 0
        ' 
        ' Tabs
        ' 
        Tabs.Controls.Add(MaterialsPage)
        Tabs.Controls.Add(ContactsPage)
        Tabs.Dock = DockStyle.Fill
        Tabs.Location = New Point(0, 0)
        Tabs.Name = "Tabs"
        Tabs.SelectedIndex = 0
        Tabs.Size = New Size(430, 476)
        Tabs.TabIndex = 0
        ' 
        ' MaterialsPage
        ' 
        MaterialsPage.Controls.Add(MaterialsGrid)
        MaterialsPage.Location = New Point(4, 24)
        MaterialsPage.Name = "MaterialsPage"
        MaterialsPage.Size = New Size(422, 448)
        MaterialsPage.TabIndex = 0
        MaterialsPage.Text = resources.GetString("MaterialsPage.Text")
        ' 
        ' MaterialsGrid
        ' 
        MaterialsGrid.AllowUserToAddRows = False
        MaterialsGrid.AllowUserToDeleteRows = False
        MaterialsGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        MaterialsGrid.Columns.AddRange(New DataGridViewColumn() {DataGridViewTextBoxColumn1, DataGridViewComboBoxColumn1})
        MaterialsGrid.Dock = DockStyle.Fill
        MaterialsGrid.Location = New Point(0, 0)
        MaterialsGrid.MultiSelect = False
        MaterialsGrid.Name = "MaterialsGrid"
        MaterialsGrid.RowHeadersVisible = False
        MaterialsGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        MaterialsGrid.Size = New Size(422, 448)
        MaterialsGrid.TabIndex = 0
        ' 
        ' DataGridViewTextBoxColumn1
        ' 
        DataGridViewTextBoxColumn1.Name = "Body"
        DataGridViewTextBoxColumn1.HeaderText = UserInterface.DialogText.Get("ソリッド")
        DataGridViewTextBoxColumn1.ReadOnly = True
        ' 
        ' DataGridViewComboBoxColumn1
        ' 
        DataGridViewComboBoxColumn1.Name = "Material"
        DataGridViewComboBoxColumn1.HeaderText = UserInterface.DialogText.Get("材料")
        DataGridViewComboBoxColumn1.DisplayMember = "Name"
        DataGridViewComboBoxColumn1.ValueMember = "Id"
        ' 
        ' ContactsPage
        ' 
        ContactsPage.Controls.Add(ContactsGrid)
        ContactsPage.Location = New Point(4, 24)
        ContactsPage.Name = "ContactsPage"
        ContactsPage.Size = New Size(192, 72)
        ContactsPage.TabIndex = 1
        ContactsPage.Text = resources.GetString("ContactsPage.Text")
        ' 
        ' ContactsGrid
        ' 
        ContactsGrid.AllowUserToAddRows = False
        ContactsGrid.AllowUserToDeleteRows = False
        ContactsGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ContactsGrid.Columns.AddRange(New DataGridViewColumn() {DataGridViewCheckBoxColumn1, DataGridViewTextBoxColumn2, DataGridViewTextBoxColumn3})
        ContactsGrid.Dock = DockStyle.Fill
        ContactsGrid.Location = New Point(0, 0)
        ContactsGrid.MultiSelect = False
        ContactsGrid.Name = "ContactsGrid"
        ContactsGrid.RowHeadersVisible = False
        ContactsGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ContactsGrid.Size = New Size(192, 72)
        ContactsGrid.TabIndex = 0
        ' 
        ' DataGridViewCheckBoxColumn1
        ' 
        DataGridViewCheckBoxColumn1.Name = "Bonded"
        DataGridViewCheckBoxColumn1.HeaderText = UserInterface.DialogText.Get("完全接合")
        ' 
        ' DataGridViewTextBoxColumn2
        ' 
        DataGridViewTextBoxColumn2.Name = "Bodies"
        DataGridViewTextBoxColumn2.HeaderText = UserInterface.DialogText.Get("ソリッド")
        DataGridViewTextBoxColumn2.ReadOnly = True
        ' 
        ' DataGridViewTextBoxColumn3
        ' 
        DataGridViewTextBoxColumn3.Name = "Area"
        DataGridViewTextBoxColumn3.HeaderText = $"{UserInterface.DialogText.Get("面積")} (mm²)"
        DataGridViewTextBoxColumn3.ReadOnly = True
        ' 
        ' InfoLabel
        ' 
        InfoLabel.Dock = DockStyle.Bottom
        InfoLabel.Location = New Point(0, 476)
        InfoLabel.Name = "InfoLabel"
        InfoLabel.Padding = New Padding(6)
        InfoLabel.Size = New Size(430, 100)
        InfoLabel.TabIndex = 1
        InfoLabel.Text = resources.GetString("InfoLabel.Text")
        ' 
        ' Preview
        ' 
        Preview.BackColor = Color.FromArgb(CByte(20), CByte(30), CByte(49))
        Preview.Dock = DockStyle.Fill
        Preview.ForeColor = Color.White
        Preview.Location = New Point(0, 34)
        Preview.Name = "Preview"
        Preview.SelectThrough = False
        Preview.Size = New Size(646, 542)
        Preview.SourceHint = resources.GetString("Preview.SourceHint")
        Preview.SourceTitle = resources.GetString("Preview.SourceTitle")
        Preview.TabIndex = 0
        ' 
        ' Toolbar
        ' 
        Toolbar.Dock = DockStyle.Top
        Toolbar.Location = New Point(0, 0)
        Toolbar.Name = "Toolbar"
        Toolbar.Size = New Size(646, 34)
        Toolbar.TabIndex = 1
        ' 
        ' Footer
        ' 
        Footer.Controls.Add(CloseButton)
        Footer.Controls.Add(ApplyButton)
        Footer.Dock = DockStyle.Bottom
        Footer.FlowDirection = FlowDirection.RightToLeft
        Footer.Location = New Point(0, 576)
        Footer.Name = "Footer"
        Footer.Padding = New Padding(6)
        Footer.Size = New Size(1080, 44)
        Footer.TabIndex = 1
        ' 
        ' CloseButton
        ' 
        CloseButton.DialogResult = DialogResult.Cancel
        CloseButton.Location = New Point(965, 9)
        CloseButton.Name = "CloseButton"
        CloseButton.Size = New Size(100, 30)
        CloseButton.TabIndex = 0
        CloseButton.Text = resources.GetString("CloseButton.Text")
        ' 
        ' ApplyButton
        ' 
        ApplyButton.Location = New Point(859, 9)
        ApplyButton.Name = "ApplyButton"
        ApplyButton.Size = New Size(100, 30)
        ApplyButton.TabIndex = 1
        ApplyButton.Text = resources.GetString("ApplyButton.Text")
        ' 
        ' AnalysisAssemblyForm
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = CloseButton
        ClientSize = New Size(1080, 620)
        Controls.Add(MainSplit)
        Controls.Add(Footer)
        Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        MinimumSize = New Size(900, 560)
        Name = "AnalysisAssemblyForm"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = resources.GetString("$this.Text")
        MainSplit.Panel1.ResumeLayout(False)
        MainSplit.Panel2.ResumeLayout(False)
        CType(MainSplit, ComponentModel.ISupportInitialize).EndInit()
        MainSplit.ResumeLayout(False)
        Tabs.ResumeLayout(False)
        MaterialsPage.ResumeLayout(False)
        CType(MaterialsGrid, ComponentModel.ISupportInitialize).EndInit()
        ContactsPage.ResumeLayout(False)
        CType(ContactsGrid, ComponentModel.ISupportInitialize).EndInit()
        Footer.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents MainSplit As SplitContainer
    Friend WithEvents Tabs As TabControl
    Friend WithEvents MaterialsPage As TabPage
    Friend WithEvents ContactsPage As TabPage
    Friend WithEvents MaterialsGrid As DataGridView
    Friend WithEvents ContactsGrid As DataGridView
    Friend WithEvents Preview As AnalysisPreviewControl
    Friend WithEvents Toolbar As AnalysisViewToolbar
    Friend WithEvents InfoLabel As Label
    Friend WithEvents Footer As FlowLayoutPanel
    Friend WithEvents ApplyButton As Button
    Friend WithEvents CloseButton As Button
    Friend WithEvents DataGridViewTextBoxColumn1 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewComboBoxColumn1 As DataGridViewComboBoxColumn
    Friend WithEvents DataGridViewCheckBoxColumn1 As DataGridViewCheckBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As DataGridViewTextBoxColumn
End Class
