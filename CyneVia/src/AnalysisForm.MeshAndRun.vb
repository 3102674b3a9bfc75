' Turns the user's CAD selection into detached source snapshots, meshes them in a worker process
' and then solves the analysis there. ImportSelectionAsync validates and copies the selection and
' resets every derived state. MeshButton_Click meshes those snapshots, importing first if none
' exist, and RunButton_Click solves the problem built from the current mesh. While a run is
' active, the cancellation field blocks re-entry. Each handler restores the busy state and calls
' UpdateMesh in Finally, whatever the outcome.
Imports RalveLin.Analysis
Imports RalveLin.GeoObject
Imports RalveLin.UserInterface

Partial Public Class AnalysisForm
    Inherits Form

    ''' <summary>
    ''' Imports the current selection as analysis sources.
    ''' </summary>
    Private Async Function ImportSelectionAsync() As Task(Of Boolean)
        ' Refuses to start while a mesh or solve run is active or an interactive source pick is
        ' already pending.
        If cancellation IsNot Nothing OrElse cadSourcePick IsNot Nothing Then Return False
        Try
            ' The project is checked both before and after the awaited pick, because the drawing
            ' can be switched while the user is picking.
            If Not ReferenceEquals(frame.Project, project) Then
                Throw New InvalidOperationException(DialogText.Get("図面が切り替わりました。解析画面を開き直してください。"))
            End If
            Dim selected = selection.Invoke()
            If selected Is Nothing OrElse selected.Count = 0 Then
                selected = Await PickSourceObjectsAsync()
            End If
            ' The form may have been closed during the await, so nothing is touched afterwards.
            If IsDisposed OrElse Disposing Then Return False
            ' A Nothing result means the pick was cancelled, and the previously imported shapes
            ' and results are kept as they are.
            If selected Is Nothing Then
                StatusLabel.Text = DialogText.Get("対象の選択を取り消しました。取り込み済みの図形と解析内容は保持しています。")
                Return False
            End If
            If Not ReferenceEquals(frame.Project, project) Then
                Throw New InvalidOperationException(DialogText.Get("図面が切り替わりました。解析画面を開き直してください。"))
            End If
            ' In 3D, between 1 and 100 objects are accepted, and each must be a Solid.
            If selected.Count = 0 OrElse
               (dimension = 3 AndAlso (selected.Count > 100 OrElse
                selected.Cast(Of IGeoObject)().Any(Function(o) Not TypeOf o Is Solid))) Then
                Throw New ArgumentException(DialogText.Get("3Dはソリッドを1～100個、2Dは平面の面または外周と穴の輪郭を選択してください。"))
            End If
            ' In 2D, the selection passes either as exactly one Face or as a set made only of
            ' curves.
            If dimension = 2 AndAlso (selected.Count <> 1 OrElse Not TypeOf selected(0) Is Face) AndAlso
               selected.Cast(Of IGeoObject)().Any(Function(o) Not TypeOf o Is ICurve) Then
                Throw New ArgumentException(DialogText.Get("2Dは平面の面を1個、または同じ平面上の外周と穴の輪郭を選択してください。"))
            End If
            ' Clones with a cleared Owner keep the snapshots independent of later edits to the
            ' drawing.
            Dim objects = selected.Cast(Of IGeoObject)().Select(Function(o) o.Clone()).ToArray
            For Each o In objects
                o.Owner = Nothing
            Next
            Dim sourceMesh = AnalysisSourcePreview.Create(objects, dimension)
            snapshots = objects
            ' New sources invalidate everything derived from the old ones: refinements, mesh,
            ' result, rows and bodies.
            settings.LocalRefinements.Clear()
            Preview.ShowRefinements(settings.LocalRefinements)
            mesh = Nothing
            result = Nothing
            rows.Clear()
            Preview.SetSource(sourceMesh)
            ResetBodies()
            StatusLabel.Text = DialogText.Get("選択した図形を取り込みました。［メッシュ作成］で分割します。")
            If dimension = 2 AndAlso settings.PairRectangles Then
                StatusLabel.Text = DialogText.Get("輪郭を取り込みました。［メッシュ作成］で分割と四角形の整形を行います。")
            End If
            UpdateMesh()
            Return True
        Catch ex As Exception
            If Not IsDisposed AndAlso Not Disposing Then
                ShowError(ex)
            End If
            Return False
        End Try
    End Function

    Private Async Sub MeshButton_Click(sender As Object, e As EventArgs) Handles MeshButton.Click
        If cancellation IsNot Nothing OrElse cadSourcePick IsNot Nothing Then Return
        If snapshots Is Nothing AndAlso Not Await ImportSelectionAsync() Then Return
        ' Guards against an import that returned True without setting the snapshots.
        If snapshots Is Nothing Then Return
        Try
            ' Validation runs before SetBusy, so invalid settings fail without entering the busy
            ' state.
            settings.Validate()
            SetBusy(True)
            ' The token is read after SetBusy(True), so the busy state must provide the
            ' cancellation source. The snapshots are cloned again so the worker never receives the
            ' stored copies.
            mesh = Await AnalysisWorkerProcess.MeshAsync(
                snapshots.Select(Function(o) o.Clone()).ToArray, dimension, settings,
                cancellation.Token, AddressOf ShowMeshProgress)
            ' Assembly information is replaced only for 3D meshes with more than one body.
            If dimension = 3 AndAlso mesh.BodyNames.Length > 1 Then
                assemblyInfo = New AnalysisAssembly With {
                    .BodyNames = mesh.BodyNames, .Contacts = mesh.Contacts}
            End If
            Preview.SetSelectionMode(CurrentPickMode())
            meshNeedsUpdate = False
            result = Nothing
            rows.Clear()
            StatusLabel.Text = DialogText.Format(
                "メッシュを作成しました。{0:N0}要素、{1:N0}節点。",
                mesh.Elements.Length, mesh.Points.Length)
            If dimension = 2 AndAlso settings.PairRectangles Then
                ' The status text is extended to report either the rectangular-grid result or the
                ' number of reshaped triangle pairs.
                StatusLabel.Text &= If(mesh.UsesRectangularGrid,
                    If(settings.LocalRefinements.Count > 0,
                       DialogText.Get(" 長方形の格子を基に局所細分化しました。"),
                       DialogText.Get(" 長方形全体を格子状に整形しました。")),
                    If(mesh.TrianglePairCount > 0,
                       DialogText.Format(" {0:N0}組を整形しました。", mesh.TrianglePairCount),
                       DialogText.Get(" 整形条件を満たす組はありませんでした。")))
            End If
        Catch ex As OperationCanceledException
            StatusLabel.Text = DialogText.Get("メッシュ作成を中止しました。")
        Catch ex As Exception
            ShowError(ex)
        Finally
            SetBusy(False)
            UpdateMesh()
        End Try
    End Sub

    Private Async Sub RunButton_Click(sender As Object, e As EventArgs) Handles RunButton.Click
        If cancellation IsNot Nothing Then Return
        Try
            ' The problem is built before the old result is cleared, so a failure here keeps the
            ' previous result.
            Dim analysisProblem = Me.Problem()
            result = Nothing
            SetBusy(True)
            Dim analysisTask = AnalysisWorkerProcess.SolveAsync(
                analysisProblem, cancellation.Token, AddressOf ShowSolveProgress)
            Me.result = Await analysisTask
            StatusLabel.Text = result.Summary &
                DialogText.Format("　{0:F2}秒　残差 {1:G3}",
                                  result.Seconds, result.RelativeResidual)
        Catch ex As OperationCanceledException
            StatusLabel.Text = DialogText.Get("解析を中止しました。")
        Catch ex As Exception
            ShowError(ex)
        Finally
            SetBusy(False)
            UpdateMesh()
        End Try
    End Sub

End Class
