' Edits a list of analysis materials in a grid bound to a BindingList that is loaded from a
' MaterialCatalogStore, and writes the list back only when Save is pressed. LoadCatalog must run
' first, because it creates the store and the list that every button handler uses. Each button
' handler first commits any pending cell edit through CommitGrid and then changes the list. List
' and cell changes set the dirty flag, Save clears it, and the closing check reads it before
' asking whether to discard edits.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports RalveLin.Analysis
Imports RalveLin.UserInterface

''' <summary>材料リストを管理する、解析条件とは独立した編集画面。</summary>
Public Class AnalysisMaterialsForm
    Private store As MaterialCatalogStore
    Private items As BindingList(Of AnalysisMaterial)
    ''' <summary>
    ''' Set when the list or a cell changes after binding, cleared by binding and by a successful
    ''' save.
    ''' </summary>
    Private dirty As Boolean
    ''' <summary>
    ''' False while BindCatalog attaches data, so events raised during binding do not mark the
    ''' catalog as changed.
    ''' </summary>
    Private ready As Boolean

    Public Sub LoadCatalog(Optional filePath As String = Nothing)
        store = New MaterialCatalogStore(filePath)
        BindCatalog(store.Load())
        PathLabel.Text = DialogText.Get("保存先：") & store.FilePath
    End Sub

    Private Sub BindCatalog(catalog As MaterialCatalog)
        ready = False
        ' Each load builds a new list, so the handler added below belongs to that list alone.
        items = New BindingList(Of AnalysisMaterial)(catalog.Materials)
        MaterialsGrid.DataSource = items
        AddHandler items.ListChanged, Sub() If ready Then dirty = True
        dirty = False
        ready = True
        UpdateDetails()
    End Sub

    Private Function CurrentMaterial() As AnalysisMaterial
        Return TryCast(MaterialsGrid.CurrentRow?.DataBoundItem, AnalysisMaterial)
    End Function

    ' セルの編集と操作ボタンのクリックとは別の操作なので先に確定する。
    Private Function CommitGrid() As Boolean
        If Not ValidateChildren() OrElse Not MaterialsGrid.EndEdit() Then Return False
        ' Pushes the current row's edit into the bound object, so the items hold the typed value
        ' before they are copied, removed or saved.
        If items IsNot Nothing Then CType(BindingContext(items), CurrencyManager).EndCurrentEdit()
        Return True
    End Function

    Private Sub AddButton_Click(sender As Object, e As EventArgs) Handles AddButton.Click
        If Not CommitGrid() Then Return
        Dim material = New AnalysisMaterial() With {.Name = UniqueName("新しい材料")}
        items.Add(material)
        SelectMaterial(material)
    End Sub

    ''' <summary>同じ名前があれば「名前 2」のように重複しない名前を作る。</summary>
    Private Function UniqueName(baseName As String) As String
        Dim name = baseName
        Dim suffix = 2
        ' Names are compared ordinally and case-insensitively; for example, if "新しい材料" and "新しい材料
        ' 2" both exist, the loop returns "新しい材料 3".
        While items.Any(Function(m) String.Equals(m.Name, name, StringComparison.OrdinalIgnoreCase))
            name = baseName & " " & suffix.ToString()
            suffix += 1
        End While
        Return name
    End Function

    Private Sub SelectMaterial(material As AnalysisMaterial)
        Dim row = items.IndexOf(material)
        ' Making a cell in column 0 current moves the grid's current row; a material not in the
        ' list leaves the selection unchanged.
        If row >= 0 Then MaterialsGrid.CurrentCell = MaterialsGrid.Rows(row).Cells(0)
        UpdateDetails()
    End Sub

    Private Sub DuplicateButton_Click(sender As Object, e As EventArgs) Handles DuplicateButton.Click
        If Not CommitGrid() Then Return
        Dim source = CurrentMaterial()
        If source Is Nothing Then Return
        Dim copy = source.Copy()
        ' A fresh Id keeps the copy distinct from its source, because RestoreButton matches
        ' presets by Id.
        copy.Id = Guid.NewGuid().ToString("N")
        copy.Name = UniqueName(source.Name & " のコピー")
        items.Add(copy)
        SelectMaterial(copy)
    End Sub

    Private Sub DeleteButton_Click(sender As Object, e As EventArgs) Handles DeleteButton.Click
        If Not CommitGrid() Then Return
        Dim selected = CurrentMaterial()
        If selected Is Nothing Then Return
        If MessageBox.Show(Me, "「" & selected.Name & "」を材料リストから削除しますか？" & vbCrLf &
                           "保存済みの解析条件には影響しません。", Text,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            items.Remove(selected)
        End If
    End Sub

    Private Sub RestoreButton_Click(sender As Object, e As EventArgs) Handles RestoreButton.Click
        If Not CommitGrid() Then Return
        If MessageBox.Show(Me, "初期材料10種類の数値と名前を復元します。" & vbCrLf &
                           "初期材料への編集は置き換わります。追加・複製した材料は残ります。", Text,
                           MessageBoxButtons.OKCancel, MessageBoxIcon.Question) <> DialogResult.OK Then Return
        For Each preset In MaterialPresets.Create().Materials
            ' A preset replaces the entry with the same Id, wherever it is in the list; materials
            ' with other Ids are kept.
            Dim existing = items.FirstOrDefault(Function(m) m.Id = preset.Id)
            If existing IsNot Nothing Then items.Remove(existing)
            ' The old entry is removed before UniqueName runs, so the preset keeps its own name
            ' unless another material already uses it.
            preset.Name = UniqueName(preset.Name)
            items.Add(preset)
        Next
        dirty = True
        UpdateDetails()
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As EventArgs) Handles SaveButton.Click
        If Not CommitGrid() Then Return
        Try
            store.Save(New MaterialCatalog() With {.Materials = items.ToList()})
            ' Cleared only after Save returns; if it throws, the flag stays set and closing still
            ' asks before discarding.
            dirty = False
            StatusLabel.Text = DialogText.Get("材料リストを保存しました。")
        Catch ex As Exception
            MessageBox.Show(Me, DialogText.Get("保存できませんでした。") & vbCrLf & ex.Message, Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub MaterialsGrid_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles MaterialsGrid.DataError
        ' Cancelling keeps the cell in edit mode with the rejected text instead of raising an
        ' exception, and the status line tells the user how to undo it.
        e.ThrowException = False
        e.Cancel = True
        StatusLabel.Text = DialogText.Get("数値欄には数値を入力してください。Escで入力を取り消せます。")
    End Sub

    Private Sub MaterialsGrid_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles MaterialsGrid.CellValueChanged
        If ready Then dirty = True
        UpdateDetails()
    End Sub

    Private Sub MaterialsGrid_SelectionChanged(sender As Object, e As EventArgs) Handles MaterialsGrid.SelectionChanged
        UpdateDetails()
    End Sub

    Private Sub UpdateDetails()
        Dim material = CurrentMaterial()
        ' Shows nothing when there is no current row.
        DetailBox.Text = If(material Is Nothing, "",
                            material.Condition & vbCrLf & material.Notes & vbCrLf &
                            DialogText.Get("出典：") & material.Source)
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As EventArgs) Handles CloseButton.Click
        Close()
    End Sub

    Private Sub Form_Closing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' IsCurrentCellDirty catches a cell edit that has not yet reached the list.
        If Not (dirty OrElse MaterialsGrid.IsCurrentCellDirty) Then Return
        If MessageBox.Show(Me, "保存していない変更を破棄して閉じますか？", Text,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            e.Cancel = True
        End If
    End Sub
End Class
