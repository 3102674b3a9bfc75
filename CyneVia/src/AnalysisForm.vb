' Keeps the form's per-solid body list, material choices and display selector in step with the
' current model or a saved study. ResetBodies rebuilds names and materials from the snapshot
' solids when dimension is 3, and empties them otherwise. RestoreBodies loads names, materials and
' contacts from a study instead. RefreshBodyControls then lays out and refills the controls. The
' refreshingBodies flag stops the combo's change handler from reacting while code itself changes
' the selection.
Imports CyneVia.Automation
Imports RalveLin
Imports RalveLin.Actions
Imports RalveLin.Analysis
Imports RalveLin.Extensions
Imports RalveLin.GeoObject
Imports RalveLin.UserInterface
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Threading

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class AnalysisForm
    Inherits System.Windows.Forms.Form

    Private assemblyInfo As AnalysisAssembly
    ''' <summary>
    ''' True only while code changes BodyDisplayCombo, so that BodyDisplayCombo_SelectedIndexChanged
    ''' returns without redrawing or remeshing.
    ''' </summary>
    Private refreshingBodies As Boolean

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    Private measuredMesh As AnalysisMesh
    Private boundaryMeasures As AnalysisBoundaryMeasure
    Private cadSourcePick As AnalysisSourcePickAction
    Private ThroughSelectionCheck As CheckBox
    Private thermalToolbar As AnalysisThermalToolbar
    Private thermalHistory As AnalysisThermalHistory
    Private thermalHistoryResult As AnalysisResult
    Private Const SavedKey As String = "CyneVia.Analysis.Study.v1"
    Private frame As IFrame
    Private project As Project
    Private dimension As Integer
    Private selection As Func(Of GeoObjectList)
    Private snapshots() As IGeoObject
    Private mesh As AnalysisMesh
    Private result As AnalysisResult
    Private cancellation As CancellationTokenSource
    Private loading As Boolean
    Private updatingSelection As Boolean
    Private closeAfterCancel As Boolean
    Private meshNeedsUpdate As Boolean
    Private progressSink As IProgress(Of String)

    Private Sub ResetBodies()
        assemblyInfo = Nothing
        settings.ExcludedContactGroups = Array.Empty(Of Integer)()
        If dimension = 3 AndAlso snapshots IsNot Nothing Then
            ' An unnamed solid gets a generic 1-based label, and a named one gets "index: name";
            ' for example, a second solid named Base becomes "2: Base".
            bodyNames = snapshots.Cast(Of Solid)().Select(Function(s, i) If(String.IsNullOrWhiteSpace(s.NameOrEmpty),
                                                                            DialogText.Format("ソリッド {0}", i + 1),
                                                                            $"{i + 1}: {s.NameOrEmpty}")).ToArray()
            Dim defaultMaterial = TryCast(MaterialCombo.SelectedItem, AnalysisMaterial)
            If defaultMaterial Is Nothing Then defaultMaterial = bodyMaterials.FirstOrDefault()
            If defaultMaterial Is Nothing Then
                Throw New ArgumentException(DialogText.Get("［材質リスト登録］で材料を登録・選択してください。"))
            End If
            ' Every solid starts with the same default material, which keeps bodyMaterials
            ' index-aligned with bodyNames.
            bodyMaterials = bodyNames.Select(Function(n) defaultMaterial).ToArray()
        Else
            bodyNames = Array.Empty(Of String)()
            bodyMaterials = Array.Empty(Of AnalysisMaterial)()
        End If
        ' Returns the preview to the whole model and clears the combo under the flag;
        ' RefreshBodyControls then clamps the index -1 back to 0.
        Preview.ShowBody(0)
        refreshingBodies = True
        BodyDisplayCombo.SelectedIndex = -1
        refreshingBodies = False
        RefreshBodyControls()
    End Sub

    Private Sub RefreshBodyControls()
        AssemblyButton.Visible = dimension = 3
        BodyDisplayCombo.Visible = dimension = 3
        Dim settingsTop = If(dimension = 3, BodyDisplayCombo.Bottom + 12, MaterialCombo.Bottom + 20)
        ' Moves the grid's top while keeping its bottom edge fixed; if the top moves from 100 to
        ' 80, the height grows by 20.
        SettingsGrid.Height += SettingsGrid.Top - settingsTop
        SettingsGrid.Top = settingsTop
        ' With zero or one solid the plain material combo is used; with several, the summary label
        ' replaces it.
        MaterialCombo.Enabled = bodyNames.Length <= 1
        MaterialCombo.Visible = bodyNames.Length <= 1
        MaterialSummaryLabel.Visible = bodyNames.Length > 1
        MaterialSummaryLabel.Text = DialogText.Get("ソリッドごとに設定（材料・接合で変更）")
        MaterialLabel.Text = If(bodyNames.Length > 1,
                                DialogText.Get("個別材質"),
                                DialogText.Get("材質"))
        AssemblyButton.Text = If(bodyNames.Length > 1,
                                DialogText.Format("{0}個のソリッドの材料・接合…", bodyNames.Length),
                                DialogText.Get("ソリッドの材料・接合…"))
        refreshingBodies = True
        ' Keeps the previous choice across the rebuild: -1 becomes 0, and Min clamps it when
        ' bodies are fewer, so index 4 with two bodies (three items) becomes 2.
        Dim selectedIndex = Math.Max(0, BodyDisplayCombo.SelectedIndex)
        BodyDisplayCombo.Items.Clear()
        BodyDisplayCombo.Items.Add(DialogText.Get("表示：全体（境界条件を設定）"))
        For Each bodyName As String In bodyNames
            BodyDisplayCombo.Items.Add(DialogText.Get("表示：") & bodyName)
        Next
        BodyDisplayCombo.SelectedIndex = Math.Min(selectedIndex, BodyDisplayCombo.Items.Count - 1)
        refreshingBodies = False
    End Sub

    Private Sub RestoreBodies(study As AnalysisProblem)
        study.ValidateMaterials()
        bodyNames = study.Mesh.BodyNames
        ' Each stored material is replaced by its Copy() result flagged IsStudySnapshot; the body
        ' controls are not refreshed here.
        bodyMaterials = study.BodyMaterials.Select(Function(m)
                                                       Dim copy = m.Copy()
                                                       copy.IsStudySnapshot = True
                                                       Return copy
                                                   End Function).ToArray()
        assemblyInfo = New AnalysisAssembly() With {.BodyNames = bodyNames, .Contacts = study.Mesh.Contacts}
    End Sub

    Private Sub BodyDisplayCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles BodyDisplayCombo.SelectedIndexChanged
        ' Playback is halted before the preview switches body, and UpdateMesh then recomputes for
        ' the chosen view.
        If refreshingBodies OrElse loading Then Return
        DeformationToolbar.StopPlayback()
        thermalToolbar.PausePlayback()
        Preview.ShowBody(Math.Max(0, BodyDisplayCombo.SelectedIndex))
        UpdateMesh()
    End Sub

    Private Function MaterialDescription() As String
        ' Joins "name：material" pairs with " / ", giving something like "1: A：Steel / 2:
        ' B：Aluminium"; it relies on bodyMaterials matching bodyNames index for index.
        If bodyNames.Length > 1 Then
            Return String.Join(" / ", bodyNames.Select(Function(n, i) $"{n}：{bodyMaterials(i).Name}"))
        End If
        Return MaterialCombo.Text
    End Function

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block ensures base disposal still runs if disposing the components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
