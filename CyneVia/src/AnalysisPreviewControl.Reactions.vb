' Handles the reaction-force and strain views of the analysis preview, and turns mouse clicks into
' selection targets. UpdateReactionData rebuilds the per-node reaction table only when a different
' result object arrives, and it empties reactionSelectionSum. UpdateReactionSelection then
' recomputes the selected-node sum whenever that sum is empty or the selection key changes.
' DrawReactionLegend calls UpdateReactionSelection before it draws, so meshData and resultData
' must already be set. Clicks go through HandleTargetClick into HighlightCondition and
' SelectedTarget, which share the highlighted, selectedNode, selectedBoundaries and rangeStart
' state that the events report.
Option Strict On

Imports System.Runtime.InteropServices
Imports CyneVia.My.Resources
Imports RalveLin
Imports RalveLin.Analysis
Imports RalveLin.UserInterface

Partial Public Class AnalysisPreviewControl
    Inherits Control
    Implements IAnalysisViewNavigation, IAnalysis3DViewNavigation

    ''' <summary>反力ベクトルを集計した結果</summary>
    Private reactionResult As AnalysisResult

    ''' <summary>反力の最大</summary>
    Private reactionMaximum As Double

    ''' <summary>集計済み反力の選択対象を特定するキー</summary>
    Private reactionSelectionKey As (highlighted As Integer, selectedNode As Integer, pickMode As String, selectedBoundaries As Integer())

    ''' <summary>反力の和の元となった節点数</summary>
    Private reactionSelectionCount As Integer

    ''' <summary>陰影の段階ごとのブラシ</summary>
    Private reactionDarkBrushes() As SolidBrush, reactionLightBrushes() As SolidBrush

    ''' <summary>範囲選択の対象となる辺のグループ</summary>
    Private rangeGroup As Integer

    ''' <summary>細分化範囲の矩形選択</summary>
    Private rectangleStart As Point, rectangleEnd As Point
    ''' <summary>
    ''' Set to True only when a click in refine mode starts a rectangle. ClearSelection and
    ''' SetSelectionMode reset it.
    ''' </summary>
    Private rectangleDragging As Boolean

    ''' <summary>3 次元での選択対象</summary>
    Private spatialTarget As AnalysisCondition
    ''' <summary>
    ''' In this code it is only ever reset, by ClearSelection.
    ''' </summary>
    Private spatialDragging As Boolean

    ''' <summary>面の向きから陰影の段階を求める</summary>
    Private Sub UpdateReactionShade(face As PreviewFace)

        ' Takes the face plane from its first three nodes. Depth is multiplied by projectionScale
        ' so the z edge lengths are in the same units as the screen x and y.
        Dim i As Integer = face.Nodes(0), j As Integer = face.Nodes(1), k As Integer = face.Nodes(2)
        Dim ux As Double = projected(j).X - projected(i).X, uy As Double = projected(j).Y - projected(i).Y,
            uz As Double = (depths(j) - depths(i)) * projectionScale
        Dim vx As Double = projected(k).X - projected(i).X, vy As Double = projected(k).Y - projected(i).Y,
            vz As Double = (depths(k) - depths(i)) * projectionScale
        ' 面法線
        Dim nx As Double = uy * vz - uz * vy, ny As Double = uz * vx - ux * vz, nz As Double = ux * vy - uy * vx

        Dim ns As Double = Math.Sqrt(nx * nx + ny * ny + nz * nz)
        ' (0.3, -0.4, 0.866…) has length 1, so d is the absolute cosine between the face normal
        ' and that light direction, whichever way the face winds. A degenerate face with ns = 0
        ' gets the middle shade of 0.5.
        Dim d As Double = If(ns > 0, Math.Abs(0.3 * nx - 0.4 * ny + 0.866025403784439 * nz) / ns, 0.5)
        ' Maps the result to a brush index from 0 to 31. For example, d = 0.5 gives 15.5, which
        ' CInt rounds to 16, and a face lying square to the light gives 31.
        face.NeutralShade = CInt(Math.Clamp(d, 0, 1) * 31)
    End Sub

    ''' <summary>面の陰影に応じたブラシを得る</summary>
    Private Function ReactionBodyBrush(face As PreviewFace, lightBackground As Boolean) As SolidBrush

        If reactionDarkBrushes Is Nothing Then
            ' Each index adds 4 to every channel. Dark index 0 is (65,80,100) and index 31 is
            ' (189,204,224). Light index 31 reaches (224,239,254), so every channel stays within
            ' 255.
            reactionDarkBrushes = Enumerable.Range(0, 32).Select(Function(i) New SolidBrush(Color.FromArgb(65 + 4 * i, 80 + 4 * i, 100 + 4 * i))).ToArray()
            reactionLightBrushes = Enumerable.Range(0, 32).Select(Function(i) New SolidBrush(Color.FromArgb(100 + 4 * i, 115 + 4 * i, 130 + 4 * i))).ToArray()
        End If
        ' NeutralShade must already be set by UpdateReactionShade. The 0–31 range it produces
        ' matches the 32 brushes in each array.
        Return If(lightBackground, reactionLightBrushes, reactionDarkBrushes)(face.NeutralShade)
    End Function

    ''' <summary>面の陰影に用いるブラシを破棄する</summary>
    Private Sub DisposeReactionBrushes()

        ' Both arrays are created together, so checking the dark array is enough. Setting them to
        ' Nothing lets ReactionBodyBrush build them again on next use.
        If reactionDarkBrushes IsNot Nothing Then
            For Each b In reactionDarkBrushes.Concat(reactionLightBrushes)
                b.Dispose()
            Next
            reactionDarkBrushes = Nothing
            reactionLightBrushes = Nothing
        End If
    End Sub

    ''' <summary>ひずみの成分を表示しているか</summary>
    Private ReadOnly Property IsStrainField As Boolean
        Get
            ' Matches any field name that contains the strain text, so every strain component
            ' counts.
            Return field IsNot Nothing AndAlso field.Contains("ひずみ")
        End Get
    End Property

    ''' <summary>表示する成分の結果がそろっているか</summary>
    Private ReadOnly Property ResultFieldAvailable As Boolean
        Get
            If resultData Is Nothing OrElse meshData Is Nothing Then
                Return False
            ElseIf field = "反力" Then
                ' The reaction field needs at least one node reaction.
                Return resultData.NodeReactions IsNot Nothing AndAlso resultData.NodeReactions.Length > 0
            ElseIf Not IsStrainField Then
                ' Other non-strain fields need only the result and the mesh to be present.
                Return True
            Else
                ' Strain fields need one entry per element in both arrays, so StrainScalar can
                ' index by element without a bounds check.
                Return resultData.ElementStrains IsNot Nothing AndAlso resultData.ElementStrains.Length = meshData.Elements.Length AndAlso
                    resultData.EquivalentStrains IsNot Nothing AndAlso resultData.EquivalentStrains.Length = meshData.Elements.Length
            End If
        End Get
    End Property

    ''' <summary>要素のひずみの値</summary>
    Private Function StrainScalar(element As Integer) As Double
        If Not ResultFieldAvailable Then Return 0

        ' Component order in ElementStrains is X, Y, Z, XY, YZ, XZ. Any unrecognised field returns
        ' 0.
        Select Case field
            Case "ひずみ（相当）"
                Return resultData.EquivalentStrains(element)
            Case "ひずみ X"
                Return resultData.ElementStrains(element)(0)
            Case "ひずみ Y"
                Return resultData.ElementStrains(element)(1)
            Case "ひずみ Z"
                Return resultData.ElementStrains(element)(2)
            Case "せん断ひずみ XY"
                Return resultData.ElementStrains(element)(3)
            Case "せん断ひずみ YZ"
                Return resultData.ElementStrains(element)(4)
            Case "せん断ひずみ XZ"
                Return resultData.ElementStrains(element)(5)
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>結果が変わったときに反力を集計し直す</summary>
    Private Sub UpdateReactionData()
        ' Compares by reference, so filling in the same result object does not trigger a rebuild.
        If Not ReferenceEquals(reactionResult, resultData) Then
            reactionResult = resultData
            reactionNodes.Clear()
            reactionGlyphs = New AnalysisNodeReaction() {}
            reactionMaximum = 0
            ' An empty sum forces UpdateReactionSelection to recompute against the new reactions.
            reactionSelectionSum = New Double() {}
            If resultData?.NodeReactions IsNot Nothing AndAlso meshData IsNot Nothing Then
                ' Keeps only reactions with a valid node index and one value per dimension. It
                ' then sorts them by squared magnitude, largest first, so index 0 holds the
                ' maximum. DrawReactions also relies on this order when it thins the arrows.
                reactionGlyphs = resultData.NodeReactions.Where(Function(r) r.Node >= 0 AndAlso r.Node < meshData.Points.Length AndAlso r.Values.Length = meshData.Dimension).
                    OrderByDescending(Function(r) r.Values.Sum(Function(v) v * v)).ToArray()
                For Each reaction In reactionGlyphs
                    ' If a node appears more than once, the later entry overwrites the earlier
                    ' one. In this sorted order, that is the smaller of the two.
                    reactionNodes(reaction.Node) = reaction.Values
                Next
                If reactionGlyphs.Length > 0 Then
                    reactionMaximum = Math.Sqrt(reactionGlyphs(0).Values.Sum(Function(v) v * v))
                End If
            End If
        End If
    End Sub

    ''' <summary>選択が変わったときに選択対象の反力の和を求め直す</summary>
    Private Sub UpdateReactionSelection()
        ' ValueTuple compares the boundary array by reference, so assigning a new array counts as
        ' a change even when its contents match. The 3D spatialTarget is not part of the key,
        ' which is why HighlightCondition empties the sum instead.
        Dim key = (highlighted, selectedNode, pickMode, selectedBoundaries)
        If reactionSelectionSum.Length <= 0 OrElse Not key.Equals(reactionSelectionKey) Then
            reactionSelectionKey = key
            ' Requires meshData to be set.
            reactionSelectionSum = New Double(meshData.Dimension - 1) {}
            reactionSelectionCount = 0
            Dim target As AnalysisCondition = SelectedTarget()
            If target IsNot Nothing Then
                Dim nodes As IEnumerable(Of Integer) = AnalysisSelection.Nodes(meshData, target)
                For Each node In nodes
                    Dim values As Double() = Nothing
                    ' Only selected nodes that have a reaction are counted. For example, reactions
                    ' (1,2) and (3,-1) on two selected nodes give a sum of (4,1) and a count of 2.
                    If reactionNodes.TryGetValue(node, values) Then
                        reactionSelectionCount += 1
                        For j = 0 To meshData.Dimension - 1
                            reactionSelectionSum(j) += values(j)
                        Next
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>節点反力を一定長の矢印で間引いて描く</summary>
    Private Sub DrawReactions(g As Graphics, lightBackground As Boolean)
        If field = "反力" AndAlso ResultFieldAvailable Then
            Dim arrowColor As Color = If(lightBackground, Color.DarkMagenta, Color.Violet)
            Dim cells As New HashSet(Of (Integer, Integer))()
            For Each reaction In reactionGlyphs
                ' When a body is isolated, only the nodes displayed for it get arrows.
                If displayedBody > 0 AndAlso Not displayedNodes.Contains(reaction.Node) Then Continue For
                Dim length As Double = Math.Sqrt(reaction.Values.Sum(Function(v) v * v))
                ' Skips reactions smaller than 1e-8 of the maximum, as well as exact zeros, so
                ' numerical noise draws nothing.
                If length <= reactionMaximum * 0.00000001 OrElse length = 0 Then Continue For
                Dim p As PointF = projected(reaction.Node)
                ' Leaves out nodes within 5 px of the plot's side edges, in the top 90 px, or in
                ' the bottom 80 px of the control.
                If p.X < 5 OrElse p.X > PlotBounds.Width - 5 OrElse p.Y < 90 OrElse p.Y > Height - 80 Then Continue For
                ' Allows one arrow per 36-px screen cell. Because the list is sorted, the largest
                ' reaction in each cell is the one drawn.
                If Not cells.Add((CInt(Math.Floor(p.X / 36)), CInt(Math.Floor(p.Y / 36)))) Then Continue For
                Dim vector As Double() = AnalysisConditionSymbols.ProjectVector(reaction.Values(0), reaction.Values(1), If(meshData.Dimension = 3, reaction.Values(2), 0.0), meshData.Dimension, camera)
                AnalysisConditionSymbols.Arrow(g, p, vector, arrowColor, 32)
                ' Stops after 80 occupied cells. Every accepted arrow fills exactly one cell, so
                ' this caps the count at 80 arrows.
                If cells.Count >= 80 Then Exit For
            Next
        End If
    End Sub

    ''' <summary>反力の合計を凡例として描く</summary>
    Private Sub DrawReactionLegend(g As Graphics, fore As Brush, left As Single)
        UpdateReactionSelection()
        ' Short controls get a compact layout: one-line prefixes instead of headings, and five
        ' significant digits.
        If Height < 300 Then
            Dim y As Single = 56
            DrawReactionComponents(g, fore, left, y, resultData.Reaction, DialogText.Get("全体 "), "G5")
            If SelectedTarget() IsNot Nothing Then
                y += 6
                DrawReactionComponents(g, fore, left, y, reactionSelectionSum, DialogText.Get("選択 "), "G5")
            End If
            ' The footnote is drawn only if the component lines have left room above the bottom
            ' edge.
            If y < Height - Font.Height - 8 Then
                g.DrawString(DialogText.Get("紫：節点反力（一定長）"), Font, fore, left + 10, Height - Font.Height - 6)
            End If
        Else
            Dim y As Single = 62
            g.DrawString(DialogText.Get("全拘束の合計"), Font, fore, left + 10, y)
            y += 22
            DrawReactionComponents(g, fore, left, y, resultData.Reaction, "", "G6")
            If SelectedTarget() IsNot Nothing Then
                y += 12
                g.DrawString(DialogText.Get("選択範囲の合計"), Font, fore, left + 10, y)
                y += 20
                DrawReactionComponents(g, fore, left, y, reactionSelectionSum, "", "G6")
                g.DrawString(DialogText.Format("拘束 {0:N0} 節点", reactionSelectionCount), Font, fore, left + 10, y + 2)
            End If
            ' Drawn at a fixed distance above the bottom edge, independent of y.
            g.DrawString(DialogText.Get("紫：節点反力") & vbCrLf & DialogText.Get("矢印は一定長・間引き") & vbCrLf & DialogText.Get("座標軸：条件と共通"), Font, fore, left + 10, Height - 68)
        End If
    End Sub

    ''' <summary>反力の各成分を 1 行ずつ描く</summary>
    Private Sub DrawReactionComponents(g As Graphics, fore As Brush, left As Single, ByRef y As Single, values As Double(), Optional prefix As String = "", Optional numberFormat As String = "G6")
        ' y is passed ByRef and grows by 18 for each component, so the caller continues below the
        ' last line. Values missing from a short array are shown as 0.
        For i = 0 To meshData.Dimension - 1
            Dim value As Double = If(i < values.Length, values(i), 0.0)
            g.DrawString(String.Format("{0}R{1} {2}", prefix, "XYZ"(i), value.ToString(numberFormat)), Font, fore, left + 10, y)
            y += 18
        Next
    End Sub

    ''' <summary>選択対象が決まったことを通知する</summary>
    Public Event TargetSelected As TargetSelectedEventHandler

    ''' <summary>選択操作の案内を通知する</summary>
    Public Event SelectionNotice As SelectionNoticeEventHandler

    ''' <summary>細分化範囲が選択されたことを通知する</summary>
    Public Event RefinementSelected As RefinementSelectedEventHandler

    ''' <summary>選択が取り消されたことを通知する</summary>
    Public Event SelectionCancelled As SelectionCancelledEventHandler

    ''' <summary>指定のメッシュを表示しているか</summary>
    Friend Function DisplaysMesh(mesh As AnalysisMesh) As Boolean
        ' Returns False while the source geometry is shown, even if the mesh object matches.
        Return Not showingSource AndAlso ReferenceEquals(meshData, mesh)
    End Function

    ''' <summary>選択を解除する</summary>
    Public Sub ClearSelection(Optional notify As Boolean = True)
        spatialTarget = Nothing
        spatialDragging = False
        highlighted = 0
        selectedNode = -1
        selectedBoundaries = New Integer() {}
        rangeStart = -1
        rangeGroup = 0
        rectangleDragging = False
        ' Releases any mouse capture taken by a rectangle drag.
        Capture = False
        Invalidate()
        If notify Then
            RaiseEvent SelectionCancelled()
        End If
    End Sub

    ''' <summary>選択方法を切り替える</summary>
    Public Sub SetSelectionMode(mode As String)
        ' Changing modes drops the 3D target and the highlighted group. Picking the same mode
        ' again keeps the highlighted group but still clears the node, boundary and range state.
        If pickMode <> mode Then
            spatialTarget = Nothing
            highlighted = 0
        End If
        pickMode = mode
        selectedNode = -1
        selectedBoundaries = New Integer() {}
        rangeStart = -1
        rectangleDragging = False
        Capture = False
        Invalidate()
    End Sub

    ''' <summary>細分化範囲を表示する</summary>
    Public Sub ShowRefinements(regions As IEnumerable(Of AnalysisRefinement2D))
        refinementRegions = regions.ToArray()
        Invalidate()
    End Sub

    ''' <summary>現在の選択対象を得る</summary>
    Public Function SelectedTarget() As AnalysisCondition
        If meshData IsNot Nothing AndAlso meshData.Dimension = 3 Then
            ' Returns a copy so callers cannot change the stored 3D target.
            Return If(spatialTarget Is Nothing, Nothing, AnalysisSelection.Copy(spatialTarget))
        ElseIf selectedNode >= 0 Then
            Return New AnalysisCondition With {.Node = selectedNode}
        ElseIf pickMode = "node" OrElse pickMode = "range" AndAlso selectedBoundaries.Length = 0 OrElse pickMode = "refine" Then
            Return Nothing
        ElseIf highlighted = 0 Then
            Return Nothing
        Else
            ' Clones the indices so the caller cannot change the live selection.
            Return New AnalysisCondition With {.Group = highlighted, .BoundaryIndices = CType(selectedBoundaries.Clone(), Integer())}
        End If
    End Function

    ''' <summary>条件の対象を強調表示する</summary>
    Public Sub HighlightCondition(target As AnalysisCondition)
        If meshData IsNot Nothing AndAlso meshData.Dimension = 3 Then
            spatialTarget = AnalysisSelection.Copy(target)
            ' Empties the sum because the 3D target is not part of the selection key.
            reactionSelectionSum = New Double() {}
            highlighted = 0
            selectedNode = -1
            selectedBoundaries = New Integer() {}
            Invalidate()
            Return
        End If
        ' A node target clears the group highlight, because SelectedTarget checks selectedNode
        ' first. A null BoundaryIndices becomes an empty array.
        highlighted = If(target.Node >= 0, 0, target.Group)
        selectedNode = target.Node
        selectedBoundaries = If(target.BoundaryIndices, Array.Empty(Of Integer)()).ToArray()
        rangeStart = -1
        Invalidate()
    End Sub

    ''' <summary>クリック位置から選択対象を決める</summary>
    Private Function HandleTargetClick(clickPoint As Point) As Boolean
        ' Returns False to leave the click to the caller, for 3D meshes and for boundary mode.
        If meshData.Dimension <> 2 OrElse pickMode = "boundary" Then Return False

        If pickMode = "refine" Then
            rectangleStart = clickPoint
            rectangleEnd = clickPoint
            rectangleDragging = True
            Capture = True
            Return True
        End If

        ' Node mode searches every projected point. Other modes search the first two nodes of each
        ' boundary. Once a range start is chosen, they search only the boundaries of that start's
        ' group.
        Dim candidates As IEnumerable(Of Integer) = If(pickMode <> "node",
            meshData.Boundaries.Where(Function(b) rangeStart < 0 OrElse b.Group = rangeGroup).SelectMany(Function(b) b.Nodes.Take(2)).Distinct(),
            Enumerable.Range(0, projected.Length))
        Dim nearest As Integer = -1
        ' Squared pixel radius of 12. A click 10 px from a node (100) selects it, while one 13 px
        ' away (169) does not.
        Dim best As Double = 144
        For Each node In candidates
            Dim distance As Double = Math.Pow(CDbl(projected(node).X) - clickPoint.X, 2) + Math.Pow(CDbl(projected(node).Y) - clickPoint.Y, 2)
            If distance < best Then
                best = distance
                nearest = node
            End If
        Next

        If nearest < 0 Then
            ClearSelection(True)
            Return True
        End If

        If pickMode = "node" Then
            HighlightCondition(New AnalysisCondition With {.Node = nearest})
            RaiseEvent TargetSelected(SelectedTarget())
        ElseIf rangeStart < 0 Then
            rangeStart = nearest
            Dim groups As Integer() = meshData.Boundaries.Where(Function(b) b.Nodes.Contains(nearest)).Select(Function(b) b.Group).Distinct().ToArray()
            ' The candidate came from a boundary, so at least one group contains it. The currently
            ' highlighted group is preferred when it is one of them.
            rangeGroup = If(groups.Contains(highlighted), highlighted, groups(0))
            selectedBoundaries = New Integer() {}
            RaiseEvent SelectionNotice(DialogText.Format("始点：節点 {0}。辺 {1} の終点をクリックしてください。閉じた辺は短い側を選びます。Escで取消。", nearest + 1, rangeGroup))
        Else
            Try
                Dim indices As Integer() = AnalysisSelection.Range(meshData, rangeGroup, rangeStart, nearest)
                HighlightCondition(New AnalysisCondition With {.Group = rangeGroup, .BoundaryIndices = indices})
                RaiseEvent TargetSelected(SelectedTarget())
            Catch ex As ArgumentException
                ' A failed range shows its message and keeps rangeStart, so the next click can try
                ' another end node.
                RaiseEvent SelectionNotice(ex.Message)
            End Try
        End If
        Invalidate()
        Return True
    End Function

    ''' <summary>投影後の深さ</summary>
    Private depths() As Double

End Class
