Partial Class AnalysisForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents ModeCombo As ComboBox
    Friend WithEvents MaterialLabel As Label
    Friend WithEvents MaterialSummaryLabel As Label
    Friend WithEvents MaterialCombo As ComboBox
    Friend WithEvents AssemblyButton As Button
    Friend WithEvents BodyDisplayCombo As ComboBox
    Friend WithEvents SettingsGrid As PropertyGrid
    Friend WithEvents ImportSelectionButton As Button
    Friend WithEvents MeshButton As Button
    Friend WithEvents SnapshotLabel As Label
    Friend WithEvents Preview As AnalysisPreviewControl
    Friend WithEvents ViewToolbar As AnalysisViewToolbar
    Friend WithEvents DeformationToolbar As AnalysisDeformationToolbar
    Friend WithEvents ResultLabel As Label
    Friend WithEvents SymbolsCheck As CheckBox
    Friend WithEvents MeshLinesCheck As CheckBox
    Friend WithEvents SaveImageButton As Button
    Friend WithEvents PrintImageButton As Button
    Friend WithEvents TargetModeLabel As Label
    Friend WithEvents TargetModeCombo As ComboBox
    Friend WithEvents RefineAreaButton As Button
    Friend WithEvents ClearRefinementsButton As Button
    Friend WithEvents ClearSelectionButton As Button
    Friend WithEvents ResultFieldCombo As ComboBox
    Friend WithEvents BoundaryLabel As Label
    Friend WithEvents BoundaryCombo As ComboBox
    Friend WithEvents LoadSummaryLabel As Label
    Friend WithEvents LoadSummaryTips As ToolTip
    Friend WithEvents UnitColumn As DataGridViewTextBoxColumn
    Friend WithEvents ConditionTypeCombo As ComboBox
    Friend WithEvents AddConditionButton As Button
    Friend WithEvents DeleteConditionButton As Button
    Friend WithEvents ConditionsGrid As DataGridView
    Friend WithEvents GroupColumn As DataGridViewTextBoxColumn
    Friend WithEvents KindColumn As DataGridViewTextBoxColumn
    Friend WithEvents XColumn As DataGridViewTextBoxColumn
    Friend WithEvents YColumn As DataGridViewTextBoxColumn
    Friend WithEvents ZColumn As DataGridViewTextBoxColumn
    Friend WithEvents UnitsLabel As Label
    Friend WithEvents RunButton As Button
    Friend WithEvents CancelWorkButton As Button
    Friend WithEvents SaveStudyButton As Button
    Friend WithEvents ExportButton As Button
    Friend WithEvents StatusLabel As Label

End Class
