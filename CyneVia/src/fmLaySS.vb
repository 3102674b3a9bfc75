' Shows the layers as a popup list of UcLayer rows in Panel1: Load calls PrepareLayerList, which
' reuses the designer row UcLayer1 as the first entry, adds one new row per further layer and
' sizes the form to the rows, up to a height cap. Row clicks go to Select_Change, which selects
' the layer through the main form and closes, or toggles visibility or lock through layerApi. A
' right click opens a move up/down menu, and a successful move rebuilds the list. The form closes
' on Deactivate, or when the mouse leaves after it has moved over the form, but not while that
' menu is open.
Imports System.ComponentModel
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports RalveLin.UserInterface
Imports Krypton.Toolkit

Partial Public Class fmLaySS
    Inherits Form
    ''' <summary>
    ''' Set by the first MouseMove; MouseLeave closes only after that, so a pointer that never
    ''' entered the form cannot close it.
    ''' </summary>
    Private P_BOO As Boolean = False
    Private _main As fmMain        '親フォーム
    Public Click_TYPE As Integer = 0   'コントロール特定用
    Public Select_Color_No As Integer = -1
    Private ReadOnly layerApi As New csCyneVia
    ''' <summary>
    ''' Makes PrepareLayerList run once; RebuildLayerList clears it to allow a new build.
    ''' </summary>
    Private layerListPrepared As Boolean
    ''' <summary>
    ''' Kept across rebuilds, because PrepareLayerList called from RebuildLayerList passes no
    ''' height.
    ''' </summary>
    Private maximumListHeight As Integer
    Private ReadOnly layerContextMenu As New ContextMenuStrip()
    Private ReadOnly moveLayerUpMenuItem As New ToolStripMenuItem(DialogText.Get("上に移動"))
    Private ReadOnly moveLayerDownMenuItem As New ToolStripMenuItem(DialogText.Get("下に移動"))
    ''' <summary>
    ''' Layer index taken from the Tag of the row whose menu was last opened; -1 until a menu has
    ''' been opened.
    ''' </summary>
    Private contextLayerIndex As Integer = -1
    ''' <summary>
    ''' While True, losing activation does not close the form.
    ''' </summary>
    Public H_BB As Boolean = False

    Public Sub New(ByRef main As fmMain)
        InitializeComponent()
        _main = main
        ' Both items share one handler, which tells the direction apart by comparing the sender.
        layerContextMenu.Items.AddRange(New ToolStripItem() {moveLayerUpMenuItem, moveLayerDownMenuItem})
        AddHandler moveLayerUpMenuItem.Click, AddressOf MoveLayerMenuItem_Click
        AddHandler moveLayerDownMenuItem.Click, AddressOf MoveLayerMenuItem_Click
    End Sub

    Private Sub fmLaySS_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        ' The open context menu counts as outside the form, so leaving onto it must not close the
        ' form.
        If Not layerContextMenu.Visible AndAlso P_BOO = True Then
            Visible = False
            P_BOO = False
            Close()
        End If
    End Sub

    Private Sub Select_Change(ByVal sender As Object, e As EventArgs)
        Dim l As UcLayer = sender           '指定コントロールを取得
        Dim No As Integer = l.Tag         'レイヤーNo取得
        Click_TYPE = l.CLICK_TYPE         'クリックタイプ取得

        Select Case l.CLICK_TYPE
            Case 1                                'レイヤーの選択(カレントに設定) 
                If _main IsNot Nothing AndAlso _main.ApplyLayerSelectionFromToolbar(No) Then
                    _main?.SetLayer_Now()
                    Close()
                End If
            Case 2                                'レイヤーの表示
                ' The row's H_VISIBLE is sent as the new state; if the update fails, the flag is
                ' inverted back so the row matches the stored layer.
                If Not layerApi.UpdateLayerByIndex(myFrame, No, l.H_VISIBLE, Nothing, Nothing, Nothing, Nothing, Nothing) Then
                    l.H_VISIBLE = Not l.H_VISIBLE
                End If
                l.ViewLayer()
                _main?.SetLayer_Now()
            Case 3                                'レイヤーのロック
                ' Same revert rule as for visibility, applied to H_Lock.
                If Not layerApi.UpdateLayerByIndex(myFrame, No, Nothing, Nothing, Nothing, Nothing, Nothing, l.H_Lock) Then
                    l.H_Lock = Not l.H_Lock
                End If
                l.ViewLayer()
                _main?.SetLayer_Now()
        End Select
    End Sub

    ''' <summary>
    ''' Builds the rows once. A positive availableHeight replaces the cap; otherwise an earlier cap
    ''' or the working-area height of the main form's screen is used.
    ''' </summary>
    Public Sub PrepareLayerList(Optional availableHeight As Integer = 0)
        If layerListPrepared Then Return
        layerListPrepared = True
        ' Resetting the scroll makes the Top values computed below land on absolute row positions.
        Panel1.AutoScrollPosition = Point.Empty

        If availableHeight > 0 Then
            maximumListHeight = availableHeight
        End If
        If maximumListHeight <= 0 Then
            maximumListHeight = Screen.FromControl(If(CType(_main, Control), Me)).WorkingArea.Height
        End If

        Dim layers = layerApi.GetToolbarLayerInfos(myFrame)
        Dim itemHeight As Integer = UcLayer1.Height
        Dim startTop As Integer = UcLayer1.Top
        Dim startLeft As Integer = UcLayer1.Left
        Dim index As Integer = 0
        Dim currentIndex As Integer = If(_main Is Nothing, -1, _main.GetToolbarLayerIndex())

        Panel1.SuspendLayout()
        ' With no layers UcLayer1 is hidden, yet the sizing below still reserves one row.
        UcLayer1.Visible = layers.Count > 0

        For Each info In layers
            If index = 0 Then
                UcLayer1.Top = startTop
                UcLayer1.Tag = info.Index
                ' Removing before adding stops the reused UcLayer1 from getting duplicate handlers
                ' on a rebuild.
                RemoveHandler UcLayer1.ClickMain, AddressOf Select_Change
                RemoveHandler UcLayer1.ContextRequested, AddressOf LayerContextRequested
                AddHandler UcLayer1.ClickMain, AddressOf Select_Change
                AddHandler UcLayer1.ContextRequested, AddressOf LayerContextRequested
                ConfigureLayerControl(UcLayer1, info)
                ' Replaces the IsCurrent highlight set in ConfigureLayerControl with a comparison
                ' to the main form's toolbar index.
                UcLayer1.Hyright = (info.Index = currentIndex)
                UcLayer1.ViewLayer()
            Else
                Dim control As New UcLayer
                control.Size = UcLayer1.Size
                control.Tag = info.Index

                AddHandler control.ClickMain, AddressOf Select_Change
                AddHandler control.ContextRequested, AddressOf LayerContextRequested
                ConfigureLayerControl(control, info)
                control.Hyright = (info.Index = currentIndex)
                control.ViewLayer()
                ' Rows are stacked at a fixed pitch, e.g. startTop 4 and itemHeight 30 put row 2
                ' at Top 64.
                control.Top = startTop + index * itemHeight
                control.Left = startLeft
                Panel1.Controls.Add(control)
            End If

            index += 1
        Next

        Dim visibleItemCount As Integer = Math.Max(index, 1)
        ' Equal margins above and below, e.g. 4 + 5 × 30 + 4 = 158; with a cap of 120 the client
        ' height becomes 120 and the width gains the scrollbar width.
        Dim contentHeight As Integer = startTop + visibleItemCount * itemHeight + startTop
        Dim verticalScrollbarNeeded As Boolean = contentHeight > maximumListHeight
        Dim contentWidth As Integer = startLeft + UcLayer1.Width + startLeft +
                                      If(verticalScrollbarNeeded, SystemInformation.VerticalScrollBarWidth, 0)
        ClientSize = New Size(contentWidth, Math.Min(contentHeight, maximumListHeight))
        ' Lets the panel scroll through the full content height when the form is shorter than the
        ' rows.
        Panel1.AutoScrollMinSize = New Size(0, contentHeight)
        Panel1.ResumeLayout(True)
    End Sub

    Private Sub fmLaySS_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Dim currentIndex As Integer = If(_main Is Nothing, -1, _main.GetToolbarLayerIndex())
        ' Scrolls the current layer's row into view once the form is visible.
        For Each control In Panel1.Controls.OfType(Of UcLayer)()
            If control.LayerIndex = currentIndex Then
                Panel1.ScrollControlIntoView(control)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opens the move menu for a row. A direction is enabled only if the layer is not a fixed
    ''' bottom layer, has a neighbour that way, and that neighbour is not fixed either; in [A, B, F]
    ''' with F fixed, B can move up but not down.
    ''' </summary>
    Private Sub LayerContextRequested(sender As Object, e As EventArgs)
        Dim control = TryCast(sender, UcLayer)
        If control Is Nothing OrElse control.Tag Is Nothing Then
            Return
        End If

        contextLayerIndex = CInt(control.Tag)
        Dim layers = layerApi.GetToolbarLayerInfos(myFrame)
        ' Maps the layer index to its position in the freshly read list; if the layer is gone, no
        ' menu is shown.
        Dim currentIndex = layers.FindIndex(Function(info) info.Index = contextLayerIndex)
        If currentIndex < 0 Then
            Return
        End If

        Dim isFixedBottomLayer = csCyneVia.IsFixedBottomLayer(layers(currentIndex))
        moveLayerUpMenuItem.Enabled = Not isFixedBottomLayer AndAlso
                                      currentIndex > 0 AndAlso
                                      Not csCyneVia.IsFixedBottomLayer(layers(currentIndex - 1))
        moveLayerDownMenuItem.Enabled = Not isFixedBottomLayer AndAlso
                                        currentIndex < layers.Count - 1 AndAlso
                                        Not csCyneVia.IsFixedBottomLayer(layers(currentIndex + 1))
        layerContextMenu.Show(control, control.PointToClient(Cursor.Position))
    End Sub

    Private Sub MoveLayerMenuItem_Click(sender As Object, e As EventArgs)
        If contextLayerIndex < 0 Then
            Return
        End If

        Dim moveUp = ReferenceEquals(sender, moveLayerUpMenuItem)
        If layerApi.MoveToolbarLayer(myFrame, contextLayerIndex, moveUp) Then
            _main?.SetLayer_Now()
            RebuildLayerList()
        End If
    End Sub

    ''' <summary>
    ''' Closes the menu, disposes every row except UcLayer1 and rebuilds the list with the stored
    ''' height cap.
    ''' </summary>
    Private Sub RebuildLayerList()
        layerContextMenu.Close()
        Panel1.SuspendLayout()
        Try
            RemoveHandler UcLayer1.ClickMain, AddressOf Select_Change
            RemoveHandler UcLayer1.ContextRequested, AddressOf LayerContextRequested
            ' Iterating from the end keeps the remaining indices valid while rows are removed.
            For i As Integer = Panel1.Controls.Count - 1 To 0 Step -1
                Dim Control = Panel1.Controls(i)
                If Not ReferenceEquals(Control, UcLayer1) Then
                    Panel1.Controls.RemoveAt(i)
                    Control.Dispose()
                End If
            Next
            layerListPrepared = False
        Finally
            Panel1.ResumeLayout(False)
        End Try
        PrepareLayerList()
    End Sub


    Private Sub fmLaySS_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PrepareLayerList()
    End Sub

    ''' <summary>
    ''' Copies one layer's info onto a row; without a main form the foreground display color falls
    ''' back to black.
    ''' </summary>
    Private Sub ConfigureLayerControl(control As UcLayer, info As csCyneVia.LayerInfo)
        control.LayerIndex = info.Index
        control.Layer_Title = info.Name
        control.H_VISIBLE = info.IsVisible
        control.H_Lock = info.IsLocked
        control.LayerColor = info.LayerColor
        control.LayerColorIsCadForeground = info.LayerColorIsCadForeground
        control.CadForegroundDisplayColor = If(_main Is Nothing, Color.Black, _main.GetCadForegroundDisplayColor())
        control.Hyright = info.IsCurrent
        control.ViewLayer()
    End Sub

    Private Sub fmLaySS_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If P_BOO = False Then
            P_BOO = True
        End If
    End Sub

    Private Sub fmLaySS_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        If Not H_BB AndAlso Not layerContextMenu.Visible Then
            Close()
        End If
    End Sub

    Private Sub fmLaySS_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' The menu items belong to the menu and are disposed with it.
        layerContextMenu.Dispose()
    End Sub

End Class
