<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AnalysisBeamForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            components?.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AnalysisBeamForm))
        Me.RootLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.TopLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.InputsLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.MaterialCombo = New System.Windows.Forms.ComboBox()
        Me.SectionImportButton = New System.Windows.Forms.Button()
        Me.SectionPicture = New System.Windows.Forms.Panel()
        Me.AxisCombo = New System.Windows.Forms.ComboBox()
        Me.SectionGrid = New System.Windows.Forms.PropertyGrid()
        Me.AxisButtons = New System.Windows.Forms.FlowLayoutPanel()
        Me.AxisImportButton = New System.Windows.Forms.Button()
        Me.AxisPickButton = New System.Windows.Forms.Button()
        Me.InputNotes = New System.Windows.Forms.Label()
        Me.ViewLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.ViewToolbar = New CyneVia.AnalysisViewToolbar()
        Me.ResultTools = New System.Windows.Forms.FlowLayoutPanel()
        Me.ResultModeCombo = New System.Windows.Forms.ComboBox()
        Me.ImageButton = New System.Windows.Forms.Button()
        Me.PrintButton = New System.Windows.Forms.Button()
        Me.PlaceButton = New System.Windows.Forms.Button()
        Me.Preview = New CyneVia.AnalysisBeamPreviewControl()
        Me.ConditionTools = New System.Windows.Forms.FlowLayoutPanel()
        Me.KindCombo = New System.Windows.Forms.ComboBox()
        Me.AddButton = New System.Windows.Forms.Button()
        Me.PickButton = New System.Windows.Forms.Button()
        Me.CadPickButton = New System.Windows.Forms.Button()
        Me.EditButton = New System.Windows.Forms.Button()
        Me.DeleteButton = New System.Windows.Forms.Button()
        Me.ResultTabs = New System.Windows.Forms.TabControl()
        Me.ConditionsPage = New System.Windows.Forms.TabPage()
        Me.ConditionsGrid = New System.Windows.Forms.DataGridView()
        Me.ResultsPage = New System.Windows.Forms.TabPage()
        Me.ResultsGrid = New System.Windows.Forms.DataGridView()
        Me.ActionTools = New System.Windows.Forms.FlowLayoutPanel()
        Me.RunButton = New System.Windows.Forms.Button()
        Me.CancelWorkButton = New System.Windows.Forms.Button()
        Me.SaveButton = New System.Windows.Forms.Button()
        Me.ExportButton = New System.Windows.Forms.Button()
        Me.TimeoutLabel = New System.Windows.Forms.Label()
        Me.TimeoutInput = New System.Windows.Forms.NumericUpDown()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.RootLayout.SuspendLayout()
        Me.TopLayout.SuspendLayout()
        Me.InputsLayout.SuspendLayout()
        Me.AxisButtons.SuspendLayout()
        Me.ViewLayout.SuspendLayout()
        Me.ResultTools.SuspendLayout()
        Me.ConditionTools.SuspendLayout()
        Me.ResultTabs.SuspendLayout()
        Me.ConditionsPage.SuspendLayout()
        CType(Me.ConditionsGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ResultsPage.SuspendLayout()
        CType(Me.ResultsGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ActionTools.SuspendLayout()
        CType(Me.TimeoutInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'RootLayout
        '
        resources.ApplyResources(Me.RootLayout, "RootLayout")
        Me.RootLayout.Controls.Add(Me.TopLayout, 0, 0)
        Me.RootLayout.Controls.Add(Me.ConditionTools, 0, 1)
        Me.RootLayout.Controls.Add(Me.ResultTabs, 0, 2)
        Me.RootLayout.Controls.Add(Me.ActionTools, 0, 3)
        Me.RootLayout.Controls.Add(Me.StatusLabel, 0, 4)
        Me.RootLayout.Name = "RootLayout"
        '
        'TopLayout
        '
        resources.ApplyResources(Me.TopLayout, "TopLayout")
        Me.TopLayout.Controls.Add(Me.InputsLayout, 0, 0)
        Me.TopLayout.Controls.Add(Me.ViewLayout, 1, 0)
        Me.TopLayout.Name = "TopLayout"
        '
        'InputsLayout
        '
        resources.ApplyResources(Me.InputsLayout, "InputsLayout")
        Me.InputsLayout.Controls.Add(Me.MaterialCombo, 0, 0)
        Me.InputsLayout.Controls.Add(Me.SectionImportButton, 0, 1)
        Me.InputsLayout.Controls.Add(Me.SectionPicture, 0, 2)
        Me.InputsLayout.Controls.Add(Me.AxisCombo, 0, 3)
        Me.InputsLayout.Controls.Add(Me.SectionGrid, 0, 4)
        Me.InputsLayout.Controls.Add(Me.AxisButtons, 0, 5)
        Me.InputsLayout.Controls.Add(Me.InputNotes, 0, 6)
        Me.InputsLayout.Name = "InputsLayout"
        '
        'MaterialCombo
        '
        resources.ApplyResources(Me.MaterialCombo, "MaterialCombo")
        Me.MaterialCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.MaterialCombo.Name = "MaterialCombo"
        '
        'SectionImportButton
        '
        resources.ApplyResources(Me.SectionImportButton, "SectionImportButton")
        Me.SectionImportButton.Name = "SectionImportButton"
        '
        'SectionPicture
        '
        Me.SectionPicture.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.SectionPicture, "SectionPicture")
        Me.SectionPicture.Name = "SectionPicture"
        '
        'AxisCombo
        '
        resources.ApplyResources(Me.AxisCombo, "AxisCombo")
        Me.AxisCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.AxisCombo.Items.AddRange(New Object() {resources.GetString("AxisCombo.Items"), resources.GetString("AxisCombo.Items1")})
        Me.AxisCombo.Name = "AxisCombo"
        '
        'SectionGrid
        '
        resources.ApplyResources(Me.SectionGrid, "SectionGrid")
        Me.SectionGrid.Name = "SectionGrid"
        Me.SectionGrid.PropertySort = System.Windows.Forms.PropertySort.NoSort
        Me.SectionGrid.ToolbarVisible = False
        '
        'AxisButtons
        '
        Me.AxisButtons.Controls.Add(Me.AxisImportButton)
        Me.AxisButtons.Controls.Add(Me.AxisPickButton)
        resources.ApplyResources(Me.AxisButtons, "AxisButtons")
        Me.AxisButtons.Name = "AxisButtons"
        '
        'AxisImportButton
        '
        resources.ApplyResources(Me.AxisImportButton, "AxisImportButton")
        Me.AxisImportButton.Name = "AxisImportButton"
        '
        'AxisPickButton
        '
        resources.ApplyResources(Me.AxisPickButton, "AxisPickButton")
        Me.AxisPickButton.Name = "AxisPickButton"
        '
        'InputNotes
        '
        resources.ApplyResources(Me.InputNotes, "InputNotes")
        Me.InputNotes.Name = "InputNotes"
        '
        'ViewLayout
        '
        resources.ApplyResources(Me.ViewLayout, "ViewLayout")
        Me.ViewLayout.Controls.Add(Me.ViewToolbar, 0, 0)
        Me.ViewLayout.Controls.Add(Me.ResultTools, 0, 1)
        Me.ViewLayout.Controls.Add(Me.Preview, 0, 2)
        Me.ViewLayout.Name = "ViewLayout"
        '
        'ViewToolbar
        '
        resources.ApplyResources(Me.ViewToolbar, "ViewToolbar")
        Me.ViewToolbar.Name = "ViewToolbar"
        '
        'ResultTools
        '
        Me.ResultTools.Controls.Add(Me.ResultModeCombo)
        Me.ResultTools.Controls.Add(Me.ImageButton)
        Me.ResultTools.Controls.Add(Me.PrintButton)
        Me.ResultTools.Controls.Add(Me.PlaceButton)
        resources.ApplyResources(Me.ResultTools, "ResultTools")
        Me.ResultTools.Name = "ResultTools"
        '
        'ResultModeCombo
        '
        Me.ResultModeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ResultModeCombo.Items.AddRange(New Object() {resources.GetString("ResultModeCombo.Items"), resources.GetString("ResultModeCombo.Items1"), resources.GetString("ResultModeCombo.Items2"), resources.GetString("ResultModeCombo.Items3"), resources.GetString("ResultModeCombo.Items4")})
        resources.ApplyResources(Me.ResultModeCombo, "ResultModeCombo")
        Me.ResultModeCombo.Name = "ResultModeCombo"
        '
        'ImageButton
        '
        resources.ApplyResources(Me.ImageButton, "ImageButton")
        Me.ImageButton.Name = "ImageButton"
        '
        'PrintButton
        '
        resources.ApplyResources(Me.PrintButton, "PrintButton")
        Me.PrintButton.Name = "PrintButton"
        '
        'PlaceButton
        '
        resources.ApplyResources(Me.PlaceButton, "PlaceButton")
        Me.PlaceButton.Name = "PlaceButton"
        '
        'Preview
        '
        Me.Preview.BackColor = System.Drawing.Color.FromArgb(CType(CType(20, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(47, Byte), Integer))
        resources.ApplyResources(Me.Preview, "Preview")
        Me.Preview.ForeColor = System.Drawing.Color.White
        Me.Preview.Name = "Preview"
        Me.Preview.PickCount = 0
        Me.Preview.SelectedCondition = -1
        '
        'ConditionTools
        '
        Me.ConditionTools.Controls.Add(Me.KindCombo)
        Me.ConditionTools.Controls.Add(Me.AddButton)
        Me.ConditionTools.Controls.Add(Me.PickButton)
        Me.ConditionTools.Controls.Add(Me.CadPickButton)
        Me.ConditionTools.Controls.Add(Me.EditButton)
        Me.ConditionTools.Controls.Add(Me.DeleteButton)
        resources.ApplyResources(Me.ConditionTools, "ConditionTools")
        Me.ConditionTools.Name = "ConditionTools"
        '
        'KindCombo
        '
        Me.KindCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.KindCombo.Items.AddRange(New Object() {resources.GetString("KindCombo.Items"), resources.GetString("KindCombo.Items1"), resources.GetString("KindCombo.Items2"), resources.GetString("KindCombo.Items3"), resources.GetString("KindCombo.Items4"), resources.GetString("KindCombo.Items5"), resources.GetString("KindCombo.Items6"), resources.GetString("KindCombo.Items7")})
        resources.ApplyResources(Me.KindCombo, "KindCombo")
        Me.KindCombo.Name = "KindCombo"
        '
        'AddButton
        '
        resources.ApplyResources(Me.AddButton, "AddButton")
        Me.AddButton.Name = "AddButton"
        '
        'PickButton
        '
        resources.ApplyResources(Me.PickButton, "PickButton")
        Me.PickButton.Name = "PickButton"
        '
        'CadPickButton
        '
        resources.ApplyResources(Me.CadPickButton, "CadPickButton")
        Me.CadPickButton.Name = "CadPickButton"
        '
        'EditButton
        '
        resources.ApplyResources(Me.EditButton, "EditButton")
        Me.EditButton.Name = "EditButton"
        '
        'DeleteButton
        '
        resources.ApplyResources(Me.DeleteButton, "DeleteButton")
        Me.DeleteButton.Name = "DeleteButton"
        '
        'ResultTabs
        '
        Me.ResultTabs.Controls.Add(Me.ConditionsPage)
        Me.ResultTabs.Controls.Add(Me.ResultsPage)
        resources.ApplyResources(Me.ResultTabs, "ResultTabs")
        Me.ResultTabs.Name = "ResultTabs"
        Me.ResultTabs.SelectedIndex = 0
        '
        'ConditionsPage
        '
        Me.ConditionsPage.Controls.Add(Me.ConditionsGrid)
        resources.ApplyResources(Me.ConditionsPage, "ConditionsPage")
        Me.ConditionsPage.Name = "ConditionsPage"
        '
        'ConditionsGrid
        '
        Me.ConditionsGrid.AllowUserToAddRows = False
        Me.ConditionsGrid.AllowUserToDeleteRows = False
        Me.ConditionsGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.ConditionsGrid.BackgroundColor = System.Drawing.Color.White
        resources.ApplyResources(Me.ConditionsGrid, "ConditionsGrid")
        Me.ConditionsGrid.MultiSelect = False
        Me.ConditionsGrid.Name = "ConditionsGrid"
        Me.ConditionsGrid.ReadOnly = True
        Me.ConditionsGrid.RowHeadersVisible = False
        Me.ConditionsGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        '
        'ResultsPage
        '
        Me.ResultsPage.Controls.Add(Me.ResultsGrid)
        resources.ApplyResources(Me.ResultsPage, "ResultsPage")
        Me.ResultsPage.Name = "ResultsPage"
        '
        'ResultsGrid
        '
        Me.ResultsGrid.AllowUserToAddRows = False
        Me.ResultsGrid.AllowUserToDeleteRows = False
        Me.ResultsGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.ResultsGrid.BackgroundColor = System.Drawing.Color.White
        resources.ApplyResources(Me.ResultsGrid, "ResultsGrid")
        Me.ResultsGrid.Name = "ResultsGrid"
        Me.ResultsGrid.ReadOnly = True
        Me.ResultsGrid.RowHeadersVisible = False
        '
        'ActionTools
        '
        Me.ActionTools.Controls.Add(Me.RunButton)
        Me.ActionTools.Controls.Add(Me.CancelWorkButton)
        Me.ActionTools.Controls.Add(Me.SaveButton)
        Me.ActionTools.Controls.Add(Me.ExportButton)
        Me.ActionTools.Controls.Add(Me.TimeoutLabel)
        Me.ActionTools.Controls.Add(Me.TimeoutInput)
        resources.ApplyResources(Me.ActionTools, "ActionTools")
        Me.ActionTools.Name = "ActionTools"
        '
        'RunButton
        '
        resources.ApplyResources(Me.RunButton, "RunButton")
        Me.RunButton.Name = "RunButton"
        '
        'CancelWorkButton
        '
        resources.ApplyResources(Me.CancelWorkButton, "CancelWorkButton")
        Me.CancelWorkButton.Name = "CancelWorkButton"
        '
        'SaveButton
        '
        resources.ApplyResources(Me.SaveButton, "SaveButton")
        Me.SaveButton.Name = "SaveButton"
        '
        'ExportButton
        '
        resources.ApplyResources(Me.ExportButton, "ExportButton")
        Me.ExportButton.Name = "ExportButton"
        '
        'TimeoutLabel
        '
        resources.ApplyResources(Me.TimeoutLabel, "TimeoutLabel")
        Me.TimeoutLabel.Name = "TimeoutLabel"
        '
        'TimeoutInput
        '
        resources.ApplyResources(Me.TimeoutInput, "TimeoutInput")
        Me.TimeoutInput.Maximum = New Decimal(New Integer() {3600, 0, 0, 0})
        Me.TimeoutInput.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.TimeoutInput.Name = "TimeoutInput"
        Me.TimeoutInput.Value = New Decimal(New Integer() {300, 0, 0, 0})
        '
        'StatusLabel
        '
        resources.ApplyResources(Me.StatusLabel, "StatusLabel")
        Me.StatusLabel.Name = "StatusLabel"
        '
        'AnalysisBeamForm
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "AnalysisBeamForm"
        Me.RootLayout.ResumeLayout(False)
        Me.TopLayout.ResumeLayout(False)
        Me.InputsLayout.ResumeLayout(False)
        Me.AxisButtons.ResumeLayout(False)
        Me.ViewLayout.ResumeLayout(False)
        Me.ResultTools.ResumeLayout(False)
        Me.ConditionTools.ResumeLayout(False)
        Me.ResultTabs.ResumeLayout(False)
        Me.ConditionsPage.ResumeLayout(False)
        CType(Me.ConditionsGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResultsPage.ResumeLayout(False)
        CType(Me.ResultsGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ActionTools.ResumeLayout(False)
        Me.ActionTools.PerformLayout()
        CType(Me.TimeoutInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RootLayout As TableLayoutPanel
    Friend WithEvents TopLayout As TableLayoutPanel
    Friend WithEvents InputsLayout As TableLayoutPanel
    Friend WithEvents ViewLayout As TableLayoutPanel
    Friend WithEvents MaterialCombo As ComboBox
    Friend WithEvents SectionImportButton As Button
    Friend WithEvents SectionPicture As Panel
    Friend WithEvents AxisCombo As ComboBox
    Friend WithEvents SectionGrid As PropertyGrid
    Friend WithEvents InputNotes As Label
    Friend WithEvents AxisButtons As FlowLayoutPanel
    Friend WithEvents AxisImportButton As Button
    Friend WithEvents AxisPickButton As Button
    Friend WithEvents ViewToolbar As AnalysisViewToolbar
    Friend WithEvents ResultTools As FlowLayoutPanel
    Friend WithEvents ResultModeCombo As ComboBox
    Friend WithEvents ImageButton As Button
    Friend WithEvents PrintButton As Button
    Friend WithEvents PlaceButton As Button
    Friend WithEvents Preview As AnalysisBeamPreviewControl
    Friend WithEvents ConditionTools As FlowLayoutPanel
    Friend WithEvents KindCombo As ComboBox
    Friend WithEvents AddButton As Button
    Friend WithEvents PickButton As Button
    Friend WithEvents CadPickButton As Button
    Friend WithEvents EditButton As Button
    Friend WithEvents DeleteButton As Button
    Friend WithEvents ResultTabs As TabControl
    Friend WithEvents ConditionsPage As TabPage
    Friend WithEvents ResultsPage As TabPage
    Friend WithEvents ConditionsGrid As DataGridView
    Friend WithEvents ResultsGrid As DataGridView
    Friend WithEvents ActionTools As FlowLayoutPanel
    Friend WithEvents RunButton As Button
    Friend WithEvents CancelWorkButton As Button
    Friend WithEvents SaveButton As Button
    Friend WithEvents ExportButton As Button
    Friend WithEvents TimeoutLabel As Label
    Friend WithEvents TimeoutInput As NumericUpDown
    Friend WithEvents StatusLabel As Label
End Class
