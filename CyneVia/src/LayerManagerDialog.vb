' A layer manager window that lists the active frame's project layers in a filterable grid and
' writes edits back through the api helper inside the project's undo frame. The constructor fills
' the attribute combo boxes and counts each layer's objects once from the active model view; that
' snapshot then feeds the grid's count column, the cards and the previews. Every change rebuilds
' the grid with RefreshRows, which reselects the remembered layer and calls SelectRow to refresh
' the name box and combos. A second tab pages through the filtered layers six at a time as cards,
' and their preview bitmaps are made on demand.
Imports System.Globalization
Imports RalveLin
Imports RalveLin.Attribute
Imports RalveLin.Forms
Imports RalveLin.GeoObject

Partial Public Class LayerManagerDialog
    Inherits Form

    Private frame As CadFrame
    Private ReadOnly api As csCyneVia
    ''' <summary>
    ''' Objects grouped by layer, filled only in the constructor, so later edits to the model do not
    ''' change the shown counts.
    ''' </summary>
    Private ReadOnly counts As New Dictionary(Of Layer, GeoObjectList)()
    ''' <summary>
    ''' Layers passing the search filter, in grid order; the card pages are slices of this list.
    ''' </summary>
    Private filtered As New List(Of Layer)()
    Private selected As Layer
    ''' <summary>
    ''' Set while RefreshRows rebuilds the grid so that SelectRow and StateEdited ignore the events
    ''' raised during the rebuild.
    ''' </summary>
    Private loading As Boolean
    ''' <summary>
    ''' Zero-based card page; each page holds six layers.
    ''' </summary>
    Private page As Integer
    Private ReadOnly english As Boolean = CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "en"

    ''' <summary>
    ''' Returns the English text when the UI culture's two-letter language code is "en", otherwise
    ''' the Japanese text.
    ''' </summary>
    Private Function T(ja As String, en As String) As String
        If english Then
            Return en
        End If

        Return ja
    End Function

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(activeFrame As CadFrame)
        Me.New()
        If activeFrame Is Nothing Then
            Throw New ArgumentNullException(NameOf(activeFrame))
        End If

        frame = activeFrame
        ' The combos offer only colours whose source is neither System nor ColorNumber, and only
        ' patterns and widths that are not by-layer, all filtered further by name through
        ' IsExplicitAttribute.
        api = New csCyneVia()
        For i As Integer = 0 To frame.Project.ColorList.Count - 1
            Dim definition As ColorDef = frame.Project.ColorList(i)
            If definition.Source <> ColorDef.ColorSource.System AndAlso
               definition.Source <> ColorDef.ColorSource.ColorNumber AndAlso
               IsExplicitAttribute(definition.Name) Then
                colors.Items.Add(definition)
            End If
        Next
        For i As Integer = 0 To frame.Project.LinePatternList.Count - 1
            Dim pattern As LinePattern = frame.Project.LinePatternList(i)
            If Not LinePattern.IsByLayer(pattern) AndAlso IsExplicitAttribute(pattern.Name) Then patterns.Items.Add(pattern)
        Next
        For i As Integer = 0 To frame.Project.LineWidthList.Count - 1
            Dim widthDef As LineWidth = frame.Project.LineWidthList(i)
            If Not LineWidth.IsByLayer(widthDef) AndAlso IsExplicitAttribute(widthDef.Name) Then widths.Items.Add(widthDef)
        Next

        ' Object counts are gathered only when the active view is a ModelView; objects with no
        ' layer are skipped, so a layer with no objects has no entry and shows 0.
        Dim view = TryCast(frame.ActiveView, ModelView)
        If view IsNot Nothing Then
            For Each geo In view.Model.AllObjects
                If geo.Layer IsNot Nothing Then
                    If Not counts.ContainsKey(geo.Layer) Then counts.Add(geo.Layer, New GeoObjectList())
                    counts(geo.Layer).Add(geo)
                End If
            Next
        End If

        ' Handlers are attached before the first RefreshRows, so the grid's own selection events
        ' during that fill are ignored because the loading flag is set.
        Me.BindRuntimeEvents()
        RefreshRows()
    End Sub

    Private Sub BindRuntimeEvents()
        AddHandler newButton.Click, Sub() NewLayer()
        ' SetState arguments are (visible, locked, all); Nothing leaves that flag out of the
        ' update, and all=True covers every toolbar layer instead of only the selected rows.
        AddHandler showAllButton.Click, Sub() SetState(True, Nothing, True)
        AddHandler hideAllButton.Click, Sub() SetState(False, Nothing, True)
        AddHandler showButton.Click, Sub() SetState(True, Nothing, False)
        AddHandler hideButton.Click, Sub() SetState(False, Nothing, False)
        AddHandler lockButton.Click, Sub() SetState(Nothing, True, False)
        AddHandler unlockButton.Click, Sub() SetState(Nothing, False, False)
        AddHandler currentButton.Click, Sub() SetCurrent()
        AddHandler previousPageButton.Click, Sub() ChangePage(-1)
        AddHandler nextPageButton.Click, Sub() ChangePage(1)
        AddHandler renderImagesButton.Click, Sub() RenderImages()
        AddHandler chooseColorButton.Click, Sub() ChooseColor()
        AddHandler applyAttributesButton.Click, Sub() ApplyAttributes()
        AddHandler colors.DrawItem, AddressOf DrawAttributeItem
        AddHandler patterns.DrawItem, AddressOf DrawAttributeItem
        AddHandler widths.DrawItem, AddressOf DrawAttributeItem
        AddHandler search.TextChanged, Sub()
                                           ' A new filter can shrink the list, so the card page
                                           ' restarts at the first page.
                                           page = 0
                                           RefreshRows()
                                       End Sub
        AddHandler grid.SelectionChanged, AddressOf SelectRow
        AddHandler grid.CurrentCellDirtyStateChanged, Sub()
                                                          ' Committing at once makes a checkbox click raise
                                                          ' CellValueChanged right away, rather than only
                                                          ' after the cell loses focus.
                                                          If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                      End Sub
        AddHandler grid.CellValueChanged, AddressOf StateEdited
        AddHandler grid.CellDoubleClick, AddressOf CurrentCellDoubleClicked
        AddHandler grid.CellPainting, AddressOf PaintColorCell
        AddHandler tabs.SelectedIndexChanged, Sub()
                                                  ShowCards()
                                                  If tabs.SelectedIndex = 1 Then RenderImages()
                                              End Sub
    End Sub

    ''' <summary>
    ''' Trims the name and compares without regard to case, so " bylayer " is rejected; a Nothing
    ''' name compares unequal to both words and counts as explicit.
    ''' </summary>
    Private Shared Function IsExplicitAttribute(name As String) As Boolean
        Return Not String.Equals(name?.Trim(), "ByLayer", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(name?.Trim(), "ByBlock", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' For the CAD foreground colour the swatch is white when the contrast colour for the model
    ''' view's background comes back black, and black otherwise or when no model view is active;
    ''' other colours are made fully opaque.
    ''' </summary>
    Private Function SwatchColor(value As ColorDef) As Color
        If value Is Nothing Then Return Color.Black
        If value.IsCadForegroundColor Then
            Dim modelView = TryCast(frame.ActiveView, ModelView)
            Return If(modelView IsNot Nothing AndAlso PaintTo3D.GetContrastAvoidColor(modelView.BackgroundColor).ToArgb() = Color.Black.ToArgb(), Color.White, Color.Black)
        End If
        Return Color.FromArgb(255, value.Color.R, value.Color.G, value.Color.B)
    End Function

    Private Sub PaintSwatch(canvas As Graphics, area As Rectangle, value As ColorDef)
        Dim swatch = SwatchColor(value)
        Using fill As New SolidBrush(swatch)
            canvas.FillRectangle(fill, area)
        End Using
        ' The outline is black on light swatches (brightness above 0.5) and dim gray on dark ones,
        ' so it stays visible against the fill.
        Using outline As New Pen(If(swatch.GetBrightness() > 0.5F, Color.Black, Color.DimGray))
            canvas.DrawRectangle(outline, area)
        End Using
    End Sub

    Private Sub PaintColorCell(sender As Object, e As DataGridViewCellPaintingEventArgs)
        ' Column 4 holds the colour name, following the order of values added in RefreshRows.
        If e.RowIndex < 0 OrElse e.ColumnIndex <> 4 Then Return
        Dim target = TryCast(grid.Rows(e.RowIndex).Tag, Layer)
        If target Is Nothing Then Return
        e.PaintBackground(e.ClipBounds, True)
        Dim cellBounds = e.CellBounds
        ' For a cell 100 by 22 pixels the swatch is min(32, 88) = 32 wide and 22 - 9 = 13 high;
        ' the Max calls keep both at least 1 in tiny cells.
        Dim swatchBounds = New Rectangle(cellBounds.Left + 5, cellBounds.Top + 4, Math.Min(32, Math.Max(1, cellBounds.Width - 12)), Math.Max(1, cellBounds.Height - 9))
        PaintSwatch(e.Graphics, swatchBounds, target.ColorDef)
        Dim textBounds = New Rectangle(swatchBounds.Right + 6, cellBounds.Top, Math.Max(0, cellBounds.Right - swatchBounds.Right - 9), cellBounds.Height)
        Dim textColor = If((e.State And DataGridViewElementStates.Selected) <> DataGridViewElementStates.None, e.CellStyle.SelectionForeColor, e.CellStyle.ForeColor)
        TextRenderer.DrawText(e.Graphics, If(target.ColorDef?.Name, ""), e.CellStyle.Font, textBounds, textColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
        e.Paint(e.ClipBounds, DataGridViewPaintParts.Border Or DataGridViewPaintParts.Focus)
        ' Marking the event handled stops the grid from painting its default text over the swatch.
        e.Handled = True
    End Sub

    Private Sub DrawAttributeItem(sender As Object, e As DrawItemEventArgs)
        e.DrawBackground()
        Dim combo = CType(sender, ComboBox)
        ' DrawItem can arrive with index -1 for an empty box; only the background is drawn then.
        If e.Index < 0 OrElse e.Index >= combo.Items.Count Then Return
        Dim value = combo.Items(e.Index)
        Dim textColor = If((e.State And DrawItemState.Selected) <> DrawItemState.None, SystemColors.HighlightText, combo.ForeColor)
        Dim swatchBounds = New Rectangle(e.Bounds.Left + 4, e.Bounds.Top + 4, 40, Math.Max(1, e.Bounds.Height - 8))
        Dim itemText As String
        If TypeOf value Is ColorDef Then
            Dim colorItem = CType(value, ColorDef)
            itemText = colorItem.Name
            PaintSwatch(e.Graphics, swatchBounds, colorItem)
        Else
            Dim widthItem = TryCast(value, LineWidth)
            Dim pattern = TryCast(value, LinePattern)
            itemText = If(widthItem IsNot Nothing, widthItem?.Name, pattern?.Name)
            ' Widths are scaled by six and clamped to 1–8 pixels, so width 0.25 draws 1.5 pixels,
            ' width 2 draws 8 (12 clamped), and width 0 or less draws 1.
            Dim penWidth = If(widthItem Is Nothing, 1.0F, CSng(Math.Max(1.0, Math.Min(8.0, If(widthItem.Width <= 0, 1.0, widthItem.Width * 6.0)))))
            Using linePen As New Pen(textColor, penWidth)
                If pattern?.Pattern IsNot Nothing AndAlso pattern.Pattern.Length > 0 Then
                    ' Each dash length is scaled by 1.5 and clamped to 1–28, so 4 becomes 6 and 30
                    ' becomes 28.
                    linePen.DashPattern = pattern.Pattern.Select(Function(n) CSng(Math.Max(1.0, Math.Min(28.0, n * 1.5)))).ToArray()
                End If
                Dim y = swatchBounds.Top + swatchBounds.Height / 2.0F
                e.Graphics.DrawLine(linePen, CSng(swatchBounds.Left + 2), y, CSng(swatchBounds.Right - 2), y)
            End Using
        End If
        Dim textBounds = New Rectangle(swatchBounds.Right + 6, e.Bounds.Top, Math.Max(0, e.Bounds.Right - swatchBounds.Right - 8), e.Bounds.Height)
        TextRenderer.DrawText(e.Graphics, itemText, e.Font, textBounds, textColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
        e.DrawFocusRectangle()
    End Sub

    ''' <summary>
    ''' Finds the layer's position in the project list by reference, not by name; returns -1 when
    ''' the layer is not in the list.
    ''' </summary>
    Private Function Index(target As Layer) As Integer
        For i As Integer = 0 To frame.Project.LayerList.Count - 1
            If ReferenceEquals(frame.Project.LayerList(i), target) Then Return i
        Next
        Return -1
    End Function

    Private Sub RefreshRows(Optional preserveCards As Boolean = False)
        loading = True
        grid.Rows.Clear()
        filtered.Clear()
        ' Rows follow the order of the api's toolbar layer infos; each info's Index selects the
        ' project layer, and an empty search text matches every name.
        For Each info In api.GetToolbarLayerInfos(frame)
            Dim item = frame.Project.LayerList(info.Index)
            If item.Name.Contains(search.Text, StringComparison.OrdinalIgnoreCase) Then
                filtered.Add(item)
                ' Cells go in column order: current marker, name, visible, locked, colour,
                ' pattern, width, object count.
                Dim row = grid.Rows(grid.Rows.Add(If(info.IsCurrent, "●", ""), item.Name, info.IsVisible, info.IsLocked, If(item.ColorDef?.Name, ""), If(item.LinePattern?.Name, ""), If(item.LineWidth?.Name, ""), If(counts.ContainsKey(item), counts(item).Count.ToString(), "0")))
                row.Tag = item
            End If
        Next
        If grid.Rows.Count > 0 Then
            ' Keeps the remembered layer selected across rebuilds and falls back to the first row
            ' when it was filtered out; the name column becomes the current cell.
            Dim selectedRow = grid.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(r) ReferenceEquals(r.Tag, selected))
            grid.CurrentCell = If(selectedRow, grid.Rows(0)).Cells(1)
        End If
        loading = False
        ' Called directly because selection events were ignored while loading was set.
        SelectRow(Nothing, EventArgs.Empty)
        If Not preserveCards Then ShowCards()
        status.Text = $"{filtered.Count} " & T("レイヤ / 変更は即時反映", "layers / changes apply immediately")
    End Sub

    Private Sub SelectRow(sender As Object, e As EventArgs)
        If loading Then Return
        selected = TryCast(grid.CurrentRow?.Tag, Layer)
        nameBox.Text = If(selected?.Name, "")
        ' The layer's own attributes are added to the combos when missing so that the SelectedItem
        ' assignments below can find them; by-layer and by-block entries and System or ColorNumber
        ' colours are left out.
        If selected?.ColorDef IsNot Nothing AndAlso
           selected.ColorDef.Source <> ColorDef.ColorSource.System AndAlso
           selected.ColorDef.Source <> ColorDef.ColorSource.ColorNumber AndAlso
           IsExplicitAttribute(selected.ColorDef.Name) AndAlso
           Not colors.Items.Contains(selected.ColorDef) Then colors.Items.Add(selected.ColorDef)
        If selected?.LinePattern IsNot Nothing AndAlso IsExplicitAttribute(selected.LinePattern.Name) AndAlso
           Not patterns.Items.Contains(selected.LinePattern) Then patterns.Items.Add(selected.LinePattern)
        If selected?.LineWidth IsNot Nothing AndAlso IsExplicitAttribute(selected.LineWidth.Name) AndAlso
           Not widths.Items.Contains(selected.LineWidth) Then widths.Items.Add(selected.LineWidth)
        ' Clearing the indexes first keeps no earlier layer's choice when the new value is
        ' Nothing.
        colors.SelectedIndex = -1
        patterns.SelectedIndex = -1
        widths.SelectedIndex = -1
        colors.SelectedItem = selected?.ColorDef
        patterns.SelectedItem = selected?.LinePattern
        widths.SelectedItem = selected?.LineWidth
    End Sub

    Private Sub StateEdited(sender As Object, e As DataGridViewCellEventArgs)
        ' Only the visible (2) and locked (3) checkbox columns write back; other cell edits are
        ' ignored here.
        If loading OrElse e.RowIndex < 0 Then Return
        If e.ColumnIndex <> 2 AndAlso e.ColumnIndex <> 3 Then Return
        Dim row = grid.Rows(e.RowIndex)
        Dim edited = CType(row.Tag, Layer)
        Using frame.Project.Undo.UndoFrame
            If e.ColumnIndex = 2 Then
                api.UpdateLayerByIndex(frame, Index(edited), CBool(row.Cells(2).Value), Nothing, Nothing, Nothing, Nothing, Nothing)
            Else
                api.UpdateLayerByIndex(frame, Index(edited), Nothing, Nothing, Nothing, Nothing, Nothing, CBool(row.Cells(3).Value))
            End If
        End Using
        ' Cards are rebuilt, not the grid, so the edited checkbox row stays as it is.
        ShowCards()
    End Sub

    Private Sub SetState(visibleState As Boolean?, lockedState As Boolean?, all As Boolean)
        ' With all set, every toolbar layer is updated even when the search hides it; otherwise
        ' only the highlighted rows are.
        Dim layers As Layer() = If(all, api.GetToolbarLayerInfos(frame).Select(Function(x) frame.Project.LayerList(x.Index)).ToArray(), grid.SelectedRows.Cast(Of DataGridViewRow)().Select(Function(r) CType(r.Tag, Layer)).ToArray())
        Using frame.Project.Undo.UndoFrame
            For Each item In layers
                api.UpdateLayerByIndex(frame, Index(item), visibleState, Nothing, Nothing, Nothing, Nothing, lockedState)
            Next
        End Using
        RefreshRows()
    End Sub

    Private Sub CurrentCellDoubleClicked(sender As Object, e As DataGridViewCellEventArgs)
        ' Only double-clicks on the current-marker column make a layer current.
        If loading OrElse e.ColumnIndex <> 0 OrElse e.RowIndex < 0 OrElse e.RowIndex >= grid.Rows.Count Then Return
        grid.ClearSelection()
        grid.CurrentCell = grid.Rows(e.RowIndex).Cells(0)
        grid.Rows(e.RowIndex).Selected = True
        selected = CType(grid.Rows(e.RowIndex).Tag, Layer)
        SetCurrent()
    End Sub

    Private Sub SetCurrent()
        If selected Is Nothing Then Return
        Using frame.Project.Undo.UndoFrame
            ' Makes the layer visible, fills the slot after the name and unlocks it in one update;
            ' the cards are kept since only the marker and flags change.
            api.UpdateLayerByIndex(frame, Index(selected), True, Nothing, True, Nothing, Nothing, False)
        End Using
        RefreshRows(preserveCards:=True)
    End Sub

    Private Sub NewLayer()
        Dim number = 1
        Dim baseName = T("レイヤ", "Layer")
        ' Picks the first unused number, so with Layer1 and Layer2 present the new layer is Layer3
        ' (or the Japanese base name in other cultures).
        While frame.Project.LayerList.Find(baseName & number) IsNot Nothing
            number += 1
        End While
        Using frame.Project.Undo.UndoFrame
            selected = New Layer(baseName & number)
            frame.Project.LayerList.Add(selected)
            api.UpdateLayerByIndex(frame, Index(selected), True, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Using
        ' The search is cleared so the new layer is not hidden by the filter; since selected
        ' already points to it, RefreshRows makes its row current for renaming.
        search.Clear()
        RefreshRows()
        nameBox.Focus()
        nameBox.SelectAll()
    End Sub

    Private Sub ApplyAttributes()
        If selected Is Nothing Then Return
        Dim newName = nameBox.Text.Trim()
        Dim duplicate = frame.Project.LayerList.Find(newName)
        ' A name found on the selected layer itself is allowed, so applying without renaming
        ' works; an empty trimmed name or one owned by another layer is refused.
        If newName.Length = 0 OrElse (duplicate IsNot Nothing AndAlso Not ReferenceEquals(duplicate, selected)) Then
            MessageBox.Show(Me, T("空の名前や重複した名前は使用できません。", "Use a nonempty, unique layer name."))
            Return
        End If
        Using frame.Project.Undo.UndoFrame
            api.UpdateLayerByIndex(frame, Index(selected), Nothing, newName, Nothing, Nothing, Nothing, Nothing)
            ' Combos left empty do not clear the layer's attribute; only a chosen item replaces
            ' it.
            If colors.SelectedItem IsNot Nothing Then selected.ColorDef = CType(colors.SelectedItem, ColorDef)
            If patterns.SelectedItem IsNot Nothing Then selected.LinePattern = CType(patterns.SelectedItem, LinePattern)
            If widths.SelectedItem IsNot Nothing Then selected.LineWidth = CType(widths.SelectedItem, LineWidth)
        End Using
        ' The view is redrawn because the colour, pattern and width are set straight on the layer.
        frame.ActiveView?.InvalidateAll()
        RefreshRows()
    End Sub

    Private Sub ChooseColor()
        If selected Is Nothing Then Return
        Using chooser As New ColorDialog() With {.FullOpen = True, .Color = If(selected.ColorDef?.Color, Color.Black)}
            If chooser.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The picked colour becomes a new entry named after its RGB values; it reaches the
            ' layer only when ApplyAttributes runs.
            Dim newColor As New ColorDef("RGB " & chooser.Color.R & "," & chooser.Color.G & "," & chooser.Color.B, chooser.Color)
            colors.Items.Add(newColor)
            colors.SelectedItem = newColor
        End Using
    End Sub

    Private Sub ChangePage(delta As Integer)
        ' The last page is (Count - 1) \ 6, so with 13 layers it is page 2; from page 2, +1 gives
        ' min(2, 3) = 2 and nothing happens.
        Dim nextPage As Integer = Math.Max(0, Math.Min(Math.Max(0, (filtered.Count - 1) \ 6), page + delta))
        If nextPage = page Then Return
        page = nextPage
        ShowCards()
        If tabs.SelectedIndex = 1 Then RenderImages()
    End Sub

    Private Sub ClearCards()
        ' The child list is copied first because disposing a card removes it from the collection
        ' during the loop; preview bitmaps are disposed before their cards.
        For Each child In cards.Controls.Cast(Of Control)().ToArray()
            For Each picture In child.Controls.OfType(Of PictureBox)()
                picture.Image?.Dispose()
            Next
            child.Dispose()
        Next
        cards.Controls.Clear()
    End Sub

    Private Sub ShowCards()
        ClearCards()
        ' Cards exist only while the second tab is shown, so other tabs just free the old ones.
        If tabs.SelectedIndex <> 1 Then Return
        ' Clamps the page after filtering, e.g. page 3 with 8 layers drops to page 1.
        page = Math.Min(page, Math.Max(0, (filtered.Count - 1) \ 6))
        For Each cardLayer In filtered.Skip(page * 6).Take(6)
            Dim card As New Panel() With {.Width = 300, .Height = 230, .Margin = New Padding(8), .BorderStyle = BorderStyle.FixedSingle, .Tag = cardLayer}
            Dim picture As New PictureBox() With {.Dock = DockStyle.Top, .Height = 188, .BackColor = Color.FromArgb(237, 242, 248), .SizeMode = PictureBoxSizeMode.Zoom}
            Dim count = If(counts.ContainsKey(cardLayer), counts(cardLayer).Count, 0)
            Dim caption As New Label() With {.Dock = DockStyle.Bottom, .Height = 38, .Text = cardLayer.Name & vbCrLf & count & T(" 要素 / ダブルクリックで現在レイヤ", " objects / double-click to set current")}
            Dim setCurrentCard As EventHandler = Sub(sender, e)
                                                      ' The sender's parent is the card, whose Tag holds
                                                      ' its layer.
                                                      Dim clicked = CType(CType(sender, Control).Parent.Tag, Layer)
                                                      For Each gridRow As DataGridViewRow In grid.Rows
                                                          If ReferenceEquals(gridRow.Tag, clicked) Then
                                                              grid.ClearSelection()
                                                              ' Setting the grid's current cell raises
                                                              ' SelectionChanged, which runs SelectRow and updates
                                                              ' the name box and combos for the clicked layer.
                                                              grid.CurrentCell = gridRow.Cells(1)
                                                              gridRow.Selected = True
                                                              Exit For
                                                          End If
                                                      Next
                                                      For Each cardControl As Control In cards.Controls
                                                          cardControl.BackColor = If(ReferenceEquals(cardControl.Tag, clicked), Color.LightCyan, Color.White)
                                                      Next
                                                      selected = clicked
                                                      status.Text = clicked.Name
                                                  End Sub
            AddHandler picture.Click, setCurrentCard
            AddHandler caption.Click, setCurrentCard
            ' A double-click on the caption first selects the card's layer, then makes it current.
            AddHandler caption.DoubleClick, Sub(sender, e)
                                                setCurrentCard(sender, e)
                                                SetCurrent()
                                            End Sub
            card.Controls.Add(picture)
            card.Controls.Add(caption)
            cards.Controls.Add(card)
        Next
    End Sub

    Private Sub RenderImages()
        Dim view = TryCast(frame.ActiveView, ModelView)
        If view Is Nothing Then
            MessageBox.Show(Me, T("画像はモデルビューで利用できます。", "Previews are available in a model view."))
            Return
        End If
        ' Only the cards on the current page are rendered, so at most six bitmaps are made per
        ' call.
        UseWaitCursor = True
        Try
            For Each child As Control In cards.Controls
                Dim cardLayer = CType(child.Tag, Layer)
                Dim picture = child.Controls.OfType(Of PictureBox)().First()
                ' Each old bitmap is disposed before replacement; layers missing from the object
                ' counts keep an empty picture.
                picture.Image?.Dispose()
                picture.Image = Nothing
                ' Each preview is 580 by 376 pixels, drawn along the model view's current
                ' projection direction from the objects counted in the constructor, whatever the
                ' layer's visibility.
                If counts.ContainsKey(cardLayer) Then picture.Image = RalveLin.Forms.PaintToOpenGL.PaintToBitmap(counts(cardLayer), view.Projection.Direction, 580, 376, Nothing)
            Next
            status.Text = T("表示中の6件までの画像を作成しました（非表示レイヤも対象）。", "Generated up to 6 previews, including hidden layers.")
        Catch ex As Exception
            ' Any failure ends the loop, leaves the remaining cards as they are and shows the
            ' message in the status text.
            status.Text = T("プレビューを作成できませんでした: ", "Preview failed: ") & ex.Message
        Finally
            UseWaitCursor = False
        End Try
    End Sub

End Class
