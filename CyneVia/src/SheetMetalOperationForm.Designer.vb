Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class SheetMetalOperationForm
    Inherits Form

    Friend WithEvents LayoutRoot As TableLayoutPanel
    Friend WithEvents DiagramPicture As PictureBox
    Friend WithEvents HelpLabel As Label
    Friend WithEvents FieldsPanel As FlowLayoutPanel
    Friend WithEvents BodyRow As TableLayoutPanel
    Friend WithEvents BodyLabel As Label
    Friend WithEvents BodyInput As Button
    Friend WithEvents BodyCount As Label
    Friend WithEvents ProfileRow As TableLayoutPanel
    Friend WithEvents ProfileLabel As Label
    Friend WithEvents ProfileInput As Button
    Friend WithEvents ProfileCount As Label
    Friend WithEvents BaseFaceRow As TableLayoutPanel
    Friend WithEvents BaseFaceLabel As Label
    Friend WithEvents BaseFaceInput As Button
    Friend WithEvents BaseFaceCount As Label
    Friend WithEvents FixedFaceRow As TableLayoutPanel
    Friend WithEvents FixedFaceLabel As Label
    Friend WithEvents FixedFaceInput As Button
    Friend WithEvents FixedFaceCount As Label
    Friend WithEvents EdgesRow As TableLayoutPanel
    Friend WithEvents EdgesLabel As Label
    Friend WithEvents EdgesInput As Button
    Friend WithEvents EdgesCount As Label
    Friend WithEvents BendLineRow As TableLayoutPanel
    Friend WithEvents BendLineLabel As Label
    Friend WithEvents BendLineInput As Button
    Friend WithEvents BendLineCount As Label
    Friend WithEvents BendFaceRow As TableLayoutPanel
    Friend WithEvents BendFaceLabel As Label
    Friend WithEvents BendFaceInput As Button
    Friend WithEvents BendFaceCount As Label
    Friend WithEvents BendEndsRow As TableLayoutPanel
    Friend WithEvents BendEndsLabel As Label
    Friend WithEvents BendEndsInput As Button
    Friend WithEvents BendEndsCount As Label
    Friend WithEvents FlangesRow As TableLayoutPanel
    Friend WithEvents FlangesLabel As Label
    Friend WithEvents FlangesInput As Button
    Friend WithEvents FlangesCount As Label
    Friend WithEvents BendsRow As TableLayoutPanel
    Friend WithEvents BendsLabel As Label
    Friend WithEvents BendsInput As Button
    Friend WithEvents BendsCount As Label
    Friend WithEvents PlacementRow As TableLayoutPanel
    Friend WithEvents PlacementLabel As Label
    Friend WithEvents PlacementInput As Button
    Friend WithEvents PlacementCount As Label
    Friend WithEvents ThicknessRow As TableLayoutPanel
    Friend WithEvents ThicknessLabel As Label
    Friend WithEvents ThicknessInput As NumericUpDown
    Friend WithEvents RadiusRow As TableLayoutPanel
    Friend WithEvents RadiusLabel As Label
    Friend WithEvents RadiusInput As NumericUpDown
    Friend WithEvents KFactorRow As TableLayoutPanel
    Friend WithEvents KFactorLabel As Label
    Friend WithEvents KFactorInput As NumericUpDown
    Friend WithEvents LengthRow As TableLayoutPanel
    Friend WithEvents LengthLabel As Label
    Friend WithEvents LengthInput As NumericUpDown
    Friend WithEvents AngleRow As TableLayoutPanel
    Friend WithEvents AngleLabel As Label
    Friend WithEvents AngleInput As NumericUpDown
    Friend WithEvents ReliefWidthRow As TableLayoutPanel
    Friend WithEvents ReliefWidthLabel As Label
    Friend WithEvents ReliefWidthInput As NumericUpDown
    Friend WithEvents ReliefDepthRow As TableLayoutPanel
    Friend WithEvents ReliefDepthLabel As Label
    Friend WithEvents ReliefDepthInput As NumericUpDown
    Friend WithEvents GapRow As TableLayoutPanel
    Friend WithEvents GapLabel As Label
    Friend WithEvents GapInput As NumericUpDown
    Friend WithEvents SettingsScopeRow As TableLayoutPanel
    Friend WithEvents SettingsScopeLabel As Label
    Friend WithEvents SettingsScopeInput As ComboBox
    Friend WithEvents RecognitionModeRow As TableLayoutPanel
    Friend WithEvents RecognitionModeLabel As Label
    Friend WithEvents RecognitionModeInput As ComboBox
    Friend WithEvents ThicknessModeRow As TableLayoutPanel
    Friend WithEvents ThicknessModeLabel As Label
    Friend WithEvents ThicknessModeInput As ComboBox
    Friend WithEvents ThicknessSideRow As TableLayoutPanel
    Friend WithEvents ThicknessSideLabel As Label
    Friend WithEvents ThicknessSideInput As ComboBox
    Friend WithEvents PositionRow As TableLayoutPanel
    Friend WithEvents PositionLabel As Label
    Friend WithEvents PositionInput As ComboBox
    Friend WithEvents ReliefTypeRow As TableLayoutPanel
    Friend WithEvents ReliefTypeLabel As Label
    Friend WithEvents ReliefTypeInput As ComboBox
    Friend WithEvents GapSideRow As TableLayoutPanel
    Friend WithEvents GapSideLabel As Label
    Friend WithEvents GapSideInput As ComboBox
    Friend WithEvents CornerTypeRow As TableLayoutPanel
    Friend WithEvents CornerTypeLabel As Label
    Friend WithEvents CornerTypeInput As ComboBox
    Friend WithEvents UnfoldScopeRow As TableLayoutPanel
    Friend WithEvents UnfoldScopeLabel As Label
    Friend WithEvents UnfoldScopeInput As ComboBox
    Friend WithEvents CheckScopeRow As TableLayoutPanel
    Friend WithEvents CheckScopeLabel As Label
    Friend WithEvents CheckScopeInput As ComboBox
    Friend WithEvents BendLinesRow As TableLayoutPanel
    Friend WithEvents BendLinesLabel As Label
    Friend WithEvents BendLinesInput As ComboBox
    Friend WithEvents AnnotationsRow As TableLayoutPanel
    Friend WithEvents AnnotationsLabel As Label
    Friend WithEvents AnnotationsInput As ComboBox
    Friend WithEvents FormatRow As TableLayoutPanel
    Friend WithEvents FormatLabel As Label
    Friend WithEvents FormatInput As ComboBox
    Friend WithEvents ExportUnitsRow As TableLayoutPanel
    Friend WithEvents ExportUnitsLabel As Label
    Friend WithEvents ExportUnitsInput As ComboBox
    Friend WithEvents StatusLabel As Label
    Friend WithEvents FooterPanel As FlowLayoutPanel
    Friend WithEvents CloseActionButton As Button
    Friend WithEvents ApplyActionButton As Button
    Friend WithEvents RipTypeRow As TableLayoutPanel
    Friend WithEvents RipTypeLabel As Label
    Friend WithEvents RipTypeInput As ComboBox
    Friend WithEvents RipFaceRow As TableLayoutPanel
    Friend WithEvents RipFaceLabel As Label
    Friend WithEvents RipFaceInput As Button
    Friend WithEvents RipFaceCount As Label
    Friend WithEvents SlitLineRow As TableLayoutPanel
    Friend WithEvents SlitLineLabel As Label
    Friend WithEvents SlitLineInput As Button
    Friend WithEvents SlitLineCount As Label
    Friend WithEvents LengthReferenceRow As TableLayoutPanel
    Friend WithEvents LengthReferenceLabel As Label
    Friend WithEvents LengthReferenceInput As ComboBox
    Friend WithEvents AutoCornerRow As TableLayoutPanel
    Friend WithEvents AutoCornerLabel As Label
    Friend WithEvents AutoCornerInput As ComboBox
    Friend WithEvents FlangeExtentRow As TableLayoutPanel
    Friend WithEvents FlangeExtentLabel As Label
    Friend WithEvents FlangeExtentInput As ComboBox
    Friend WithEvents FlangeEndShapeRow As TableLayoutPanel
    Friend WithEvents FlangeEndShapeLabel As Label
    Friend WithEvents FlangeEndShapeInput As ComboBox
    Friend WithEvents RangeStartRow As TableLayoutPanel
    Friend WithEvents RangeStartLabel As Label
    Friend WithEvents RangeStartInput As NumericUpDown
    Friend WithEvents RangeStartPickButton As Button
    Friend WithEvents RangeEndRow As TableLayoutPanel
    Friend WithEvents RangeEndLabel As Label
    Friend WithEvents RangeEndInput As NumericUpDown
    Friend WithEvents RangeEndPickButton As Button

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SheetMetalOperationForm))
        Me.LengthReferenceRow = New System.Windows.Forms.TableLayoutPanel()
        Me.LengthReferenceLabel = New System.Windows.Forms.Label()
        Me.LengthReferenceInput = New System.Windows.Forms.ComboBox()
        Me.AutoCornerRow = New System.Windows.Forms.TableLayoutPanel()
        Me.AutoCornerLabel = New System.Windows.Forms.Label()
        Me.AutoCornerInput = New System.Windows.Forms.ComboBox()
        Me.FlangeExtentRow = New System.Windows.Forms.TableLayoutPanel()
        Me.FlangeExtentLabel = New System.Windows.Forms.Label()
        Me.FlangeExtentInput = New System.Windows.Forms.ComboBox()
        Me.FlangeEndShapeRow = New System.Windows.Forms.TableLayoutPanel()
        Me.FlangeEndShapeLabel = New System.Windows.Forms.Label()
        Me.FlangeEndShapeInput = New System.Windows.Forms.ComboBox()
        Me.RangeStartRow = New System.Windows.Forms.TableLayoutPanel()
        Me.RangeStartLabel = New System.Windows.Forms.Label()
        Me.RangeStartInput = New System.Windows.Forms.NumericUpDown()
        Me.RangeStartPickButton = New System.Windows.Forms.Button()
        Me.RangeEndRow = New System.Windows.Forms.TableLayoutPanel()
        Me.RangeEndLabel = New System.Windows.Forms.Label()
        Me.RangeEndInput = New System.Windows.Forms.NumericUpDown()
        Me.RangeEndPickButton = New System.Windows.Forms.Button()
        Me.RipTypeRow = New System.Windows.Forms.TableLayoutPanel()
        Me.RipTypeLabel = New System.Windows.Forms.Label()
        Me.RipTypeInput = New System.Windows.Forms.ComboBox()
        Me.RipFaceRow = New System.Windows.Forms.TableLayoutPanel()
        Me.RipFaceLabel = New System.Windows.Forms.Label()
        Me.RipFaceInput = New System.Windows.Forms.Button()
        Me.RipFaceCount = New System.Windows.Forms.Label()
        Me.SlitLineRow = New System.Windows.Forms.TableLayoutPanel()
        Me.SlitLineLabel = New System.Windows.Forms.Label()
        Me.SlitLineInput = New System.Windows.Forms.Button()
        Me.SlitLineCount = New System.Windows.Forms.Label()
        Me.LayoutRoot = New System.Windows.Forms.TableLayoutPanel()
        Me.DiagramPicture = New System.Windows.Forms.PictureBox()
        Me.HelpLabel = New System.Windows.Forms.Label()
        Me.FieldsPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.BodyRow = New System.Windows.Forms.TableLayoutPanel()
        Me.BodyLabel = New System.Windows.Forms.Label()
        Me.BodyInput = New System.Windows.Forms.Button()
        Me.BodyCount = New System.Windows.Forms.Label()
        Me.ProfileRow = New System.Windows.Forms.TableLayoutPanel()
        Me.ProfileLabel = New System.Windows.Forms.Label()
        Me.ProfileInput = New System.Windows.Forms.Button()
        Me.ProfileCount = New System.Windows.Forms.Label()
        Me.BaseFaceRow = New System.Windows.Forms.TableLayoutPanel()
        Me.BaseFaceLabel = New System.Windows.Forms.Label()
        Me.BaseFaceInput = New System.Windows.Forms.Button()
        Me.BaseFaceCount = New System.Windows.Forms.Label()
        Me.FixedFaceRow = New System.Windows.Forms.TableLayoutPanel()
        Me.FixedFaceLabel = New System.Windows.Forms.Label()
        Me.FixedFaceInput = New System.Windows.Forms.Button()
        Me.FixedFaceCount = New System.Windows.Forms.Label()
        Me.EdgesRow = New System.Windows.Forms.TableLayoutPanel()
        Me.EdgesLabel = New System.Windows.Forms.Label()
        Me.EdgesInput = New System.Windows.Forms.Button()
        Me.EdgesCount = New System.Windows.Forms.Label()
        Me.BendLineRow = New System.Windows.Forms.TableLayoutPanel()
        Me.BendLineLabel = New System.Windows.Forms.Label()
        Me.BendLineInput = New System.Windows.Forms.Button()
        Me.BendLineCount = New System.Windows.Forms.Label()
        Me.BendFaceRow = New System.Windows.Forms.TableLayoutPanel()
        Me.BendFaceLabel = New System.Windows.Forms.Label()
        Me.BendFaceInput = New System.Windows.Forms.Button()
        Me.BendFaceCount = New System.Windows.Forms.Label()
        Me.BendEndsRow = New System.Windows.Forms.TableLayoutPanel()
        Me.BendEndsLabel = New System.Windows.Forms.Label()
        Me.BendEndsInput = New System.Windows.Forms.Button()
        Me.BendEndsCount = New System.Windows.Forms.Label()
        Me.FlangesRow = New System.Windows.Forms.TableLayoutPanel()
        Me.FlangesLabel = New System.Windows.Forms.Label()
        Me.FlangesInput = New System.Windows.Forms.Button()
        Me.FlangesCount = New System.Windows.Forms.Label()
        Me.BendsRow = New System.Windows.Forms.TableLayoutPanel()
        Me.BendsLabel = New System.Windows.Forms.Label()
        Me.BendsInput = New System.Windows.Forms.Button()
        Me.BendsCount = New System.Windows.Forms.Label()
        Me.PlacementRow = New System.Windows.Forms.TableLayoutPanel()
        Me.PlacementLabel = New System.Windows.Forms.Label()
        Me.PlacementInput = New System.Windows.Forms.Button()
        Me.PlacementCount = New System.Windows.Forms.Label()
        Me.ThicknessRow = New System.Windows.Forms.TableLayoutPanel()
        Me.ThicknessLabel = New System.Windows.Forms.Label()
        Me.ThicknessInput = New System.Windows.Forms.NumericUpDown()
        Me.RadiusRow = New System.Windows.Forms.TableLayoutPanel()
        Me.RadiusLabel = New System.Windows.Forms.Label()
        Me.RadiusInput = New System.Windows.Forms.NumericUpDown()
        Me.KFactorRow = New System.Windows.Forms.TableLayoutPanel()
        Me.KFactorLabel = New System.Windows.Forms.Label()
        Me.KFactorInput = New System.Windows.Forms.NumericUpDown()
        Me.LengthRow = New System.Windows.Forms.TableLayoutPanel()
        Me.LengthLabel = New System.Windows.Forms.Label()
        Me.LengthInput = New System.Windows.Forms.NumericUpDown()
        Me.AngleRow = New System.Windows.Forms.TableLayoutPanel()
        Me.AngleLabel = New System.Windows.Forms.Label()
        Me.AngleInput = New System.Windows.Forms.NumericUpDown()
        Me.ReliefWidthRow = New System.Windows.Forms.TableLayoutPanel()
        Me.ReliefWidthLabel = New System.Windows.Forms.Label()
        Me.ReliefWidthInput = New System.Windows.Forms.NumericUpDown()
        Me.ReliefDepthRow = New System.Windows.Forms.TableLayoutPanel()
        Me.ReliefDepthLabel = New System.Windows.Forms.Label()
        Me.ReliefDepthInput = New System.Windows.Forms.NumericUpDown()
        Me.GapRow = New System.Windows.Forms.TableLayoutPanel()
        Me.GapLabel = New System.Windows.Forms.Label()
        Me.GapInput = New System.Windows.Forms.NumericUpDown()
        Me.SettingsScopeRow = New System.Windows.Forms.TableLayoutPanel()
        Me.SettingsScopeLabel = New System.Windows.Forms.Label()
        Me.SettingsScopeInput = New System.Windows.Forms.ComboBox()
        Me.RecognitionModeRow = New System.Windows.Forms.TableLayoutPanel()
        Me.RecognitionModeLabel = New System.Windows.Forms.Label()
        Me.RecognitionModeInput = New System.Windows.Forms.ComboBox()
        Me.ThicknessModeRow = New System.Windows.Forms.TableLayoutPanel()
        Me.ThicknessModeLabel = New System.Windows.Forms.Label()
        Me.ThicknessModeInput = New System.Windows.Forms.ComboBox()
        Me.ThicknessSideRow = New System.Windows.Forms.TableLayoutPanel()
        Me.ThicknessSideLabel = New System.Windows.Forms.Label()
        Me.ThicknessSideInput = New System.Windows.Forms.ComboBox()
        Me.PositionRow = New System.Windows.Forms.TableLayoutPanel()
        Me.PositionLabel = New System.Windows.Forms.Label()
        Me.PositionInput = New System.Windows.Forms.ComboBox()
        Me.ReliefTypeRow = New System.Windows.Forms.TableLayoutPanel()
        Me.ReliefTypeLabel = New System.Windows.Forms.Label()
        Me.ReliefTypeInput = New System.Windows.Forms.ComboBox()
        Me.GapSideRow = New System.Windows.Forms.TableLayoutPanel()
        Me.GapSideLabel = New System.Windows.Forms.Label()
        Me.GapSideInput = New System.Windows.Forms.ComboBox()
        Me.CornerTypeRow = New System.Windows.Forms.TableLayoutPanel()
        Me.CornerTypeLabel = New System.Windows.Forms.Label()
        Me.CornerTypeInput = New System.Windows.Forms.ComboBox()
        Me.UnfoldScopeRow = New System.Windows.Forms.TableLayoutPanel()
        Me.UnfoldScopeLabel = New System.Windows.Forms.Label()
        Me.UnfoldScopeInput = New System.Windows.Forms.ComboBox()
        Me.CheckScopeRow = New System.Windows.Forms.TableLayoutPanel()
        Me.CheckScopeLabel = New System.Windows.Forms.Label()
        Me.CheckScopeInput = New System.Windows.Forms.ComboBox()
        Me.BendLinesRow = New System.Windows.Forms.TableLayoutPanel()
        Me.BendLinesLabel = New System.Windows.Forms.Label()
        Me.BendLinesInput = New System.Windows.Forms.ComboBox()
        Me.AnnotationsRow = New System.Windows.Forms.TableLayoutPanel()
        Me.AnnotationsLabel = New System.Windows.Forms.Label()
        Me.AnnotationsInput = New System.Windows.Forms.ComboBox()
        Me.FormatRow = New System.Windows.Forms.TableLayoutPanel()
        Me.FormatLabel = New System.Windows.Forms.Label()
        Me.FormatInput = New System.Windows.Forms.ComboBox()
        Me.ExportUnitsRow = New System.Windows.Forms.TableLayoutPanel()
        Me.ExportUnitsLabel = New System.Windows.Forms.Label()
        Me.ExportUnitsInput = New System.Windows.Forms.ComboBox()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.FooterPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.CloseActionButton = New System.Windows.Forms.Button()
        Me.ApplyActionButton = New System.Windows.Forms.Button()
        Me.RipTypeRow.SuspendLayout()
        Me.RipFaceRow.SuspendLayout()
        Me.SlitLineRow.SuspendLayout()
        Me.LayoutRoot.SuspendLayout()
        CType(Me.DiagramPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FieldsPanel.SuspendLayout()
        Me.BodyRow.SuspendLayout()
        Me.ProfileRow.SuspendLayout()
        Me.BaseFaceRow.SuspendLayout()
        Me.FixedFaceRow.SuspendLayout()
        Me.EdgesRow.SuspendLayout()
        Me.BendLineRow.SuspendLayout()
        Me.BendFaceRow.SuspendLayout()
        Me.BendEndsRow.SuspendLayout()
        Me.FlangesRow.SuspendLayout()
        Me.BendsRow.SuspendLayout()
        Me.PlacementRow.SuspendLayout()
        Me.ThicknessRow.SuspendLayout()
        CType(Me.ThicknessInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.RadiusRow.SuspendLayout()
        CType(Me.RadiusInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.KFactorRow.SuspendLayout()
        CType(Me.KFactorInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.LengthRow.SuspendLayout()
        CType(Me.LengthInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.AngleRow.SuspendLayout()
        CType(Me.AngleInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ReliefWidthRow.SuspendLayout()
        CType(Me.ReliefWidthInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ReliefDepthRow.SuspendLayout()
        CType(Me.ReliefDepthInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GapRow.SuspendLayout()
        CType(Me.GapInput, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SettingsScopeRow.SuspendLayout()
        Me.RecognitionModeRow.SuspendLayout()
        Me.ThicknessModeRow.SuspendLayout()
        Me.ThicknessSideRow.SuspendLayout()
        Me.PositionRow.SuspendLayout()
        Me.ReliefTypeRow.SuspendLayout()
        Me.GapSideRow.SuspendLayout()
        Me.CornerTypeRow.SuspendLayout()
        Me.UnfoldScopeRow.SuspendLayout()
        Me.CheckScopeRow.SuspendLayout()
        Me.BendLinesRow.SuspendLayout()
        Me.AnnotationsRow.SuspendLayout()
        Me.FormatRow.SuspendLayout()
        Me.ExportUnitsRow.SuspendLayout()
        Me.FooterPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'LayoutRoot
        '
        Me.LayoutRoot.ColumnCount = 1
        Me.LayoutRoot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.LayoutRoot.Controls.Add(Me.DiagramPicture, 0, 0)
        Me.LayoutRoot.Controls.Add(Me.HelpLabel, 0, 1)
        Me.LayoutRoot.Controls.Add(Me.FieldsPanel, 0, 2)
        Me.LayoutRoot.Controls.Add(Me.StatusLabel, 0, 3)
        Me.LayoutRoot.Controls.Add(Me.FooterPanel, 0, 4)
        Me.LayoutRoot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LayoutRoot.Location = New System.Drawing.Point(0, 0)
        Me.LayoutRoot.Name = "LayoutRoot"
        Me.LayoutRoot.Padding = New System.Windows.Forms.Padding(10)
        Me.LayoutRoot.RowCount = 5
        Me.LayoutRoot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 286.0!))
        Me.LayoutRoot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 70.0!))
        Me.LayoutRoot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.LayoutRoot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 72.0!))
        Me.LayoutRoot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 46.0!))
        Me.LayoutRoot.Size = New System.Drawing.Size(590, 790)
        Me.LayoutRoot.TabIndex = 0
        '
        'DiagramPicture
        '
        Me.DiagramPicture.BackColor = System.Drawing.Color.White
        Me.DiagramPicture.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.DiagramPicture.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DiagramPicture.Location = New System.Drawing.Point(13, 13)
        Me.DiagramPicture.Name = "DiagramPicture"
        Me.DiagramPicture.Size = New System.Drawing.Size(564, 280)
        Me.DiagramPicture.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.DiagramPicture.TabIndex = 0
        Me.DiagramPicture.TabStop = False
        '
        'HelpLabel
        '
        Me.HelpLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.HelpLabel.Location = New System.Drawing.Point(13, 296)
        Me.HelpLabel.Name = "HelpLabel"
        Me.HelpLabel.Padding = New System.Windows.Forms.Padding(3, 6, 3, 0)
        Me.HelpLabel.Size = New System.Drawing.Size(564, 70)
        Me.HelpLabel.TabIndex = 1
        Me.HelpLabel.Text = "CAD上で対象を選択し、寸法と条件を指定してください。"
        '
        'FieldsPanel
        '
        Me.FieldsPanel.AutoScroll = True
        Me.FieldsPanel.Controls.Add(Me.RecognitionModeRow)
        Me.FieldsPanel.Controls.Add(Me.RipTypeRow)
        Me.FieldsPanel.Controls.Add(Me.BodyRow)
        Me.FieldsPanel.Controls.Add(Me.RipFaceRow)
        Me.FieldsPanel.Controls.Add(Me.SlitLineRow)
        Me.FieldsPanel.Controls.Add(Me.ProfileRow)
        Me.FieldsPanel.Controls.Add(Me.BaseFaceRow)
        Me.FieldsPanel.Controls.Add(Me.FixedFaceRow)
        Me.FieldsPanel.Controls.Add(Me.EdgesRow)
        Me.FieldsPanel.Controls.Add(Me.FlangeExtentRow)
        Me.FieldsPanel.Controls.Add(Me.FlangeEndShapeRow)
        Me.FieldsPanel.Controls.Add(Me.RangeStartRow)
        Me.FieldsPanel.Controls.Add(Me.RangeEndRow)
        Me.FieldsPanel.Controls.Add(Me.BendLineRow)
        Me.FieldsPanel.Controls.Add(Me.BendFaceRow)
        Me.FieldsPanel.Controls.Add(Me.BendEndsRow)
        Me.FieldsPanel.Controls.Add(Me.FlangesRow)
        Me.FieldsPanel.Controls.Add(Me.BendsRow)
        Me.FieldsPanel.Controls.Add(Me.PlacementRow)
        Me.FieldsPanel.Controls.Add(Me.ThicknessRow)
        Me.FieldsPanel.Controls.Add(Me.RadiusRow)
        Me.FieldsPanel.Controls.Add(Me.KFactorRow)
        Me.FieldsPanel.Controls.Add(Me.LengthRow)
        Me.FieldsPanel.Controls.Add(Me.AngleRow)
        Me.FieldsPanel.Controls.Add(Me.ReliefWidthRow)
        Me.FieldsPanel.Controls.Add(Me.ReliefDepthRow)
        Me.FieldsPanel.Controls.Add(Me.GapRow)
        Me.FieldsPanel.Controls.Add(Me.SettingsScopeRow)
        Me.FieldsPanel.Controls.Add(Me.ThicknessModeRow)
        Me.FieldsPanel.Controls.Add(Me.ThicknessSideRow)
        Me.FieldsPanel.Controls.Add(Me.LengthReferenceRow)
        Me.FieldsPanel.Controls.Add(Me.AutoCornerRow)
        Me.FieldsPanel.Controls.Add(Me.PositionRow)
        Me.FieldsPanel.Controls.Add(Me.ReliefTypeRow)
        Me.FieldsPanel.Controls.Add(Me.GapSideRow)
        Me.FieldsPanel.Controls.Add(Me.CornerTypeRow)
        Me.FieldsPanel.Controls.Add(Me.UnfoldScopeRow)
        Me.FieldsPanel.Controls.Add(Me.CheckScopeRow)
        Me.FieldsPanel.Controls.Add(Me.BendLinesRow)
        Me.FieldsPanel.Controls.Add(Me.AnnotationsRow)
        Me.FieldsPanel.Controls.Add(Me.FormatRow)
        Me.FieldsPanel.Controls.Add(Me.ExportUnitsRow)
        Me.FieldsPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FieldsPanel.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.FieldsPanel.Location = New System.Drawing.Point(13, 369)
        Me.FieldsPanel.Name = "FieldsPanel"
        Me.FieldsPanel.Size = New System.Drawing.Size(564, 290)
        Me.FieldsPanel.TabIndex = 2
        Me.FieldsPanel.WrapContents = False
        '
        'BodyRow
        '
        Me.BodyRow.ColumnCount = 3
        Me.BodyRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.BodyRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.BodyRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.BodyRow.Controls.Add(Me.BodyLabel, 0, 0)
        Me.BodyRow.Controls.Add(Me.BodyInput, 1, 0)
        Me.BodyRow.Controls.Add(Me.BodyCount, 2, 0)
        Me.BodyRow.Location = New System.Drawing.Point(0, 0)
        Me.BodyRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.BodyRow.Name = "BodyRow"
        Me.BodyRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.BodyRow.Size = New System.Drawing.Size(540, 32)
        Me.BodyRow.TabIndex = 0
        Me.BodyRow.Tag = "Body"
        '
        'BodyLabel
        '
        Me.BodyLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BodyLabel.Location = New System.Drawing.Point(3, 0)
        Me.BodyLabel.Name = "BodyLabel"
        Me.BodyLabel.Size = New System.Drawing.Size(242, 32)
        Me.BodyLabel.TabIndex = 0
        Me.BodyLabel.Text = "ソリッド"
        Me.BodyLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BodyInput
        '
        Me.BodyInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BodyInput.Location = New System.Drawing.Point(251, 3)
        Me.BodyInput.Name = "BodyInput"
        Me.BodyInput.Size = New System.Drawing.Size(139, 26)
        Me.BodyInput.TabIndex = 1
        Me.BodyInput.Tag = "Body"
        Me.BodyInput.Text = "CADで選択"
        '
        'BodyCount
        '
        Me.BodyCount.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BodyCount.Location = New System.Drawing.Point(396, 0)
        Me.BodyCount.Name = "BodyCount"
        Me.BodyCount.Size = New System.Drawing.Size(141, 32)
        Me.BodyCount.TabIndex = 2
        Me.BodyCount.Text = "未選択"
        Me.BodyCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ProfileRow
        '
        Me.ProfileRow.ColumnCount = 3
        Me.ProfileRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.ProfileRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.ProfileRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.ProfileRow.Controls.Add(Me.ProfileLabel, 0, 0)
        Me.ProfileRow.Controls.Add(Me.ProfileInput, 1, 0)
        Me.ProfileRow.Controls.Add(Me.ProfileCount, 2, 0)
        Me.ProfileRow.Location = New System.Drawing.Point(0, 36)
        Me.ProfileRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.ProfileRow.Name = "ProfileRow"
        Me.ProfileRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.ProfileRow.Size = New System.Drawing.Size(540, 32)
        Me.ProfileRow.TabIndex = 1
        Me.ProfileRow.Tag = "Profile"
        '
        'ProfileLabel
        '
        Me.ProfileLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ProfileLabel.Location = New System.Drawing.Point(3, 0)
        Me.ProfileLabel.Name = "ProfileLabel"
        Me.ProfileLabel.Size = New System.Drawing.Size(242, 32)
        Me.ProfileLabel.TabIndex = 0
        Me.ProfileLabel.Text = "閉じた輪郭"
        Me.ProfileLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ProfileInput
        '
        Me.ProfileInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ProfileInput.Location = New System.Drawing.Point(251, 3)
        Me.ProfileInput.Name = "ProfileInput"
        Me.ProfileInput.Size = New System.Drawing.Size(139, 26)
        Me.ProfileInput.TabIndex = 1
        Me.ProfileInput.Tag = "Profile"
        Me.ProfileInput.Text = "CADで選択"
        '
        'ProfileCount
        '
        Me.ProfileCount.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ProfileCount.Location = New System.Drawing.Point(396, 0)
        Me.ProfileCount.Name = "ProfileCount"
        Me.ProfileCount.Size = New System.Drawing.Size(141, 32)
        Me.ProfileCount.TabIndex = 2
        Me.ProfileCount.Text = "未選択"
        Me.ProfileCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BaseFaceRow
        '
        Me.BaseFaceRow.ColumnCount = 3
        Me.BaseFaceRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.BaseFaceRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.BaseFaceRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.BaseFaceRow.Controls.Add(Me.BaseFaceLabel, 0, 0)
        Me.BaseFaceRow.Controls.Add(Me.BaseFaceInput, 1, 0)
        Me.BaseFaceRow.Controls.Add(Me.BaseFaceCount, 2, 0)
        Me.BaseFaceRow.Location = New System.Drawing.Point(0, 72)
        Me.BaseFaceRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.BaseFaceRow.Name = "BaseFaceRow"
        Me.BaseFaceRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.BaseFaceRow.Size = New System.Drawing.Size(540, 32)
        Me.BaseFaceRow.TabIndex = 2
        Me.BaseFaceRow.Tag = "BaseFace"
        '
        'BaseFaceLabel
        '
        Me.BaseFaceLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BaseFaceLabel.Location = New System.Drawing.Point(3, 0)
        Me.BaseFaceLabel.Name = "BaseFaceLabel"
        Me.BaseFaceLabel.Size = New System.Drawing.Size(242, 32)
        Me.BaseFaceLabel.TabIndex = 0
        Me.BaseFaceLabel.Text = "基準面"
        Me.BaseFaceLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BaseFaceInput
        '
        Me.BaseFaceInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BaseFaceInput.Location = New System.Drawing.Point(251, 3)
        Me.BaseFaceInput.Name = "BaseFaceInput"
        Me.BaseFaceInput.Size = New System.Drawing.Size(139, 26)
        Me.BaseFaceInput.TabIndex = 1
        Me.BaseFaceInput.Tag = "BaseFace"
        Me.BaseFaceInput.Text = "CADで選択"
        '
        'BaseFaceCount
        '
        Me.BaseFaceCount.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BaseFaceCount.Location = New System.Drawing.Point(396, 0)
        Me.BaseFaceCount.Name = "BaseFaceCount"
        Me.BaseFaceCount.Size = New System.Drawing.Size(141, 32)
        Me.BaseFaceCount.TabIndex = 2
        Me.BaseFaceCount.Text = "未選択"
        Me.BaseFaceCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FixedFaceRow
        '
        Me.FixedFaceRow.ColumnCount = 3
        Me.FixedFaceRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.FixedFaceRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.FixedFaceRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.FixedFaceRow.Controls.Add(Me.FixedFaceLabel, 0, 0)
        Me.FixedFaceRow.Controls.Add(Me.FixedFaceInput, 1, 0)
        Me.FixedFaceRow.Controls.Add(Me.FixedFaceCount, 2, 0)
        Me.FixedFaceRow.Location = New System.Drawing.Point(0, 108)
        Me.FixedFaceRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.FixedFaceRow.Name = "FixedFaceRow"
        Me.FixedFaceRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.FixedFaceRow.Size = New System.Drawing.Size(540, 32)
        Me.FixedFaceRow.TabIndex = 3
        Me.FixedFaceRow.Tag = "FixedFace"
        '
        'FixedFaceLabel
        '
        Me.FixedFaceLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FixedFaceLabel.Location = New System.Drawing.Point(3, 0)
        Me.FixedFaceLabel.Name = "FixedFaceLabel"
        Me.FixedFaceLabel.Size = New System.Drawing.Size(242, 32)
        Me.FixedFaceLabel.TabIndex = 0
        Me.FixedFaceLabel.Text = "固定面"
        Me.FixedFaceLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FixedFaceInput
        '
        Me.FixedFaceInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FixedFaceInput.Location = New System.Drawing.Point(251, 3)
        Me.FixedFaceInput.Name = "FixedFaceInput"
        Me.FixedFaceInput.Size = New System.Drawing.Size(139, 26)
        Me.FixedFaceInput.TabIndex = 1
        Me.FixedFaceInput.Tag = "FixedFace"
        Me.FixedFaceInput.Text = "CADで選択"
        '
        'FixedFaceCount
        '
        Me.FixedFaceCount.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FixedFaceCount.Location = New System.Drawing.Point(396, 0)
        Me.FixedFaceCount.Name = "FixedFaceCount"
        Me.FixedFaceCount.Size = New System.Drawing.Size(141, 32)
        Me.FixedFaceCount.TabIndex = 2
        Me.FixedFaceCount.Text = "未選択"
        Me.FixedFaceCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FlangeExtentRow
        '
        Me.FlangeExtentRow.ColumnCount = 2
        Me.FlangeExtentRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.FlangeExtentRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.FlangeExtentRow.Controls.Add(Me.FlangeExtentLabel, 0, 0)
        Me.FlangeExtentRow.Controls.Add(Me.FlangeExtentInput, 1, 0)
        Me.FlangeExtentRow.Location = New System.Drawing.Point(0, 792)
        Me.FlangeExtentRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.FlangeExtentRow.Name = "FlangeExtentRow"
        Me.FlangeExtentRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.FlangeExtentRow.Size = New System.Drawing.Size(540, 32)
        Me.FlangeExtentRow.TabIndex = 22
        Me.FlangeExtentRow.Tag = "FlangeExtent"
        '
        'FlangeExtentLabel
        '
        Me.FlangeExtentLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlangeExtentLabel.Location = New System.Drawing.Point(3, 0)
        Me.FlangeExtentLabel.Name = "FlangeExtentLabel"
        Me.FlangeExtentLabel.Size = New System.Drawing.Size(242, 32)
        Me.FlangeExtentLabel.TabIndex = 0
        Me.FlangeExtentLabel.Text = "フランジの範囲"
        Me.FlangeExtentLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FlangeExtentInput
        '
        Me.FlangeExtentInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlangeExtentInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.FlangeExtentInput.Location = New System.Drawing.Point(251, 3)
        Me.FlangeExtentInput.Name = "FlangeExtentInput"
        Me.FlangeExtentInput.Size = New System.Drawing.Size(286, 23)
        Me.FlangeExtentInput.TabIndex = 1
        Me.FlangeExtentInput.Tag = "FlangeExtent"
        '
        'LengthReferenceRow
        '
        Me.LengthReferenceRow.ColumnCount = 2
        Me.LengthReferenceRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.LengthReferenceRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.LengthReferenceRow.Controls.Add(Me.LengthReferenceLabel, 0, 0)
        Me.LengthReferenceRow.Controls.Add(Me.LengthReferenceInput, 1, 0)
        Me.LengthReferenceRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.LengthReferenceRow.Name = "LengthReferenceRow"
        Me.LengthReferenceRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.LengthReferenceRow.Size = New System.Drawing.Size(540, 32)
        Me.LengthReferenceRow.Tag = "LengthReference"
        '
        'LengthReferenceLabel
        '
        Me.LengthReferenceLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LengthReferenceLabel.Name = "LengthReferenceLabel"
        Me.LengthReferenceLabel.Text = "長さの基準"
        Me.LengthReferenceLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LengthReferenceInput
        '
        Me.LengthReferenceInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LengthReferenceInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.LengthReferenceInput.Name = "LengthReferenceInput"
        Me.LengthReferenceInput.TabIndex = 1
        Me.LengthReferenceInput.Tag = "LengthReference"
        '
        'AutoCornerRow
        '
        Me.AutoCornerRow.ColumnCount = 2
        Me.AutoCornerRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.AutoCornerRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.AutoCornerRow.Controls.Add(Me.AutoCornerLabel, 0, 0)
        Me.AutoCornerRow.Controls.Add(Me.AutoCornerInput, 1, 0)
        Me.AutoCornerRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.AutoCornerRow.Name = "AutoCornerRow"
        Me.AutoCornerRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.AutoCornerRow.Size = New System.Drawing.Size(540, 32)
        Me.AutoCornerRow.Tag = "AutoCorner"
        '
        'AutoCornerLabel
        '
        Me.AutoCornerLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AutoCornerLabel.Name = "AutoCornerLabel"
        Me.AutoCornerLabel.Text = "コーナー自動調整"
        Me.AutoCornerLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AutoCornerInput
        '
        Me.AutoCornerInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AutoCornerInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.AutoCornerInput.Name = "AutoCornerInput"
        Me.AutoCornerInput.TabIndex = 1
        Me.AutoCornerInput.Tag = "AutoCorner"
        '
        'FlangeEndShapeRow
        '
        Me.FlangeEndShapeRow.ColumnCount = 2
        Me.FlangeEndShapeRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.FlangeEndShapeRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.FlangeEndShapeRow.Controls.Add(Me.FlangeEndShapeLabel, 0, 0)
        Me.FlangeEndShapeRow.Controls.Add(Me.FlangeEndShapeInput, 1, 0)
        Me.FlangeEndShapeRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.FlangeEndShapeRow.Name = "FlangeEndShapeRow"
        Me.FlangeEndShapeRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.FlangeEndShapeRow.Size = New System.Drawing.Size(540, 32)
        Me.FlangeEndShapeRow.Tag = "FlangeEndShape"
        '
        'FlangeEndShapeLabel
        '
        Me.FlangeEndShapeLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlangeEndShapeLabel.Name = "FlangeEndShapeLabel"
        Me.FlangeEndShapeLabel.Text = "端部の形状"
        Me.FlangeEndShapeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FlangeEndShapeInput
        '
        Me.FlangeEndShapeInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlangeEndShapeInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.FlangeEndShapeInput.Name = "FlangeEndShapeInput"
        Me.FlangeEndShapeInput.TabIndex = 1
        Me.FlangeEndShapeInput.Tag = "FlangeEndShape"
        '
        'RangeStartRow
        '
        Me.RangeStartRow.ColumnCount = 3
        Me.RangeStartRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.RangeStartRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.RangeStartRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 86.0!))
        Me.RangeStartRow.Controls.Add(Me.RangeStartLabel, 0, 0)
        Me.RangeStartRow.Controls.Add(Me.RangeStartInput, 1, 0)
        Me.RangeStartRow.Location = New System.Drawing.Point(0, 504)
        Me.RangeStartRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.RangeStartRow.Name = "RangeStartRow"
        Me.RangeStartRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RangeStartRow.Size = New System.Drawing.Size(540, 32)
        Me.RangeStartRow.TabIndex = 14
        Me.RangeStartRow.Tag = "RangeStart"
        '
        'RangeStartLabel
        '
        Me.RangeStartLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RangeStartLabel.Location = New System.Drawing.Point(3, 0)
        Me.RangeStartLabel.Name = "RangeStartLabel"
        Me.RangeStartLabel.Size = New System.Drawing.Size(242, 32)
        Me.RangeStartLabel.TabIndex = 0
        Me.RangeStartLabel.Text = "開始位置（Aから）"
        Me.RangeStartLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'RangeStartInput
        '
        Me.RangeStartInput.DecimalPlaces = 4
        Me.RangeStartInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RangeStartInput.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.RangeStartInput.Location = New System.Drawing.Point(251, 3)
        Me.RangeStartInput.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.RangeStartInput.Name = "RangeStartInput"
        Me.RangeStartInput.Size = New System.Drawing.Size(286, 23)
        Me.RangeStartInput.TabIndex = 1
        Me.RangeStartInput.Tag = "RangeStart"
        Me.RangeStartInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.RangeStartRow.Controls.Add(Me.RangeStartPickButton, 2, 0)
        '
        'RangeStartPickButton
        '
        Me.RangeStartPickButton.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RangeStartPickButton.Name = "RangeStartPickButton"
        Me.RangeStartPickButton.Tag = "RangeStartPoint"
        Me.RangeStartPickButton.Text = "点を指示"
        Me.RangeStartPickButton.TabIndex = 2
        '
        'RangeEndRow
        '
        Me.RangeEndRow.ColumnCount = 3
        Me.RangeEndRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.RangeEndRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.RangeEndRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 86.0!))
        Me.RangeEndRow.Controls.Add(Me.RangeEndLabel, 0, 0)
        Me.RangeEndRow.Controls.Add(Me.RangeEndInput, 1, 0)
        Me.RangeEndRow.Location = New System.Drawing.Point(0, 504)
        Me.RangeEndRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.RangeEndRow.Name = "RangeEndRow"
        Me.RangeEndRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RangeEndRow.Size = New System.Drawing.Size(540, 32)
        Me.RangeEndRow.TabIndex = 14
        Me.RangeEndRow.Tag = "RangeEnd"
        '
        'RangeEndLabel
        '
        Me.RangeEndLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RangeEndLabel.Location = New System.Drawing.Point(3, 0)
        Me.RangeEndLabel.Name = "RangeEndLabel"
        Me.RangeEndLabel.Size = New System.Drawing.Size(242, 32)
        Me.RangeEndLabel.TabIndex = 0
        Me.RangeEndLabel.Text = "終了位置（Aから）"
        Me.RangeEndLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'RangeEndInput
        '
        Me.RangeEndInput.DecimalPlaces = 4
        Me.RangeEndInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RangeEndInput.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.RangeEndInput.Location = New System.Drawing.Point(251, 3)
        Me.RangeEndInput.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.RangeEndInput.Name = "RangeEndInput"
        Me.RangeEndInput.Size = New System.Drawing.Size(286, 23)
        Me.RangeEndInput.TabIndex = 1
        Me.RangeEndInput.Tag = "RangeEnd"
        Me.RangeEndInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.RangeEndRow.Controls.Add(Me.RangeEndPickButton, 2, 0)
        '
        'RangeEndPickButton
        '
        Me.RangeEndPickButton.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RangeEndPickButton.Name = "RangeEndPickButton"
        Me.RangeEndPickButton.Tag = "RangeEndPoint"
        Me.RangeEndPickButton.Text = "点を指示"
        Me.RangeEndPickButton.TabIndex = 2
        '
        'EdgesRow
        '
        Me.EdgesRow.ColumnCount = 3
        Me.EdgesRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.EdgesRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.EdgesRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.EdgesRow.Controls.Add(Me.EdgesLabel, 0, 0)
        Me.EdgesRow.Controls.Add(Me.EdgesInput, 1, 0)
        Me.EdgesRow.Controls.Add(Me.EdgesCount, 2, 0)
        Me.EdgesRow.Location = New System.Drawing.Point(0, 144)
        Me.EdgesRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.EdgesRow.Name = "EdgesRow"
        Me.EdgesRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.EdgesRow.Size = New System.Drawing.Size(540, 32)
        Me.EdgesRow.TabIndex = 4
        Me.EdgesRow.Tag = "Edges"
        '
        'EdgesLabel
        '
        Me.EdgesLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EdgesLabel.Location = New System.Drawing.Point(3, 0)
        Me.EdgesLabel.Name = "EdgesLabel"
        Me.EdgesLabel.Size = New System.Drawing.Size(242, 32)
        Me.EdgesLabel.TabIndex = 0
        Me.EdgesLabel.Text = "エッジ"
        Me.EdgesLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'EdgesInput
        '
        Me.EdgesInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EdgesInput.Location = New System.Drawing.Point(251, 3)
        Me.EdgesInput.Name = "EdgesInput"
        Me.EdgesInput.Size = New System.Drawing.Size(139, 26)
        Me.EdgesInput.TabIndex = 1
        Me.EdgesInput.Tag = "Edges"
        Me.EdgesInput.Text = "CADで選択"
        '
        'EdgesCount
        '
        Me.EdgesCount.Dock = System.Windows.Forms.DockStyle.Fill
        Me.EdgesCount.Location = New System.Drawing.Point(396, 0)
        Me.EdgesCount.Name = "EdgesCount"
        Me.EdgesCount.Size = New System.Drawing.Size(141, 32)
        Me.EdgesCount.TabIndex = 2
        Me.EdgesCount.Text = "未選択"
        Me.EdgesCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BendLineRow
        '
        Me.BendLineRow.ColumnCount = 3
        Me.BendLineRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.BendLineRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.BendLineRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.BendLineRow.Controls.Add(Me.BendLineLabel, 0, 0)
        Me.BendLineRow.Controls.Add(Me.BendLineInput, 1, 0)
        Me.BendLineRow.Controls.Add(Me.BendLineCount, 2, 0)
        Me.BendLineRow.Location = New System.Drawing.Point(0, 180)
        Me.BendLineRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.BendLineRow.Name = "BendLineRow"
        Me.BendLineRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.BendLineRow.Size = New System.Drawing.Size(540, 32)
        Me.BendLineRow.TabIndex = 5
        Me.BendLineRow.Tag = "BendLine"
        '
        'BendLineLabel
        '
        Me.BendLineLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BendLineLabel.Location = New System.Drawing.Point(3, 0)
        Me.BendLineLabel.Name = "BendLineLabel"
        Me.BendLineLabel.Size = New System.Drawing.Size(242, 32)
        Me.BendLineLabel.TabIndex = 0
        Me.BendLineLabel.Text = "曲げ線"
        Me.BendLineLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BendLineInput
        '
        Me.BendLineInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BendLineInput.Location = New System.Drawing.Point(251, 3)
        Me.BendLineInput.Name = "BendLineInput"
        Me.BendLineInput.Size = New System.Drawing.Size(139, 26)
        Me.BendLineInput.TabIndex = 1
        Me.BendLineInput.Tag = "BendLine"
        Me.BendLineInput.Text = "CADで選択"
        '
        'BendLineCount
        '
        Me.BendLineCount.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BendLineCount.Location = New System.Drawing.Point(396, 0)
        Me.BendLineCount.Name = "BendLineCount"
        Me.BendLineCount.Size = New System.Drawing.Size(141, 32)
        Me.BendLineCount.TabIndex = 2
        Me.BendLineCount.Text = "未選択"
        Me.BendLineCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BendFaceRow
        '
        Me.BendFaceRow.ColumnCount = 3
        Me.BendFaceRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.BendFaceRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.BendFaceRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.BendFaceRow.Controls.Add(Me.BendFaceLabel, 0, 0)
        Me.BendFaceRow.Controls.Add(Me.BendFaceInput, 1, 0)
        Me.BendFaceRow.Controls.Add(Me.BendFaceCount, 2, 0)
        Me.BendFaceRow.Location = New System.Drawing.Point(0, 216)
        Me.BendFaceRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.BendFaceRow.Name = "BendFaceRow"
        Me.BendFaceRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.BendFaceRow.Size = New System.Drawing.Size(540, 32)
        Me.BendFaceRow.TabIndex = 6
        Me.BendFaceRow.Tag = "BendFace"
        '
        'BendFaceLabel
        '
        Me.BendFaceLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BendFaceLabel.Location = New System.Drawing.Point(3, 0)
        Me.BendFaceLabel.Name = "BendFaceLabel"
        Me.BendFaceLabel.Size = New System.Drawing.Size(242, 32)
        Me.BendFaceLabel.TabIndex = 0
        Me.BendFaceLabel.Text = "曲げ面"
        Me.BendFaceLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BendFaceInput
        '
        Me.BendFaceInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BendFaceInput.Location = New System.Drawing.Point(251, 3)
        Me.BendFaceInput.Name = "BendFaceInput"
        Me.BendFaceInput.Size = New System.Drawing.Size(139, 26)
        Me.BendFaceInput.TabIndex = 1
        Me.BendFaceInput.Tag = "BendFace"
        Me.BendFaceInput.Text = "CADで選択"
        '
        'BendFaceCount
        '
        Me.BendFaceCount.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BendFaceCount.Location = New System.Drawing.Point(396, 0)
        Me.BendFaceCount.Name = "BendFaceCount"
        Me.BendFaceCount.Size = New System.Drawing.Size(141, 32)
        Me.BendFaceCount.TabIndex = 2
        Me.BendFaceCount.Text = "未選択"
        Me.BendFaceCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BendEndsRow
        '
        Me.BendEndsRow.ColumnCount = 3
        Me.BendEndsRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.BendEndsRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.BendEndsRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.BendEndsRow.Controls.Add(Me.BendEndsLabel, 0, 0)
        Me.BendEndsRow.Controls.Add(Me.BendEndsInput, 1, 0)
        Me.BendEndsRow.Controls.Add(Me.BendEndsCount, 2, 0)
        Me.BendEndsRow.Location = New System.Drawing.Point(0, 252)
        Me.BendEndsRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.BendEndsRow.Name = "BendEndsRow"
        Me.BendEndsRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.BendEndsRow.Size = New System.Drawing.Size(540, 32)
        Me.BendEndsRow.TabIndex = 7
        Me.BendEndsRow.Tag = "BendEnds"
        '
        'BendEndsLabel
        '
        Me.BendEndsLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BendEndsLabel.Location = New System.Drawing.Point(3, 0)
        Me.BendEndsLabel.Name = "BendEndsLabel"
        Me.BendEndsLabel.Size = New System.Drawing.Size(242, 32)
        Me.BendEndsLabel.TabIndex = 0
        Me.BendEndsLabel.Text = "曲げ端部のエッジ"
        Me.BendEndsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BendEndsInput
        '
        Me.BendEndsInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BendEndsInput.Location = New System.Drawing.Point(251, 3)
        Me.BendEndsInput.Name = "BendEndsInput"
        Me.BendEndsInput.Size = New System.Drawing.Size(139, 26)
        Me.BendEndsInput.TabIndex = 1
        Me.BendEndsInput.Tag = "BendEnds"
        Me.BendEndsInput.Text = "CADで選択"
        '
        'BendEndsCount
        '
        Me.BendEndsCount.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BendEndsCount.Location = New System.Drawing.Point(396, 0)
        Me.BendEndsCount.Name = "BendEndsCount"
        Me.BendEndsCount.Size = New System.Drawing.Size(141, 32)
        Me.BendEndsCount.TabIndex = 2
        Me.BendEndsCount.Text = "未選択"
        Me.BendEndsCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FlangesRow
        '
        Me.FlangesRow.ColumnCount = 3
        Me.FlangesRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.FlangesRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.FlangesRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.FlangesRow.Controls.Add(Me.FlangesLabel, 0, 0)
        Me.FlangesRow.Controls.Add(Me.FlangesInput, 1, 0)
        Me.FlangesRow.Controls.Add(Me.FlangesCount, 2, 0)
        Me.FlangesRow.Location = New System.Drawing.Point(0, 288)
        Me.FlangesRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.FlangesRow.Name = "FlangesRow"
        Me.FlangesRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.FlangesRow.Size = New System.Drawing.Size(540, 32)
        Me.FlangesRow.TabIndex = 8
        Me.FlangesRow.Tag = "Flanges"
        '
        'FlangesLabel
        '
        Me.FlangesLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlangesLabel.Location = New System.Drawing.Point(3, 0)
        Me.FlangesLabel.Name = "FlangesLabel"
        Me.FlangesLabel.Size = New System.Drawing.Size(242, 32)
        Me.FlangesLabel.TabIndex = 0
        Me.FlangesLabel.Text = "隣接フランジ面"
        Me.FlangesLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FlangesInput
        '
        Me.FlangesInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlangesInput.Location = New System.Drawing.Point(251, 3)
        Me.FlangesInput.Name = "FlangesInput"
        Me.FlangesInput.Size = New System.Drawing.Size(139, 26)
        Me.FlangesInput.TabIndex = 1
        Me.FlangesInput.Tag = "Flanges"
        Me.FlangesInput.Text = "CADで選択"
        '
        'FlangesCount
        '
        Me.FlangesCount.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FlangesCount.Location = New System.Drawing.Point(396, 0)
        Me.FlangesCount.Name = "FlangesCount"
        Me.FlangesCount.Size = New System.Drawing.Size(141, 32)
        Me.FlangesCount.TabIndex = 2
        Me.FlangesCount.Text = "未選択"
        Me.FlangesCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BendsRow
        '
        Me.BendsRow.ColumnCount = 3
        Me.BendsRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.BendsRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.BendsRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.BendsRow.Controls.Add(Me.BendsLabel, 0, 0)
        Me.BendsRow.Controls.Add(Me.BendsInput, 1, 0)
        Me.BendsRow.Controls.Add(Me.BendsCount, 2, 0)
        Me.BendsRow.Location = New System.Drawing.Point(0, 324)
        Me.BendsRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.BendsRow.Name = "BendsRow"
        Me.BendsRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.BendsRow.Size = New System.Drawing.Size(540, 32)
        Me.BendsRow.TabIndex = 9
        Me.BendsRow.Tag = "Bends"
        '
        'BendsLabel
        '
        Me.BendsLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BendsLabel.Location = New System.Drawing.Point(3, 0)
        Me.BendsLabel.Name = "BendsLabel"
        Me.BendsLabel.Size = New System.Drawing.Size(242, 32)
        Me.BendsLabel.TabIndex = 0
        Me.BendsLabel.Text = "対象の曲げ面"
        Me.BendsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BendsInput
        '
        Me.BendsInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BendsInput.Location = New System.Drawing.Point(251, 3)
        Me.BendsInput.Name = "BendsInput"
        Me.BendsInput.Size = New System.Drawing.Size(139, 26)
        Me.BendsInput.TabIndex = 1
        Me.BendsInput.Tag = "Bends"
        Me.BendsInput.Text = "CADで選択"
        '
        'BendsCount
        '
        Me.BendsCount.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BendsCount.Location = New System.Drawing.Point(396, 0)
        Me.BendsCount.Name = "BendsCount"
        Me.BendsCount.Size = New System.Drawing.Size(141, 32)
        Me.BendsCount.TabIndex = 2
        Me.BendsCount.Text = "未選択"
        Me.BendsCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PlacementRow
        '
        Me.PlacementRow.ColumnCount = 3
        Me.PlacementRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.PlacementRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.PlacementRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.PlacementRow.Controls.Add(Me.PlacementLabel, 0, 0)
        Me.PlacementRow.Controls.Add(Me.PlacementInput, 1, 0)
        Me.PlacementRow.Controls.Add(Me.PlacementCount, 2, 0)
        Me.PlacementRow.Location = New System.Drawing.Point(0, 360)
        Me.PlacementRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.PlacementRow.Name = "PlacementRow"
        Me.PlacementRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.PlacementRow.Size = New System.Drawing.Size(540, 32)
        Me.PlacementRow.TabIndex = 10
        Me.PlacementRow.Tag = "Placement"
        '
        'PlacementLabel
        '
        Me.PlacementLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PlacementLabel.Location = New System.Drawing.Point(3, 0)
        Me.PlacementLabel.Name = "PlacementLabel"
        Me.PlacementLabel.Size = New System.Drawing.Size(242, 32)
        Me.PlacementLabel.TabIndex = 0
        Me.PlacementLabel.Text = "展開図の配置位置"
        Me.PlacementLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PlacementInput
        '
        Me.PlacementInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PlacementInput.Location = New System.Drawing.Point(251, 3)
        Me.PlacementInput.Name = "PlacementInput"
        Me.PlacementInput.Size = New System.Drawing.Size(139, 26)
        Me.PlacementInput.TabIndex = 1
        Me.PlacementInput.Tag = "Placement"
        Me.PlacementInput.Text = "CADで選択"
        '
        'PlacementCount
        '
        Me.PlacementCount.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PlacementCount.Location = New System.Drawing.Point(396, 0)
        Me.PlacementCount.Name = "PlacementCount"
        Me.PlacementCount.Size = New System.Drawing.Size(141, 32)
        Me.PlacementCount.TabIndex = 2
        Me.PlacementCount.Text = "未選択"
        Me.PlacementCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ThicknessRow
        '
        Me.ThicknessRow.ColumnCount = 2
        Me.ThicknessRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.ThicknessRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.ThicknessRow.Controls.Add(Me.ThicknessLabel, 0, 0)
        Me.ThicknessRow.Controls.Add(Me.ThicknessInput, 1, 0)
        Me.ThicknessRow.Location = New System.Drawing.Point(0, 396)
        Me.ThicknessRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.ThicknessRow.Name = "ThicknessRow"
        Me.ThicknessRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.ThicknessRow.Size = New System.Drawing.Size(540, 32)
        Me.ThicknessRow.TabIndex = 11
        Me.ThicknessRow.Tag = "Thickness"
        '
        'ThicknessLabel
        '
        Me.ThicknessLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ThicknessLabel.Location = New System.Drawing.Point(3, 0)
        Me.ThicknessLabel.Name = "ThicknessLabel"
        Me.ThicknessLabel.Size = New System.Drawing.Size(242, 32)
        Me.ThicknessLabel.TabIndex = 0
        Me.ThicknessLabel.Text = "板厚"
        Me.ThicknessLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ThicknessInput
        '
        Me.ThicknessInput.DecimalPlaces = 4
        Me.ThicknessInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ThicknessInput.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.ThicknessInput.Location = New System.Drawing.Point(251, 3)
        Me.ThicknessInput.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.ThicknessInput.Minimum = New Decimal(New Integer() {1, 0, 0, 262144})
        Me.ThicknessInput.Name = "ThicknessInput"
        Me.ThicknessInput.Size = New System.Drawing.Size(286, 23)
        Me.ThicknessInput.TabIndex = 1
        Me.ThicknessInput.Tag = "Thickness"
        Me.ThicknessInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ThicknessInput.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'RadiusRow
        '
        Me.RadiusRow.ColumnCount = 2
        Me.RadiusRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.RadiusRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.RadiusRow.Controls.Add(Me.RadiusLabel, 0, 0)
        Me.RadiusRow.Controls.Add(Me.RadiusInput, 1, 0)
        Me.RadiusRow.Location = New System.Drawing.Point(0, 432)
        Me.RadiusRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.RadiusRow.Name = "RadiusRow"
        Me.RadiusRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RadiusRow.Size = New System.Drawing.Size(540, 32)
        Me.RadiusRow.TabIndex = 12
        Me.RadiusRow.Tag = "Radius"
        '
        'RadiusLabel
        '
        Me.RadiusLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RadiusLabel.Location = New System.Drawing.Point(3, 0)
        Me.RadiusLabel.Name = "RadiusLabel"
        Me.RadiusLabel.Size = New System.Drawing.Size(242, 32)
        Me.RadiusLabel.TabIndex = 0
        Me.RadiusLabel.Text = "内側曲げ半径"
        Me.RadiusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'RadiusInput
        '
        Me.RadiusInput.DecimalPlaces = 4
        Me.RadiusInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RadiusInput.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.RadiusInput.Location = New System.Drawing.Point(251, 3)
        Me.RadiusInput.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.RadiusInput.Minimum = New Decimal(New Integer() {1, 0, 0, 262144})
        Me.RadiusInput.Name = "RadiusInput"
        Me.RadiusInput.Size = New System.Drawing.Size(286, 23)
        Me.RadiusInput.TabIndex = 1
        Me.RadiusInput.Tag = "Radius"
        Me.RadiusInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.RadiusInput.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'KFactorRow
        '
        Me.KFactorRow.ColumnCount = 2
        Me.KFactorRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.KFactorRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.KFactorRow.Controls.Add(Me.KFactorLabel, 0, 0)
        Me.KFactorRow.Controls.Add(Me.KFactorInput, 1, 0)
        Me.KFactorRow.Location = New System.Drawing.Point(0, 468)
        Me.KFactorRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.KFactorRow.Name = "KFactorRow"
        Me.KFactorRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.KFactorRow.Size = New System.Drawing.Size(540, 32)
        Me.KFactorRow.TabIndex = 13
        Me.KFactorRow.Tag = "KFactor"
        '
        'KFactorLabel
        '
        Me.KFactorLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.KFactorLabel.Location = New System.Drawing.Point(3, 0)
        Me.KFactorLabel.Name = "KFactorLabel"
        Me.KFactorLabel.Size = New System.Drawing.Size(242, 32)
        Me.KFactorLabel.TabIndex = 0
        Me.KFactorLabel.Text = "K係数"
        Me.KFactorLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'KFactorInput
        '
        Me.KFactorInput.DecimalPlaces = 4
        Me.KFactorInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.KFactorInput.Increment = New Decimal(New Integer() {1, 0, 0, 131072})
        Me.KFactorInput.Location = New System.Drawing.Point(251, 3)
        Me.KFactorInput.Maximum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.KFactorInput.Name = "KFactorInput"
        Me.KFactorInput.Size = New System.Drawing.Size(286, 23)
        Me.KFactorInput.TabIndex = 1
        Me.KFactorInput.Tag = "KFactor"
        Me.KFactorInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.KFactorInput.Value = New Decimal(New Integer() {4, 0, 0, 65536})
        '
        'LengthRow
        '
        Me.LengthRow.ColumnCount = 2
        Me.LengthRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.LengthRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.LengthRow.Controls.Add(Me.LengthLabel, 0, 0)
        Me.LengthRow.Controls.Add(Me.LengthInput, 1, 0)
        Me.LengthRow.Location = New System.Drawing.Point(0, 504)
        Me.LengthRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.LengthRow.Name = "LengthRow"
        Me.LengthRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.LengthRow.Size = New System.Drawing.Size(540, 32)
        Me.LengthRow.TabIndex = 14
        Me.LengthRow.Tag = "Length"
        '
        'LengthLabel
        '
        Me.LengthLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LengthLabel.Location = New System.Drawing.Point(3, 0)
        Me.LengthLabel.Name = "LengthLabel"
        Me.LengthLabel.Size = New System.Drawing.Size(242, 32)
        Me.LengthLabel.TabIndex = 0
        Me.LengthLabel.Text = "フランジ長さ"
        Me.LengthLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'LengthInput
        '
        Me.LengthInput.DecimalPlaces = 4
        Me.LengthInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LengthInput.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.LengthInput.Location = New System.Drawing.Point(251, 3)
        Me.LengthInput.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.LengthInput.Minimum = New Decimal(New Integer() {1, 0, 0, 262144})
        Me.LengthInput.Name = "LengthInput"
        Me.LengthInput.Size = New System.Drawing.Size(286, 23)
        Me.LengthInput.TabIndex = 1
        Me.LengthInput.Tag = "Length"
        Me.LengthInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.LengthInput.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'AngleRow
        '
        Me.AngleRow.ColumnCount = 2
        Me.AngleRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.AngleRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.AngleRow.Controls.Add(Me.AngleLabel, 0, 0)
        Me.AngleRow.Controls.Add(Me.AngleInput, 1, 0)
        Me.AngleRow.Location = New System.Drawing.Point(0, 540)
        Me.AngleRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.AngleRow.Name = "AngleRow"
        Me.AngleRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.AngleRow.Size = New System.Drawing.Size(540, 32)
        Me.AngleRow.TabIndex = 15
        Me.AngleRow.Tag = "Angle"
        '
        'AngleLabel
        '
        Me.AngleLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AngleLabel.Location = New System.Drawing.Point(3, 0)
        Me.AngleLabel.Name = "AngleLabel"
        Me.AngleLabel.Size = New System.Drawing.Size(242, 32)
        Me.AngleLabel.TabIndex = 0
        Me.AngleLabel.Text = "曲げ角度（度）"
        Me.AngleLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AngleInput
        '
        Me.AngleInput.DecimalPlaces = 4
        Me.AngleInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AngleInput.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.AngleInput.Location = New System.Drawing.Point(251, 3)
        Me.AngleInput.Maximum = New Decimal(New Integer() {1799, 0, 0, 65536})
        Me.AngleInput.Minimum = New Decimal(New Integer() {1799, 0, 0, -2147418112})
        Me.AngleInput.Name = "AngleInput"
        Me.AngleInput.Size = New System.Drawing.Size(286, 23)
        Me.AngleInput.TabIndex = 1
        Me.AngleInput.Tag = "Angle"
        Me.AngleInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.AngleInput.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'ReliefWidthRow
        '
        Me.ReliefWidthRow.ColumnCount = 2
        Me.ReliefWidthRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.ReliefWidthRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.ReliefWidthRow.Controls.Add(Me.ReliefWidthLabel, 0, 0)
        Me.ReliefWidthRow.Controls.Add(Me.ReliefWidthInput, 1, 0)
        Me.ReliefWidthRow.Location = New System.Drawing.Point(0, 576)
        Me.ReliefWidthRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.ReliefWidthRow.Name = "ReliefWidthRow"
        Me.ReliefWidthRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.ReliefWidthRow.Size = New System.Drawing.Size(540, 32)
        Me.ReliefWidthRow.TabIndex = 16
        Me.ReliefWidthRow.Tag = "ReliefWidth"
        '
        'ReliefWidthLabel
        '
        Me.ReliefWidthLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ReliefWidthLabel.Location = New System.Drawing.Point(3, 0)
        Me.ReliefWidthLabel.Name = "ReliefWidthLabel"
        Me.ReliefWidthLabel.Size = New System.Drawing.Size(242, 32)
        Me.ReliefWidthLabel.TabIndex = 0
        Me.ReliefWidthLabel.Text = "逃げ幅"
        Me.ReliefWidthLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ReliefWidthInput
        '
        Me.ReliefWidthInput.DecimalPlaces = 4
        Me.ReliefWidthInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ReliefWidthInput.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.ReliefWidthInput.Location = New System.Drawing.Point(251, 3)
        Me.ReliefWidthInput.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.ReliefWidthInput.Minimum = New Decimal(New Integer() {1, 0, 0, 262144})
        Me.ReliefWidthInput.Name = "ReliefWidthInput"
        Me.ReliefWidthInput.Size = New System.Drawing.Size(286, 23)
        Me.ReliefWidthInput.TabIndex = 1
        Me.ReliefWidthInput.Tag = "ReliefWidth"
        Me.ReliefWidthInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ReliefWidthInput.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'ReliefDepthRow
        '
        Me.ReliefDepthRow.ColumnCount = 2
        Me.ReliefDepthRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.ReliefDepthRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.ReliefDepthRow.Controls.Add(Me.ReliefDepthLabel, 0, 0)
        Me.ReliefDepthRow.Controls.Add(Me.ReliefDepthInput, 1, 0)
        Me.ReliefDepthRow.Location = New System.Drawing.Point(0, 612)
        Me.ReliefDepthRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.ReliefDepthRow.Name = "ReliefDepthRow"
        Me.ReliefDepthRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.ReliefDepthRow.Size = New System.Drawing.Size(540, 32)
        Me.ReliefDepthRow.TabIndex = 17
        Me.ReliefDepthRow.Tag = "ReliefDepth"
        '
        'ReliefDepthLabel
        '
        Me.ReliefDepthLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ReliefDepthLabel.Location = New System.Drawing.Point(3, 0)
        Me.ReliefDepthLabel.Name = "ReliefDepthLabel"
        Me.ReliefDepthLabel.Size = New System.Drawing.Size(242, 32)
        Me.ReliefDepthLabel.TabIndex = 0
        Me.ReliefDepthLabel.Text = "逃げ深さ"
        Me.ReliefDepthLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ReliefDepthInput
        '
        Me.ReliefDepthInput.DecimalPlaces = 4
        Me.ReliefDepthInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ReliefDepthInput.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.ReliefDepthInput.Location = New System.Drawing.Point(251, 3)
        Me.ReliefDepthInput.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.ReliefDepthInput.Minimum = New Decimal(New Integer() {1, 0, 0, 262144})
        Me.ReliefDepthInput.Name = "ReliefDepthInput"
        Me.ReliefDepthInput.Size = New System.Drawing.Size(286, 23)
        Me.ReliefDepthInput.TabIndex = 1
        Me.ReliefDepthInput.Tag = "ReliefDepth"
        Me.ReliefDepthInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ReliefDepthInput.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'GapRow
        '
        Me.GapRow.ColumnCount = 2
        Me.GapRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.GapRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.GapRow.Controls.Add(Me.GapLabel, 0, 0)
        Me.GapRow.Controls.Add(Me.GapInput, 1, 0)
        Me.GapRow.Location = New System.Drawing.Point(0, 648)
        Me.GapRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.GapRow.Name = "GapRow"
        Me.GapRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.GapRow.Size = New System.Drawing.Size(540, 32)
        Me.GapRow.TabIndex = 18
        Me.GapRow.Tag = "Gap"
        '
        'GapLabel
        '
        Me.GapLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GapLabel.Location = New System.Drawing.Point(3, 0)
        Me.GapLabel.Name = "GapLabel"
        Me.GapLabel.Size = New System.Drawing.Size(242, 32)
        Me.GapLabel.TabIndex = 0
        Me.GapLabel.Text = "隙間幅"
        Me.GapLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GapInput
        '
        Me.GapInput.DecimalPlaces = 4
        Me.GapInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GapInput.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.GapInput.Location = New System.Drawing.Point(251, 3)
        Me.GapInput.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.GapInput.Minimum = New Decimal(New Integer() {1, 0, 0, 262144})
        Me.GapInput.Name = "GapInput"
        Me.GapInput.Size = New System.Drawing.Size(286, 23)
        Me.GapInput.TabIndex = 1
        Me.GapInput.Tag = "Gap"
        Me.GapInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.GapInput.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'SettingsScopeRow
        '
        Me.SettingsScopeRow.ColumnCount = 2
        Me.SettingsScopeRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.SettingsScopeRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.SettingsScopeRow.Controls.Add(Me.SettingsScopeLabel, 0, 0)
        Me.SettingsScopeRow.Controls.Add(Me.SettingsScopeInput, 1, 0)
        Me.SettingsScopeRow.Location = New System.Drawing.Point(0, 684)
        Me.SettingsScopeRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.SettingsScopeRow.Name = "SettingsScopeRow"
        Me.SettingsScopeRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.SettingsScopeRow.Size = New System.Drawing.Size(540, 32)
        Me.SettingsScopeRow.TabIndex = 19
        Me.SettingsScopeRow.Tag = "SettingsScope"
        '
        'SettingsScopeLabel
        '
        Me.SettingsScopeLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SettingsScopeLabel.Location = New System.Drawing.Point(3, 0)
        Me.SettingsScopeLabel.Name = "SettingsScopeLabel"
        Me.SettingsScopeLabel.Size = New System.Drawing.Size(242, 32)
        Me.SettingsScopeLabel.TabIndex = 0
        Me.SettingsScopeLabel.Text = "設定対象"
        Me.SettingsScopeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SettingsScopeInput
        '
        Me.SettingsScopeInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SettingsScopeInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.SettingsScopeInput.Location = New System.Drawing.Point(251, 3)
        Me.SettingsScopeInput.Name = "SettingsScopeInput"
        Me.SettingsScopeInput.Size = New System.Drawing.Size(286, 23)
        Me.SettingsScopeInput.TabIndex = 1
        Me.SettingsScopeInput.Tag = "SettingsScope"
        '
        'RecognitionModeRow
        '
        Me.RecognitionModeRow.ColumnCount = 2
        Me.RecognitionModeRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.RecognitionModeRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.RecognitionModeRow.Controls.Add(Me.RecognitionModeLabel, 0, 0)
        Me.RecognitionModeRow.Controls.Add(Me.RecognitionModeInput, 1, 0)
        Me.RecognitionModeRow.Location = New System.Drawing.Point(0, 720)
        Me.RecognitionModeRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.RecognitionModeRow.Name = "RecognitionModeRow"
        Me.RecognitionModeRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RecognitionModeRow.Size = New System.Drawing.Size(540, 32)
        Me.RecognitionModeRow.TabIndex = 0
        Me.RecognitionModeRow.Tag = "RecognitionMode"
        '
        'RecognitionModeLabel
        '
        Me.RecognitionModeLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RecognitionModeLabel.Location = New System.Drawing.Point(3, 0)
        Me.RecognitionModeLabel.Name = "RecognitionModeLabel"
        Me.RecognitionModeLabel.Size = New System.Drawing.Size(242, 32)
        Me.RecognitionModeLabel.TabIndex = 0
        Me.RecognitionModeLabel.Text = "変換方法"
        Me.RecognitionModeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'RecognitionModeInput
        '
        Me.RecognitionModeInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RecognitionModeInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.RecognitionModeInput.Location = New System.Drawing.Point(251, 3)
        Me.RecognitionModeInput.Name = "RecognitionModeInput"
        Me.RecognitionModeInput.Size = New System.Drawing.Size(286, 23)
        Me.RecognitionModeInput.TabIndex = 1
        Me.RecognitionModeInput.Tag = "RecognitionMode"
        '
        'ThicknessModeRow
        '
        Me.ThicknessModeRow.ColumnCount = 2
        Me.ThicknessModeRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.ThicknessModeRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.ThicknessModeRow.Controls.Add(Me.ThicknessModeLabel, 0, 0)
        Me.ThicknessModeRow.Controls.Add(Me.ThicknessModeInput, 1, 0)
        Me.ThicknessModeRow.Location = New System.Drawing.Point(0, 720)
        Me.ThicknessModeRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.ThicknessModeRow.Name = "ThicknessModeRow"
        Me.ThicknessModeRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.ThicknessModeRow.Size = New System.Drawing.Size(540, 32)
        Me.ThicknessModeRow.TabIndex = 20
        Me.ThicknessModeRow.Tag = "ThicknessMode"
        '
        'ThicknessModeLabel
        '
        Me.ThicknessModeLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ThicknessModeLabel.Location = New System.Drawing.Point(3, 0)
        Me.ThicknessModeLabel.Name = "ThicknessModeLabel"
        Me.ThicknessModeLabel.Size = New System.Drawing.Size(242, 32)
        Me.ThicknessModeLabel.TabIndex = 0
        Me.ThicknessModeLabel.Text = "板厚の指定"
        Me.ThicknessModeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ThicknessModeInput
        '
        Me.ThicknessModeInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ThicknessModeInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ThicknessModeInput.Location = New System.Drawing.Point(251, 3)
        Me.ThicknessModeInput.Name = "ThicknessModeInput"
        Me.ThicknessModeInput.Size = New System.Drawing.Size(286, 23)
        Me.ThicknessModeInput.TabIndex = 1
        Me.ThicknessModeInput.Tag = "ThicknessMode"
        '
        'ThicknessSideRow
        '
        Me.ThicknessSideRow.ColumnCount = 2
        Me.ThicknessSideRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.ThicknessSideRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.ThicknessSideRow.Controls.Add(Me.ThicknessSideLabel, 0, 0)
        Me.ThicknessSideRow.Controls.Add(Me.ThicknessSideInput, 1, 0)
        Me.ThicknessSideRow.Location = New System.Drawing.Point(0, 756)
        Me.ThicknessSideRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.ThicknessSideRow.Name = "ThicknessSideRow"
        Me.ThicknessSideRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.ThicknessSideRow.Size = New System.Drawing.Size(540, 32)
        Me.ThicknessSideRow.TabIndex = 21
        Me.ThicknessSideRow.Tag = "ThicknessSide"
        '
        'ThicknessSideLabel
        '
        Me.ThicknessSideLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ThicknessSideLabel.Location = New System.Drawing.Point(3, 0)
        Me.ThicknessSideLabel.Name = "ThicknessSideLabel"
        Me.ThicknessSideLabel.Size = New System.Drawing.Size(242, 32)
        Me.ThicknessSideLabel.TabIndex = 0
        Me.ThicknessSideLabel.Text = "厚みの方向"
        Me.ThicknessSideLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ThicknessSideInput
        '
        Me.ThicknessSideInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ThicknessSideInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ThicknessSideInput.Location = New System.Drawing.Point(251, 3)
        Me.ThicknessSideInput.Name = "ThicknessSideInput"
        Me.ThicknessSideInput.Size = New System.Drawing.Size(286, 23)
        Me.ThicknessSideInput.TabIndex = 1
        Me.ThicknessSideInput.Tag = "ThicknessSide"
        '
        'PositionRow
        '
        Me.PositionRow.ColumnCount = 2
        Me.PositionRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.PositionRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.PositionRow.Controls.Add(Me.PositionLabel, 0, 0)
        Me.PositionRow.Controls.Add(Me.PositionInput, 1, 0)
        Me.PositionRow.Location = New System.Drawing.Point(0, 792)
        Me.PositionRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.PositionRow.Name = "PositionRow"
        Me.PositionRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.PositionRow.Size = New System.Drawing.Size(540, 32)
        Me.PositionRow.TabIndex = 22
        Me.PositionRow.Tag = "Position"
        '
        'PositionLabel
        '
        Me.PositionLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PositionLabel.Location = New System.Drawing.Point(3, 0)
        Me.PositionLabel.Name = "PositionLabel"
        Me.PositionLabel.Size = New System.Drawing.Size(242, 32)
        Me.PositionLabel.TabIndex = 0
        Me.PositionLabel.Text = "曲げ位置の基準"
        Me.PositionLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PositionInput
        '
        Me.PositionInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PositionInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.PositionInput.Location = New System.Drawing.Point(251, 3)
        Me.PositionInput.Name = "PositionInput"
        Me.PositionInput.Size = New System.Drawing.Size(286, 23)
        Me.PositionInput.TabIndex = 1
        Me.PositionInput.Tag = "Position"
        '
        'ReliefTypeRow
        '
        Me.ReliefTypeRow.ColumnCount = 2
        Me.ReliefTypeRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.ReliefTypeRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.ReliefTypeRow.Controls.Add(Me.ReliefTypeLabel, 0, 0)
        Me.ReliefTypeRow.Controls.Add(Me.ReliefTypeInput, 1, 0)
        Me.ReliefTypeRow.Location = New System.Drawing.Point(0, 828)
        Me.ReliefTypeRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.ReliefTypeRow.Name = "ReliefTypeRow"
        Me.ReliefTypeRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.ReliefTypeRow.Size = New System.Drawing.Size(540, 32)
        Me.ReliefTypeRow.TabIndex = 23
        Me.ReliefTypeRow.Tag = "ReliefType"
        '
        'ReliefTypeLabel
        '
        Me.ReliefTypeLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ReliefTypeLabel.Location = New System.Drawing.Point(3, 0)
        Me.ReliefTypeLabel.Name = "ReliefTypeLabel"
        Me.ReliefTypeLabel.Size = New System.Drawing.Size(242, 32)
        Me.ReliefTypeLabel.TabIndex = 0
        Me.ReliefTypeLabel.Text = "逃げ形状"
        Me.ReliefTypeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ReliefTypeInput
        '
        Me.ReliefTypeInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ReliefTypeInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ReliefTypeInput.Location = New System.Drawing.Point(251, 3)
        Me.ReliefTypeInput.Name = "ReliefTypeInput"
        Me.ReliefTypeInput.Size = New System.Drawing.Size(286, 23)
        Me.ReliefTypeInput.TabIndex = 1
        Me.ReliefTypeInput.Tag = "ReliefType"
        '
        'RipTypeRow
        '
        Me.RipTypeRow.ColumnCount = 2
        Me.RipTypeRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.RipTypeRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.RipTypeRow.Controls.Add(Me.RipTypeLabel, 0, 0)
        Me.RipTypeRow.Controls.Add(Me.RipTypeInput, 1, 0)
        Me.RipTypeRow.Location = New System.Drawing.Point(0, 864)
        Me.RipTypeRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.RipTypeRow.Name = "RipTypeRow"
        Me.RipTypeRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RipTypeRow.Size = New System.Drawing.Size(540, 32)
        Me.RipTypeRow.TabIndex = 24
        Me.RipTypeRow.Tag = "RipType"
        '
        'RipTypeLabel
        '
        Me.RipTypeLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RipTypeLabel.Location = New System.Drawing.Point(3, 0)
        Me.RipTypeLabel.Name = "RipTypeLabel"
        Me.RipTypeLabel.Size = New System.Drawing.Size(242, 32)
        Me.RipTypeLabel.TabIndex = 0
        Me.RipTypeLabel.Text = "切れ目の方法"
        Me.RipTypeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'RipTypeInput
        '
        Me.RipTypeInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RipTypeInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.RipTypeInput.Location = New System.Drawing.Point(251, 3)
        Me.RipTypeInput.Name = "RipTypeInput"
        Me.RipTypeInput.Size = New System.Drawing.Size(286, 23)
        Me.RipTypeInput.TabIndex = 1
        Me.RipTypeInput.Tag = "RipType"
        '
        'RipFaceRow
        '
        Me.RipFaceRow.ColumnCount = 3
        Me.RipFaceRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.RipFaceRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.RipFaceRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.RipFaceRow.Controls.Add(Me.RipFaceLabel, 0, 0)
        Me.RipFaceRow.Controls.Add(Me.RipFaceInput, 1, 0)
        Me.RipFaceRow.Controls.Add(Me.RipFaceCount, 2, 0)
        Me.RipFaceRow.Location = New System.Drawing.Point(0, 108)
        Me.RipFaceRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.RipFaceRow.Name = "RipFaceRow"
        Me.RipFaceRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RipFaceRow.Size = New System.Drawing.Size(540, 32)
        Me.RipFaceRow.TabIndex = 3
        Me.RipFaceRow.Tag = "RipFace"
        '
        'RipFaceLabel
        '
        Me.RipFaceLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RipFaceLabel.Location = New System.Drawing.Point(3, 0)
        Me.RipFaceLabel.Name = "RipFaceLabel"
        Me.RipFaceLabel.Size = New System.Drawing.Size(242, 32)
        Me.RipFaceLabel.TabIndex = 0
        Me.RipFaceLabel.Text = "スリットを入れる面"
        Me.RipFaceLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'RipFaceInput
        '
        Me.RipFaceInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RipFaceInput.Location = New System.Drawing.Point(251, 3)
        Me.RipFaceInput.Name = "RipFaceInput"
        Me.RipFaceInput.Size = New System.Drawing.Size(139, 26)
        Me.RipFaceInput.TabIndex = 1
        Me.RipFaceInput.Tag = "RipFace"
        Me.RipFaceInput.Text = "CADで選択"
        '
        'RipFaceCount
        '
        Me.RipFaceCount.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RipFaceCount.Location = New System.Drawing.Point(396, 0)
        Me.RipFaceCount.Name = "RipFaceCount"
        Me.RipFaceCount.Size = New System.Drawing.Size(141, 32)
        Me.RipFaceCount.TabIndex = 2
        Me.RipFaceCount.Text = "未選択"
        Me.RipFaceCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SlitLineRow
        '
        Me.SlitLineRow.ColumnCount = 3
        Me.SlitLineRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.SlitLineRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.SlitLineRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.0!))
        Me.SlitLineRow.Controls.Add(Me.SlitLineLabel, 0, 0)
        Me.SlitLineRow.Controls.Add(Me.SlitLineInput, 1, 0)
        Me.SlitLineRow.Controls.Add(Me.SlitLineCount, 2, 0)
        Me.SlitLineRow.Location = New System.Drawing.Point(0, 180)
        Me.SlitLineRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.SlitLineRow.Name = "SlitLineRow"
        Me.SlitLineRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.SlitLineRow.Size = New System.Drawing.Size(540, 32)
        Me.SlitLineRow.TabIndex = 5
        Me.SlitLineRow.Tag = "SlitLine"
        '
        'SlitLineLabel
        '
        Me.SlitLineLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SlitLineLabel.Location = New System.Drawing.Point(3, 0)
        Me.SlitLineLabel.Name = "SlitLineLabel"
        Me.SlitLineLabel.Size = New System.Drawing.Size(242, 32)
        Me.SlitLineLabel.TabIndex = 0
        Me.SlitLineLabel.Text = "スリット線"
        Me.SlitLineLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SlitLineInput
        '
        Me.SlitLineInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SlitLineInput.Location = New System.Drawing.Point(251, 3)
        Me.SlitLineInput.Name = "SlitLineInput"
        Me.SlitLineInput.Size = New System.Drawing.Size(139, 26)
        Me.SlitLineInput.TabIndex = 1
        Me.SlitLineInput.Tag = "SlitLine"
        Me.SlitLineInput.Text = "CADで選択"
        '
        'SlitLineCount
        '
        Me.SlitLineCount.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SlitLineCount.Location = New System.Drawing.Point(396, 0)
        Me.SlitLineCount.Name = "SlitLineCount"
        Me.SlitLineCount.Size = New System.Drawing.Size(141, 32)
        Me.SlitLineCount.TabIndex = 2
        Me.SlitLineCount.Text = "未選択"
        Me.SlitLineCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GapSideRow
        '
        Me.GapSideRow.ColumnCount = 2
        Me.GapSideRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.GapSideRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.GapSideRow.Controls.Add(Me.GapSideLabel, 0, 0)
        Me.GapSideRow.Controls.Add(Me.GapSideInput, 1, 0)
        Me.GapSideRow.Location = New System.Drawing.Point(0, 864)
        Me.GapSideRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.GapSideRow.Name = "GapSideRow"
        Me.GapSideRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.GapSideRow.Size = New System.Drawing.Size(540, 32)
        Me.GapSideRow.TabIndex = 24
        Me.GapSideRow.Tag = "GapSide"
        '
        'GapSideLabel
        '
        Me.GapSideLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GapSideLabel.Location = New System.Drawing.Point(3, 0)
        Me.GapSideLabel.Name = "GapSideLabel"
        Me.GapSideLabel.Size = New System.Drawing.Size(242, 32)
        Me.GapSideLabel.TabIndex = 0
        Me.GapSideLabel.Text = "隙間の方向"
        Me.GapSideLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GapSideInput
        '
        Me.GapSideInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GapSideInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.GapSideInput.Location = New System.Drawing.Point(251, 3)
        Me.GapSideInput.Name = "GapSideInput"
        Me.GapSideInput.Size = New System.Drawing.Size(286, 23)
        Me.GapSideInput.TabIndex = 1
        Me.GapSideInput.Tag = "GapSide"
        '
        'CornerTypeRow
        '
        Me.CornerTypeRow.ColumnCount = 2
        Me.CornerTypeRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.CornerTypeRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.CornerTypeRow.Controls.Add(Me.CornerTypeLabel, 0, 0)
        Me.CornerTypeRow.Controls.Add(Me.CornerTypeInput, 1, 0)
        Me.CornerTypeRow.Location = New System.Drawing.Point(0, 900)
        Me.CornerTypeRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.CornerTypeRow.Name = "CornerTypeRow"
        Me.CornerTypeRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.CornerTypeRow.Size = New System.Drawing.Size(540, 32)
        Me.CornerTypeRow.TabIndex = 25
        Me.CornerTypeRow.Tag = "CornerType"
        '
        'CornerTypeLabel
        '
        Me.CornerTypeLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CornerTypeLabel.Location = New System.Drawing.Point(3, 0)
        Me.CornerTypeLabel.Name = "CornerTypeLabel"
        Me.CornerTypeLabel.Size = New System.Drawing.Size(242, 32)
        Me.CornerTypeLabel.TabIndex = 0
        Me.CornerTypeLabel.Text = "接合方法"
        Me.CornerTypeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CornerTypeInput
        '
        Me.CornerTypeInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CornerTypeInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CornerTypeInput.Location = New System.Drawing.Point(251, 3)
        Me.CornerTypeInput.Name = "CornerTypeInput"
        Me.CornerTypeInput.Size = New System.Drawing.Size(286, 23)
        Me.CornerTypeInput.TabIndex = 1
        Me.CornerTypeInput.Tag = "CornerType"
        '
        'UnfoldScopeRow
        '
        Me.UnfoldScopeRow.ColumnCount = 2
        Me.UnfoldScopeRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.UnfoldScopeRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.UnfoldScopeRow.Controls.Add(Me.UnfoldScopeLabel, 0, 0)
        Me.UnfoldScopeRow.Controls.Add(Me.UnfoldScopeInput, 1, 0)
        Me.UnfoldScopeRow.Location = New System.Drawing.Point(0, 936)
        Me.UnfoldScopeRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.UnfoldScopeRow.Name = "UnfoldScopeRow"
        Me.UnfoldScopeRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.UnfoldScopeRow.Size = New System.Drawing.Size(540, 32)
        Me.UnfoldScopeRow.TabIndex = 26
        Me.UnfoldScopeRow.Tag = "UnfoldScope"
        '
        'UnfoldScopeLabel
        '
        Me.UnfoldScopeLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UnfoldScopeLabel.Location = New System.Drawing.Point(3, 0)
        Me.UnfoldScopeLabel.Name = "UnfoldScopeLabel"
        Me.UnfoldScopeLabel.Size = New System.Drawing.Size(242, 32)
        Me.UnfoldScopeLabel.TabIndex = 0
        Me.UnfoldScopeLabel.Text = "展開範囲"
        Me.UnfoldScopeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UnfoldScopeInput
        '
        Me.UnfoldScopeInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UnfoldScopeInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.UnfoldScopeInput.Location = New System.Drawing.Point(251, 3)
        Me.UnfoldScopeInput.Name = "UnfoldScopeInput"
        Me.UnfoldScopeInput.Size = New System.Drawing.Size(286, 23)
        Me.UnfoldScopeInput.TabIndex = 1
        Me.UnfoldScopeInput.Tag = "UnfoldScope"
        '
        'CheckScopeRow
        '
        Me.CheckScopeRow.ColumnCount = 2
        Me.CheckScopeRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.CheckScopeRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.CheckScopeRow.Controls.Add(Me.CheckScopeLabel, 0, 0)
        Me.CheckScopeRow.Controls.Add(Me.CheckScopeInput, 1, 0)
        Me.CheckScopeRow.Location = New System.Drawing.Point(0, 972)
        Me.CheckScopeRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.CheckScopeRow.Name = "CheckScopeRow"
        Me.CheckScopeRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.CheckScopeRow.Size = New System.Drawing.Size(540, 32)
        Me.CheckScopeRow.TabIndex = 27
        Me.CheckScopeRow.Tag = "CheckScope"
        '
        'CheckScopeLabel
        '
        Me.CheckScopeLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CheckScopeLabel.Location = New System.Drawing.Point(3, 0)
        Me.CheckScopeLabel.Name = "CheckScopeLabel"
        Me.CheckScopeLabel.Size = New System.Drawing.Size(242, 32)
        Me.CheckScopeLabel.TabIndex = 0
        Me.CheckScopeLabel.Text = "検査内容"
        Me.CheckScopeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CheckScopeInput
        '
        Me.CheckScopeInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CheckScopeInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CheckScopeInput.Location = New System.Drawing.Point(251, 3)
        Me.CheckScopeInput.Name = "CheckScopeInput"
        Me.CheckScopeInput.Size = New System.Drawing.Size(286, 23)
        Me.CheckScopeInput.TabIndex = 1
        Me.CheckScopeInput.Tag = "CheckScope"
        '
        'BendLinesRow
        '
        Me.BendLinesRow.ColumnCount = 2
        Me.BendLinesRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.BendLinesRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.BendLinesRow.Controls.Add(Me.BendLinesLabel, 0, 0)
        Me.BendLinesRow.Controls.Add(Me.BendLinesInput, 1, 0)
        Me.BendLinesRow.Location = New System.Drawing.Point(0, 1008)
        Me.BendLinesRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.BendLinesRow.Name = "BendLinesRow"
        Me.BendLinesRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.BendLinesRow.Size = New System.Drawing.Size(540, 32)
        Me.BendLinesRow.TabIndex = 28
        Me.BendLinesRow.Tag = "BendLines"
        '
        'BendLinesLabel
        '
        Me.BendLinesLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BendLinesLabel.Location = New System.Drawing.Point(3, 0)
        Me.BendLinesLabel.Name = "BendLinesLabel"
        Me.BendLinesLabel.Size = New System.Drawing.Size(242, 32)
        Me.BendLinesLabel.TabIndex = 0
        Me.BendLinesLabel.Text = "曲げ線"
        Me.BendLinesLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BendLinesInput
        '
        Me.BendLinesInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BendLinesInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.BendLinesInput.Location = New System.Drawing.Point(251, 3)
        Me.BendLinesInput.Name = "BendLinesInput"
        Me.BendLinesInput.Size = New System.Drawing.Size(286, 23)
        Me.BendLinesInput.TabIndex = 1
        Me.BendLinesInput.Tag = "BendLines"
        '
        'AnnotationsRow
        '
        Me.AnnotationsRow.ColumnCount = 2
        Me.AnnotationsRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.AnnotationsRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.AnnotationsRow.Controls.Add(Me.AnnotationsLabel, 0, 0)
        Me.AnnotationsRow.Controls.Add(Me.AnnotationsInput, 1, 0)
        Me.AnnotationsRow.Location = New System.Drawing.Point(0, 1044)
        Me.AnnotationsRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.AnnotationsRow.Name = "AnnotationsRow"
        Me.AnnotationsRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.AnnotationsRow.Size = New System.Drawing.Size(540, 32)
        Me.AnnotationsRow.TabIndex = 29
        Me.AnnotationsRow.Tag = "Annotations"
        '
        'AnnotationsLabel
        '
        Me.AnnotationsLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AnnotationsLabel.Location = New System.Drawing.Point(3, 0)
        Me.AnnotationsLabel.Name = "AnnotationsLabel"
        Me.AnnotationsLabel.Size = New System.Drawing.Size(242, 32)
        Me.AnnotationsLabel.TabIndex = 0
        Me.AnnotationsLabel.Text = "注記"
        Me.AnnotationsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AnnotationsInput
        '
        Me.AnnotationsInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AnnotationsInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.AnnotationsInput.Location = New System.Drawing.Point(251, 3)
        Me.AnnotationsInput.Name = "AnnotationsInput"
        Me.AnnotationsInput.Size = New System.Drawing.Size(286, 23)
        Me.AnnotationsInput.TabIndex = 1
        Me.AnnotationsInput.Tag = "Annotations"
        '
        'FormatRow
        '
        Me.FormatRow.ColumnCount = 2
        Me.FormatRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.FormatRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.FormatRow.Controls.Add(Me.FormatLabel, 0, 0)
        Me.FormatRow.Controls.Add(Me.FormatInput, 1, 0)
        Me.FormatRow.Location = New System.Drawing.Point(0, 1080)
        Me.FormatRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.FormatRow.Name = "FormatRow"
        Me.FormatRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.FormatRow.Size = New System.Drawing.Size(540, 32)
        Me.FormatRow.TabIndex = 30
        Me.FormatRow.Tag = "Format"
        '
        'FormatLabel
        '
        Me.FormatLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FormatLabel.Location = New System.Drawing.Point(3, 0)
        Me.FormatLabel.Name = "FormatLabel"
        Me.FormatLabel.Size = New System.Drawing.Size(242, 32)
        Me.FormatLabel.TabIndex = 0
        Me.FormatLabel.Text = "ファイル形式"
        Me.FormatLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FormatInput
        '
        Me.FormatInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FormatInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.FormatInput.Location = New System.Drawing.Point(251, 3)
        Me.FormatInput.Name = "FormatInput"
        Me.FormatInput.Size = New System.Drawing.Size(286, 23)
        Me.FormatInput.TabIndex = 1
        Me.FormatInput.Tag = "Format"
        '
        'ExportUnitsRow
        '
        Me.ExportUnitsRow.ColumnCount = 2
        Me.ExportUnitsRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.ExportUnitsRow.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 54.0!))
        Me.ExportUnitsRow.Controls.Add(Me.ExportUnitsLabel, 0, 0)
        Me.ExportUnitsRow.Controls.Add(Me.ExportUnitsInput, 1, 0)
        Me.ExportUnitsRow.Location = New System.Drawing.Point(0, 1116)
        Me.ExportUnitsRow.Margin = New System.Windows.Forms.Padding(0, 0, 0, 4)
        Me.ExportUnitsRow.Name = "ExportUnitsRow"
        Me.ExportUnitsRow.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.ExportUnitsRow.Size = New System.Drawing.Size(540, 32)
        Me.ExportUnitsRow.TabIndex = 31
        Me.ExportUnitsRow.Tag = "ExportUnits"
        '
        'ExportUnitsLabel
        '
        Me.ExportUnitsLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ExportUnitsLabel.Location = New System.Drawing.Point(3, 0)
        Me.ExportUnitsLabel.Name = "ExportUnitsLabel"
        Me.ExportUnitsLabel.Size = New System.Drawing.Size(242, 32)
        Me.ExportUnitsLabel.TabIndex = 0
        Me.ExportUnitsLabel.Text = "出力単位"
        Me.ExportUnitsLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ExportUnitsInput
        '
        Me.ExportUnitsInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ExportUnitsInput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ExportUnitsInput.Location = New System.Drawing.Point(251, 3)
        Me.ExportUnitsInput.Name = "ExportUnitsInput"
        Me.ExportUnitsInput.Size = New System.Drawing.Size(286, 23)
        Me.ExportUnitsInput.TabIndex = 1
        Me.ExportUnitsInput.Tag = "ExportUnits"
        '
        'StatusLabel
        '
        Me.StatusLabel.BackColor = System.Drawing.Color.FromArgb(239, 245, 252)
        Me.StatusLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StatusLabel.Location = New System.Drawing.Point(13, 662)
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Padding = New System.Windows.Forms.Padding(6)
        Me.StatusLabel.Size = New System.Drawing.Size(564, 72)
        Me.StatusLabel.TabIndex = 3
        Me.StatusLabel.Text = "コマンドを選択してください。"
        '
        'FooterPanel
        '
        Me.FooterPanel.Controls.Add(Me.CloseActionButton)
        Me.FooterPanel.Controls.Add(Me.ApplyActionButton)
        Me.FooterPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FooterPanel.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FooterPanel.Location = New System.Drawing.Point(13, 737)
        Me.FooterPanel.Name = "FooterPanel"
        Me.FooterPanel.Size = New System.Drawing.Size(564, 40)
        Me.FooterPanel.TabIndex = 4
        '
        'CloseActionButton
        '
        Me.CloseActionButton.Location = New System.Drawing.Point(431, 3)
        Me.CloseActionButton.Name = "CloseActionButton"
        Me.CloseActionButton.Size = New System.Drawing.Size(130, 32)
        Me.CloseActionButton.TabIndex = 0
        Me.CloseActionButton.Text = "閉じる"
        '
        'ApplyActionButton
        '
        Me.ApplyActionButton.Enabled = False
        Me.ApplyActionButton.Location = New System.Drawing.Point(295, 3)
        Me.ApplyActionButton.Name = "ApplyActionButton"
        Me.ApplyActionButton.Size = New System.Drawing.Size(130, 32)
        Me.ApplyActionButton.TabIndex = 1
        Me.ApplyActionButton.Text = "適用"
        '
        'SheetMetalOperationForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(590, 790)
        Me.Controls.Add(Me.LayoutRoot)
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(520, 620)
        Me.Name = "SheetMetalOperationForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "板金"
        Me.RipTypeRow.ResumeLayout(False)
        Me.RipFaceRow.ResumeLayout(False)
        Me.SlitLineRow.ResumeLayout(False)
        Me.LayoutRoot.ResumeLayout(False)
        CType(Me.DiagramPicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FieldsPanel.ResumeLayout(False)
        Me.BodyRow.ResumeLayout(False)
        Me.ProfileRow.ResumeLayout(False)
        Me.BaseFaceRow.ResumeLayout(False)
        Me.FixedFaceRow.ResumeLayout(False)
        Me.EdgesRow.ResumeLayout(False)
        Me.BendLineRow.ResumeLayout(False)
        Me.BendFaceRow.ResumeLayout(False)
        Me.BendEndsRow.ResumeLayout(False)
        Me.FlangesRow.ResumeLayout(False)
        Me.BendsRow.ResumeLayout(False)
        Me.PlacementRow.ResumeLayout(False)
        Me.ThicknessRow.ResumeLayout(False)
        CType(Me.ThicknessInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.RadiusRow.ResumeLayout(False)
        CType(Me.RadiusInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.KFactorRow.ResumeLayout(False)
        CType(Me.KFactorInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.LengthRow.ResumeLayout(False)
        CType(Me.LengthInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.AngleRow.ResumeLayout(False)
        CType(Me.AngleInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ReliefWidthRow.ResumeLayout(False)
        CType(Me.ReliefWidthInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ReliefDepthRow.ResumeLayout(False)
        CType(Me.ReliefDepthInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GapRow.ResumeLayout(False)
        CType(Me.GapInput, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SettingsScopeRow.ResumeLayout(False)
        Me.RecognitionModeRow.ResumeLayout(False)
        Me.ThicknessModeRow.ResumeLayout(False)
        Me.ThicknessSideRow.ResumeLayout(False)
        Me.PositionRow.ResumeLayout(False)
        Me.ReliefTypeRow.ResumeLayout(False)
        Me.GapSideRow.ResumeLayout(False)
        Me.CornerTypeRow.ResumeLayout(False)
        Me.UnfoldScopeRow.ResumeLayout(False)
        Me.CheckScopeRow.ResumeLayout(False)
        Me.BendLinesRow.ResumeLayout(False)
        Me.AnnotationsRow.ResumeLayout(False)
        Me.FormatRow.ResumeLayout(False)
        Me.ExportUnitsRow.ResumeLayout(False)
        Me.FooterPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
