' Provides a dialog for building a member structural model (truss, rigid frame or simple beam, in
' 2D or 3D), editing node supports and loads, running the solver in a worker process, and saving
' or exporting the problem. Attach sets up the shared study from the dimension and kind, restores
' any matching saved problem from the project, and fills the grids. FillNodes copies the study
' into nodeRows, and Problem copies grid edits back and returns a detached copy. Every user edit
' goes through InvalidateResult, while the loading flag keeps the code's own control updates from
' counting as edits. The cancellation field doubles as the busy flag, and a close requested during
' a run waits until that run has ended.
Imports System.ComponentModel
Imports System.Text.Json
Imports RalveLin
Imports RalveLin.Analysis
Imports RalveLin.Forms
Imports RalveLin.UserInterface

''' <summary>部材解析ウィンドウ。</summary>
Public Class AnalysisMembersForm

    ''' <summary>節点条件表に表示・編集する行。</summary>
    Public Class NodeRow
        Inherits MemberNodeCondition
        ''' <summary>
        ''' Set to Node + 1 in FillNodes so the grid counts nodes from one.
        ''' </summary>
        Public Property Number As Integer
        ''' <summary>
        ''' X, Y and Z are copied from study.Points each time FillNodes runs.
        ''' </summary>
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
    End Class

    Private frame As IFrame
    Private project As Project
    ''' <summary>
    ''' Returns the current CAD selection and is called only when importing members.
    ''' </summary>
    Private selection As Func(Of GeoObject.GeoObjectList)
    ''' <summary>
    ''' Working problem that the form mutates; the solver, saving and export receive only copies
    ''' made by Problem.
    ''' </summary>
    Private study As New MemberProblem()
    ''' <summary>
    ''' Nothing means no current result, which disables export and makes ShowResults do nothing.
    ''' </summary>
    Private result As MemberResult
    Private nodeRows As New BindingList(Of NodeRow)
    ''' <summary>
    ''' Non-null exactly while a run is in progress, so RunButton, RefreshPreview and Form_Closing
    ''' read it as the busy state.
    ''' </summary>
    Private cancellation As Threading.CancellationTokenSource
    ''' <summary>
    ''' True while the code fills controls itself, so the change events those updates raise do not
    ''' invalidate the result.
    ''' </summary>
    Private loading As Boolean
    Private closeAfterCancel As Boolean
    ''' <summary>
    ''' Key in project user data that depends on dimension and kind, e.g. dimension 3, kind "truss"
    ''' gives "CyneVia.Analysis.Members.v1.3.truss", so each dialog variant keeps its own saved
    ''' problem.
    ''' </summary>
    Private storageKey As String

    Public Sub New()
        InitializeComponent()
        MaterialCombo.DisplayMember = NameOf(AnalysisMaterial.DisplayName)
        DialogLocalization.LocalizeChoices(ResultModeCombo)
        ' Bound as 2D first; Attach binds it again once the dimension is known.
        ViewToolbar.Bind(Preview, False)
        NodesGrid.DataSource = nodeRows
    End Sub

    ''' <summary>
    ''' Must be called once before the dialog is used. A kind of "truss" or "beam" sets the matching
    ''' flag, and any other string leaves both flags false, which the dialog treats as a rigid
    ''' frame.
    ''' </summary>
    Public Sub Attach(ownerFrame As IFrame, dimension As Integer, kind As String, getSelection As Func(Of GeoObject.GeoObjectList))
        frame = ownerFrame
        project = frame.Project
        selection = getSelection
        study.Dimension = dimension
        ViewToolbar.Bind(Preview, dimension = 3)
        study.Truss = kind = "truss"
        study.SimpleBeam = kind = "beam"
        storageKey = $"CyneVia.Analysis.Members.v1.{dimension}.{kind}"
        Text = DialogText.Format("{0}次元 {1}解析", dimension, If(study.SimpleBeam, DialogText.Get("単純梁"), If(study.Truss, DialogText.Get("トラス"), DialogText.Get("ラーメン"))))
        ' Prevents the material selection below from invalidating and redrawing before the study
        ' is complete.
        loading = True
        For Each item In New MaterialCatalogStore(Nothing).Load().Materials
            MaterialCombo.Items.Add(item.Copy())
        Next
        If MaterialCombo.Items.Count > 0 Then MaterialCombo.SelectedIndex = 0
        ' A saved problem is used only when its dimension and kind flags match this dialog;
        ' otherwise the fresh study is kept without notice.
        Dim json = TryCast(project.UserData.GetData(storageKey), String)
        If Not String.IsNullOrEmpty(json) Then
            Try
                Dim saved = JsonSerializer.Deserialize(Of MemberProblem)(json)
                If saved IsNot Nothing AndAlso saved.Dimension = dimension AndAlso saved.Truss = study.Truss AndAlso saved.SimpleBeam = study.SimpleBeam Then
                    study = saved
                    ' The saved material is added as an extra combo item and selected, so it is
                    ' restored even when the catalog no longer lists it.
                    study.Material.IsStudySnapshot = True
                    MaterialCombo.Items.Add(study.Material)
                    MaterialCombo.SelectedItem = study.Material
                    StatusLabel.Text = DialogText.Get("図面に保存した部材と解析条件を読み込みました。")
                End If
            Catch ex As Exception
                ' A corrupt saved entry is reported in the status line and the dialog goes on with
                ' the default study.
                StatusLabel.Text = DialogText.Get("保存した解析条件を読み込めませんでした：") & ex.Message
            End Try
        End If
        ' The section properties shown depend on the kind: a truss gets only Area, a frame adds
        ' Iz, a 3D frame also adds Iy, Torsion and RotationDegrees, and a simple beam adds Length
        ' and both loads; a 2D frame therefore shows Area and Iz.
        Dim properties As New List(Of String) From {NameOf(MemberSection.Area)}
        If Not study.Truss Then properties.Add(NameOf(MemberSection.Iz))
        If Not study.Truss AndAlso study.Dimension = 3 Then properties.AddRange({NameOf(MemberSection.Iy), NameOf(MemberSection.Torsion), NameOf(MemberSection.RotationDegrees)})
        If study.SimpleBeam Then properties.AddRange({NameOf(MemberSection.Length), NameOf(MemberSection.PointLoad), NameOf(MemberSection.UniformLoad)})
        SectionGrid.SelectedObject = New AnalysisPropertyView(study.Section, properties)
        ImportButton.Text = If(study.SimpleBeam, DialogText.Get("梁を表示・更新"), DialogText.Get("CADの選択線分を取り込む"))
        NotesLabel.Text = If(study.SimpleBeam, DialogText.Get("両端支持・中央集中荷重と等分布荷重。長さ・荷重は左欄で入力します。下向きが正です。断面は全長共通です。"), DialogText.Get("CADの線分・直線のみのポリラインを選択して取り込みます。端点が一致した位置だけ接続します。交差する部材は接続位置で先に分割してください。")) & vbCrLf &
            If(study.Truss, DialogText.Get("トラス：部材は軸力のみ。接点はピン接合です。"), DialogText.Get("ラーメン・梁：せん断変形を除く微小変形の線形弾性。ラーメンの接点は剛接合です。")) & vbCrLf &
            DialogText.Get("節点の拘束：チェックで固定。荷重はモデル座標系、力 N・モーメント N·mm。断面・材質は全ての部材で共通です。")
        ' The simple beam's nodes and conditions are generated from the section values rather than
        ' imported from CAD.
        If study.SimpleBeam Then MemberSolver.MakeSimpleBeam(study)
        FillNodes()
        loading = False
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' Rebuilds one row per study point. A node's existing condition is copied into the row through
    ''' JSON, so grid edits do not touch study.Conditions until Problem runs. A node with no
    ''' condition gets a default row.
    ''' </summary>
    Private Sub FillNodes()
        loading = True
        nodeRows.Clear()
        For i = 0 To study.Points.Length - 1
            ' If several conditions name the same node, only the first is used.
            Dim s = study.Conditions.FirstOrDefault(Function(c) c.Node = i)
            Dim row = If(s Is Nothing, New NodeRow(), JsonSerializer.Deserialize(Of NodeRow)(JsonSerializer.Serialize(s)))
            row.Node = i
            row.Number = i + 1
            row.X = study.Points(i)(0)
            row.Y = study.Points(i)(1)
            row.Z = study.Points(i)(2)
            nodeRows.Add(row)
        Next
        For Each column As DataGridViewColumn In NodesGrid.Columns
            Dim name = column.DataPropertyName
            ' Hides columns that do not apply: 2D hides Z and the out-of-plane fixities, force and
            ' moments, and a truss hides every rotational fixity and moment.
            column.Visible = (study.Dimension <> 2 OrElse Not New String() {NameOf(NodeRow.Z), NameOf(NodeRow.FixZ), NameOf(NodeRow.FixRX), NameOf(NodeRow.FixRY), NameOf(NodeRow.FZ), NameOf(NodeRow.MX), NameOf(NodeRow.MY)}.Contains(name)) AndAlso
                (Not study.Truss OrElse Not New String() {NameOf(NodeRow.FixRX), NameOf(NodeRow.FixRY), NameOf(NodeRow.FixRZ), NameOf(NodeRow.MX), NameOf(NodeRow.MY), NameOf(NodeRow.MZ)}.Contains(name))
        Next
        ' The simple beam's supports and loads are generated, so the grid is read-only for it.
        NodesGrid.ReadOnly = study.SimpleBeam
        loading = False
    End Sub

    ''' <summary>
    ''' Clears the result and its table, and the preview refresh also disables export.
    ''' </summary>
    Private Sub InvalidateResult()
        If loading Then Return
        result = Nothing
        ResultsGrid.DataSource = Nothing
        StatusLabel.Text = DialogText.Get("条件が変更されました。解析を実行してください。")
        RefreshPreview()
    End Sub

    Private Sub MaterialCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles MaterialCombo.SelectedIndexChanged
        InvalidateResult()
    End Sub

    Private Sub SectionGrid_PropertyValueChanged(sender As Object, e As PropertyValueChangedEventArgs) Handles SectionGrid.PropertyValueChanged
        ' For a simple beam, a change to length or load regenerates the beam and its node rows.
        If study.SimpleBeam AndAlso New String() {NameOf(MemberSection.Length), NameOf(MemberSection.PointLoad), NameOf(MemberSection.UniformLoad)}.Contains(e.ChangedItem.PropertyDescriptor.Name) Then
            Try
                Dim points = study.Points
                MemberSolver.MakeSimpleBeam(study)
                ' When the regenerated coordinates equal the old ones value for value, the
                ' previous points array is kept in study.Points.
                If points.Length = study.Points.Length AndAlso points.SelectMany(Function(p) p).SequenceEqual(study.Points.SelectMany(Function(p) p)) Then study.Points = points
                FillNodes()
            Catch ex As ArgumentException
                ' On invalid beam input the result is cleared and the message is shown in the
                ' status line only; returning here keeps InvalidateResult from overwriting that
                ' message.
                result = Nothing
                ResultsGrid.DataSource = Nothing
                StatusLabel.Text = ex.Message
                ExportButton.Enabled = False
                Return
            End Try
        End If
        InvalidateResult()
    End Sub

    Private Sub NodesGrid_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles NodesGrid.CellValueChanged
        InvalidateResult()
    End Sub

    Private Sub NodesGrid_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles NodesGrid.CurrentCellDirtyStateChanged
        ' A check box otherwise commits only when the cell is left; committing at once raises
        ' CellValueChanged on every click.
        If NodesGrid.IsCurrentCellDirty AndAlso TypeOf NodesGrid.CurrentCell Is DataGridViewCheckBoxCell Then NodesGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    Private Sub NodesGrid_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles NodesGrid.DataError
        ' Suppresses the grid's exception dialog and keeps the cell in edit mode so the user can
        ' correct the value or press Esc.
        e.ThrowException = False
        e.Cancel = True
        StatusLabel.Text = DialogText.Get("数値を確認してください。Escで入力を取り消せます。")
    End Sub

    ''' <summary>
    ''' For a simple beam, import only regenerates the beam. Otherwise it flattens the selection
    ''' into lines and merges endpoints into nodes. The study is replaced only at the end, so any
    ''' exception leaves the previous model intact.
    ''' </summary>
    Private Sub ImportButton_Click(sender As Object, e As EventArgs) Handles ImportButton.Click
        Try
            If study.SimpleBeam Then
                MemberSolver.MakeSimpleBeam(study)
            Else
                ' The selection callback belongs to the frame's current drawing, so importing into
                ' a project other than the one the dialog opened with is refused.
                If Not Object.ReferenceEquals(frame.Project, project) Then Throw New ArgumentException(DialogText.Get("図面が切り替わりました。解析画面を開き直してください。"))
                Dim objects = selection.Invoke()
                If objects Is Nothing OrElse objects.Count = 0 Then Throw New ArgumentException(DialogText.Get("CAD上で部材にする線分を選択してください。"))
                Dim lines As New List(Of GeoObject.Line)()
                Dim collect As Action(Of GeoObject.IGeoObject) = Nothing
                ' Recurses into Path curves and decomposed Polylines; any other object type aborts
                ' the whole import.
                collect = Sub(obj)
                              If TypeOf obj Is GeoObject.Line Then
                                  lines.Add(CType(obj, GeoObject.Line))
                              ElseIf TypeOf obj Is GeoObject.Path Then
                                  For Each c In CType(obj, GeoObject.Path).Curves
                                      collect(CType(c, GeoObject.IGeoObject))
                                  Next
                              ElseIf TypeOf obj Is GeoObject.Polyline Then
                                  For Each item In CType(obj, GeoObject.Polyline).Decompose()
                                      collect(item)
                                  Next
                              Else
                                  Throw New ArgumentException(DialogText.Get("部材には線分または直線のみのポリラインを選択してください。曲線・ソリッドは使えません。"))
                              End If
                          End Sub
                For Each obj In objects
                    collect(obj)
                Next
                Dim points As New List(Of Double())()
                Dim members As New List(Of Integer())()
                Dim keys As New HashSet(Of String)()
                ' Returns the first existing point within 1e-6 on every axis, or appends a new
                ' one; e.g. (0,0,0) and (0.0000005,0,0) become one node. The search is linear, so
                ' the total work grows with the square of the line count.
                Dim index = Function(point As GeoPoint) As Integer
                                For i = 0 To points.Count - 1
                                    Dim p = points(i)
                                    If Math.Abs(p(0) - point.x) <= 0.000001 AndAlso Math.Abs(p(1) - point.y) <= 0.000001 AndAlso Math.Abs(p(2) - point.z) <= 0.000001 Then Return i
                                Next
                                points.Add({point.x, point.y, point.z})
                                Return points.Count - 1
                            End Function
                If lines.Count > 2400 Then Throw New ArgumentException(DialogText.Get("部材数が多すぎます。2400本以内で選択してください。"))
                For Each line In lines
                    Dim startIndex = index(line.StartPoint)
                    Dim endIndex = index(line.EndPoint)
                    ' Both ends merged into one node, so the member has no usable length.
                    If startIndex = endIndex Then Throw New ArgumentException(DialogText.Get("長さが短すぎる部材があります。"))
                    ' The key orders the two indices, so A→B and B→A both give "0:1" and are
                    ' caught as duplicates.
                    If Not keys.Add(Math.Min(startIndex, endIndex) & ":" & Math.Max(startIndex, endIndex)) Then Throw New ArgumentException(DialogText.Get("重複する部材があります。CADの重複線を取り除いてください。"))
                    members.Add({startIndex, endIndex})
                Next
                ' In 2D every node must share one Z value within 1e-7.
                If study.Dimension = 2 AndAlso points.Max(Function(p) p(2)) - points.Min(Function(p) p(2)) > 0.0000001 Then Throw New ArgumentException(DialogText.Get("2D部材はモデルのXY平面と平行な同一平面上に配置してください。"))
                study.Points = points.ToArray()
                study.Members = members.ToArray()
                ' Old conditions refer to node indices from the previous model, so they are
                ' dropped.
                study.Conditions.Clear()
            End If
            FillNodes()
            InvalidateResult()
            StatusLabel.Text = DialogText.Format("{0}節点・{1}部材を取り込みました。支点と荷重を設定してください。", study.Points.Length, study.Members.Length)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Commits any pending grid edit and copies the selected material into the study. Conditions
    ''' are rebuilt from the rows, or the beam is regenerated for a simple beam. Returns a JSON deep
    ''' copy, so the worker gets a problem detached from the study the form keeps editing. Invalid
    ''' input throws ArgumentException, which callers show with ShowError.
    ''' </summary>
    Private Function Problem() As MemberProblem
        If Not NodesGrid.EndEdit() Then Throw New ArgumentException(DialogText.Get("節点条件の数値を確認してください。"))
        BindingContext(nodeRows).EndCurrentEdit()
        Dim material = TryCast(MaterialCombo.SelectedItem, AnalysisMaterial)
        If material Is Nothing Then Throw New ArgumentException(DialogText.Get("材料を選択してください。"))
        study.Material = material.Copy()
        If study.SimpleBeam Then
            MemberSolver.MakeSimpleBeam(study)
            FillNodes()
        Else
            study.Conditions = nodeRows.Select(Function(row) JsonSerializer.Deserialize(Of MemberNodeCondition)(JsonSerializer.Serialize(row))).ToList()
        End If
        If study.Members.Length = 0 Then Throw New ArgumentException(DialogText.Get("部材を取り込んでください。"))
        Return JsonSerializer.Deserialize(Of MemberProblem)(JsonSerializer.Serialize(study))
    End Function

    ''' <summary>
    ''' Creates the token source when work starts and disposes it when work ends, then runs a close
    ''' that Form_Closing deferred.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean)
        If busy Then
            cancellation = New Threading.CancellationTokenSource()
        Else
            cancellation?.Dispose()
            cancellation = Nothing
        End If
        InputsPanel.Enabled = Not busy
        NodesGrid.Enabled = Not busy
        RunButton.Enabled = Not busy
        SaveButton.Enabled = Not busy
        ExportButton.Enabled = Not busy AndAlso result IsNot Nothing
        CancelWorkButton.Enabled = busy
        If Not busy AndAlso closeAfterCancel Then Close()
    End Sub

    ''' <summary>
    ''' Mode index 1 shows member end forces, one row per member; any other index shows node
    ''' displacements followed by reactions, one row per node. The first column is the one-based
    ''' number and each solver array fills the following columns.
    ''' </summary>
    Private Sub ShowResults()
        If result Is Nothing Then Return
        Dim table As New DataTable()
        If ResultModeCombo.SelectedIndex = 1 Then
            table.Columns.Add(DialogText.Get("部材"), GetType(Integer))
            Dim forceHeaders = If(study.Truss, {DialogText.Get("軸力 N (引張＋)"), DialogText.Get("軸応力 N/mm²")}, If(study.Dimension = 2,
                {"i:Fx N", "i:Fy N", "i:Mz N·mm", "j:Fx N", "j:Fy N", "j:Mz N·mm"},
                {"i:Fx N", "i:Fy N", "i:Fz N", "i:Mx N·mm", "i:My N·mm", "i:Mz N·mm", "j:Fx N", "j:Fy N", "j:Fz N", "j:Mx N·mm", "j:My N·mm", "j:Mz N·mm"}))
            For Each header In forceHeaders
                table.Columns.Add(header, GetType(Double))
            Next
            For i = 0 To result.EndForces.Length - 1
                ' Casting to IEnumerable lets any numeric array be boxed into the row's object
                ' values.
                table.Rows.Add((New Object() {i + 1}).Concat(CType(result.EndForces(i), IEnumerable).Cast(Of Object)()).ToArray())
            Next
        Else
            table.Columns.Add(DialogText.Get("節点"), GetType(Integer))
            Dim headers = If(study.Truss,
                If(study.Dimension = 2, {"Ux mm", "Uy mm"}, {"Ux mm", "Uy mm", "Uz mm"}),
                If(study.Dimension = 2, {"Ux mm", "Uy mm", "Rz rad"}, {"Ux mm", "Uy mm", "Uz mm", "Rx rad", "Ry rad", "Rz rad"}))
            For Each h In headers
                table.Columns.Add(h, GetType(Double))
            Next
            For Each h In headers
                ' Reaction headers are derived from the displacement headers, e.g. "Ux mm" becomes
                ' "反力 Fx N" and "Rz rad" becomes "反力 Mz N·mm".
                table.Columns.Add(DialogText.Get("反力 ") & h.Replace("mm", "N").Replace("rad", "N·mm").Replace("Ux", "Fx").Replace("Uy", "Fy").Replace("Uz", "Fz").Replace("Rx", "Mx").Replace("Ry", "My").Replace("Rz", "Mz"), GetType(Double))
            Next
            For i = 0 To result.Displacements.Length - 1
                table.Rows.Add((New Object() {i + 1}).Concat(CType(result.Displacements(i), IEnumerable).Cast(Of Object)()).Concat(CType(result.Reactions(i), IEnumerable).Cast(Of Object)()).ToArray())
            Next
        End If
        ResultsGrid.DataSource = table
        For Each c As DataGridViewColumn In ResultsGrid.Columns
            If c.ValueType Is GetType(Double) Then c.DefaultCellStyle.Format = "G6"
        Next
    End Sub

    Private Sub ResultModeCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ResultModeCombo.SelectedIndexChanged
        ShowResults()
    End Sub

    Private Sub RefreshPreview()
        ' The preview draws the study, and the result when present, with the deformation scale
        ' from DeformationInput.
        Preview.SetData(study, result, CDbl(DeformationInput.Value))
        If Not study.SimpleBeam Then Preview.SetConditions(nodeRows)
        ' Export needs a result and no run in progress.
        ExportButton.Enabled = result IsNot Nothing AndAlso cancellation Is Nothing
    End Sub

    Private Sub DeformationInput_ValueChanged(sender As Object, e As EventArgs) Handles DeformationInput.ValueChanged
        RefreshPreview()
    End Sub

    Private Sub Preview_NodeSelected(index As Integer) Handles Preview.NodeSelected
        ' Grid rows follow node order, so the preview's node index is also the row index.
        If index >= 0 AndAlso index < NodesGrid.Rows.Count Then NodesGrid.CurrentCell = NodesGrid.Rows(index).Cells(0)
    End Sub

    Private Sub NodesGrid_SelectionChanged(sender As Object, e As EventArgs) Handles NodesGrid.CurrentCellChanged
        Dim row = TryCast(NodesGrid.CurrentRow?.DataBoundItem, NodeRow)
        Preview.Highlight(If(row Is Nothing, -1, row.Node))
    End Sub

    Private Sub CancelWorkButton_Click(sender As Object, e As EventArgs) Handles CancelWorkButton.Click
        cancellation?.Cancel()
        StatusLabel.Text = DialogText.Get("中止しています…")
    End Sub

    Private Async Sub RunButton_Click(sender As Object, e As EventArgs) Handles RunButton.Click
        ' Ignores clicks while a run is in progress, so only one solve runs at a time.
        If cancellation IsNot Nothing Then Return
        Try
            ' Validation runs before the old result is cleared, so invalid input keeps the
            ' previous result on screen.
            Dim value = Problem()
            InvalidateResult()
            SetBusy(True)
            StatusLabel.Text = DialogText.Get("部材解析を計算しています…")
            result = Await AnalysisWorkerProcess.SolveMembersAsync(value, CInt(TimeoutInput.Value), cancellation.Token)
            StatusLabel.Text = result.Summary
            ShowResults()
        Catch ex As OperationCanceledException
            StatusLabel.Text = DialogText.Get("解析を中止しました。")
        Catch ex As Exception
            ShowError(ex)
        Finally
            ' SetBusy can close the form if closing was deferred, so the preview is refreshed only
            ' while the form is still alive.
            SetBusy(False)
            If Not IsDisposed Then RefreshPreview()
        End Try
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As EventArgs) Handles SaveButton.Click
        Try
            If Not Object.ReferenceEquals(frame.Project, project) Then Throw New ArgumentException(DialogText.Get("図面が切り替わりました。解析画面を開き直してください。"))
            ' Stores the problem under storageKey, where Attach looks for it, and marks the
            ' project modified so the drawing's save keeps it.
            project.UserData(storageKey) = JsonSerializer.Serialize(Problem())
            project.IsModified = True
            StatusLabel.Text = DialogText.Get("解析条件を図面に格納しました。図面を保存すると保持されます。")
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub ExportButton_Click(sender As Object, e As EventArgs) Handles ExportButton.Click
        If result Is Nothing Then Return
        Using dialog As New SaveFileDialog()
            dialog.Filter = DialogText.Get("解析結果 JSON|*.json")
            dialog.FileName = "部材解析結果.json"
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                Try
                    ' Problem also writes the current grid edits back into the study before
                    ' export.
                    IO.File.WriteAllText(dialog.FileName, JsonSerializer.Serialize(New With {.Problem = Problem(), .Result = result}, MaterialCatalogStore.JsonOptions))
                Catch ex As Exception
                    ShowError(ex)
                End Try
            End If
        End Using
    End Sub

    Private Sub ShowError(ex As Exception)
        StatusLabel.Text = ex.Message
        MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Private Sub Form_Closing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' While a run is in progress the close is cancelled and deferred; RunButton's Finally
        ' calls SetBusy(False), which then closes the form.
        If cancellation IsNot Nothing Then
            closeAfterCancel = True
            cancellation.Cancel()
            e.Cancel = True
        End If
    End Sub

End Class
