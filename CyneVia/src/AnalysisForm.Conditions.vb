' Manages the boundary-condition side of the analysis form. It builds the conditions grid and
' converts between grid rows (labelled kinds in display units) and analysis conditions (kind codes
' with scaled values). It keeps the target-mode combo, boundary combo, condition-type list and
' preview selection in step with each other. Selection events from Preview fill the combos and
' refresh the load summary, which reads a measure object cached per mesh. The updatingSelection
' flag is raised around programmatic combo changes so that the mode handler returns early.
' Refinement rectangles dragged in the preview are stored in settings and only take effect after
' the mesh is rebuilt.
Imports RalveLin.Analysis
Imports RalveLin.UserInterface
Partial Public Class AnalysisForm
    Inherits System.Windows.Forms.Form

    Private Sub InitializeConditionColumns()
        ' With auto-generation off, only the six columns added below appear, each bound through
        ' DataPropertyName to a BoundaryRow property.
        ConditionsGrid.AutoGenerateColumns = False
        ConditionsGrid.Columns.Clear()
        GroupColumn = New DataGridViewTextBoxColumn With {.Name = "GroupColumn", .DataPropertyName = "TargetLabel", .HeaderText = DialogText.Get("対象"), .ReadOnly = True, .Width = 130}
        KindColumn = New DataGridViewTextBoxColumn With {.Name = "KindColumn", .DataPropertyName = "Kind", .HeaderText = DialogText.Get("条件"), .ReadOnly = True, .Width = 150}
        UnitColumn = New DataGridViewTextBoxColumn With {.Name = "UnitColumn", .DataPropertyName = "UnitLabel", .HeaderText = DialogText.Get("単位"), .ReadOnly = True, .Width = 65}
        XColumn = New DataGridViewTextBoxColumn With {.Name = "XColumn", .DataPropertyName = "X", .HeaderText = DialogText.Get("X / 温度・熱流束"), .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill}
        YColumn = New DataGridViewTextBoxColumn With {.Name = "YColumn", .DataPropertyName = "Y", .HeaderText = "Y", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill}
        ZColumn = New DataGridViewTextBoxColumn With {.Name = "ZColumn", .DataPropertyName = "Z", .HeaderText = "Z", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill}
        ' UnitColumn is added last but shown third, so its Index stays 5 while its DisplayIndex is
        ' 2.
        ConditionsGrid.Columns.AddRange(GroupColumn, KindColumn, XColumn, YColumn, ZColumn, UnitColumn)
        UnitColumn.DisplayIndex = 2
        ' Kind stays bound as its source label, which ConditionFromRow and IsTotalLoad compare
        ' against, so translation is applied only at display time through FormattingApplied.
        AddHandler ConditionsGrid.CellFormatting, Sub(sender, e)
                                                      If e.ColumnIndex = KindColumn.Index AndAlso TypeOf e.Value Is String Then
                                                          e.Value = DialogText.Get(CType(e.Value, String))
                                                          e.FormattingApplied = True
                                                      End If
                                                  End Sub
    End Sub

    ''' <summary>
    ''' Only these two labels scale Y and Z in the row/condition conversions; every other kind
    ''' scales X alone.
    ''' </summary>
    Private Shared Function IsTotalLoad(kind As String) As Boolean
        Return kind = "合計荷重（N）" OrElse kind = "合計荷重（kgf）"
    End Function

    Private Shared Function ConditionFromRow(row As BoundaryRow) As AnalysisCondition
        ' A kgf total load uses 9.80665, the flux and convection labels use 0.000001, and every
        ' other kind uses 1. For example, a kgf row (10, 0, 5) becomes (98.0665, 0, 49.03325),
        ' while a flux row scales only X.
        Dim forceFactor = If(row.Kind = "合計荷重（kgf）", 9.80665, If(row.Kind = "熱流束" OrElse row.Kind = "放熱（対流）", 0.000001, 1.0))
        ' ToArray copies the row's index lists, so later edits to the row do not change the
        ' condition.
        Return New AnalysisCondition With {
            .Group = row.Group,
            .Node = row.Node,
            .BoundaryIndices = row.BoundaryIndices.ToArray(),
            .Target = row.Target,
            .Groups = row.Groups.ToArray(),
            .NodeIds = row.NodeIds.ToArray(),
            .Kind = KindCode(row.Kind),
            .ForceDisplayUnit = If(row.Kind = "合計荷重（kgf）", "kgf", "N"),
            .X = row.X * forceFactor,
            .Y = row.Y * If(IsTotalLoad(row.Kind), forceFactor, 1.0),
            .Z = row.Z * If(IsTotalLoad(row.Kind), forceFactor, 1.0)
        }
    End Function

    Private Shared Function RowFromCondition(condition As AnalysisCondition) As BoundaryRow
        ' Inverts ConditionFromRow by dividing with the same rule. For totalforce the divisor is
        ' the condition's ForceDisplayFactor rather than a constant, and flux or convection X is
        ' divided by 0.000001 again. Null arrays on the condition become empty arrays.
        Dim forceFactor = If(condition.Kind = "totalforce", condition.ForceDisplayFactor, If(condition.Kind = "flux" OrElse condition.Kind = "convection", 0.000001, 1.0))
        ' A totalforce code with unit kgf maps back to the kgf label, and every other code goes
        ' through KindLabel, so the unit survives a round trip.
        Return New BoundaryRow With {
            .Group = condition.Group,
            .Node = condition.Node,
            .BoundaryIndices = If(condition.BoundaryIndices, Array.Empty(Of Integer)()).ToArray(),
            .Target = condition.Target,
            .Groups = If(condition.Groups, Array.Empty(Of Integer)()).ToArray(),
            .NodeIds = If(condition.NodeIds, Array.Empty(Of Integer)()).ToArray(),
            .Kind = If(condition.Kind = "totalforce" AndAlso condition.ForceDisplayUnit = "kgf", "合計荷重（kgf）", KindLabel(condition.Kind)),
            .X = condition.X / forceFactor,
            .Y = condition.Y / If(condition.Kind = "totalforce", forceFactor, 1.0),
            .Z = condition.Z / If(condition.Kind = "totalforce", forceFactor, 1.0)
        }
    End Function

    ''' <summary>
    ''' Measures are rebuilt only when the mesh reference changes. A null mesh is recorded too, so
    ''' repeated calls with no mesh return at once.
    ''' </summary>
    Private Sub RefreshBoundaryMeasures()
        If ReferenceEquals(measuredMesh, mesh) Then
            Return
        End If

        boundaryMeasures = If(mesh Is Nothing, Nothing, New AnalysisBoundaryMeasure(mesh))
        measuredMesh = mesh
    End Sub

    Private Sub UpdateLoadSummary()
        ' Skipped while loading and before the label exists, since the label text and tooltip are
        ' set unconditionally below.
        If loading OrElse LoadSummaryLabel Is Nothing Then
            Return
        End If

        Dim summary = DialogText.Get("面・稜線・頂点を選択すると、面積・長さ・合計荷重を表示します。")
        Dim selection = Preview.SelectedTarget()
        ' Unless measures belong to the current mesh and something is selected, the generic hint
        ' text is kept.
        If mesh IsNot Nothing AndAlso ReferenceEquals(measuredMesh, mesh) AndAlso boundaryMeasures IsNot Nothing AndAlso selection IsNot Nothing Then
            ' Points have no area. In 2D the one-based node number is shown; in 3D the node count
            ' shows how many points a total load is split between.
            If AnalysisSelection.IsPoint(selection) Then
                summary = If(dimension = 2,
                    DialogText.Format("節点 {0}：面積はありません。集中荷重はこの節点への力［N］です。", selection.Node + 1),
                    DialogText.Format("{0}：{1}点。合計荷重は選択した点へ等分します。", AnalysisSelection.Label(selection), AnalysisSelection.Nodes(mesh, selection).Length))
            Else
                ' Measure and Area can throw ArgumentException for the selection, and its message
                ' then replaces the summary.
                Try
                    If AnalysisSelection.IsEdge(selection) Then
                        summary = DialogText.Format("{0}　合計長さ {1:G7} mm", AnalysisSelection.Label(selection), boundaryMeasures.Measure(selection))
                    Else
                        ' In 2D the area is edge length times thickness: a 20 mm edge with 2 mm
                        ' thickness gives 40 mm².
                        Dim area = boundaryMeasures.Area(selection, settings.Thickness)
                        summary = If(dimension = 3,
                            DialogText.Format("{0}　合計面積 {1:G7} mm²", AnalysisSelection.Label(selection), area),
                            DialogText.Format("辺 {0}{1}　長さ {2:G6} mm × 板厚 {3:G6} mm = {4:G7} mm²",
                                selection.Group,
                                If(selection.BoundaryIndices.Length > 0, DialogText.Get(" の一部"), ""),
                                boundaryMeasures.Measure(selection), settings.Thickness, area))
                    End If
                Catch ex As ArgumentException
                    summary = ex.Message
                End Try

                ' The current grid row's totals are appended only when it targets the same
                ' selection and is a force kind.
                Dim selected = TryCast(ConditionsGrid.CurrentRow?.DataBoundItem, BoundaryRow)
                If selected IsNot Nothing Then
                    Dim condition = ConditionFromRow(selected)
                    If AnalysisSelection.SameTarget(condition, selection) AndAlso {"totalforce", "force", "traction", "lineforce"}.Contains(condition.Kind) Then
                        ' Traction is multiplied by area and lineforce by length, while force
                        ' kinds are used as stored. Traction X 0.5 on 40 mm² gives 20 N. Values
                        ' come after ConditionFromRow, so kgf rows show in N.
                        Dim factor = If(condition.Kind = "traction", boundaryMeasures.Area(selection, settings.Thickness), If(condition.Kind = "lineforce", boundaryMeasures.Measure(selection), 1.0))
                        summary &= DialogText.Format("　選択行の合計 ({0:G6}, {1:G6}", condition.X * factor, condition.Y * factor) & If(dimension = 3, String.Format(", {0:G6}", condition.Z * factor), "") & ") N"
                    End If
                End If
            End If
        End If
        LoadSummaryLabel.Text = summary
        LoadSummaryTips.SetToolTip(LoadSummaryLabel, summary & vbCrLf & DialogText.Get("解析に使うメッシュ上の面積・長さです。曲面・曲線の値はメッシュの細かさによって多少変わります。"))
    End Sub

    ''' <summary>
    ''' Combo indices mean different modes per dimension; any index other than 1 or 2, including -1,
    ''' maps to boundary.
    ''' </summary>
    Private Function CurrentPickMode() As String
        If dimension = 3 Then
            Return If(TargetModeCombo.SelectedIndex = 1, "edge",
                If(TargetModeCombo.SelectedIndex = 2, "vertex", "boundary"))
        End If
        Return If(TargetModeCombo.SelectedIndex = 1, "range",
            If(TargetModeCombo.SelectedIndex = 2, "node", "boundary"))
    End Function

    Private Sub TargetModeCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TargetModeCombo.SelectedIndexChanged
        ' The flag check stops re-entry when SelectTargetMode or ClearCurrentSelection set the
        ' combo themselves.
        If Preview Is Nothing OrElse updatingSelection Then Return
        Preview.SetSelectionMode(CurrentPickMode())
        If dimension = 3 Then
            ' The boundary number is cleared with the flag raised because face, edge and vertex
            ' numbering differ between 3D modes.
            updatingSelection = True
            BoundaryCombo.SelectedIndex = -1
            updatingSelection = False
            BoundaryLabel.Text = If(CurrentPickMode() = "edge", DialogText.Get("稜線"), If(CurrentPickMode() = "vertex", DialogText.Get("節点"), DialogText.Get("面")))
            ' The kind list depends on the pick mode in 3D, so it is rebuilt after a mode change.
            RefreshConditionTypes()
        End If
        ' Node picking is 2D only and has no boundary number; the combo also stays disabled while
        ' cancellation is non-null.
        BoundaryCombo.Enabled = CurrentPickMode() <> "node" AndAlso cancellation Is Nothing
        If Not loading Then UpdateMesh()
        StatusLabel.Text = If(CurrentPickMode() = "range", DialogText.Get("同じ辺の始点と終点をクリックしてください。区切り点へスナップし、閉じた辺は短い側を選びます。"), If(CurrentPickMode() = "node", DialogText.Get("メッシュの節点をクリックし、固定・集中荷重などを追加してください。"), DialogText.Get("画面で辺全体をクリックして選択してください。")))
        ' In 3D this overrides the 2D hint chosen just above.
        If dimension = 3 Then StatusLabel.Text = DialogText.Get("左ドラッグ：囲み選択（右へ：完全に含む／左へ：触れる）。クリック：追加・解除。Ctrl＋ドラッグ：追加。Esc：全解除。")
    End Sub

    Private Sub ConditionTypeCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ConditionTypeCombo.SelectedIndexChanged
        ' Setting TargetModeCombo.SelectedIndex raises its handler, so these switches also change
        ' the preview mode. In 2D a concentrated load forces node mode.
        If CType(ConditionTypeCombo.SelectedItem, String) = "集中荷重" AndAlso dimension = 2 Then TargetModeCombo.SelectedIndex = 2
        Dim kind = CType(ConditionTypeCombo.SelectedItem, String)
        ' Kinds that act along an edge cannot sit on a 2D node, so the mode falls back to index 0.
        If dimension = 2 AndAlso CurrentPickMode() = "node" AndAlso (IsTotalLoad(kind) OrElse kind = "分布荷重" OrElse kind = "熱流束" OrElse kind = "放熱（対流）" OrElse kind = "断熱") Then
            TargetModeCombo.SelectedIndex = 0
        End If
    End Sub

    Private Sub Preview_TargetSelected(target As AnalysisCondition) Handles Preview.TargetSelected
        updatingSelection = True
        Try
            ' A vertex pick shows its one-based node number only when exactly one node is picked;
            ' multiple nodes or groups pass -1.
            If target.Target = "vertex" Then
                BoundaryCombo.SelectedItem = If(target.NodeIds.Length = 1, target.NodeIds(0) + 1, -1)
            ElseIf target.Node < 0 Then
                ' Non-vertex picks with Node ≥ 0, the 2D node picks, leave the combo unchanged.
                BoundaryCombo.SelectedItem = If(target.Groups.Length > 1, -1, target.Group)
            End If
        Finally
            updatingSelection = False
        End Try
        Preview.HighlightCondition(target)
        UpdateLoadSummary()
        StatusLabel.Text = AnalysisSelection.Label(target) & DialogText.Get(" を選択しました。［条件を追加］で登録します。")
    End Sub

    Private Sub Preview_SelectionNotice(message As String) Handles Preview.SelectionNotice
        StatusLabel.Text = message
    End Sub

    Private Sub Preview_SelectionCancelled() Handles Preview.SelectionCancelled
        ClearCurrentSelection()
    End Sub

    Private Sub ClearSelectionButton_Click(sender As Object, e As EventArgs) Handles ClearSelectionButton.Click
        ClearCurrentSelection()
        Preview.Focus()
    End Sub

    ''' <summary>
    ''' The flag is raised so combo changes made while clearing are ignored by the mode handler; the
    ''' summary is refreshed once the flag is lowered.
    ''' </summary>
    Private Sub ClearCurrentSelection()
        updatingSelection = True
        Try
            Preview.SetSelectionMode(CurrentPickMode())
            Preview.ClearSelection(False)
            BoundaryCombo.SelectedIndex = -1
            ConditionsGrid.ClearSelection()
            ConditionsGrid.CurrentCell = Nothing
        Finally
            updatingSelection = False
        End Try
        UpdateLoadSummary()
        StatusLabel.Text = DialogText.Get("選択を解除しました。固定・荷重条件と計算結果は保持しています。")
    End Sub

    ''' <summary>
    ''' Escape clears the selection only when no grid cell is being edited, the settings grid lacks
    ''' focus and no listed combo is dropped down, so Esc still closes those first.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If keyData = Keys.Escape AndAlso Not ConditionsGrid.IsCurrentCellInEditMode AndAlso
           Not SettingsGrid.ContainsFocus AndAlso Not {ModeCombo, MaterialCombo, ResultFieldCombo, TargetModeCombo, BoundaryCombo, ConditionTypeCombo}.Any(Function(c) c.DroppedDown) Then
            ClearCurrentSelection()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub RefineAreaButton_Click(sender As Object, e As EventArgs) Handles RefineAreaButton.Click
        ' Does nothing without a mesh or snapshots, or while cancellation is set.
        If mesh Is Nothing OrElse snapshots Is Nothing OrElse cancellation IsNot Nothing Then
            Return
        End If
        Try
            settings.Validate()
            ' The same size and count checks run again in Preview_RefinementSelected, because
            ' settings can change between starting the drag and finishing it.
            If settings.LocalMeshSize >= settings.MeshSize Then
                Throw New ArgumentException(DialogText.Get("局所メッシュ寸法を全体のメッシュ寸法より小さくしてください。"))
            End If
            If settings.LocalRefinements.Count >= 32 Then
                Throw New ArgumentException(DialogText.Get("局所細分化の範囲は32個までです。"))
            End If
            ' Showing the mesh with no result field lets the rectangle be drawn over the bare
            ' mesh.
            Preview.SetData(mesh, Nothing, "変位", 0.0)
            Preview.SetSelectionMode("refine")
            StatusLabel.Text = DialogText.Format("細かくしたい範囲を矩形でドラッグしてください。局所寸法 {0:G5} mm。Escで取消。", settings.LocalMeshSize)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub Preview_RefinementSelected(region As AnalysisRefinement2D) Handles Preview.RefinementSelected
        If cancellation IsNot Nothing Then
            Return
        End If
        Try
            ' The region takes the current local size before validation, so the size at drop time
            ' wins.
            region.Size = settings.LocalMeshSize
            region.Validate()
            If region.Size >= settings.MeshSize Then
                Throw New ArgumentException(DialogText.Get("局所メッシュ寸法を全体のメッシュ寸法より小さくしてください。"))
            End If
            If settings.LocalRefinements.Count >= 32 Then
                Throw New ArgumentException(DialogText.Get("局所細分化の範囲は32個までです。"))
            End If
            settings.LocalRefinements.Add(region)
            ' Only a flag is set here, and the mesh is rebuilt later; InvalidateResult drops
            ' results that no longer match.
            meshNeedsUpdate = True
            Preview.SetSelectionMode(CurrentPickMode())
            InvalidateResult()
            StatusLabel.Text = DialogText.Get("細分化範囲を登録しました。［メッシュ作成］で反映します。再作成後は固定・荷重を設定し直してください。")
        Catch ex As ArgumentException
            StatusLabel.Text = ex.Message
        End Try
    End Sub

    Private Sub ClearRefinementsButton_Click(sender As Object, e As EventArgs) Handles ClearRefinementsButton.Click
        settings.LocalRefinements.Clear()
        ' A rebuild is flagged only when a mesh exists to rebuild.
        meshNeedsUpdate = mesh IsNot Nothing
        Preview.SetSelectionMode(CurrentPickMode())
        InvalidateResult()
        StatusLabel.Text = DialogText.Get("細分化範囲をクリアしました。［メッシュ作成］で反映します。")
    End Sub

    Private Sub ConfigureTargetModes()
        TargetModeCombo.Items.Clear()
        ' Item order must match the index mapping in CurrentPickMode and SelectTargetMode.
        TargetModeCombo.Items.AddRange(If(dimension = 3,
            New Object() {"面（複数選択）", "稜線（複数選択）", "頂点（複数選択）"},
            New Object() {"辺全体", "辺の範囲（2点）", "節点"}))
        If dimension = 3 Then
            ThroughSelectionCheck = New CheckBox() With {
                .Text = DialogText.Get("裏側も選択"),
                .AutoSize = True,
                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left,
                .Location = New Point(RefineAreaButton.Left, TargetModeCombo.Top + 2),
                .Checked = False
            }
            Controls.Add(ThroughSelectionCheck)
            ThroughSelectionCheck.BringToFront()
            LoadSummaryTips.SetToolTip(ThroughSelectionCheck, DialogText.Get("オフ：見えている部分のみ。オン：囲み範囲の裏側も含めます。右へドラッグは完全に含む対象、左へドラッグは触れた対象を選択します。"))
            ' Toggling back-side selection rebuilds the preview through UpdateMesh.
            AddHandler ThroughSelectionCheck.CheckedChanged, Sub(sender, e) UpdateMesh()
        End If
    End Sub

    ''' <summary>
    ''' Returns one-based numbers for the boundary combo. Vertices are node indices plus one, and
    ''' edges or boundaries give distinct sorted groups, so groups 3, 1, 3 become 1, 3.
    ''' </summary>
    Private Function AvailableTargetNumbers() As IEnumerable(Of Integer)
        If mesh Is Nothing Then Return Array.Empty(Of Integer)()
        ' Feature data is ensured before Vertices or Edges read it.
        AnalysisMeshFeatures.Ensure(mesh)
        If dimension = 3 AndAlso CurrentPickMode() = "vertex" Then
            Return AnalysisMeshFeatures.Vertices(mesh).Select(Function(node) node + 1)
        End If
        Dim targets = If(dimension = 3 AndAlso CurrentPickMode() = "edge", AnalysisMeshFeatures.Edges(mesh), mesh.Boundaries)
        Return targets.Select(Function(b) b.Group).Distinct().OrderBy(Function(i) i)
    End Function

    ''' <summary>
    ''' The previous kind is kept if it is still offered; otherwise the first kind is chosen, so the
    ''' list is assumed non-empty.
    ''' </summary>
    Private Sub RefreshConditionTypes()
        Dim selectedKind = TryCast(ConditionTypeCombo.SelectedItem, String)
        Dim heatMode = IsHeatMode
        Dim kinds As New List(Of String)
        If heatMode Then
            kinds.Add("温度指定")
            ' In 3D, flux, convection and insulation are offered only on faces; in 2D they are
            ' always offered.
            If dimension <> 3 OrElse CurrentPickMode() = "boundary" Then
                kinds.AddRange({"熱流束", "放熱（対流）", "断熱"})
            End If
        Else
            kinds.AddRange({"固定", "合計荷重（N）", "合計荷重（kgf）"})
            If dimension <> 3 OrElse CurrentPickMode() = "boundary" Then kinds.Add("分布荷重")
            If dimension = 3 AndAlso CurrentPickMode() = "edge" Then kinds.Add("線荷重")
            If dimension <> 3 OrElse CurrentPickMode() = "vertex" Then kinds.Add("集中荷重")
            kinds.Add("変位指定")
        End If
        ConditionTypeCombo.Items.Clear()
        ConditionTypeCombo.Items.AddRange(kinds.Cast(Of Object)().ToArray())
        ' Setting SelectedItem raises ConditionTypeCombo's handler, which may switch the 2D target
        ' mode.
        ConditionTypeCombo.SelectedItem = If(selectedKind IsNot Nothing AndAlso kinds.Contains(selectedKind), selectedKind, kinds(0))
    End Sub

    Private Sub SelectTargetMode(target As AnalysisCondition)
        ' Edge targets map to index 1, points to 2 and everything else to 0, matching the combo
        ' order.
        Dim mode = If(target.Target = "edge", 1, If(AnalysisSelection.IsPoint(target), 2, 0))
        updatingSelection = True
        Try
            TargetModeCombo.SelectedIndex = mode
            Preview.SetSelectionMode(CurrentPickMode())
            BoundaryLabel.Text = If(mode = 2, DialogText.Get("節点"), If(mode = 1, DialogText.Get("稜線"), DialogText.Get("面")))
            BoundaryCombo.Items.Clear()
            For Each number In AvailableTargetNumbers()
                BoundaryCombo.Items.Add(number)
            Next
            RefreshConditionTypes()
        Finally
            updatingSelection = False
        End Try
    End Sub

    Private ReadOnly Property IsHeatMode As Boolean
        Get
            ' Index 0 is structural, and any higher index counts as heat mode.
            Return ModeCombo.SelectedIndex > 0
        End Get
    End Property

    Private Sub InitializeThermalControls()
        ' The thermal toolbar takes the deformation toolbar's bounds and anchor and starts hidden,
        ' so the two occupy the same place.
        thermalToolbar = New AnalysisThermalToolbar() With {.Name = "ThermalToolbar", .Bounds = DeformationToolbar.Bounds, .Anchor = DeformationToolbar.Anchor, .Visible = False}
        Controls.Add(thermalToolbar)
        AddHandler thermalToolbar.FrameChanged, AddressOf ShowThermalFrame
    End Sub
End Class
