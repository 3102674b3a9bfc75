' Handles the assembly button by making sure source solids are loaded, then caching contacts
' detected between multiple bodies by a worker call. It then shows a dialog for editing per-body
' materials and excluded contact groups. Accepted changes are written back into the form's state,
' and a changed exclusion set marks an existing mesh as stale. The mesh display is refreshed on
' every exit unless the form has been disposed.
Imports RalveLin.Analysis
Imports RalveLin.GeoObject
Imports RalveLin.UserInterface

Partial Public Class AnalysisForm
    Inherits Form

    Private Async Sub AssemblyButton_Click(sender As Object, e As EventArgs) Handles AssemblyButton.Click
        ' A non-null cancellation means another long-running operation is in progress, so the
        ' click is ignored.
        If cancellation IsNot Nothing Then
            Return
        End If
        ' Import runs only when neither snapshots nor a mesh exist, and a failed import ends the
        ' handler.
        If snapshots Is Nothing AndAlso mesh Is Nothing AndAlso Await ImportSelectionAsync() = False Then
            Return
        End If
        If bodyNames.Length = 0 Then
            StatusLabel.Text = DialogText.Get("元のソリッドを取り込んでから材料を設定してください。")
            Return
        End If
        Try
            ' Detection runs only for more than one snapshot and only once, since its result is
            ' cached in assemblyInfo. The worker receives clones of the snapshots.
            If assemblyInfo Is Nothing AndAlso snapshots IsNot Nothing AndAlso snapshots.Length > 1 Then
                Try
                    SetBusy(True)
                    assemblyInfo = Await AnalysisWorkerProcess.DetectContactsAsync(snapshots.Select(Function(s) s.Clone()).ToArray(), settings, cancellation.Token, AddressOf WriteStatus)
                Finally
                    SetBusy(False)
                End Try
                ' The form may have closed, or been asked to close, while the detection was
                ' awaited.
                If IsDisposed OrElse closeAfterCancel Then
                    Return
                End If
            End If
            Dim contacts = If(assemblyInfo?.Contacts, Array.Empty(Of AnalysisContact))
            For Each contact In contacts
                ' Enabled flags are reapplied from the stored exclusions each time, so the dialog
                ' starts from the current choices.
                contact.Enabled = Not settings.ExcludedContactGroups.Contains(contact.Group)
            Next
            Dim preview As AnalysisMesh
            If snapshots IsNot Nothing Then
                preview = AnalysisSourcePreview.Create(snapshots, 3)
            Else
                ' Without snapshots, the preview is built from the existing mesh, keeping only the
                ' first two nodes of each edge boundary.
                preview = New AnalysisMesh With {.Dimension = 3, .Points = mesh.Points, .Boundaries = mesh.EdgeBoundaries.Select(Function(b) New AnalysisBoundary With {.Body = b.Body, .Nodes = b.Nodes.Take(2).ToArray()}).ToArray()}
            End If
            Using dialog As New AnalysisAssemblyForm
                dialog.Configure(preview, bodyNames, bodyMaterials, New MaterialCatalogStore(Nothing).Load().Materials, contacts, snapshots IsNot Nothing)
                If dialog.ShowDialog(Me) <> DialogResult.OK Then
                    Return
                End If
                bodyMaterials = dialog.Materials
                RefreshBodyControls()
                ' The comparison ignores order, so {2,1} against {1,2} counts as unchanged and no
                ' mesh rebuild is requested.
                If Not settings.ExcludedContactGroups.OrderBy(Function(i) i).SequenceEqual(dialog.ExcludedGroups.OrderBy(Function(i) i)) Then
                    settings.ExcludedContactGroups = dialog.ExcludedGroups
                    If mesh IsNot Nothing Then
                        meshNeedsUpdate = True
                    End If
                End If
                If bodyMaterials.Length = 1 Then
                    MaterialCombo.Items.Add(bodyMaterials(0))
                    MaterialCombo.SelectedItem = bodyMaterials(0)
                End If
                InvalidateResult()
                StatusLabel.Text = If(meshNeedsUpdate, DialogText.Get("接合条件を変更しました。［メッシュ作成］を実行して境界条件を設定し直してください。"), DialogText.Get("ソリッドごとの材料を設定しました。解析を実行すると反映されます。"))
            End Using
        Catch ex As OperationCanceledException
            StatusLabel.Text = DialogText.Get("接合面の検出を中止しました。")
        Catch ex As Exception
            ShowError(ex)
        Finally
            ' UpdateMesh also runs after cancellation or an error.
            If Not IsDisposed Then
                UpdateMesh()
            End If
        End Try
    End Sub

End Class
