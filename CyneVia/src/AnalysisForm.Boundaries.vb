' Handles the analysis window's toolbar and boundary-condition work: saving and printing the
' preview image, editing the conditions grid, building an AnalysisProblem from the inputs, storing
' it in the drawing and exporting results. Problem() commits pending grid edits before it reads
' rows. The other handlers reach it through the study save and the JSON export. SetBusy(True)
' creates the cancellation source, and Form_Closing cancels it to defer a close. SetBusy(False)
' then disposes the source and completes the close. PickSourceObjectsAsync hides the form while
' the CAD frame runs a pick action, then shows it again.
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports CyneVia.Automation
Imports RalveLin
Imports RalveLin.Actions
Imports RalveLin.Analysis
Imports RalveLin.Drawing
Imports RalveLin.GeoObject
Imports RalveLin.Math
Imports RalveLin.UserInterface

Partial Public Class AnalysisForm '境界条件、ツールバー操作、保存、閉じる処理。
	Inherits Form

	''' <summary>
	''' Both animations are paused first, so the preview stays still while the dialog is open and
	''' the image is captured.
	''' </summary>
	Private Sub SaveImageButton_Click(sender As Object, e As EventArgs) Handles SaveImageButton.Click
		If Not Preview.HasContent Then Return
		DeformationToolbar.PausePlayback()
		thermalToolbar.PausePlayback()
		Using d = New SaveFileDialog() With {
			.Title = DialogText.Get("解析図を画像保存"),
			.Filter = DialogText.Get("PNG画像|*.png|JPEG画像|*.jpg"),
			.FileName = "解析図.png",
			.AddExtension = True,
			.OverwritePrompt = True}
			If d.ShowDialog(Me) <> DialogResult.OK Then Return
			Try
				Using bitmap = Preview.CreateImage(False, 3)
					' FilterIndex is 1-based. Only the second entry (JPEG) writes JPEG, and any
					' other index writes PNG.
					bitmap.Save(d.FileName, If(d.FilterIndex = 2, ImageFormat.Jpeg, ImageFormat.Png))
				End Using
				StatusLabel.Text = DialogText.Get("解析図の画像を保存しました。")
			Catch ex As Exception
				ShowError(ex)
			End Try
		End Using
	End Sub

	Private Sub PrintImageButton_Click(sender As Object, e As EventArgs) Handles PrintImageButton.Click
		If Not Preview.HasContent Then Return
		DeformationToolbar.PausePlayback()
		thermalToolbar.PausePlayback()
		Try
			Using bitmap = Preview.CreateImage(True, 3)
				Using printForm = New AnalysisPrintForm()
					' The caption is the form title, a full-width space and the selected mode,
					' then the material description on a second line.
					printForm.SetContent(bitmap, Text & "　" & CStr(ModeCombo.SelectedItem) & vbCrLf & DialogText.Get("材料：") & MaterialDescription())
					printForm.ShowDialog(Me)
				End Using
			End Using
		Catch ex As Exception
			ShowError(ex)
		End Try
	End Sub

	''' <summary>現在の境界条件表を DTO の形で返す。</summary>
	Private Function ConditionValues() As List(Of AnalysisCondition)
		' Each call builds a new list from rows. Problem uses one list for validation and stores a
		' second one.
		Return rows.Select(AddressOf ConditionFromRow).ToList()
	End Function

	Private Sub DeleteConditionButton_Click(sender As Object, e As EventArgs) Handles DeleteConditionButton.Click
		' CurrentRow is Nothing when the grid is empty, and ?. with TryCast turns that case into a
		' no-op.
		Dim row = TryCast(ConditionsGrid.CurrentRow?.DataBoundItem, BoundaryRow)
		If row IsNot Nothing Then
			rows.Remove(row)
			InvalidateResult()
		End If
	End Sub

	Private Sub ConditionsGrid_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles ConditionsGrid.CellValueChanged
		InvalidateResult()
	End Sub

	Private Sub ConditionsGrid_SelectionChanged(sender As Object, e As EventArgs) Handles ConditionsGrid.CurrentCellChanged
		' The flag is set while this handler writes BoundaryCombo, so a selection change raised by
		' that write does not re-enter here.
		If updatingSelection Then Return
		Dim row = TryCast(ConditionsGrid.CurrentRow?.DataBoundItem, BoundaryRow)
		If row Is Nothing Then Return
		Dim condition = ConditionFromRow(row)
		If dimension = 3 Then SelectTargetMode(condition)
		updatingSelection = True
		Try
			' The combo shows 1-based numbers. A vertex target uses Node, or else its only NodeIds
			' entry, and several nodes give -1. For example, Node=-1 with NodeIds={4} shows 5. A
			' boundary target shows Group unless it has several groups, which gives -1.
			BoundaryCombo.SelectedItem = If(row.Target = "vertex", If(row.Node >= 0, row.Node + 1, If(row.NodeIds.Length = 1, row.NodeIds(0) + 1, -1)), If(row.Groups.Length > 1, -1, row.Group))
			Preview.HighlightCondition(condition)
		Finally
			updatingSelection = False
		End Try
		' Runs after the flag is cleared, so the load summary follows the newly selected row.
		UpdateLoadSummary() '荷重サマリーを選択面に連動
	End Sub

	Private Sub ConditionsGrid_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles ConditionsGrid.DataError
		' Invalid numeric input is swallowed instead of raising an exception. Cancel keeps the
		' cell in edit until it is corrected or Esc is pressed.
		e.ThrowException = False
		e.Cancel = True
		StatusLabel.Text = DialogText.Get("数値欄の入力を確認してください。Escで取り消せます。")
	End Sub

	''' <summary>UI入力から解析問題を組み立てる。</summary>
	Private Function Problem() As AnalysisProblem
		' EndEdit commits the editing cell. EndCurrentEdit then commits the bound row, so rows
		' holds the edit before ConditionValues reads it.
		If Not ConditionsGrid.EndEdit() Then Throw New ArgumentException(DialogText.Get("境界条件の数値を確認してください。"))
		DirectCast(BindingContext(rows), CurrencyManager).EndCurrentEdit()
		' With several body materials the first one becomes Material and the combo is ignored.
		' With one or none, the combo selection is used.
		Dim material = If(bodyMaterials.Length > 1, bodyMaterials(0), TryCast(MaterialCombo.SelectedItem, AnalysisMaterial))
		If material Is Nothing Then Throw New ArgumentException(DialogText.Get("材料を選択してください。"))
		If mesh Is Nothing Then Throw New ArgumentException(DialogText.Get("メッシュを作成してください。"))
		' Checks run in order: material, mesh, stale mesh, then settings and conditions. The first
		' failure throws, and callers show its message through ShowError.
		If meshNeedsUpdate Then Throw New ArgumentException(DialogText.Get("メッシュの設定が変更されました。メッシュを作成し直してください。"))
		settings.Validate()
		If IsHeatMode Then settings.ValidateThermal()
		Dim conditions = ConditionValues()
		For Each condition In conditions
			AnalysisSelection.ValidateKind(mesh, condition, IsHeatMode)
		Next
		' Material goes through Copy(), while Mesh and Settings are the form's own references.
		Dim p = New AnalysisProblem() With {
			.Kind = If(IsHeatMode, "heat", "elastic"),
			.Mesh = mesh,
			.Material = material.Copy(),
			.Settings = settings
		}
		' A length of 1 or less gives an empty array, so a single material appears only as
		' Material.
		p.BodyMaterials = If(bodyMaterials.Length <= 1, Array.Empty(Of AnalysisMaterial)(), bodyMaterials.Select(Function(m) m.Copy()).ToArray())
		p.Conditions = ConditionValues()
		Return p
	End Function

	Private Sub SetBusy(busy As Boolean)
		' Deformation playback is stopped while thermal playback is only paused.
		If busy Then DeformationToolbar.StopPlayback()
		If busy Then thermalToolbar.PausePlayback()
		thermalToolbar.Enabled = Not busy
		DeformationToolbar.Enabled = Not busy
		If busy Then
			' A new source is created for each busy period. Returning to idle disposes it and sets
			' it to Nothing, which Form_Closing reads as "no work running".
			cancellation = New Threading.CancellationTokenSource()
		Else
			cancellation?.Dispose()
			cancellation = Nothing
		End If
		InputsPanel.Enabled = Not busy
		ConditionsGrid.Enabled = Not busy
		AddConditionButton.Enabled = Not busy
		DeleteConditionButton.Enabled = Not busy
		' In node pick mode the combo stays disabled even when idle.
		BoundaryCombo.Enabled = Not busy AndAlso CurrentPickMode() <> "node"
		TargetModeCombo.Enabled = Not busy
		If ThroughSelectionCheck IsNot Nothing Then ThroughSelectionCheck.Enabled = Not busy
		' Local refinement is offered only for 2D with a mesh and snapshots.
		RefineAreaButton.Enabled = Not busy AndAlso dimension = 2 AndAlso mesh IsNot Nothing AndAlso snapshots IsNot Nothing
		ClearRefinementsButton.Enabled = Not busy AndAlso settings.LocalRefinements.Count > 0
		ConditionTypeCombo.Enabled = Not busy
		RunButton.Enabled = Not busy AndAlso mesh IsNot Nothing
		' Saving the study follows Run, since both need Problem() to succeed on a mesh.
		SaveStudyButton.Enabled = RunButton.Enabled
		CancelWorkButton.Enabled = busy
		' Completes a deferred close. Form_Closing cancelled the first close and set
		' closeAfterCancel. Here cancellation is already Nothing, so the second close goes
		' through.
		If Not busy AndAlso closeAfterCancel Then Me.Close()
	End Sub

	Private Sub CancelWorkButton_Click(sender As Object, e As EventArgs) Handles CancelWorkButton.Click
		' ?. makes the click harmless when no work is running.
		cancellation?.Cancel()
		StatusLabel.Text = DialogText.Get("中止しています…")
	End Sub

	Private Sub SaveStudyButton_Click(sender As Object, e As EventArgs) Handles SaveStudyButton.Click
		Try
			' The project captured when the window opened must still be the frame's project,
			' otherwise the study would be written into another drawing.
			If Not ReferenceEquals(frame.Project, project) Then Throw New InvalidOperationException(DialogText.Get("図面が切り替わりました。解析画面を開き直してください。"))
			' The key includes dimension and kind, for example "CyneVia.Analysis.Study.v1.3.heat",
			' so each combination keeps its own study. A Problem() failure throws before anything
			' is stored.
			project.UserData("CyneVia.Analysis.Study.v1." & CStr(dimension) & "." & If(IsHeatMode, "heat", "elastic")) = JsonSerializer.Serialize(Problem())
			project.IsModified = True
			StatusLabel.Text = DialogText.Get("解析条件・材料値・メッシュを図面に格納しました。図面を保存すると保持されます。")
		Catch ex As Exception
			ShowError(ex)
		End Try
	End Sub

	Private Sub ResultFieldCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ResultFieldCombo.SelectedIndexChanged
		If loading Then Return
		' With thermal frames the toolbar's selected frame is redrawn instead. A Nothing result
		' makes the comparison Nothing, which If treats as false.
		If result?.ThermalFrames.Length > 0 Then ShowThermalFrame(thermalToolbar.SelectedFrame) : Return
		Preview.SetData(mesh, result, CStr(ResultFieldCombo.SelectedItem), settings.DeformationScale)
	End Sub

	Private Sub ExportButton_Click(sender As Object, e As EventArgs) Handles ExportButton.Click
		If result Is Nothing Then Return
		' Filters depend on the result: elastic has JSON, reactions and strains. A result with
		' thermal frames has JSON and temperature history. Anything else has JSON only.
		Using d = New SaveFileDialog() With {
			.Filter = If(result.Kind = "elastic", DialogText.Get("解析結果 JSON|*.json|節点反力 CSV|*.csv|要素ひずみ CSV|*.csv"), If(result.ThermalFrames.Length > 0, DialogText.Get("解析結果 JSON|*.json|時刻別の節点温度 CSV|*.csv"), DialogText.Get("解析結果 JSON|*.json"))),
			.FileName = "解析結果",
			.AddExtension = True,
			.OverwritePrompt = True}
			If d.ShowDialog(Me) <> DialogResult.OK Then Return
			Try
				' The JSON export rebuilds Problem() from the current inputs, so it fails with
				' that message if the inputs became invalid after the run.
				If d.FilterIndex = 1 Then
					Using stream = File.Create(d.FileName)
						JsonSerializer.Serialize(stream, New With {.Problem = Problem(), .Result = result}, MaterialCatalogStore.JsonOptions)
					End Using
				Else
					' UTF8Encoding(True) writes a byte-order mark at the start of the CSV.
					Using writer = New StreamWriter(d.FileName, False, New UTF8Encoding(True))
						' Thermal history takes precedence. Otherwise index 2 writes reactions and
						' index 3 writes strains.
						If result.ThermalFrames.Length > 0 Then
							AnalysisThermalHistory.WriteCsv(writer, result)
						ElseIf d.FilterIndex = 2 Then
							AnalysisResultExport.WriteReactionsCsv(writer, mesh, result)
						Else
							AnalysisResultExport.WriteStrainsCsv(writer, mesh, result)
						End If
					End Using
				End If
				StatusLabel.Text = DialogText.Get("解析結果を書き出しました。")
			Catch ex As Exception
				ShowError(ex)
			End Try
		End Using
	End Sub

	Private Sub ShowError(ex As Exception)
		StatusLabel.Text = ex.Message
		MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
	End Sub

	Private Sub Form_Closing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
		DeformationToolbar.StopPlayback()
		thermalToolbar.PausePlayback()
		'ウィンドウを閉じる入口は×ボタン、Alt+F4、システムメニュー等が複数あるため、OSの閉じる処理を捕らえる。
		If cadSourcePick IsNot Nothing AndAlso ReferenceEquals(frame.ActiveAction, cadSourcePick) Then cadSourcePick.OnEscape()
		' When no work is running, the close proceeds normally.
		If cancellation Is Nothing Then Return
		' The close is cancelled, and SetBusy(False) closes the form once the worker has stopped.
		closeAfterCancel = True
		cancellation.Cancel()
		e.Cancel = True
	End Sub

	Private Sub PauseAnimationWhenMinimized(sender As Object, e As EventArgs) Handles Me.Resize
		If WindowState = FormWindowState.Minimized Then DeformationToolbar?.PausePlayback()
		If WindowState = FormWindowState.Minimized Then thermalToolbar?.PausePlayback()
	End Sub

	''' <summary>
	''' Grid-bound row for one condition. Node -1 means no single node, and the arrays start empty
	''' so the Length checks above work on new rows.
	''' </summary>
	Public Class BoundaryRow
		Public Property Group As Integer
		Public Property Node As Integer = -1
		Public Property BoundaryIndices As Integer() = New Integer() {}
		Public Property Target As String = "boundary"
		Public Property Groups As Integer() = New Integer() {}
		Public Property NodeIds As Integer() = New Integer() {}

		Public ReadOnly Property TargetLabel As String
			Get
				' Builds a temporary condition on every read so the label matches the current
				' fields.
				Return AnalysisSelection.Label(New AnalysisCondition() With {
					.Group = Group,
					.Node = Node,
					.Target = Target,
					.Groups = Groups,
					.NodeIds = NodeIds,
					.BoundaryIndices = BoundaryIndices
				})
			End Get
		End Property

		Public Property Kind As String = "固定"

		Public ReadOnly Property UnitLabel As String
			Get
				' Kinds not listed here, including the default 固定, show a dash.
				Select Case Kind
					Case "集中荷重", "合計荷重（N）"
						Return "N"
					Case "合計荷重（kgf）"
						Return "kgf"
					Case "分布荷重"
						Return "N/mm²"
					Case "線荷重"
						Return "N/mm"
					Case "変位指定"
						Return "mm"
					Case "温度指定"
						Return "℃"
					Case "熱流束"
						Return "W/m²"
					Case "放熱（対流）"
						Return "W/m²K・℃"
					Case Else
						Return "—"
				End Select
			End Get
		End Property

		Public Property X As Double
		Public Property Y As Double
		Public Property Z As Double
	End Class

	Private Async Function PickSourceObjectsAsync() As Task(Of GeoObjectList)
		' RunContinuationsAsynchronously keeps the rest of this method from running inline inside
		' the pick action's SetResult callback.
		Dim completed = New TaskCompletionSource(Of GeoObjectList)(TaskCreationOptions.RunContinuationsAsynchronously)
		cadSourcePick = New AnalysisSourcePickAction(dimension, Sub(result) completed.SetResult(result))
		Try
			' The form is hidden so the user can pick in the model view of the owner window.
			Me.Hide()
			Owner?.Activate()
			frame.SetAction(cadSourcePick)
			' The throw handles the case where the frame did not accept the action.
			If Not ReferenceEquals(frame.ActiveAction, cadSourcePick) Then Throw New InvalidOperationException(DialogText.Get("モデルビューで解析対象を選択してください。"))
			Return Await completed.Task
		Finally
			'成否・中止・例外に関わらず、選択操作を終了して解析画面に戻る
			If ReferenceEquals(frame.ActiveAction, cadSourcePick) Then cadSourcePick.OnEscape()
			cadSourcePick = Nothing
			' The form is re-shown only if it and its owner are still alive, since the wait may
			' outlast either.
			If Not IsDisposed AndAlso Not Disposing AndAlso
					(Owner Is Nothing OrElse Not Owner.IsDisposed) Then Show() : Activate()
		End Try
	End Function

	Private Async Sub ImportSelectionButton_Click(sender As Object, e As EventArgs) Handles ImportSelectionButton.Click
		' Awaiting lets the click handler return to the message loop while the pick is in
		' progress.
		Await ImportSelectionAsync()
	End Sub

End Class
