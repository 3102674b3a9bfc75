' Reads and edits the layers of a CAD frame's project for a layer toolbar. GetCurrentLayerInfos
' takes a snapshot of each layer as a LayerInfo, with visibility read from whichever view type is
' active. GetToolbarLayerInfos sorts those entries by descending DisplayOrder. MoveToolbarLayer
' runs TryMoveToolbarLayerInfo on a fresh snapshot to swap one entry with its neighbour and
' renumber the orders, then writes the changed values back to the layers. UpdateLayerByIndex
' applies optional changes to one layer, and hiding or locking it removes its objects from the
' selection.
Imports System.Drawing
Imports RalveLin
Imports RalveLin.Attribute
Imports RalveLin.Forms
Imports RalveLin.GeoObject

Public Class csCyneVia

    ''' <summary>
    ''' A detached snapshot of one layer, in which Index is the layer's position in LayerList and is
    ''' the key MoveToolbarLayer uses to write changes back.
    ''' </summary>
    Public Class LayerInfo
        Public Property Index As Integer
        Public Property Name As String
        Public Property IsCurrent As Boolean
        Public Property IsVisible As Boolean
        Public Property IsLocked As Boolean
        Public Property DisplayOrder As Integer
        Public Property Transparency As Integer
        Public Property LayerColor As Color
        Public Property LayerColorIsCadForeground As Boolean
    End Class

    ''' <summary>
    ''' Returns True and sets Info to the snapshot of LayerList.Current; when no entry is current,
    ''' Info is left untouched and False is returned.
    ''' </summary>
    Public Function GetIsCurrentLayer(ByRef myFrame As CadFrame, ByRef Info As LayerInfo) As Boolean
        Dim myRetType As Boolean = False
        If myFrame Is Nothing OrElse myFrame.Project Is Nothing Then Return False

        If myFrame.Project.LayerList Is Nothing Then Return False

        Dim LayerInfos = GetCurrentLayerInfos(myFrame)
        Dim curInfo = New LayerInfo
        For Each InfoEntry In LayerInfos
            If InfoEntry.IsCurrent = True Then
                curInfo = InfoEntry
                Info = curInfo
                myRetType = True
                Exit For
            End If
        Next

        Return myRetType
    End Function

    ''' <summary>
    ''' Returns an empty list instead of Nothing when the frame, project or layer list is missing.
    ''' Empty slots are skipped, so Index values can have gaps.
    ''' </summary>
    Public Function GetCurrentLayerInfos(ByRef myFrame As CadFrame) As List(Of LayerInfo)
        Dim Infos As New List(Of LayerInfo)
        If myFrame Is Nothing OrElse myFrame.Project Is Nothing Then Return Infos

        Dim LayerList As LayerList = myFrame.Project.LayerList
        If LayerList Is Nothing Then Return Infos

        For i As Integer = 0 To LayerList.Count - 1
            Dim Layer As Layer = LayerList(i)
            If Layer Is Nothing Then Continue For

            Dim IsVisible As Boolean = IsLayerVisibleInActiveView(myFrame, Layer)
            Infos.Add(New LayerInfo With {
                .Index = i,
                .Name = Layer.Name,
                .IsCurrent = Object.ReferenceEquals(Layer, LayerList.Current),
                .IsVisible = IsVisible,
                .IsLocked = Layer.Locked,
                .DisplayOrder = Layer.DisplayOrder,
                .Transparency = Layer.Transparency,
                .LayerColor = If(Layer.ColorDef Is Nothing, Color.Black, Layer.ColorDef.Color),
                .LayerColorIsCadForeground = (Layer.ColorDef IsNot Nothing AndAlso Layer.ColorDef.IsCadForegroundColor)
            })
        Next

        Return Infos
    End Function

    ''' <summary>
    ''' レイヤーツールバーの上下移動結果を計算する。
    ''' </summary>
    ''' <param name="layerInfos">現在のレイヤー表示順序。</param>
    ''' <param name="layerIndex">移動するレイヤーの LayerList.Index。</param>
    ''' <param name="moveUp">上へ移動する場合は True。</param>
    ''' <param name="reordered">移動後の表示順序。</param>
    ''' <returns>並び替えが成立した場合は True。</returns>
    Public Shared Function TryMoveToolbarLayerInfo(ByVal layerInfos As IEnumerable(Of LayerInfo), ByVal layerIndex As Integer, ByVal moveUp As Boolean, ByRef reordered As List(Of LayerInfo)) As Boolean
        ' The input is sorted into toolbar order first, so moving up means moving toward a higher
        ' DisplayOrder; the entries are the caller's instances, so the renumbering below changes
        ' them too.
        reordered = OrderLayerInfosForToolbar(layerInfos)

        Dim currentIndex As Integer = reordered.FindIndex(Function(info) info.Index = layerIndex)
        If currentIndex < 0 Then Return False
        ' The fixed layer can neither move nor be swapped with, so it keeps its place and its
        ' DisplayOrder.
        If IsFixedBottomLayer(reordered(currentIndex)) Then Return False

        Dim targetIndex As Integer = If(moveUp, currentIndex - 1, currentIndex + 1)
        ' Moving the top entry up or the bottom entry down fails.
        If targetIndex < 0 OrElse targetIndex >= reordered.Count Then Return False
        If IsFixedBottomLayer(reordered(targetIndex)) Then Return False

        Dim movedInfo As LayerInfo = reordered(currentIndex)
        reordered(currentIndex) = reordered(targetIndex)
        reordered(targetIndex) = movedInfo

        '--- レイヤー一覧表示上の並び順（上=大/下=小）を DisplayOrder として採番する。
        Dim swappableCount As Integer = 0
        For Each info In reordered
            If Not IsFixedBottomLayer(info) Then swappableCount += 1
        Next

        ' For example, four entries including the fixed layer get orders 2, 1 and 0 from top to
        ' bottom, and the fixed layer is skipped.
        Dim nextOrder As Integer = swappableCount - 1
        For Each info In reordered
            If IsFixedBottomLayer(info) Then Continue For
            info.DisplayOrder = nextOrder
            nextOrder -= 1
        Next

        Return True
    End Function

    ''' <summary>
    ''' A Nothing argument leaves that property unchanged. False is returned for a missing frame,
    ''' project or list, an out-of-range index, or a rejected name.
    ''' </summary>
    Public Function UpdateLayerByIndex(ByRef myFrame As CadFrame,
                                       ByVal layerIndex As Integer,
                                       Optional ByVal visible As Boolean? = Nothing,
                                       Optional ByVal name As String = Nothing,
                                       Optional ByVal current As Boolean? = Nothing,
                                       Optional ByVal displayOrder As Integer? = Nothing,
                                       Optional ByVal transparency As Integer? = Nothing,
                                       Optional ByVal locked As Boolean? = Nothing
                                       ) As Boolean
        If myFrame Is Nothing OrElse myFrame.Project Is Nothing Then Return False

        Dim LayerList As LayerList = myFrame.Project.LayerList
        If LayerList Is Nothing Then Return False

        If layerIndex < 0 OrElse layerIndex >= LayerList.Count Then Return False

        Dim Layer As Layer = LayerList(layerIndex)
        If Layer Is Nothing Then Return False

        If visible.HasValue Then SetActiveViewLayerVisibility(myFrame, Layer, visible.Value)

        If name IsNot Nothing Then

            ' The name is trimmed and a blank result is rejected. A name already held by another
            ' layer, as found by LayerList.Find, also fails. An unchanged name is accepted without
            ' assigning it.
            Dim newName = name.Trim()
            If newName.Length = 0 Then Return False

            If Not String.Equals(Layer.Name, newName, StringComparison.Ordinal) Then

                Dim OtherLayer As Layer = LayerList.Find(newName)
                If OtherLayer IsNot Nothing AndAlso Not Object.ReferenceEquals(OtherLayer, Layer) Then Return False

                Layer.Name = newName

            End If

        End If

        ' Passing False for current does nothing, so this can switch the current layer but never
        ' clear it.
        If current.HasValue AndAlso current.Value Then LayerList.Current = Layer

        If displayOrder.HasValue Then Layer.DisplayOrder = displayOrder.Value

        If transparency.HasValue Then
            ' The value is clamped to 0..255, so 300 becomes 255 and -5 becomes 0.
            Dim NewValue As Integer = Math.Max(0, Math.Min(255, transparency.Value))
            Layer.Transparency = NewValue
        End If

        If locked.HasValue Then Layer.Locked = locked.Value

        ' Hiding or locking also removes this layer's objects from the selection; showing or
        ' unlocking leaves the selection alone.
        If (visible.HasValue AndAlso Not visible.Value) OrElse
           (locked.HasValue AndAlso locked.Value) Then

            RemoveLayerObjectsFromSelection(myFrame, Layer)

        End If

        ' The project is flagged as modified and the view repainted even when every optional
        ' argument was Nothing.
        myFrame.Project.IsModified = True
        myFrame.ActiveView?.InvalidateAll()
        Return True
    End Function

    ''' <summary>
    ''' Dispatches on the concrete view type. A missing view, an unknown view type, or a view
    ''' without a VisibleLayers set reports the layer as visible.
    ''' </summary>
    Private Function IsLayerVisibleInActiveView(ByRef myFrame As CadFrame, ByVal layer As Layer) As Boolean
        If myFrame Is Nothing OrElse myFrame.ActiveView Is Nothing Then Return True

        Dim ModelView As ModelView = TryCast(myFrame.ActiveView, ModelView)
        If ModelView IsNot Nothing Then Return ModelView.IsLayerVisible(layer)

        Dim LayoutView As LayoutView = TryCast(myFrame.ActiveView, LayoutView)
        If LayoutView IsNot Nothing Then Return LayoutView.IsLayerVisible(layer)

        Dim GDI2DView As GDI2DView = TryCast(myFrame.ActiveView, GDI2DView)
        If GDI2DView IsNot Nothing AndAlso GDI2DView.VisibleLayers IsNot Nothing Then Return GDI2DView.VisibleLayers.IsLayerChecked(layer)

        Dim AnimatedView As AnimatedView = TryCast(myFrame.ActiveView, AnimatedView)
        If AnimatedView IsNot Nothing AndAlso AnimatedView.VisibleLayers IsNot Nothing Then Return AnimatedView.VisibleLayers.IsLayerChecked(layer)

        Return True
    End Function

    ''' <summary>
    ''' Builds a filtered copy and assigns it back only if something was removed, so an unchanged
    ''' selection is not reassigned.
    ''' </summary>
    Private Sub RemoveLayerObjectsFromSelection(ByRef myFrame As CadFrame, ByVal layer As Layer)
        If myFrame Is Nothing OrElse layer Is Nothing Then Return

        Dim SelectedObjects As GeoObjectList = myFrame.SelectedObjects
        If SelectedObjects Is Nothing OrElse SelectedObjects.Count = 0 Then Return

        Dim RemainingObjects As New GeoObjectList()
        For i As Integer = 0 To SelectedObjects.Count - 1
            If Not IsObjectOnLayer(SelectedObjects(i), layer) Then RemainingObjects.Add(SelectedObjects(i))
        Next

        If RemainingObjects.Count <> SelectedObjects.Count Then myFrame.SelectedObjects = RemainingObjects
    End Sub

    ''' <summary>
    ''' Walks up the Owner chain, so an object whose owner or higher owner is on the layer also
    ''' counts. The walk stops at a non-geo or self-referencing owner, or after 64 checks.
    ''' </summary>
    Private Function IsObjectOnLayer(ByVal geoObject As IGeoObject, ByVal layer As Layer) As Boolean
        Dim TargetObject As IGeoObject = geoObject
        Dim GuardCount As Integer = 0

        Do While TargetObject IsNot Nothing AndAlso GuardCount < 64
            ' Every object on the chain must implement ILayer, or DirectCast throws
            ' InvalidCastException.
            If Object.ReferenceEquals(DirectCast(DirectCast(TargetObject, IGeoObject), ILayer).Layer, layer) Then Return True
            Dim OwnerObject As IGeoObject = TryCast(TargetObject.Owner, IGeoObject)
            If OwnerObject Is Nothing OrElse Object.ReferenceEquals(OwnerObject, TargetObject) Then Exit Do
            TargetObject = OwnerObject
            GuardCount += 1
        Loop

        Return False
    End Function

    ''' <summary>
    ''' Uses the same type dispatch as IsLayerVisibleInActiveView. A layout view changes paper-layer
    ''' visibility, and an unknown view type is ignored.
    ''' </summary>
    Private Sub SetActiveViewLayerVisibility(ByRef myFrame As CadFrame, ByVal layer As Layer, ByVal visible As Boolean)
        If myFrame Is Nothing OrElse myFrame.ActiveView Is Nothing Then Return

        Dim ModelView As ModelView = TryCast(myFrame.ActiveView, ModelView)
        If ModelView IsNot Nothing Then
            ModelView.SetLayerVisibility(layer, visible)
            Return
        End If

        Dim LayoutView As LayoutView = TryCast(myFrame.ActiveView, LayoutView)
        If LayoutView IsNot Nothing Then
            LayoutView.SetPaperLayerVisibility(layer, visible)
            Return
        End If

        Dim GDI2DView As GDI2DView = TryCast(myFrame.ActiveView, GDI2DView)
        If GDI2DView IsNot Nothing AndAlso GDI2DView.VisibleLayers IsNot Nothing Then
            GDI2DView.VisibleLayers.Set(layer, visible)
            Return
        End If

        Dim AnimatedView As AnimatedView = TryCast(myFrame.ActiveView, AnimatedView)
        If AnimatedView IsNot Nothing AndAlso AnimatedView.VisibleLayers IsNot Nothing Then AnimatedView.VisibleLayers.Set(layer, visible)
    End Sub

    Public Function GetToolbarLayerInfos(ByRef myFrame As CadFrame) As List(Of LayerInfo)
        Return OrderLayerInfosForToolbar(GetCurrentLayerInfos(myFrame))
    End Function

    ''' <summary>
    ''' Works from a fresh snapshot rather than any toolbar state, so layerIndex is a LayerList
    ''' position.
    ''' </summary>
    Public Function MoveToolbarLayer(ByRef myFrame As CadFrame, ByVal layerIndex As Integer, ByVal moveUp As Boolean) As Boolean
        If myFrame Is Nothing OrElse myFrame.Project Is Nothing Then Return False

        Dim LayerList As LayerList = myFrame.Project.LayerList
        If LayerList Is Nothing Then Return False

        Dim reordered As List(Of LayerInfo) = Nothing
        If Not TryMoveToolbarLayerInfo(GetCurrentLayerInfos(myFrame), layerIndex, moveUp, reordered) Then Return False

        Dim changed As Boolean = False
        For Each info In reordered
            If IsFixedBottomLayer(info) Then Continue For
            ' Entries whose Index no longer maps to a layer are skipped instead of failing the
            ' whole move.
            If info.Index < 0 OrElse info.Index >= LayerList.Count Then Continue For

            Dim targetLayer As Layer = LayerList(info.Index)
            If targetLayer Is Nothing Then Continue For

            If targetLayer.DisplayOrder = info.DisplayOrder Then Continue For
            targetLayer.DisplayOrder = info.DisplayOrder
            changed = True
        Next

        ' When every layer already had its new order, False is returned and the project is not
        ' marked modified.
        If Not changed Then Return False

        myFrame.Project.IsModified = True
        myFrame.ActiveView?.InvalidateAll()
        Return True
    End Function

    ''' <summary>
    ''' Copies the non-null entries without changing the input, then sorts by descending
    ''' DisplayOrder with ties broken by ascending Index. For example, (order 1, index 0), (3, 1)
    ''' and (1, 2) sort to indexes 1, 0, 2.
    ''' </summary>
    Public Shared Function OrderLayerInfosForToolbar(ByVal layerInfos As IEnumerable(Of LayerInfo)) As List(Of LayerInfo)
        Dim ordered As New List(Of LayerInfo)()
        If layerInfos IsNot Nothing Then
            For Each info In layerInfos
                If info Is Nothing Then Continue For
                ordered.Add(info)
            Next
        End If

        ordered.Sort(Function(left, right)
                         Dim comparison As Integer = right.DisplayOrder.CompareTo(left.DisplayOrder)
                         If comparison <> 0 Then Return comparison
                         Return left.Index.CompareTo(right.Index)
                     End Function)

        Return ordered
    End Function

    ''' <summary>
    ''' Identifies the one layer that is excluded from moving and renumbering, by an exact ordinal
    ''' match on its name; a null entry is not fixed.
    ''' </summary>
    Public Shared Function IsFixedBottomLayer(ByVal info As LayerInfo) As Boolean
        If info Is Nothing Then Return False

        Return String.Equals(info.Name, "下書き線", StringComparison.Ordinal)
    End Function

End Class
