' Drives the analysis dialog's mode switching, mesh refresh and boundary-condition entry, and
' shows transient thermal frames. Attach loads a study saved in the project's user data while the
' loading flag is set, which makes the change handlers return early. It then refreshes body
' controls, mode and mesh in that order. UpdateMode rebuilds the settings view, result fields and
' labels for the chosen mode. UpdateMesh is the shared refresh that most handlers end in: it
' rebuilds the boundary list, redraws the preview and enables buttons from mesh, result,
' meshNeedsUpdate and cancellation. While cancellation is set, the run, edit and export buttons
' stay disabled.
Imports System.ComponentModel
Imports System.Text.Json
Imports RalveLin
Imports RalveLin.Analysis
Imports RalveLin.Forms
Imports RalveLin.GeoObject
Imports RalveLin.UserInterface
Imports Velopack
Imports Krypton.Toolkit

Partial Public Class AnalysisForm
    Inherits Form

    ''' <summary>
    ''' Holds one material per body. When it has exactly one entry, the material combo handler
    ''' replaces that entry with a copy of the selected item.
    ''' </summary>
    Private bodyMaterials() As AnalysisMaterial = {}
    Private bodyNames() As String = {}

    ''' <summary>
    ''' Rebuilds the history only when the result object itself changed, so repeated UpdateMesh
    ''' calls reuse it. A missing result or one with no thermal frames leaves the history Nothing
    ''' and gives the toolbar no times. When a history exists, the selected frame is redrawn on
    ''' every call.
    ''' </summary>
    Private Sub UpdateThermalHistory()
        If Not ReferenceEquals(thermalHistoryResult, result) Then
            thermalHistoryResult = result
            thermalHistory = Nothing
            If result IsNot Nothing AndAlso result.ThermalFrames.Length > 0 Then
                thermalHistory = New AnalysisThermalHistory(Problem(), result)
                thermalToolbar.SetTimes(result.ThermalFrames.Select(Function(f) f.Time).ToArray())
            Else
                ' New Double(-1) {} is a zero-length array, so the toolbar is left with no times.
                thermalToolbar.SetTimes(New Double(-1) {})
            End If
        End If
        If thermalHistory IsNot Nothing Then ShowThermalFrame(thermalToolbar.SelectedFrame)
    End Sub

    ''' <summary>
    ''' Does nothing while cancellation is set. The field falls back to "温度". Display gets True only
    ''' for "熱流束", and the frame is always drawn with a deformation scale of 0.
    ''' </summary>
    Private Sub ShowThermalFrame(index As Integer)
        If thermalHistory Is Nothing OrElse cancellation IsNot Nothing Then
            Return
        End If
        Dim fieldName = TryCast(ResultFieldCombo.SelectedItem, String)
        If fieldName Is Nothing Then
            fieldName = "温度"
        End If
        Dim frame = thermalHistory.Display(index, fieldName = "熱流束")
        Preview.SetData(mesh, frame, fieldName, 0.0)
    End Sub

    ''' <summary>
    ''' Stays -1 until UpdateMode first runs. The mode change handler reads it before UpdateMode
    ''' overwrites it, so it holds the mode being left.
    ''' </summary>
    Private lastAnalysisMode As Integer = -1
    Private settings As New AnalysisSettings()
    Private rows As New BindingList(Of BoundaryRow)()

    Public Sub New()
        InitializeComponent()
        MaterialCombo.DisplayMember = "DisplayName"
        DialogLocalization.LocalizeChoices(TargetModeCombo)
        DialogLocalization.LocalizeChoices(ModeCombo)
        DialogLocalization.LocalizeChoices(ResultFieldCombo)
        DialogLocalization.LocalizeChoices(ConditionTypeCombo)
        ViewToolbar.Bind(Preview, False)
        InitializeThermalControls()
        ' A toolbar change writes the scale into settings, refreshes the grid so it shows the new
        ' value, and redraws at once with "変位" as the fallback field.
        DeformationToolbar.Bind(Preview,
            Sub(value)
                settings.DeformationScale = value
                SettingsGrid.Refresh()
                Preview.SetData(mesh, result, If(TryCast(ResultFieldCombo.SelectedItem, String), "変位"), value)
            End Sub)
        ' The condition grid's columns and its binding to rows are set up only at run time, not in
        ' the designer.
        If System.ComponentModel.LicenseManager.UsageMode <> LicenseUsageMode.Designtime Then
            InitializeConditionColumns()
            ConditionsGrid.DataSource = rows
        End If
        ' Progress(Of String) posts to the synchronization context captured here, so status
        ' updates reach the label on the UI thread. Messages that arrive after disposal, or while
        ' cancellation is Nothing, are dropped.
        progressSink = New Progress(Of String)(
            Sub(message)
                If Not IsDisposed AndAlso cancellation IsNot Nothing Then
                    StatusLabel.Text = message
                End If
            End Sub)
    End Sub

    ''' <summary>
    ''' Must run before the dialog is used, because it sets project, dimension and selection.
    ''' loading stays True until the study is restored, so the combo assignments below don't reach
    ''' InvalidateResult or the mode handler's row clearing.
    ''' </summary>
    Public Sub Attach(ownerFrame As IFrame, analysisDimension As Integer, kind As String,
                      getSelection As Func(Of GeoObjectList))
        frame = ownerFrame
        project = frame.Project
        dimension = analysisDimension
        ViewToolbar.Bind(Preview, dimension = 3)
        selection = getSelection
        loading = True

        ConfigureTargetModes()
        TargetModeCombo.SelectedIndex = 0
        Text = $"{dimension}{DialogText.Get("次元解析")}"
        ModeCombo.Items.AddRange({"線形応力解析", "定常熱解析", "非定常熱解析"})
        ' "heat" starts in steady thermal mode (index 1) and any other kind in linear stress mode
        ' (index 0). A restored study can change this below.
        ModeCombo.SelectedIndex = If(kind = "heat", 1, 0)
        ' Each catalog entry is added through Copy(), so the combo never holds the catalog's own
        ' instances.
        For Each material In (New MaterialCatalogStore(Nothing)).Load().Materials
            MaterialCombo.Items.Add(material.Copy())
        Next
        If MaterialCombo.Items.Count > 0 Then MaterialCombo.SelectedIndex = 0
        SettingsGrid.SelectedObject = settings
        ' The key depends on dimension and kind. For example, dimension 2 with kind "heat" gives
        ' "CyneVia.Analysis.Study.v1.2.heat". Any kind other than "heat" uses the "elastic"
        ' suffix.
        Dim saved = TryCast(project.UserData.GetData($"CyneVia.Analysis.Study.v1.{dimension}.{If(kind = "heat", "heat", "elastic")}"), String)
        If Not String.IsNullOrEmpty(saved) Then
            Try
                Dim savedProblem = JsonSerializer.Deserialize(Of AnalysisProblem)(saved)
                ' A saved study is used only if it has a mesh of the same dimension as this
                ' dialog. Validate runs before the mesh is adopted, and any exception it throws
                ' ends up in the catch below.
                If savedProblem?.Mesh IsNot Nothing AndAlso savedProblem.Mesh.Dimension = dimension Then
                    savedProblem.Mesh.Validate()
                    mesh = savedProblem.Mesh
                    settings = savedProblem.Settings
                    SettingsGrid.SelectedObject = settings
                    ' The saved material is added as an extra combo item flagged IsStudySnapshot
                    ' and selected. It is kept apart from the catalog entries added above.
                    Dim material = savedProblem.Material.Copy()
                    material.IsStudySnapshot = True
                    MaterialCombo.Items.Add(material)
                    MaterialCombo.SelectedItem = material
                    RestoreBodies(savedProblem)
                    ' A saved heat study goes to index 2 when TransientThermal was saved as True
                    ' and to index 1 otherwise. Any other kind goes to index 0.
                    ModeCombo.SelectedIndex = If(savedProblem.Kind = "heat",
                                                 If(settings.TransientThermal, 2, 1), 0)
                    For Each condition In savedProblem.Conditions
                        rows.Add(RowFromCondition(condition))
                    Next
                    StatusLabel.Text = DialogText.Get("図面に保存した解析条件とメッシュを読み込みました。")
                End If
            Catch ex As Exception
                StatusLabel.Text = $"{DialogText.Get("保存した解析条件を読み込めませんでした：")}{ex.Message}"
            End Try
        End If
        ' The order matters. UpdateMode fills ResultFieldCombo and selects its first item, and
        ' UpdateMesh reads that selection to draw the preview.
        loading = False
        RefreshBodyControls()
        UpdateMode()
        UpdateMesh()
    End Sub

    ''' <summary>
    ''' Maps a stored condition code to its table label. "totalforce" always maps back to the N
    ''' label even though KindCode also accepts the kgf label. An unknown code throws
    ''' ArgumentException.
    ''' </summary>
    Private Shared Function KindLabel(kind As String) As String
        Select Case kind
            Case "fixed" : Return "固定"
            Case "displacement" : Return "変位指定"
            Case "traction" : Return "分布荷重"
            Case "lineforce" : Return "線荷重"
            Case "totalforce" : Return "合計荷重（N）"
            Case "force" : Return "集中荷重"
            Case "temperature" : Return "温度指定"
            Case "flux" : Return "熱流束"
            Case "convection" : Return "放熱（対流）"
            Case "insulated" : Return "断熱"
            Case Else : Throw New ArgumentException(DialogText.Get("境界条件の種類が不正です。"))
        End Select
    End Function

    ''' <summary>
    ''' The reverse of KindLabel, used when a table row is turned into a condition. Both total-load
    ''' labels give "totalforce", and any other label throws ArgumentException with a prompt to
    ''' choose a type.
    ''' </summary>
    Private Shared Function KindCode(label As String) As String
        Select Case label
            Case "固定" : Return "fixed"
            Case "変位指定" : Return "displacement"
            Case "分布荷重" : Return "traction"
            Case "線荷重" : Return "lineforce"
            Case "合計荷重（N）", "合計荷重（kgf）" : Return "totalforce"
            Case "集中荷重" : Return "force"
            Case "温度指定" : Return "temperature"
            Case "熱流束" : Return "flux"
            Case "放熱（対流）" : Return "convection"
            Case "断熱" : Return "insulated"
            Case Else : Throw New ArgumentException(DialogText.Get("境界条件の種類を選択してください。"))
        End Select
    End Function

    ''' <summary>
    ''' Builds the names of the settings shown in the grid. For a 2D transient thermal study that is
    ''' 13 names: the two base names, four 2D names, three convection names and four transient
    ''' names. A 3D stress study shows only MeshSize, TimeoutSeconds and DeformationScale.
    ''' </summary>
    Private Sub UpdateMode()
        Dim heat = IsHeatMode
        lastAnalysisMode = ModeCombo.SelectedIndex
        ' TransientThermal is derived from the combo, so index 2 is the only source of truth while
        ' the dialog is open.
        settings.TransientThermal = ModeCombo.SelectedIndex = 2
        Dim settingNames As New List(Of String) From {"MeshSize", "TimeoutSeconds"}
        If dimension = 2 Then
            settingNames.AddRange({"GeometryTolerance", "Thickness", "LocalMeshSize", "PairRectangles"})
        End If
        If Not heat Then
            settingNames.Add("DeformationScale")
            If dimension = 2 Then settingNames.Add("PlaneStrain")
        End If
        SettingsGrid.SelectedObject = New AnalysisPropertyView(settings, settingNames)
        If heat Then
            settingNames.AddRange({"UnspecifiedConvection", "AmbientTemperature", "ConvectionCoefficient"})
            If settings.TransientThermal Then settingNames.AddRange({
                "InitialTemperature", "ThermalEndTime", "ThermalTimeStep", "ThermalOutputCount"
            })
            ' Heat modes replace the view set above with one that also carries the thermal names
            ' added to the same list.
            SettingsGrid.SelectedObject = New AnalysisPropertyView(settings, settingNames)
        End If
        RefreshConditionTypes()
        ResultFieldCombo.Items.Clear()
        ' Stress modes list 8 fields, and 3D adds two more shear strains for 10. SelectedIndex 0
        ' then picks "温度" or "変位".
        ResultFieldCombo.Items.AddRange(If(heat, {"温度", "熱流束"},
                                           {"変位", "応力（ミーゼス）", "反力", "ひずみ（相当）", "ひずみ X",
                                            "ひずみ Y", "ひずみ Z", "せん断ひずみ XY"}))
        If Not heat AndAlso dimension = 3 Then
            ResultFieldCombo.Items.AddRange({"せん断ひずみ YZ", "せん断ひずみ XZ"})
        End If
        ResultFieldCombo.DropDownWidth = 210
        ResultFieldCombo.SelectedIndex = 0
        ' For heat modes this text is replaced further down, and for 3D stress it is replaced just
        ' below. So it stays only for 2D stress.
        UnitsLabel.Text = $"{If(heat, DialogText.Get("温度：X欄に℃。熱流束：X欄にW/m²（正は流入）。"), DialogText.Get("合計荷重：選択範囲全体のN／kgf。分布荷重：N/mm²。1 kgf = 9.80665 N。"))}" & vbCrLf &
            $"{If(heat, DialogText.Get("未指定の境界は断熱です。温度差を出すには、別の温度や熱流束も設定してください。"), If(dimension = 2, DialogText.Get("集中荷重：N。変位：mm。X・Yは選択平面の座標軸です。固定は全方向を拘束します。"), DialogText.Get("変位：mm。X・Y・Zはモデルの座標軸です。固定は全方向を拘束します。")))}"
        If dimension = 3 AndAlso Not heat Then
            UnitsLabel.Text = DialogText.Get("合計荷重：選択全体のN／kgf（頂点は等分）。面の分布荷重：N/mm²。稜線の線荷重：N/mm。") & vbCrLf &
                DialogText.Get("1 kgf = 9.80665 N。集中荷重：1頂点へのN。変位：mm。XYZはモデル座標。固定：全方向。")
        End If
        TargetModeCombo.Enabled = cancellation Is Nothing
        If heat Then UnitsLabel.Text = $"{DialogText.Get("X：温度 ℃／熱流束 W/m²／放熱の熱伝達率 W/m²K。放熱のY：周囲温度 ℃。")}{vbCrLf}{DialogText.Get("未設定境界は初期設定で断熱。左の［未設定境界を一括放熱］で切替。個別条件を優先。2Dの表裏面は対象外です。")}"
        DeformationToolbar.Visible = Not heat
        ' The frame toolbar appears only for transient thermal, the one mode that produces thermal
        ' frames.
        thermalToolbar.Visible = heat AndAlso settings.TransientThermal
        XColumn.HeaderText = If(heat, DialogText.Get("温度／熱流束／熱伝達率"), DialogText.Get("X / 温度・熱流束"))
        YColumn.HeaderText = If(heat, DialogText.Get("放熱の周囲温度 (℃)"), "Y")
        RefineAreaButton.Visible = dimension = 2
        ClearRefinementsButton.Visible = dimension = 2
        ' The Y column is always shown, since heat modes use it for the convection ambient
        ' temperature. Z is shown only for 3D stress.
        For Each c As DataGridViewColumn In ConditionsGrid.Columns
            If c.DataPropertyName = "Y" Then c.Visible = True
            If c.DataPropertyName = "Z" Then c.Visible = Not heat AndAlso dimension = 3
        Next c
    End Sub

    Private Sub ModeCombo_SelectedIndexChanged(sender As Object, e As EventArgs) _
    Handles ModeCombo.SelectedIndexChanged
        If loading Then Exit Sub
        ' Rows are kept only when moving between the two thermal modes. For example, 1 to 2 keeps
        ' the rows, while 0 to 1 or 2 to 0 clears them, because stress and heat conditions don't
        ' mix.
        If lastAnalysisMode <= 0 OrElse ModeCombo.SelectedIndex = 0 Then rows.Clear()
        result = Nothing
        UpdateMode()
        UpdateMesh()
    End Sub

    ''' <summary>
    ''' Announces the change only if a result existed, then drops the result and redraws through
    ''' UpdateMesh.
    ''' </summary>
    Private Sub InvalidateResult()
        If loading Then Exit Sub
        If result IsNot Nothing Then StatusLabel.Text =
            DialogText.Get("条件が変更されました。再計算してください。")
        result = Nothing
        UpdateMesh()
    End Sub

    Private Sub MaterialCombo_SelectedIndexChanged(sender As Object, e As EventArgs) _
    Handles MaterialCombo.SelectedIndexChanged
        ' Only a single-body study follows the combo. With several bodies, bodyMaterials is left
        ' as it is.
        If Not loading AndAlso bodyMaterials.Length = 1 AndAlso
           TypeOf MaterialCombo.SelectedItem Is AnalysisMaterial Then
            bodyMaterials(0) = DirectCast(MaterialCombo.SelectedItem, AnalysisMaterial).Copy()
        End If
        InvalidateResult()
    End Sub

    Private Sub SettingsGrid_PropertyValueChanged(sender As Object, e As PropertyValueChangedEventArgs) _
    Handles SettingsGrid.PropertyValueChanged
        ' LocalMeshSize changes return early without invalidating. If MeshSize drops to or below
        ' LocalMeshSize, the local size is halved from the new value: MeshSize 4 with a local size
        ' of 5 gives 2. DeformationScale and TimeoutSeconds only redraw and keep the result.
        Select Case e.ChangedItem.PropertyDescriptor.Name
            Case "LocalMeshSize"
                Exit Sub
            Case "MeshSize"
                If settings.LocalMeshSize >= settings.MeshSize AndAlso
                   settings.MeshSize > 0 Then settings.LocalMeshSize = settings.MeshSize / 2
            Case "DeformationScale", "TimeoutSeconds"
                UpdateMesh() : Exit Sub
        End Select
        ' Changes to these three settings mark the mesh as stale when a mesh exists. UpdateMesh
        ' then keeps RunButton and SaveStudyButton disabled until the mesh is rebuilt.
        If mesh IsNot Nothing AndAlso
           (e.ChangedItem.PropertyDescriptor.Name = "MeshSize" OrElse
            e.ChangedItem.PropertyDescriptor.Name = "GeometryTolerance" OrElse
            e.ChangedItem.PropertyDescriptor.Name = "PairRectangles") Then meshNeedsUpdate = True
        InvalidateResult()
        If meshNeedsUpdate Then StatusLabel.Text =
            DialogText.Get("メッシュの設定が変更されました。［メッシュ作成］を実行してください。保存した解析を開いた場合は先にCAD図形を取り込んでください。")
    End Sub

    ''' <summary>
    ''' The central refresh. The preview's target and the combo item are captured before the combo
    ''' is cleared. updatingSelection stops the combo handler from reacting while items are rebuilt,
    ''' and Finally resets it even if rebuilding throws.
    ''' </summary>
    Private Sub UpdateMesh()
        If loading OrElse IsDisposed Then Exit Sub
        RefreshBoundaryMeasures()
        Dim displayingMesh = Preview.DisplaysMesh(mesh)
        Dim condition = Preview.SelectedTarget()
        Dim selected = BoundaryCombo.SelectedItem
        updatingSelection = True
        Try
            BoundaryCombo.Items.Clear()
            If mesh IsNot Nothing Then
                For Each group In AvailableTargetNumbers()
                    BoundaryCombo.Items.Add(group)
                Next
                ' The previous boundary is kept if it still exists. Otherwise the first one is
                ' selected, but only when the preview isn't showing the mesh, so a selection made
                ' on the mesh is not overridden.
                If selected IsNot Nothing AndAlso BoundaryCombo.Items.Contains(selected) Then
                    BoundaryCombo.SelectedItem = selected
                ElseIf Not displayingMesh AndAlso BoundaryCombo.Items.Count > 0 Then
                    BoundaryCombo.SelectedIndex = 0
                End If
            End If
        Finally
            updatingSelection = False
        End Try
        ' Without a result, the deformation scale passed is 0, so the bare mesh is drawn
        ' undeformed.
        Preview.SetData(mesh, result,
            If(TryCast(ResultFieldCombo.SelectedItem, String), "変位"),
            If(result Is Nothing, 0.0, settings.DeformationScale))
        ' When the mesh is displayed, the target captured before SetData is re-highlighted.
        ' Otherwise the combo's boundary number is highlighted.
        If displayingMesh Then
            If condition IsNot Nothing Then
                Preview.HighlightCondition(condition)
            Else
                Preview.ClearSelection(False)
            End If
        ElseIf BoundaryCombo.SelectedItem IsNot Nothing Then
            Preview.Highlight(CInt(BoundaryCombo.SelectedItem))
        Else
            Preview.ClearSelection(False)
        End If
        Preview.SetConditions(ConditionValues())
        Preview.ShowRefinements(settings.LocalRefinements)
        UpdateThermalHistory()
        ' Area refinement needs a 2D mesh, the snapshots and no run in progress. The clear
        ' button's caption shows the refinement count.
        RefineAreaButton.Enabled = dimension = 2 AndAlso mesh IsNot Nothing AndAlso
            snapshots IsNot Nothing AndAlso cancellation Is Nothing
        ClearRefinementsButton.Enabled = settings.LocalRefinements.Count > 0 AndAlso
            cancellation Is Nothing
        ClearRefinementsButton.Text =
            DialogText.Format("範囲クリア（{0}）", settings.LocalRefinements.Count)
        UpdatePreviewCommands()
        RunButton.Enabled = mesh IsNot Nothing AndAlso Not meshNeedsUpdate AndAlso
            cancellation Is Nothing
        ' Conditions can be added only when BodyDisplayCombo is at index 0 or has no selection.
        AddConditionButton.Enabled = mesh IsNot Nothing AndAlso cancellation Is Nothing AndAlso
            BodyDisplayCombo.SelectedIndex <= 0
        DeleteConditionButton.Enabled = rows.Count > 0 AndAlso cancellation Is Nothing
        ' Saving is allowed under the same conditions as running: a current mesh that doesn't need
        ' rebuilding and no run in progress.
        SaveStudyButton.Enabled = RunButton.Enabled
        ExportButton.Enabled = result IsNot Nothing AndAlso cancellation Is Nothing
        UpdateLoadSummary()
    End Sub

    Private Sub BoundaryCombo_SelectedIndexChanged(sender As Object, e As EventArgs) _
    Handles BoundaryCombo.SelectedIndexChanged
        ' Ignores changes that UpdateMesh makes while rebuilding the list.
        If updatingSelection Then Exit Sub
        If BoundaryCombo.SelectedItem IsNot Nothing Then Preview.Highlight(CInt(BoundaryCombo.SelectedItem))
        UpdateLoadSummary()
    End Sub

    Private Sub Preview_BoundarySelected(group As Integer) Handles Preview.BoundarySelected
        ' Setting the item raises SelectedIndexChanged, which highlights the group and updates the
        ' load summary.
        BoundaryCombo.SelectedItem = group
    End Sub

    ''' <summary>
    ''' Checks run in order. A point load needs a point selection that resolves to exactly one node.
    ''' In 2D, a node selection is rejected for total loads, distributed loads and flux.
    ''' ValidateKind then checks the code against the mesh and mode, and its message is shown if it
    ''' fails.
    ''' </summary>
    Private Sub AddConditionButton_Click(sender As Object, e As EventArgs) Handles AddConditionButton.Click
        Dim condition = Preview.SelectedTarget()
        If condition Is Nothing Then
            StatusLabel.Text = DialogText.Get("画面で面・辺・節点を選択するか、境界番号を選んでください。")
            Exit Sub
        End If
        Dim label = CStr(ConditionTypeCombo.SelectedItem)
        If label = "集中荷重" AndAlso
           (Not AnalysisSelection.IsPoint(condition) OrElse
            AnalysisSelection.Nodes(mesh, condition).Length <> 1) Then
            StatusLabel.Text = DialogText.Get("集中荷重は節点を1個クリックして設定してください。")
            Exit Sub
        End If
        If dimension = 2 AndAlso condition.Node >= 0 AndAlso
           (IsTotalLoad(label) OrElse label = "分布荷重" OrElse label = "熱流束") Then
            StatusLabel.Text = DialogText.Get("合計荷重・分布荷重・熱流束には面または辺の範囲を選択してください。")
            Exit Sub
        End If
        condition.Kind = KindCode(label)
        Try
            AnalysisSelection.ValidateKind(mesh, condition, IsHeatMode)
        Catch ex As ArgumentException
            StatusLabel.Text = ex.Message
            Exit Sub
        End Try
        Dim row = RowFromCondition(condition)
        row.Kind = label
        ' Defaults for a new row: 20 for a temperature, the settings' coefficient and ambient
        ' temperature for convection, and 0 otherwise.
        row.X = If(label = "温度指定", 20, 0)
        If label = "放熱（対流）" Then
            row.X = settings.ConvectionCoefficient
            row.Y = settings.AmbientTemperature
        End If
        rows.Add(row)
        InvalidateResult()
        ' Moves focus to the new row's first editable value cell: column 1 for a fixed condition,
        ' column 2 for others.
        ConditionsGrid.CurrentCell = ConditionsGrid.Rows(ConditionsGrid.Rows.Count - 1) _
            .Cells(If(ConditionTypeCombo.SelectedItem.ToString() = "固定", 1, 2))
        StatusLabel.Text = If(label = "固定",
            DialogText.Get("選択した境界に固定を設定しました。緑の記号で位置を確認できます。"),
            If(IsTotalLoad(label),
               $"{DialogText.Get("表の")}{If(dimension = 2, DialogText.Get("X・Y"), DialogText.Get("X・Y・Z"))}{DialogText.Get("欄に、選択範囲全体の力を入力してください。同じ場所に複数行の荷重を設定すると加算されます。")}",
               DialogText.Get("表の数値欄に荷重・指定値を入力し、Enterで確定してください。矢印は入力した方向を示します。")))
        ' The convection and insulated messages replace the general message set just above.
        If label = "放熱（対流）" Then StatusLabel.Text =
            DialogText.Get("X欄に熱伝達率 (W/m²K)、Y欄に周囲温度 (℃) を入力してください。")
        If label = "断熱" Then StatusLabel.Text =
            DialogText.Get("選択した面・辺を断熱にしました。一括放熱から除外されます。数値の入力は不要です。")
    End Sub

    Private Sub SymbolsCheck_CheckedChanged(sender As Object, e As EventArgs) _
    Handles SymbolsCheck.CheckedChanged
        ' Uses the null-conditional operator, so it does nothing if Preview is not yet assigned
        ' when the check event fires.
        Preview?.ShowConditionSymbols(SymbolsCheck.Checked)
    End Sub

    Private Sub MeshLinesCheck_CheckedChanged(sender As Object, e As EventArgs) _
    Handles MeshLinesCheck.CheckedChanged
        Preview?.ShowMeshLines(MeshLinesCheck.Checked)
    End Sub

    Private Sub Preview_ContentAvailabilityChanged() Handles Preview.ContentAvailabilityChanged
        UpdatePreviewCommands()
    End Sub

    ''' <summary>
    ''' Returns quietly if any of these controls is not yet assigned. All three buttons follow
    ''' whether the preview has anything to save, print or deselect.
    ''' </summary>
    Private Sub UpdatePreviewCommands()
        If Preview Is Nothing OrElse SaveImageButton Is Nothing OrElse
            PrintImageButton Is Nothing OrElse ClearSelectionButton Is Nothing Then Exit Sub
        Dim available = Preview.HasContent
        SaveImageButton.Enabled = available
        PrintImageButton.Enabled = available
        ClearSelectionButton.Enabled = available
    End Sub

End Class
