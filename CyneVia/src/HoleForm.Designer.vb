<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class HoleForm
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(HoleForm))
        Me.components = New System.ComponentModel.Container()
        Me.Tabs = New System.Windows.Forms.TabControl()
        Me.ShapePage = New System.Windows.Forms.TabPage()
        Me.PlacementPage = New System.Windows.Forms.TabPage()
        Me.ThreadPage = New System.Windows.Forms.TabPage()
        Me.ThreadDepthPage = New System.Windows.Forms.TabPage()
        Me.ThreadDepthSummary = New System.Windows.Forms.Label()
        Me.ThreadDepthModeLabel = New System.Windows.Forms.Label()
        Me.ThreadDepthModeCombo = New System.Windows.Forms.ComboBox()
        Me.ThreadDepthResetButton = New System.Windows.Forms.Button()
        Me.ThreadRunoutCheck = New System.Windows.Forms.CheckBox()
        Me.ThreadRunoutLabel = New System.Windows.Forms.Label()
        Me.ThreadRunoutInput = New System.Windows.Forms.NumericUpDown()
        Me.ThreadRunoutResetButton = New System.Windows.Forms.Button()
        Me.ThreadAllowanceLabel = New System.Windows.Forms.Label()
        Me.ThreadAllowanceInput = New System.Windows.Forms.NumericUpDown()
        Me.ThreadAllowanceResetButton = New System.Windows.Forms.Button()
        Me.ThreadToolTipLabel = New System.Windows.Forms.Label()
        Me.ThreadToolTipInput = New System.Windows.Forms.NumericUpDown()
        Me.ThreadBoreDepthLabel = New System.Windows.Forms.Label()
        Me.ThreadBoreDepthInput = New System.Windows.Forms.NumericUpDown()
        Me.ThreadBoreDepthResetButton = New System.Windows.Forms.Button()
        Me.ThreadDepthResultLabel = New System.Windows.Forms.Label()
        Me.ThreadDepthNoteLabel = New System.Windows.Forms.Label()
        Me.ThreadEnabledCheck = New System.Windows.Forms.CheckBox()
        Me.ThreadSizeLabel = New System.Windows.Forms.Label()
        Me.ThreadSizeCombo = New System.Windows.Forms.ComboBox()
        Me.ThreadPitchLabel = New System.Windows.Forms.Label()
        Me.ThreadPitchCombo = New System.Windows.Forms.ComboBox()
        Me.ThreadDiametersLabel = New System.Windows.Forms.Label()
        Me.ThreadUseBasicButton = New System.Windows.Forms.Button()
        Me.ThreadFullCheck = New System.Windows.Forms.CheckBox()
        Me.ThreadDepthLabel = New System.Windows.Forms.Label()
        Me.ThreadDepthInput = New System.Windows.Forms.NumericUpDown()
        Me.ThreadOffsetLabel = New System.Windows.Forms.Label()
        Me.ThreadOffsetInput = New System.Windows.Forms.NumericUpDown()
        Me.ThreadHandLabel = New System.Windows.Forms.Label()
        Me.ThreadHandCombo = New System.Windows.Forms.ComboBox()
        Me.ThreadClassLabel = New System.Windows.Forms.Label()
        Me.ThreadClassText = New System.Windows.Forms.TextBox()
        Me.ThreadModelCheck = New System.Windows.Forms.CheckBox()
        Me.ThreadDrawingCheck = New System.Windows.Forms.CheckBox()
        Me.ThreadNoteLabel = New System.Windows.Forms.Label()
        Me.PositionsLabel = New System.Windows.Forms.Label()
        Me.PositionsList = New System.Windows.Forms.ListBox()
        Me.RemoveButton = New System.Windows.Forms.Button()
        Me.ClearButton = New System.Windows.Forms.Button()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.ApplyButton = New System.Windows.Forms.Button()
        Me.CreateButton = New System.Windows.Forms.Button()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.KindLabel = New System.Windows.Forms.Label()
        Me.KindCombo = New System.Windows.Forms.ComboBox()
        Me.PresetLabel = New System.Windows.Forms.Label()
        Me.PresetCombo = New System.Windows.Forms.ComboBox()
        Me.DiameterLabel = New System.Windows.Forms.Label()
        Me.DiameterInput = New System.Windows.Forms.NumericUpDown()
        Me.EndLabel = New System.Windows.Forms.Label()
        Me.EndCombo = New System.Windows.Forms.ComboBox()
        Me.DepthLabel = New System.Windows.Forms.Label()
        Me.DepthInput = New System.Windows.Forms.NumericUpDown()
        Me.BottomLabel = New System.Windows.Forms.Label()
        Me.BottomCombo = New System.Windows.Forms.ComboBox()
        Me.TipLabel = New System.Windows.Forms.Label()
        Me.TipInput = New System.Windows.Forms.NumericUpDown()
        Me.EntryLabel = New System.Windows.Forms.Label()
        Me.EntryCombo = New System.Windows.Forms.ComboBox()
        Me.EntryDiameterLabel = New System.Windows.Forms.Label()
        Me.EntryDiameterInput = New System.Windows.Forms.NumericUpDown()
        Me.EntryDepthLabel = New System.Windows.Forms.Label()
        Me.EntryDepthInput = New System.Windows.Forms.NumericUpDown()
        Me.EntryAngleLabel = New System.Windows.Forms.Label()
        Me.EntryAngleInput = New System.Windows.Forms.NumericUpDown()
        Me.DesignationLabel = New System.Windows.Forms.Label()
        Me.DesignationText = New System.Windows.Forms.TextBox()
        Me.TipNoteLabel = New System.Windows.Forms.Label()
        Me.ModeLabel = New System.Windows.Forms.Label()
        Me.ModeCombo = New System.Windows.Forms.ComboBox()
        Me.PlacementNoteLabel = New System.Windows.Forms.Label()
        Me.CircleCountLabel = New System.Windows.Forms.Label()
        Me.CircleCountInput = New System.Windows.Forms.NumericUpDown()
        Me.PcdLabel = New System.Windows.Forms.Label()
        Me.PcdInput = New System.Windows.Forms.NumericUpDown()
        Me.SweepLabel = New System.Windows.Forms.Label()
        Me.SweepInput = New System.Windows.Forms.NumericUpDown()
        Me.CountXLabel = New System.Windows.Forms.Label()
        Me.CountXInput = New System.Windows.Forms.NumericUpDown()
        Me.CountYLabel = New System.Windows.Forms.Label()
        Me.CountYInput = New System.Windows.Forms.NumericUpDown()
        Me.PitchXLabel = New System.Windows.Forms.Label()
        Me.PitchXInput = New System.Windows.Forms.NumericUpDown()
        Me.PitchYLabel = New System.Windows.Forms.Label()
        Me.PitchYInput = New System.Windows.Forms.NumericUpDown()
        Me.AngleLabel = New System.Windows.Forms.Label()
        Me.AngleInput = New System.Windows.Forms.NumericUpDown()
        Me.AxisNoteLabel = New System.Windows.Forms.Label()
        Me.Tabs.SuspendLayout()
        Me.ShapePage.SuspendLayout()
        Me.PlacementPage.SuspendLayout()
        CType(Me.DiameterInput, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DepthInput, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TipInput, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.EntryDiameterInput, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.EntryDepthInput, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.EntryAngleInput, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CircleCountInput, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PcdInput, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SweepInput, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CountXInput, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CountYInput, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PitchXInput, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PitchYInput, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AngleInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Tabs
        '
        Me.Tabs.Name = "Tabs"
        Me.Tabs.Location = New System.Drawing.Point(12, 12)
        Me.Tabs.Size = New System.Drawing.Size(422, 366)
        Me.Tabs.TabIndex = 0
        '
        'ShapePage
        '
        Me.ShapePage.Name = "ShapePage"
        Me.ShapePage.Location = New System.Drawing.Point(0, 0)
        Me.ShapePage.Size = New System.Drawing.Size(414, 338)
        Me.ShapePage.TabIndex = 1
        Me.ShapePage.Text = resources.GetString("ShapePage.Text")
        Me.ShapePage.AutoScroll = True
        Me.ShapePage.UseVisualStyleBackColor = True
        '
        'PlacementPage
        '
        Me.PlacementPage.Name = "PlacementPage"
        Me.PlacementPage.Location = New System.Drawing.Point(0, 0)
        Me.PlacementPage.Size = New System.Drawing.Size(414, 338)
        Me.PlacementPage.TabIndex = 2
        Me.PlacementPage.Text = resources.GetString("PlacementPage.Text")
        Me.PlacementPage.AutoScroll = True
        Me.PlacementPage.UseVisualStyleBackColor = True
        '
        'PositionsLabel
        '
        Me.PositionsLabel.Name = "PositionsLabel"
        Me.PositionsLabel.Location = New System.Drawing.Point(12, 389)
        Me.PositionsLabel.Size = New System.Drawing.Size(265, 23)
        Me.PositionsLabel.TabIndex = 3
        Me.PositionsLabel.Text = resources.GetString("PositionsLabel.Text")
        '
        'PositionsList
        '
        Me.PositionsList.Name = "PositionsList"
        Me.PositionsList.Location = New System.Drawing.Point(12, 416)
        Me.PositionsList.Size = New System.Drawing.Size(422, 123)
        Me.PositionsList.TabIndex = 4
        '
        'RemoveButton
        '
        Me.RemoveButton.Name = "RemoveButton"
        Me.RemoveButton.Location = New System.Drawing.Point(184, 550)
        Me.RemoveButton.Size = New System.Drawing.Size(128, 30)
        Me.RemoveButton.TabIndex = 5
        Me.RemoveButton.Text = resources.GetString("RemoveButton.Text")
        '
        'ClearButton
        '
        Me.ClearButton.Name = "ClearButton"
        Me.ClearButton.Location = New System.Drawing.Point(318, 550)
        Me.ClearButton.Size = New System.Drawing.Size(116, 30)
        Me.ClearButton.TabIndex = 6
        Me.ClearButton.Text = resources.GetString("ClearButton.Text")
        '
        'StatusLabel
        '
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Location = New System.Drawing.Point(12, 593)
        Me.StatusLabel.Size = New System.Drawing.Size(422, 64)
        Me.StatusLabel.TabIndex = 7
        Me.StatusLabel.Text = resources.GetString("StatusLabel.Text")
        '
        'ApplyButton
        '
        Me.ApplyButton.Name = "ApplyButton"
        Me.ApplyButton.Location = New System.Drawing.Point(12, 672)
        Me.ApplyButton.Size = New System.Drawing.Size(152, 36)
        Me.ApplyButton.TabIndex = 8
        Me.ApplyButton.Text = resources.GetString("ApplyButton.Text")
        '
        'CreateButton
        '
        Me.CreateButton.Name = "CreateButton"
        Me.CreateButton.Location = New System.Drawing.Point(170, 672)
        Me.CreateButton.Size = New System.Drawing.Size(144, 36)
        Me.CreateButton.TabIndex = 9
        Me.CreateButton.Text = resources.GetString("CreateButton.Text")
        '
        'CloseButton
        '
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Location = New System.Drawing.Point(320, 672)
        Me.CloseButton.Size = New System.Drawing.Size(114, 36)
        Me.CloseButton.TabIndex = 10
        Me.CloseButton.Text = resources.GetString("CloseButton.Text")
        '
        'KindLabel
        '
        Me.KindLabel.Name = "KindLabel"
        Me.KindLabel.Location = New System.Drawing.Point(14, 18)
        Me.KindLabel.Size = New System.Drawing.Size(145, 23)
        Me.KindLabel.TabIndex = 11
        Me.KindLabel.Text = resources.GetString("KindLabel.Text")
        '
        'KindCombo
        '
        Me.KindCombo.Name = "KindCombo"
        Me.KindCombo.Location = New System.Drawing.Point(168, 14)
        Me.KindCombo.Size = New System.Drawing.Size(220, 25)
        Me.KindCombo.TabIndex = 12
        Me.KindCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'PresetLabel
        '
        Me.PresetLabel.Name = "PresetLabel"
        Me.PresetLabel.Location = New System.Drawing.Point(14, 49)
        Me.PresetLabel.Size = New System.Drawing.Size(145, 23)
        Me.PresetLabel.TabIndex = 13
        Me.PresetLabel.Text = resources.GetString("PresetLabel.Text")
        '
        'PresetCombo
        '
        Me.PresetCombo.Name = "PresetCombo"
        Me.PresetCombo.Location = New System.Drawing.Point(168, 45)
        Me.PresetCombo.Size = New System.Drawing.Size(220, 25)
        Me.PresetCombo.TabIndex = 14
        Me.PresetCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.PresetCombo.DropDownWidth = 280
        '
        'DiameterLabel
        '
        Me.DiameterLabel.Name = "DiameterLabel"
        Me.DiameterLabel.Location = New System.Drawing.Point(14, 80)
        Me.DiameterLabel.Size = New System.Drawing.Size(150, 23)
        Me.DiameterLabel.TabIndex = 15
        Me.DiameterLabel.Text = resources.GetString("DiameterLabel.Text")
        '
        'DiameterInput
        '
        Me.DiameterInput.Name = "DiameterInput"
        Me.DiameterInput.Location = New System.Drawing.Point(168, 76)
        Me.DiameterInput.Size = New System.Drawing.Size(150, 25)
        Me.DiameterInput.TabIndex = 16
        Me.DiameterInput.DecimalPlaces = 3
        Me.DiameterInput.Minimum = 0.001D
        Me.DiameterInput.Maximum = 100000D
        Me.DiameterInput.Value = 6D
        Me.DiameterInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'EndLabel
        '
        Me.EndLabel.Name = "EndLabel"
        Me.EndLabel.Location = New System.Drawing.Point(14, 111)
        Me.EndLabel.Size = New System.Drawing.Size(145, 23)
        Me.EndLabel.TabIndex = 17
        Me.EndLabel.Text = resources.GetString("EndLabel.Text")
        '
        'EndCombo
        '
        Me.EndCombo.Name = "EndCombo"
        Me.EndCombo.Location = New System.Drawing.Point(168, 107)
        Me.EndCombo.Size = New System.Drawing.Size(220, 25)
        Me.EndCombo.TabIndex = 18
        Me.EndCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'DepthLabel
        '
        Me.DepthLabel.Name = "DepthLabel"
        Me.DepthLabel.Location = New System.Drawing.Point(14, 142)
        Me.DepthLabel.Size = New System.Drawing.Size(150, 23)
        Me.DepthLabel.TabIndex = 19
        Me.DepthLabel.Text = resources.GetString("DepthLabel.Text")
        '
        'DepthInput
        '
        Me.DepthInput.Name = "DepthInput"
        Me.DepthInput.Location = New System.Drawing.Point(168, 138)
        Me.DepthInput.Size = New System.Drawing.Size(150, 25)
        Me.DepthInput.TabIndex = 20
        Me.DepthInput.DecimalPlaces = 3
        Me.DepthInput.Minimum = 0.001D
        Me.DepthInput.Maximum = 100000D
        Me.DepthInput.Value = 10D
        Me.DepthInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'BottomLabel
        '
        Me.BottomLabel.Name = "BottomLabel"
        Me.BottomLabel.Location = New System.Drawing.Point(14, 173)
        Me.BottomLabel.Size = New System.Drawing.Size(145, 23)
        Me.BottomLabel.TabIndex = 21
        Me.BottomLabel.Text = resources.GetString("BottomLabel.Text")
        '
        'BottomCombo
        '
        Me.BottomCombo.Name = "BottomCombo"
        Me.BottomCombo.Location = New System.Drawing.Point(168, 169)
        Me.BottomCombo.Size = New System.Drawing.Size(220, 25)
        Me.BottomCombo.TabIndex = 22
        Me.BottomCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'TipLabel
        '
        Me.TipLabel.Name = "TipLabel"
        Me.TipLabel.Location = New System.Drawing.Point(14, 204)
        Me.TipLabel.Size = New System.Drawing.Size(145, 23)
        Me.TipLabel.TabIndex = 23
        Me.TipLabel.Text = resources.GetString("TipLabel.Text")
        '
        'TipInput
        '
        Me.TipInput.Name = "TipInput"
        Me.TipInput.Location = New System.Drawing.Point(168, 200)
        Me.TipInput.Size = New System.Drawing.Size(150, 25)
        Me.TipInput.TabIndex = 24
        Me.TipInput.DecimalPlaces = 1
        Me.TipInput.Minimum = 1D
        Me.TipInput.Maximum = 179D
        Me.TipInput.Value = 118D
        Me.TipInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'EntryLabel
        '
        Me.EntryLabel.Name = "EntryLabel"
        Me.EntryLabel.Location = New System.Drawing.Point(14, 235)
        Me.EntryLabel.Size = New System.Drawing.Size(145, 23)
        Me.EntryLabel.TabIndex = 25
        Me.EntryLabel.Text = resources.GetString("EntryLabel.Text")
        '
        'EntryCombo
        '
        Me.EntryCombo.Name = "EntryCombo"
        Me.EntryCombo.Location = New System.Drawing.Point(168, 231)
        Me.EntryCombo.Size = New System.Drawing.Size(220, 25)
        Me.EntryCombo.TabIndex = 26
        Me.EntryCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'EntryDiameterLabel
        '
        Me.EntryDiameterLabel.Name = "EntryDiameterLabel"
        Me.EntryDiameterLabel.Location = New System.Drawing.Point(14, 266)
        Me.EntryDiameterLabel.Size = New System.Drawing.Size(145, 23)
        Me.EntryDiameterLabel.TabIndex = 27
        Me.EntryDiameterLabel.Text = resources.GetString("EntryDiameterLabel.Text")
        '
        'EntryDiameterInput
        '
        Me.EntryDiameterInput.Name = "EntryDiameterInput"
        Me.EntryDiameterInput.Location = New System.Drawing.Point(168, 262)
        Me.EntryDiameterInput.Size = New System.Drawing.Size(150, 25)
        Me.EntryDiameterInput.TabIndex = 28
        Me.EntryDiameterInput.DecimalPlaces = 3
        Me.EntryDiameterInput.Minimum = 0.001D
        Me.EntryDiameterInput.Maximum = 100000D
        Me.EntryDiameterInput.Value = 11D
        Me.EntryDiameterInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'EntryDepthLabel
        '
        Me.EntryDepthLabel.Name = "EntryDepthLabel"
        Me.EntryDepthLabel.Location = New System.Drawing.Point(14, 297)
        Me.EntryDepthLabel.Size = New System.Drawing.Size(150, 23)
        Me.EntryDepthLabel.TabIndex = 29
        Me.EntryDepthLabel.Text = resources.GetString("EntryDepthLabel.Text")
        '
        'EntryDepthInput
        '
        Me.EntryDepthInput.Name = "EntryDepthInput"
        Me.EntryDepthInput.Location = New System.Drawing.Point(168, 293)
        Me.EntryDepthInput.Size = New System.Drawing.Size(150, 25)
        Me.EntryDepthInput.TabIndex = 30
        Me.EntryDepthInput.DecimalPlaces = 3
        Me.EntryDepthInput.Minimum = 0.001D
        Me.EntryDepthInput.Maximum = 100000D
        Me.EntryDepthInput.Value = 6.5D
        Me.EntryDepthInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'EntryAngleLabel
        '
        Me.EntryAngleLabel.Name = "EntryAngleLabel"
        Me.EntryAngleLabel.Location = New System.Drawing.Point(14, 328)
        Me.EntryAngleLabel.Size = New System.Drawing.Size(145, 23)
        Me.EntryAngleLabel.TabIndex = 31
        Me.EntryAngleLabel.Text = resources.GetString("EntryAngleLabel.Text")
        '
        'EntryAngleInput
        '
        Me.EntryAngleInput.Name = "EntryAngleInput"
        Me.EntryAngleInput.Location = New System.Drawing.Point(168, 324)
        Me.EntryAngleInput.Size = New System.Drawing.Size(150, 25)
        Me.EntryAngleInput.TabIndex = 32
        Me.EntryAngleInput.DecimalPlaces = 1
        Me.EntryAngleInput.Minimum = 1D
        Me.EntryAngleInput.Maximum = 179D
        Me.EntryAngleInput.Value = 90D
        Me.EntryAngleInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'DesignationLabel
        '
        Me.DesignationLabel.Name = "DesignationLabel"
        Me.DesignationLabel.Location = New System.Drawing.Point(14, 359)
        Me.DesignationLabel.Size = New System.Drawing.Size(150, 23)
        Me.DesignationLabel.TabIndex = 33
        Me.DesignationLabel.Text = resources.GetString("DesignationLabel.Text")
        '
        'DesignationText
        '
        Me.DesignationText.Name = "DesignationText"
        Me.DesignationText.Location = New System.Drawing.Point(168, 355)
        Me.DesignationText.Size = New System.Drawing.Size(220, 25)
        Me.DesignationText.TabIndex = 34
        '
        'TipNoteLabel
        '
        Me.TipNoteLabel.Name = "TipNoteLabel"
        Me.TipNoteLabel.Location = New System.Drawing.Point(14, 390)
        Me.TipNoteLabel.Size = New System.Drawing.Size(376, 48)
        Me.TipNoteLabel.TabIndex = 35
        Me.TipNoteLabel.Text = resources.GetString("TipNoteLabel.Text")
        '
        'ModeLabel
        '
        Me.ModeLabel.Name = "ModeLabel"
        Me.ModeLabel.Location = New System.Drawing.Point(14, 18)
        Me.ModeLabel.Size = New System.Drawing.Size(145, 23)
        Me.ModeLabel.TabIndex = 36
        Me.ModeLabel.Text = resources.GetString("ModeLabel.Text")
        '
        'ModeCombo
        '
        Me.ModeCombo.Name = "ModeCombo"
        Me.ModeCombo.Location = New System.Drawing.Point(168, 14)
        Me.ModeCombo.Size = New System.Drawing.Size(220, 25)
        Me.ModeCombo.TabIndex = 37
        Me.ModeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'PlacementNoteLabel
        '
        Me.PlacementNoteLabel.Name = "PlacementNoteLabel"
        Me.PlacementNoteLabel.Location = New System.Drawing.Point(14, 51)
        Me.PlacementNoteLabel.Size = New System.Drawing.Size(375, 58)
        Me.PlacementNoteLabel.TabIndex = 38
        Me.PlacementNoteLabel.Text = resources.GetString("PlacementNoteLabel.Text")
        '
        'CircleCountLabel
        '
        Me.CircleCountLabel.Name = "CircleCountLabel"
        Me.CircleCountLabel.Location = New System.Drawing.Point(14, 116)
        Me.CircleCountLabel.Size = New System.Drawing.Size(145, 23)
        Me.CircleCountLabel.TabIndex = 39
        Me.CircleCountLabel.Text = resources.GetString("CircleCountLabel.Text")
        '
        'CircleCountInput
        '
        Me.CircleCountInput.Name = "CircleCountInput"
        Me.CircleCountInput.Location = New System.Drawing.Point(168, 112)
        Me.CircleCountInput.Size = New System.Drawing.Size(150, 25)
        Me.CircleCountInput.TabIndex = 40
        Me.CircleCountInput.DecimalPlaces = 0
        Me.CircleCountInput.Minimum = 1D
        Me.CircleCountInput.Maximum = 1000D
        Me.CircleCountInput.Value = 8D
        Me.CircleCountInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'PcdLabel
        '
        Me.PcdLabel.Name = "PcdLabel"
        Me.PcdLabel.Location = New System.Drawing.Point(14, 147)
        Me.PcdLabel.Size = New System.Drawing.Size(145, 23)
        Me.PcdLabel.TabIndex = 41
        Me.PcdLabel.Text = "PCD (mm)"
        '
        'PcdInput
        '
        Me.PcdInput.Name = "PcdInput"
        Me.PcdInput.Location = New System.Drawing.Point(168, 143)
        Me.PcdInput.Size = New System.Drawing.Size(150, 25)
        Me.PcdInput.TabIndex = 42
        Me.PcdInput.DecimalPlaces = 3
        Me.PcdInput.Minimum = 0.001D
        Me.PcdInput.Maximum = 100000D
        Me.PcdInput.Value = 60D
        Me.PcdInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'SweepLabel
        '
        Me.SweepLabel.Name = "SweepLabel"
        Me.SweepLabel.Location = New System.Drawing.Point(14, 178)
        Me.SweepLabel.Size = New System.Drawing.Size(153, 26)
        Me.SweepLabel.TabIndex = 43
        Me.SweepLabel.Text = resources.GetString("SweepLabel.Text")
        '
        'SweepInput
        '
        Me.SweepInput.Name = "SweepInput"
        Me.SweepInput.Location = New System.Drawing.Point(168, 174)
        Me.SweepInput.Size = New System.Drawing.Size(150, 25)
        Me.SweepInput.TabIndex = 44
        Me.SweepInput.DecimalPlaces = 1
        Me.SweepInput.Minimum = -360D
        Me.SweepInput.Maximum = 360D
        Me.SweepInput.Value = 360D
        Me.SweepInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'CountXLabel
        '
        Me.CountXLabel.Name = "CountXLabel"
        Me.CountXLabel.Location = New System.Drawing.Point(14, 213)
        Me.CountXLabel.Size = New System.Drawing.Size(153, 23)
        Me.CountXLabel.TabIndex = 45
        Me.CountXLabel.Text = resources.GetString("CountXLabel.Text")
        '
        'CountXInput
        '
        Me.CountXInput.Name = "CountXInput"
        Me.CountXInput.Location = New System.Drawing.Point(168, 209)
        Me.CountXInput.Size = New System.Drawing.Size(150, 25)
        Me.CountXInput.TabIndex = 46
        Me.CountXInput.DecimalPlaces = 0
        Me.CountXInput.Minimum = 1D
        Me.CountXInput.Maximum = 100D
        Me.CountXInput.Value = 3D
        Me.CountXInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'CountYLabel
        '
        Me.CountYLabel.Name = "CountYLabel"
        Me.CountYLabel.Location = New System.Drawing.Point(14, 244)
        Me.CountYLabel.Size = New System.Drawing.Size(153, 23)
        Me.CountYLabel.TabIndex = 47
        Me.CountYLabel.Text = resources.GetString("CountYLabel.Text")
        '
        'CountYInput
        '
        Me.CountYInput.Name = "CountYInput"
        Me.CountYInput.Location = New System.Drawing.Point(168, 240)
        Me.CountYInput.Size = New System.Drawing.Size(150, 25)
        Me.CountYInput.TabIndex = 48
        Me.CountYInput.DecimalPlaces = 0
        Me.CountYInput.Minimum = 1D
        Me.CountYInput.Maximum = 100D
        Me.CountYInput.Value = 3D
        Me.CountYInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'PitchXLabel
        '
        Me.PitchXLabel.Name = "PitchXLabel"
        Me.PitchXLabel.Location = New System.Drawing.Point(14, 275)
        Me.PitchXLabel.Size = New System.Drawing.Size(150, 23)
        Me.PitchXLabel.TabIndex = 49
        Me.PitchXLabel.Text = resources.GetString("PitchXLabel.Text")
        '
        'PitchXInput
        '
        Me.PitchXInput.Name = "PitchXInput"
        Me.PitchXInput.Location = New System.Drawing.Point(168, 271)
        Me.PitchXInput.Size = New System.Drawing.Size(150, 25)
        Me.PitchXInput.TabIndex = 50
        Me.PitchXInput.DecimalPlaces = 3
        Me.PitchXInput.Minimum = 0.001D
        Me.PitchXInput.Maximum = 100000D
        Me.PitchXInput.Value = 20D
        Me.PitchXInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'PitchYLabel
        '
        Me.PitchYLabel.Name = "PitchYLabel"
        Me.PitchYLabel.Location = New System.Drawing.Point(14, 306)
        Me.PitchYLabel.Size = New System.Drawing.Size(150, 23)
        Me.PitchYLabel.TabIndex = 51
        Me.PitchYLabel.Text = resources.GetString("PitchYLabel.Text")
        '
        'PitchYInput
        '
        Me.PitchYInput.Name = "PitchYInput"
        Me.PitchYInput.Location = New System.Drawing.Point(168, 302)
        Me.PitchYInput.Size = New System.Drawing.Size(150, 25)
        Me.PitchYInput.TabIndex = 52
        Me.PitchYInput.DecimalPlaces = 3
        Me.PitchYInput.Minimum = 0.001D
        Me.PitchYInput.Maximum = 100000D
        Me.PitchYInput.Value = 20D
        Me.PitchYInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'AngleLabel
        '
        Me.AngleLabel.Name = "AngleLabel"
        Me.AngleLabel.Location = New System.Drawing.Point(14, 337)
        Me.AngleLabel.Size = New System.Drawing.Size(153, 26)
        Me.AngleLabel.TabIndex = 53
        Me.AngleLabel.Text = resources.GetString("AngleLabel.Text")
        '
        'AngleInput
        '
        Me.AngleInput.Name = "AngleInput"
        Me.AngleInput.Location = New System.Drawing.Point(168, 333)
        Me.AngleInput.Size = New System.Drawing.Size(150, 25)
        Me.AngleInput.TabIndex = 54
        Me.AngleInput.DecimalPlaces = 1
        Me.AngleInput.Minimum = -360D
        Me.AngleInput.Maximum = 360D
        Me.AngleInput.Value = 0D
        Me.AngleInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'AxisNoteLabel
        '
        Me.AxisNoteLabel.Name = "AxisNoteLabel"
        Me.AxisNoteLabel.Location = New System.Drawing.Point(14, 373)
        Me.AxisNoteLabel.Size = New System.Drawing.Size(375, 48)
        Me.AxisNoteLabel.TabIndex = 55
        Me.AxisNoteLabel.Text = resources.GetString("AxisNoteLabel.Text")
        Me.KindCombo.Items.AddRange(New Object() {"丸穴", "ボルト通し穴", "タップ下穴（ねじ情報）", "リーマ穴（公差情報）"})
        Me.PresetCombo.Items.AddRange(New Object() {"任意寸法"})
        Me.EndCombo.Items.AddRange(New Object() {"貫通（選んだソリッド）", "止まり"})
        Me.BottomCombo.Items.AddRange(New Object() {"ドリル先端", "平底"})
        Me.EntryCombo.Items.AddRange(New Object() {"なし", "座ぐり", "皿もみ", "スポットフェース"})
        Me.ModeCombo.Items.AddRange(New Object() {"連続クリック", "円形連続配置", "矩形連続配置"})
        Me.Tabs.Controls.Add(Me.ShapePage)
        Me.Tabs.Controls.Add(Me.PlacementPage)
        Me.Tabs.Controls.Add(Me.ThreadPage)
        Me.Tabs.Controls.Add(Me.ThreadDepthPage)
        '
        'ThreadDepthPage
        '
        Me.ThreadDepthPage.Name = "ThreadDepthPage"
        Me.ThreadDepthPage.Text = resources.GetString("ThreadDepthPage.Text")
        Me.ThreadDepthPage.AutoScroll = True
        Me.ThreadDepthPage.Size = New System.Drawing.Size(414, 338)
        Me.ThreadDepthPage.UseVisualStyleBackColor = True
        '
        'ThreadDepthSummary
        '
        Me.ThreadDepthSummary.Name = "ThreadDepthSummary"
        Me.ThreadDepthSummary.Location = New System.Drawing.Point(14, 12)
        Me.ThreadDepthSummary.Size = New System.Drawing.Size(375, 38)
        Me.ThreadDepthSummary.TabIndex = 20
        Me.ThreadDepthSummary.Text = resources.GetString("ThreadDepthSummary.Text")
        Me.ThreadDepthPage.Controls.Add(Me.ThreadDepthSummary)
        '
        'ThreadDepthModeLabel
        '
        Me.ThreadDepthModeLabel.Name = "ThreadDepthModeLabel"
        Me.ThreadDepthModeLabel.Location = New System.Drawing.Point(14, 95)
        Me.ThreadDepthModeLabel.Size = New System.Drawing.Size(150, 23)
        Me.ThreadDepthModeLabel.TabIndex = 21
        Me.ThreadDepthModeLabel.Text = resources.GetString("ThreadDepthModeLabel.Text")
        Me.ThreadDepthPage.Controls.Add(Me.ThreadDepthModeLabel)
        '
        'ThreadDepthModeCombo
        '
        Me.ThreadDepthModeCombo.Name = "ThreadDepthModeCombo"
        Me.ThreadDepthModeCombo.Location = New System.Drawing.Point(168, 91)
        Me.ThreadDepthModeCombo.Size = New System.Drawing.Size(221, 25)
        Me.ThreadDepthModeCombo.TabIndex = 22
        Me.ThreadDepthModeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ThreadDepthPage.Controls.Add(Me.ThreadDepthModeCombo)
        '
        'ThreadDepthResetButton
        '
        Me.ThreadDepthResetButton.Name = "ThreadDepthResetButton"
        Me.ThreadDepthResetButton.Location = New System.Drawing.Point(296, 125)
        Me.ThreadDepthResetButton.Size = New System.Drawing.Size(94, 27)
        Me.ThreadDepthResetButton.TabIndex = 23
        Me.ThreadDepthResetButton.Text = resources.GetString("ThreadDepthResetButton.Text")
        Me.ThreadDepthPage.Controls.Add(Me.ThreadDepthResetButton)
        '
        'ThreadRunoutCheck
        '
        Me.ThreadRunoutCheck.Name = "ThreadRunoutCheck"
        Me.ThreadRunoutCheck.Location = New System.Drawing.Point(14, 200)
        Me.ThreadRunoutCheck.Size = New System.Drawing.Size(375, 25)
        Me.ThreadRunoutCheck.TabIndex = 24
        Me.ThreadRunoutCheck.Text = resources.GetString("ThreadRunoutCheck.Text")
        Me.ThreadDepthPage.Controls.Add(Me.ThreadRunoutCheck)
        '
        'ThreadRunoutLabel
        '
        Me.ThreadRunoutLabel.Name = "ThreadRunoutLabel"
        Me.ThreadRunoutLabel.Location = New System.Drawing.Point(14, 239)
        Me.ThreadRunoutLabel.Size = New System.Drawing.Size(150, 23)
        Me.ThreadRunoutLabel.TabIndex = 25
        Me.ThreadRunoutLabel.Text = resources.GetString("ThreadRunoutLabel.Text")
        Me.ThreadDepthPage.Controls.Add(Me.ThreadRunoutLabel)
        '
        'ThreadRunoutInput
        '
        Me.ThreadRunoutInput.Name = "ThreadRunoutInput"
        Me.ThreadRunoutInput.Location = New System.Drawing.Point(168, 235)
        Me.ThreadRunoutInput.Size = New System.Drawing.Size(116, 25)
        Me.ThreadRunoutInput.TabIndex = 26
        CType(Me.ThreadRunoutInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ThreadRunoutInput.DecimalPlaces = 3
        Me.ThreadRunoutInput.Maximum = 100000D
        Me.ThreadRunoutInput.Minimum = 0D
        Me.ThreadRunoutInput.Value = 0D
        Me.ThreadRunoutInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        CType(Me.ThreadRunoutInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ThreadDepthPage.Controls.Add(Me.ThreadRunoutInput)
        '
        'ThreadRunoutResetButton
        '
        Me.ThreadRunoutResetButton.Name = "ThreadRunoutResetButton"
        Me.ThreadRunoutResetButton.Location = New System.Drawing.Point(296, 234)
        Me.ThreadRunoutResetButton.Size = New System.Drawing.Size(94, 27)
        Me.ThreadRunoutResetButton.TabIndex = 27
        Me.ThreadRunoutResetButton.Text = resources.GetString("ThreadRunoutResetButton.Text")
        Me.ThreadDepthPage.Controls.Add(Me.ThreadRunoutResetButton)
        '
        'ThreadAllowanceLabel
        '
        Me.ThreadAllowanceLabel.Name = "ThreadAllowanceLabel"
        Me.ThreadAllowanceLabel.Location = New System.Drawing.Point(14, 274)
        Me.ThreadAllowanceLabel.Size = New System.Drawing.Size(150, 23)
        Me.ThreadAllowanceLabel.TabIndex = 28
        Me.ThreadAllowanceLabel.Text = resources.GetString("ThreadAllowanceLabel.Text")
        Me.ThreadDepthPage.Controls.Add(Me.ThreadAllowanceLabel)
        '
        'ThreadAllowanceInput
        '
        Me.ThreadAllowanceInput.Name = "ThreadAllowanceInput"
        Me.ThreadAllowanceInput.Location = New System.Drawing.Point(168, 270)
        Me.ThreadAllowanceInput.Size = New System.Drawing.Size(116, 25)
        Me.ThreadAllowanceInput.TabIndex = 29
        CType(Me.ThreadAllowanceInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ThreadAllowanceInput.DecimalPlaces = 3
        Me.ThreadAllowanceInput.Maximum = 100000D
        Me.ThreadAllowanceInput.Minimum = 0D
        Me.ThreadAllowanceInput.Value = 0D
        Me.ThreadAllowanceInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        CType(Me.ThreadAllowanceInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ThreadDepthPage.Controls.Add(Me.ThreadAllowanceInput)
        '
        'ThreadAllowanceResetButton
        '
        Me.ThreadAllowanceResetButton.Name = "ThreadAllowanceResetButton"
        Me.ThreadAllowanceResetButton.Location = New System.Drawing.Point(296, 269)
        Me.ThreadAllowanceResetButton.Size = New System.Drawing.Size(94, 27)
        Me.ThreadAllowanceResetButton.TabIndex = 30
        Me.ThreadAllowanceResetButton.Text = resources.GetString("ThreadAllowanceResetButton.Text")
        Me.ThreadDepthPage.Controls.Add(Me.ThreadAllowanceResetButton)
        '
        'ThreadToolTipLabel
        '
        Me.ThreadToolTipLabel.Name = "ThreadToolTipLabel"
        Me.ThreadToolTipLabel.Location = New System.Drawing.Point(14, 309)
        Me.ThreadToolTipLabel.Size = New System.Drawing.Size(150, 23)
        Me.ThreadToolTipLabel.TabIndex = 31
        Me.ThreadToolTipLabel.Text = resources.GetString("ThreadToolTipLabel.Text")
        Me.ThreadDepthPage.Controls.Add(Me.ThreadToolTipLabel)
        '
        'ThreadToolTipInput
        '
        Me.ThreadToolTipInput.Name = "ThreadToolTipInput"
        Me.ThreadToolTipInput.Location = New System.Drawing.Point(168, 305)
        Me.ThreadToolTipInput.Size = New System.Drawing.Size(116, 25)
        Me.ThreadToolTipInput.TabIndex = 32
        CType(Me.ThreadToolTipInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ThreadToolTipInput.DecimalPlaces = 3
        Me.ThreadToolTipInput.Maximum = 100000D
        Me.ThreadToolTipInput.Minimum = 0D
        Me.ThreadToolTipInput.Value = 0D
        Me.ThreadToolTipInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        CType(Me.ThreadToolTipInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ThreadDepthPage.Controls.Add(Me.ThreadToolTipInput)
        '
        'ThreadBoreDepthLabel
        '
        Me.ThreadBoreDepthLabel.Name = "ThreadBoreDepthLabel"
        Me.ThreadBoreDepthLabel.Location = New System.Drawing.Point(14, 350)
        Me.ThreadBoreDepthLabel.Size = New System.Drawing.Size(150, 23)
        Me.ThreadBoreDepthLabel.TabIndex = 33
        Me.ThreadBoreDepthLabel.Text = resources.GetString("ThreadBoreDepthLabel.Text")
        Me.ThreadDepthPage.Controls.Add(Me.ThreadBoreDepthLabel)
        '
        'ThreadBoreDepthInput
        '
        Me.ThreadBoreDepthInput.Name = "ThreadBoreDepthInput"
        Me.ThreadBoreDepthInput.Location = New System.Drawing.Point(168, 346)
        Me.ThreadBoreDepthInput.Size = New System.Drawing.Size(116, 25)
        Me.ThreadBoreDepthInput.TabIndex = 34
        CType(Me.ThreadBoreDepthInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ThreadBoreDepthInput.DecimalPlaces = 3
        Me.ThreadBoreDepthInput.Maximum = 100000D
        Me.ThreadBoreDepthInput.Minimum = 0.001D
        Me.ThreadBoreDepthInput.Value = 10D
        Me.ThreadBoreDepthInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        CType(Me.ThreadBoreDepthInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ThreadDepthPage.Controls.Add(Me.ThreadBoreDepthInput)
        '
        'ThreadBoreDepthResetButton
        '
        Me.ThreadBoreDepthResetButton.Name = "ThreadBoreDepthResetButton"
        Me.ThreadBoreDepthResetButton.Location = New System.Drawing.Point(296, 345)
        Me.ThreadBoreDepthResetButton.Size = New System.Drawing.Size(94, 27)
        Me.ThreadBoreDepthResetButton.TabIndex = 35
        Me.ThreadBoreDepthResetButton.Text = resources.GetString("ThreadBoreDepthResetButton.Text")
        Me.ThreadDepthPage.Controls.Add(Me.ThreadBoreDepthResetButton)
        '
        'ThreadDepthResultLabel
        '
        Me.ThreadDepthResultLabel.Name = "ThreadDepthResultLabel"
        Me.ThreadDepthResultLabel.Location = New System.Drawing.Point(14, 388)
        Me.ThreadDepthResultLabel.Size = New System.Drawing.Size(375, 70)
        Me.ThreadDepthResultLabel.TabIndex = 36
        Me.ThreadDepthResultLabel.Text = ""
        Me.ThreadDepthPage.Controls.Add(Me.ThreadDepthResultLabel)
        '
        'ThreadDepthNoteLabel
        '
        Me.ThreadDepthNoteLabel.Name = "ThreadDepthNoteLabel"
        Me.ThreadDepthNoteLabel.Location = New System.Drawing.Point(14, 466)
        Me.ThreadDepthNoteLabel.Size = New System.Drawing.Size(375, 126)
        Me.ThreadDepthNoteLabel.TabIndex = 37
        Me.ThreadDepthNoteLabel.Text = resources.GetString("ThreadDepthNoteLabel.Text")
        Me.ThreadDepthPage.Controls.Add(Me.ThreadDepthNoteLabel)
        Me.ThreadDepthModeCombo.Items.AddRange(New Object() {"呼び径の1倍（1D）", "呼び径の1.5倍（1.5D）", "呼び径の2倍（2D）", "指定値（手動）"})
        '
        'ThreadPage
        '
        Me.ThreadPage.Name = "ThreadPage"
        Me.ThreadPage.Text = resources.GetString("ThreadPage.Text")
        Me.ThreadPage.AutoScroll = True
        Me.ThreadPage.Size = New System.Drawing.Size(414, 338)
        '
        'ThreadEnabledCheck
        '
        Me.ThreadEnabledCheck.Name = "ThreadEnabledCheck"
        Me.ThreadEnabledCheck.Location = New System.Drawing.Point(14, 14)
        Me.ThreadEnabledCheck.Size = New System.Drawing.Size(365, 25)
        Me.ThreadEnabledCheck.TabIndex = 0
        Me.ThreadEnabledCheck.Text = resources.GetString("ThreadEnabledCheck.Text")
        Me.ThreadPage.Controls.Add(Me.ThreadEnabledCheck)
        '
        'ThreadSizeLabel
        '
        Me.ThreadSizeLabel.Name = "ThreadSizeLabel"
        Me.ThreadSizeLabel.Location = New System.Drawing.Point(14, 51)
        Me.ThreadSizeLabel.Size = New System.Drawing.Size(140, 23)
        Me.ThreadSizeLabel.TabIndex = 1
        Me.ThreadSizeLabel.Text = resources.GetString("ThreadSizeLabel.Text")
        Me.ThreadPage.Controls.Add(Me.ThreadSizeLabel)
        '
        'ThreadSizeCombo
        '
        Me.ThreadSizeCombo.Name = "ThreadSizeCombo"
        Me.ThreadSizeCombo.Location = New System.Drawing.Point(168, 48)
        Me.ThreadSizeCombo.Size = New System.Drawing.Size(180, 25)
        Me.ThreadSizeCombo.TabIndex = 2
        Me.ThreadSizeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ThreadPage.Controls.Add(Me.ThreadSizeCombo)
        '
        'ThreadPitchLabel
        '
        Me.ThreadPitchLabel.Name = "ThreadPitchLabel"
        Me.ThreadPitchLabel.Location = New System.Drawing.Point(14, 86)
        Me.ThreadPitchLabel.Size = New System.Drawing.Size(140, 23)
        Me.ThreadPitchLabel.TabIndex = 3
        Me.ThreadPitchLabel.Text = resources.GetString("ThreadPitchLabel.Text")
        Me.ThreadPage.Controls.Add(Me.ThreadPitchLabel)
        '
        'ThreadPitchCombo
        '
        Me.ThreadPitchCombo.Name = "ThreadPitchCombo"
        Me.ThreadPitchCombo.Location = New System.Drawing.Point(168, 83)
        Me.ThreadPitchCombo.Size = New System.Drawing.Size(180, 25)
        Me.ThreadPitchCombo.TabIndex = 4
        Me.ThreadPitchCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ThreadPage.Controls.Add(Me.ThreadPitchCombo)
        '
        'ThreadDiametersLabel
        '
        Me.ThreadDiametersLabel.Name = "ThreadDiametersLabel"
        Me.ThreadDiametersLabel.Location = New System.Drawing.Point(14, 117)
        Me.ThreadDiametersLabel.Size = New System.Drawing.Size(375, 52)
        Me.ThreadDiametersLabel.TabIndex = 5
        Me.ThreadDiametersLabel.Text = ""
        Me.ThreadPage.Controls.Add(Me.ThreadDiametersLabel)
        '
        'ThreadUseBasicButton
        '
        Me.ThreadUseBasicButton.Name = "ThreadUseBasicButton"
        Me.ThreadUseBasicButton.Location = New System.Drawing.Point(14, 176)
        Me.ThreadUseBasicButton.Size = New System.Drawing.Size(375, 29)
        Me.ThreadUseBasicButton.TabIndex = 6
        Me.ThreadUseBasicButton.Text = resources.GetString("ThreadUseBasicButton.Text")
        Me.ThreadPage.Controls.Add(Me.ThreadUseBasicButton)
        '
        'ThreadFullCheck
        '
        Me.ThreadFullCheck.Name = "ThreadFullCheck"
        Me.ThreadFullCheck.Location = New System.Drawing.Point(14, 55)
        Me.ThreadFullCheck.Size = New System.Drawing.Size(375, 25)
        Me.ThreadFullCheck.TabIndex = 7
        Me.ThreadFullCheck.Text = resources.GetString("ThreadFullCheck.Text")
        Me.ThreadDepthPage.Controls.Add(Me.ThreadFullCheck)
        '
        'ThreadDepthLabel
        '
        Me.ThreadDepthLabel.Name = "ThreadDepthLabel"
        Me.ThreadDepthLabel.Location = New System.Drawing.Point(14, 130)
        Me.ThreadDepthLabel.Size = New System.Drawing.Size(146, 23)
        Me.ThreadDepthLabel.TabIndex = 8
        Me.ThreadDepthLabel.Text = resources.GetString("ThreadDepthLabel.Text")
        Me.ThreadDepthPage.Controls.Add(Me.ThreadDepthLabel)
        '
        'ThreadDepthInput
        '
        Me.ThreadDepthInput.Name = "ThreadDepthInput"
        Me.ThreadDepthInput.Location = New System.Drawing.Point(168, 126)
        Me.ThreadDepthInput.Size = New System.Drawing.Size(116, 25)
        Me.ThreadDepthInput.TabIndex = 9
        CType(Me.ThreadDepthInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ThreadDepthInput.DecimalPlaces = 3
        Me.ThreadDepthInput.Maximum = 100000D
        Me.ThreadDepthInput.Minimum = 0.001D
        Me.ThreadDepthInput.Value = 10D
        Me.ThreadDepthInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        CType(Me.ThreadDepthInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ThreadDepthPage.Controls.Add(Me.ThreadDepthInput)
        '
        'ThreadOffsetLabel
        '
        Me.ThreadOffsetLabel.Name = "ThreadOffsetLabel"
        Me.ThreadOffsetLabel.Location = New System.Drawing.Point(14, 165)
        Me.ThreadOffsetLabel.Size = New System.Drawing.Size(146, 23)
        Me.ThreadOffsetLabel.TabIndex = 10
        Me.ThreadOffsetLabel.Text = resources.GetString("ThreadOffsetLabel.Text")
        Me.ThreadDepthPage.Controls.Add(Me.ThreadOffsetLabel)
        '
        'ThreadOffsetInput
        '
        Me.ThreadOffsetInput.Name = "ThreadOffsetInput"
        Me.ThreadOffsetInput.Location = New System.Drawing.Point(168, 161)
        Me.ThreadOffsetInput.Size = New System.Drawing.Size(116, 25)
        Me.ThreadOffsetInput.TabIndex = 11
        CType(Me.ThreadOffsetInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ThreadOffsetInput.DecimalPlaces = 3
        Me.ThreadOffsetInput.Maximum = 100000D
        Me.ThreadOffsetInput.Minimum = 0D
        Me.ThreadOffsetInput.Value = 0D
        Me.ThreadOffsetInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        CType(Me.ThreadOffsetInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ThreadDepthPage.Controls.Add(Me.ThreadOffsetInput)
        '
        'ThreadHandLabel
        '
        Me.ThreadHandLabel.Name = "ThreadHandLabel"
        Me.ThreadHandLabel.Location = New System.Drawing.Point(14, 226)
        Me.ThreadHandLabel.Size = New System.Drawing.Size(140, 23)
        Me.ThreadHandLabel.TabIndex = 12
        Me.ThreadHandLabel.Text = resources.GetString("ThreadHandLabel.Text")
        Me.ThreadPage.Controls.Add(Me.ThreadHandLabel)
        '
        'ThreadHandCombo
        '
        Me.ThreadHandCombo.Name = "ThreadHandCombo"
        Me.ThreadHandCombo.Location = New System.Drawing.Point(168, 222)
        Me.ThreadHandCombo.Size = New System.Drawing.Size(180, 25)
        Me.ThreadHandCombo.TabIndex = 13
        Me.ThreadHandCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ThreadPage.Controls.Add(Me.ThreadHandCombo)
        '
        'ThreadClassLabel
        '
        Me.ThreadClassLabel.Name = "ThreadClassLabel"
        Me.ThreadClassLabel.Location = New System.Drawing.Point(14, 261)
        Me.ThreadClassLabel.Size = New System.Drawing.Size(146, 23)
        Me.ThreadClassLabel.TabIndex = 14
        Me.ThreadClassLabel.Text = resources.GetString("ThreadClassLabel.Text")
        Me.ThreadPage.Controls.Add(Me.ThreadClassLabel)
        '
        'ThreadClassText
        '
        Me.ThreadClassText.Name = "ThreadClassText"
        Me.ThreadClassText.Location = New System.Drawing.Point(168, 257)
        Me.ThreadClassText.Size = New System.Drawing.Size(180, 25)
        Me.ThreadClassText.TabIndex = 15
        Me.ThreadPage.Controls.Add(Me.ThreadClassText)
        '
        'ThreadModelCheck
        '
        Me.ThreadModelCheck.Name = "ThreadModelCheck"
        Me.ThreadModelCheck.Location = New System.Drawing.Point(14, 298)
        Me.ThreadModelCheck.Size = New System.Drawing.Size(375, 25)
        Me.ThreadModelCheck.TabIndex = 16
        Me.ThreadModelCheck.Text = resources.GetString("ThreadModelCheck.Text")
        Me.ThreadPage.Controls.Add(Me.ThreadModelCheck)
        '
        'ThreadDrawingCheck
        '
        Me.ThreadDrawingCheck.Name = "ThreadDrawingCheck"
        Me.ThreadDrawingCheck.Location = New System.Drawing.Point(14, 333)
        Me.ThreadDrawingCheck.Size = New System.Drawing.Size(375, 25)
        Me.ThreadDrawingCheck.TabIndex = 17
        Me.ThreadDrawingCheck.Text = resources.GetString("ThreadDrawingCheck.Text")
        Me.ThreadPage.Controls.Add(Me.ThreadDrawingCheck)
        '
        'ThreadNoteLabel
        '
        Me.ThreadNoteLabel.Name = "ThreadNoteLabel"
        Me.ThreadNoteLabel.Location = New System.Drawing.Point(14, 374)
        Me.ThreadNoteLabel.Size = New System.Drawing.Size(375, 112)
        Me.ThreadNoteLabel.TabIndex = 18
        Me.ThreadNoteLabel.Text = resources.GetString("ThreadNoteLabel.Text")
        Me.ThreadPage.Controls.Add(Me.ThreadNoteLabel)
        Me.ThreadHandCombo.Items.AddRange(New Object() {"右ねじ", "左ねじ"})
        Me.ThreadFullCheck.Checked = True
        Me.ThreadModelCheck.Checked = True
        Me.ThreadDrawingCheck.Checked = True
        Me.Tabs.SelectedIndex = 0
        Me.Tabs.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.ShapePage.Controls.Add(Me.KindLabel)
        Me.ShapePage.Controls.Add(Me.KindCombo)
        Me.ShapePage.Controls.Add(Me.PresetLabel)
        Me.ShapePage.Controls.Add(Me.PresetCombo)
        Me.ShapePage.Controls.Add(Me.DiameterLabel)
        Me.ShapePage.Controls.Add(Me.DiameterInput)
        Me.ShapePage.Controls.Add(Me.EndLabel)
        Me.ShapePage.Controls.Add(Me.EndCombo)
        Me.ShapePage.Controls.Add(Me.DepthLabel)
        Me.ShapePage.Controls.Add(Me.DepthInput)
        Me.ShapePage.Controls.Add(Me.BottomLabel)
        Me.ShapePage.Controls.Add(Me.BottomCombo)
        Me.ShapePage.Controls.Add(Me.TipLabel)
        Me.ShapePage.Controls.Add(Me.TipInput)
        Me.ShapePage.Controls.Add(Me.EntryLabel)
        Me.ShapePage.Controls.Add(Me.EntryCombo)
        Me.ShapePage.Controls.Add(Me.EntryDiameterLabel)
        Me.ShapePage.Controls.Add(Me.EntryDiameterInput)
        Me.ShapePage.Controls.Add(Me.EntryDepthLabel)
        Me.ShapePage.Controls.Add(Me.EntryDepthInput)
        Me.ShapePage.Controls.Add(Me.EntryAngleLabel)
        Me.ShapePage.Controls.Add(Me.EntryAngleInput)
        Me.ShapePage.Controls.Add(Me.DesignationLabel)
        Me.ShapePage.Controls.Add(Me.DesignationText)
        Me.ShapePage.Controls.Add(Me.TipNoteLabel)
        Me.PlacementPage.Controls.Add(Me.ModeLabel)
        Me.PlacementPage.Controls.Add(Me.ModeCombo)
        Me.PlacementPage.Controls.Add(Me.PlacementNoteLabel)
        Me.PlacementPage.Controls.Add(Me.CircleCountLabel)
        Me.PlacementPage.Controls.Add(Me.CircleCountInput)
        Me.PlacementPage.Controls.Add(Me.PcdLabel)
        Me.PlacementPage.Controls.Add(Me.PcdInput)
        Me.PlacementPage.Controls.Add(Me.SweepLabel)
        Me.PlacementPage.Controls.Add(Me.SweepInput)
        Me.PlacementPage.Controls.Add(Me.CountXLabel)
        Me.PlacementPage.Controls.Add(Me.CountXInput)
        Me.PlacementPage.Controls.Add(Me.CountYLabel)
        Me.PlacementPage.Controls.Add(Me.CountYInput)
        Me.PlacementPage.Controls.Add(Me.PitchXLabel)
        Me.PlacementPage.Controls.Add(Me.PitchXInput)
        Me.PlacementPage.Controls.Add(Me.PitchYLabel)
        Me.PlacementPage.Controls.Add(Me.PitchYInput)
        Me.PlacementPage.Controls.Add(Me.AngleLabel)
        Me.PlacementPage.Controls.Add(Me.AngleInput)
        Me.PlacementPage.Controls.Add(Me.AxisNoteLabel)
        Me.StatusLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.StatusLabel.Padding = New System.Windows.Forms.Padding(6)
        Me.PositionsList.HorizontalScrollbar = True
        Me.PositionsList.IntegralHeight = False
        '
        'HoleForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(446, 720)
        Me.Controls.Add(Me.Tabs)
        Me.Controls.Add(Me.PositionsLabel)
        Me.Controls.Add(Me.PositionsList)
        Me.Controls.Add(Me.RemoveButton)
        Me.Controls.Add(Me.ClearButton)
        Me.Controls.Add(Me.StatusLabel)
        Me.Controls.Add(Me.ApplyButton)
        Me.Controls.Add(Me.CreateButton)
        Me.Controls.Add(Me.CloseButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "HoleForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = resources.GetString("$this.Text")
        Me.Tabs.ResumeLayout(False)
        Me.ShapePage.ResumeLayout(False)
        Me.ShapePage.PerformLayout()
        Me.PlacementPage.ResumeLayout(False)
        CType(Me.DiameterInput, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DepthInput, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TipInput, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.EntryDiameterInput, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.EntryDepthInput, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.EntryAngleInput, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CircleCountInput, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PcdInput, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SweepInput, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CountXInput, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CountYInput, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PitchXInput, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PitchYInput, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AngleInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents Tabs As System.Windows.Forms.TabControl
    Friend WithEvents ThreadPage As System.Windows.Forms.TabPage
    Friend WithEvents ThreadDepthPage As TabPage
    Friend WithEvents ThreadDepthSummary As Label
    Friend WithEvents ThreadDepthModeLabel As Label
    Friend WithEvents ThreadDepthModeCombo As ComboBox
    Friend WithEvents ThreadDepthResetButton As Button
    Friend WithEvents ThreadRunoutCheck As CheckBox
    Friend WithEvents ThreadRunoutLabel As Label
    Friend WithEvents ThreadRunoutInput As NumericUpDown
    Friend WithEvents ThreadRunoutResetButton As Button
    Friend WithEvents ThreadAllowanceLabel As Label
    Friend WithEvents ThreadAllowanceInput As NumericUpDown
    Friend WithEvents ThreadAllowanceResetButton As Button
    Friend WithEvents ThreadToolTipLabel As Label
    Friend WithEvents ThreadToolTipInput As NumericUpDown
    Friend WithEvents ThreadBoreDepthLabel As Label
    Friend WithEvents ThreadBoreDepthInput As NumericUpDown
    Friend WithEvents ThreadBoreDepthResetButton As Button
    Friend WithEvents ThreadDepthResultLabel As Label
    Friend WithEvents ThreadDepthNoteLabel As Label
    Friend WithEvents ThreadEnabledCheck As System.Windows.Forms.CheckBox
    Friend WithEvents ThreadSizeLabel As System.Windows.Forms.Label
    Friend WithEvents ThreadSizeCombo As System.Windows.Forms.ComboBox
    Friend WithEvents ThreadPitchLabel As System.Windows.Forms.Label
    Friend WithEvents ThreadPitchCombo As System.Windows.Forms.ComboBox
    Friend WithEvents ThreadDiametersLabel As System.Windows.Forms.Label
    Friend WithEvents ThreadUseBasicButton As System.Windows.Forms.Button
    Friend WithEvents ThreadFullCheck As System.Windows.Forms.CheckBox
    Friend WithEvents ThreadDepthLabel As System.Windows.Forms.Label
    Friend WithEvents ThreadDepthInput As System.Windows.Forms.NumericUpDown
    Friend WithEvents ThreadOffsetLabel As System.Windows.Forms.Label
    Friend WithEvents ThreadOffsetInput As System.Windows.Forms.NumericUpDown
    Friend WithEvents ThreadHandLabel As System.Windows.Forms.Label
    Friend WithEvents ThreadHandCombo As System.Windows.Forms.ComboBox
    Friend WithEvents ThreadClassLabel As System.Windows.Forms.Label
    Friend WithEvents ThreadClassText As System.Windows.Forms.TextBox
    Friend WithEvents ThreadModelCheck As System.Windows.Forms.CheckBox
    Friend WithEvents ThreadDrawingCheck As System.Windows.Forms.CheckBox
    Friend WithEvents ThreadNoteLabel As System.Windows.Forms.Label
    Friend WithEvents ShapePage As System.Windows.Forms.TabPage
    Friend WithEvents PlacementPage As System.Windows.Forms.TabPage
    Friend WithEvents PositionsLabel As System.Windows.Forms.Label
    Friend WithEvents PositionsList As System.Windows.Forms.ListBox
    Friend WithEvents RemoveButton As System.Windows.Forms.Button
    Friend WithEvents ClearButton As System.Windows.Forms.Button
    Friend WithEvents StatusLabel As System.Windows.Forms.Label
    Friend WithEvents ApplyButton As System.Windows.Forms.Button
    Friend WithEvents CreateButton As System.Windows.Forms.Button
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents KindLabel As System.Windows.Forms.Label
    Friend WithEvents KindCombo As System.Windows.Forms.ComboBox
    Friend WithEvents PresetLabel As System.Windows.Forms.Label
    Friend WithEvents PresetCombo As System.Windows.Forms.ComboBox
    Friend WithEvents DiameterLabel As System.Windows.Forms.Label
    Friend WithEvents DiameterInput As System.Windows.Forms.NumericUpDown
    Friend WithEvents EndLabel As System.Windows.Forms.Label
    Friend WithEvents EndCombo As System.Windows.Forms.ComboBox
    Friend WithEvents DepthLabel As System.Windows.Forms.Label
    Friend WithEvents DepthInput As System.Windows.Forms.NumericUpDown
    Friend WithEvents BottomLabel As System.Windows.Forms.Label
    Friend WithEvents BottomCombo As System.Windows.Forms.ComboBox
    Friend WithEvents TipLabel As System.Windows.Forms.Label
    Friend WithEvents TipInput As System.Windows.Forms.NumericUpDown
    Friend WithEvents EntryLabel As System.Windows.Forms.Label
    Friend WithEvents EntryCombo As System.Windows.Forms.ComboBox
    Friend WithEvents EntryDiameterLabel As System.Windows.Forms.Label
    Friend WithEvents EntryDiameterInput As System.Windows.Forms.NumericUpDown
    Friend WithEvents EntryDepthLabel As System.Windows.Forms.Label
    Friend WithEvents EntryDepthInput As System.Windows.Forms.NumericUpDown
    Friend WithEvents EntryAngleLabel As System.Windows.Forms.Label
    Friend WithEvents EntryAngleInput As System.Windows.Forms.NumericUpDown
    Friend WithEvents DesignationLabel As System.Windows.Forms.Label
    Friend WithEvents DesignationText As System.Windows.Forms.TextBox
    Friend WithEvents TipNoteLabel As System.Windows.Forms.Label
    Friend WithEvents ModeLabel As System.Windows.Forms.Label
    Friend WithEvents ModeCombo As System.Windows.Forms.ComboBox
    Friend WithEvents PlacementNoteLabel As System.Windows.Forms.Label
    Friend WithEvents CircleCountLabel As System.Windows.Forms.Label
    Friend WithEvents CircleCountInput As System.Windows.Forms.NumericUpDown
    Friend WithEvents PcdLabel As System.Windows.Forms.Label
    Friend WithEvents PcdInput As System.Windows.Forms.NumericUpDown
    Friend WithEvents SweepLabel As System.Windows.Forms.Label
    Friend WithEvents SweepInput As System.Windows.Forms.NumericUpDown
    Friend WithEvents CountXLabel As System.Windows.Forms.Label
    Friend WithEvents CountXInput As System.Windows.Forms.NumericUpDown
    Friend WithEvents CountYLabel As System.Windows.Forms.Label
    Friend WithEvents CountYInput As System.Windows.Forms.NumericUpDown
    Friend WithEvents PitchXLabel As System.Windows.Forms.Label
    Friend WithEvents PitchXInput As System.Windows.Forms.NumericUpDown
    Friend WithEvents PitchYLabel As System.Windows.Forms.Label
    Friend WithEvents PitchYInput As System.Windows.Forms.NumericUpDown
    Friend WithEvents AngleLabel As System.Windows.Forms.Label
    Friend WithEvents AngleInput As System.Windows.Forms.NumericUpDown
    Friend WithEvents AxisNoteLabel As System.Windows.Forms.Label
End Class
