' Drives the hole dialog: control events turn form state into a HolePlacementAction and show the
' action's state back in the form. Shape, preset and thread handlers update the inputs that depend
' on them and recalculate thread and bore depths through ThreadDepthSettings. They share the
' initializing flag so that programmatic value changes don't re-enter them, then refresh which
' inputs are enabled and call SyncSettings. SyncSettings commits pending numeric text, builds a
' HoleDefinition and passes it to the action's Configure; a failure leaves settingsValid False,
' which keeps the apply buttons disabled. Attach connects an action and, when editing, loads its
' hole; closing the form detaches from the action and cancels it.
Imports System.Globalization
Imports RalveLin
Imports RalveLin.Actions
Imports RalveLin.Forms
Imports RalveLin.UserInterface

Partial Public Class HoleForm

    ''' <summary>
    ''' Working copy of the automatic/manual depth flags and factors. LoadThreadDepths replaces it,
    ''' the edit and reset handlers change it, and ReadThreadDepthSettings copies it out.
    ''' </summary>
    Private threadDepthSettings As New ThreadDepthSettings
    ''' <summary>
    ''' Dimensions of the thread loaded from an edited hole. While set, CurrentThreadDimensions
    ''' returns them instead of the catalog row; ThreadParametersChanged clears them as soon as the
    ''' user changes size or pitch.
    ''' </summary>
    Private savedThreadDimensions As ThreadSpecification
    Private placementAction As HolePlacementAction
    ''' <summary>
    ''' Re-entrancy guard shared by all handlers. It starts True so that control setup in the
    ''' constructor triggers no handler work, and it is set around programmatic value changes so the
    ''' events they raise are ignored.
    ''' </summary>
    Private initializing As Boolean = True
    ''' <summary>
    ''' Result of the last SyncSettings; RefreshState keeps Apply and Create disabled while it is
    ''' False.
    ''' </summary>
    Private settingsValid As Boolean = True
    ''' <summary>
    ''' Makes SyncSettings return at once while it is already running, e.g. when committing pending
    ''' numeric text raises ValueChanged handlers that call it again.
    ''' </summary>
    Private syncingSettings As Boolean

    ''' <summary>
    ''' Defaults for a new hole: mode index 2, which TrackThreadDepthEdit maps to a depth factor of
    ''' 2, with runout shown.
    ''' </summary>
    Private Sub InitializeThreadDepths()
        ThreadDepthModeCombo.SelectedIndex = 2
        ThreadRunoutCheck.Checked = True
    End Sub

    Private Sub LoadThreadDepths(saved As ThreadSpecification)
        ' A saved thread without depth settings gets every automatic flag off, so its stored
        ' depths stay as entered instead of being recalculated.
        Me.threadDepthSettings = If(saved.DepthSettings, New ThreadDepthSettings With {
            .AutoThreadDepth = False,
            .AutoRunout = False,
            .AutoAllowance = False,
            .AutoHoleDepth = False,
            .MeasureFromBoreStart = False})
        ' Index 3 is the manual mode; automatic settings select the index that matches the stored
        ' factor.
        ThreadDepthModeCombo.SelectedIndex = If(threadDepthSettings.AutoThreadDepth, DepthFactorIndex(), 3)
        ThreadRunoutInput.Value = saved.RunoutLength
        ThreadRunoutCheck.Checked = saved.ShowRunout
        ThreadAllowanceInput.Value = threadDepthSettings.BottomAllowance
        ThreadToolTipInput.Value = threadDepthSettings.ToolTipLength
        ' The bore depth input mirrors the hole depth input; RecalculateThreadDepths keeps the two
        ' equal as well.
        ThreadBoreDepthInput.Value = DepthInput.Value
    End Sub

    ''' <summary>
    ''' Maps the depth factor back to its combo index: 1 gives 0, 1.5 gives 1, and any other value
    ''' gives 2, so an unlisted factor such as 2.5 also shows as index 2.
    ''' </summary>
    Private Function DepthFactorIndex() As Integer
        Return If(threadDepthSettings.DepthFactor = 1, 0,
               If(threadDepthSettings.DepthFactor = 1.5, 1, 2))
    End Function

    ''' <summary>
    ''' Copies flags and factors from the working settings but takes allowance and tool-tip length
    ''' from their inputs. It returns a new object, so a thread built from it does not share the
    ''' form's instance.
    ''' </summary>
    Private Function ReadThreadDepthSettings() As ThreadDepthSettings
        Return New ThreadDepthSettings With {
            .DepthFactor = threadDepthSettings.DepthFactor,
            .MeasureFromBoreStart = threadDepthSettings.MeasureFromBoreStart,
            .AutoThreadDepth = threadDepthSettings.AutoThreadDepth,
            .AutoRunout = threadDepthSettings.AutoRunout,
            .AutoAllowance = threadDepthSettings.AutoAllowance,
            .AutoHoleDepth = threadDepthSettings.AutoHoleDepth,
            .RunoutPitchFactor = threadDepthSettings.RunoutPitchFactor,
            .AllowancePitchFactor = threadDepthSettings.AllowancePitchFactor,
            .BottomAllowance = CDbl(ThreadAllowanceInput.Value),
            .ToolTipLength = CDbl(ThreadToolTipInput.Value)}
    End Function

    ''' <summary>
    ''' Builds a hole from the shape inputs alone, for depth calculation and the result label.
    ''' GetThread throws when threads are on but no dimensions are available, which is why
    ''' RecalculateThreadDepths checks CurrentThreadDimensions first.
    ''' </summary>
    Private Function DepthCalculationHole() As HoleDefinition
        Return New HoleDefinition With {
            .Thread = GetThread(),
            .Through = EndCombo.SelectedIndex = 0,
            .Depth = DepthInput.Value,
            .Diameter = DiameterInput.Value,
            .FlatBottom = BottomCombo.SelectedIndex = 1,
            .TipAngle = TipInput.Value,
            .Entry = If(EntryCombo.SelectedIndex = 3, 1, EntryCombo.SelectedIndex),
            .EntryDiameter = EntryDiameterInput.Value,
            .EntryDepth = EntryDepthInput.Value,
            .EntryAngle = EntryAngleInput.Value}
    End Function

    Private Sub RecalculateThreadDepths()
        ' The dimensions check keeps GetThread from throwing inside DepthCalculationHole when no
        ' size/pitch is available.
        If ThreadEnabledCheck.Checked AndAlso CurrentThreadDimensions() IsNot Nothing Then
            Dim hole As HoleDefinition = DepthCalculationHole()
            ' Apply receives the hole built from the current inputs. Its thread depth, runout,
            ' bottom allowance and hole depth are then read back from that hole and written into
            ' their inputs.
            hole.Thread.DepthSettings.Apply(hole)
            ' Values are clamped to each input's range, because assigning an out-of-range Value to
            ' a NumericUpDown throws.
            SetDepthNumber(ThreadDepthInput, hole.Thread.Depth)
            SetDepthNumber(ThreadRunoutInput, hole.Thread.RunoutLength)
            SetDepthNumber(ThreadAllowanceInput, hole.Thread.DepthSettings.BottomAllowance)
            SetDepthNumber(DepthInput, hole.Depth)
            ThreadBoreDepthInput.Value = DepthInput.Value
        End If
    End Sub

    ''' <summary>
    ''' Clamps into [Minimum, Maximum] before assigning; with a range of 0–100, 120.4 becomes 100
    ''' and -3 becomes 0.
    ''' </summary>
    Private Shared Sub SetDepthNumber(input As NumericUpDown, value As Double)
        input.Value = Math.Min(input.Maximum, Math.Max(input.Minimum, CDec(value)))
    End Sub

    ''' <summary>
    ''' Reacts to typing before the value is committed, turning the matching automatic flag off at
    ''' once so that a later recalculation does not overwrite the typed number. Changes made while
    ''' initializing is set are ignored.
    ''' </summary>
    Private Sub ThreadDepthTextEdited(sender As Object, e As EventArgs) Handles ThreadDepthInput.TextChanged, ThreadRunoutInput.TextChanged, ThreadAllowanceInput.TextChanged, ThreadBoreDepthInput.TextChanged, DepthInput.TextChanged
        If Not initializing Then
            If sender Is ThreadDepthInput Then
                threadDepthSettings.AutoThreadDepth = False
                ' The mode combo switches to manual under the guard, so ThreadDepthOptionChanged
                ' does not re-apply an automatic factor.
                initializing = True
                Try
                    ThreadDepthModeCombo.SelectedIndex = 3
                Finally
                    initializing = False
                End Try
            ElseIf sender Is ThreadRunoutInput Then
                threadDepthSettings.AutoRunout = False
            ElseIf sender Is ThreadAllowanceInput Then
                threadDepthSettings.AutoAllowance = False
            ElseIf sender Is ThreadBoreDepthInput OrElse sender Is DepthInput Then
                threadDepthSettings.AutoHoleDepth = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called from the guarded option and parameter handlers to record which value the user has
    ''' taken over. The mode combo switches between automatic factors (indices 0–2 give 1, 1.5 and
    ''' 2) and manual (index 3).
    ''' </summary>
    Private Sub TrackThreadDepthEdit(sender As Object)
        If sender Is ThreadDepthInput Then
            threadDepthSettings.AutoThreadDepth = False
            ' Runs while the caller holds the guard, so this SelectedIndex change triggers no
            ' further handling.
            ThreadDepthModeCombo.SelectedIndex = 3
        ElseIf sender Is ThreadDepthModeCombo Then
            threadDepthSettings.AutoThreadDepth = ThreadDepthModeCombo.SelectedIndex < 3
            If threadDepthSettings.AutoThreadDepth Then
                ' Index 1 selects factor 1.5. Manual mode keeps the last factor, which the depth
                ' reset button later restores through DepthFactorIndex.
                Dim factors As Double() = {1, 1.5, 2}
                threadDepthSettings.DepthFactor = factors(ThreadDepthModeCombo.SelectedIndex)
            End If
        ElseIf sender Is ThreadRunoutInput Then
            threadDepthSettings.AutoRunout = False
        ElseIf sender Is ThreadAllowanceInput Then
            threadDepthSettings.AutoAllowance = False
        ElseIf sender Is ThreadBoreDepthInput Then
            threadDepthSettings.AutoHoleDepth = False
            ' The bore depth input edits the same value as DepthInput; the resulting
            ' DepthInput.ValueChanged is ignored because the caller holds the guard.
            DepthInput.Value = ThreadBoreDepthInput.Value
        End If
    End Sub

    ''' <summary>
    ''' Reacts to shape edits from ParametersChanged and does nothing while threads are off.
    ''' </summary>
    Private Sub UpdateThreadDepthsFromShape(sender As Object)
        If ThreadEnabledCheck.Checked Then
            initializing = True
            Try
                ' Editing the hole depth directly counts as taking manual control of the bore
                ' depth.
                If sender Is DepthInput Then threadDepthSettings.AutoHoleDepth = False
                ' Switching to a blind end (index 1) with automatic bore depth clears full-depth
                ' threading, which makes the thread depth inputs editable again in
                ' UpdateThreadDepthInputs.
                If sender Is EndCombo AndAlso EndCombo.SelectedIndex = 1 AndAlso threadDepthSettings.AutoHoleDepth Then
                    ThreadFullCheck.Checked = False
                End If
                RecalculateThreadDepths()
            Finally
                initializing = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Handles the depth-tab controls: records the user's choice and recalculates under the guard,
    ''' then refreshes enabled states and pushes the settings to the action.
    ''' </summary>
    Private Sub ThreadDepthOptionChanged(sender As Object, e As EventArgs) Handles ThreadDepthModeCombo.SelectedIndexChanged, ThreadRunoutCheck.CheckedChanged, ThreadRunoutInput.ValueChanged, ThreadAllowanceInput.ValueChanged, ThreadToolTipInput.ValueChanged, ThreadBoreDepthInput.ValueChanged
        If Not initializing Then
            initializing = True
            Try
                TrackThreadDepthEdit(sender)
                RecalculateThreadDepths()
            Finally
                initializing = False
            End Try
            UpdateEnabledInputs()
            SyncSettings()
        End If
    End Sub

    ''' <summary>
    ''' Each reset button turns one automatic flag back on and recalculates. The depth reset also
    ''' puts the mode combo back on the index of the factor kept in the settings.
    ''' </summary>
    Private Sub ResetThreadDepthValue(sender As Object, e As EventArgs) Handles ThreadDepthResetButton.Click, ThreadRunoutResetButton.Click, ThreadAllowanceResetButton.Click, ThreadBoreDepthResetButton.Click
        If Not initializing Then
            initializing = True
            Try
                If sender Is ThreadDepthResetButton Then
                    threadDepthSettings.AutoThreadDepth = True
                    ThreadDepthModeCombo.SelectedIndex = DepthFactorIndex()
                ElseIf sender Is ThreadRunoutResetButton Then
                    threadDepthSettings.AutoRunout = True
                ElseIf sender Is ThreadAllowanceResetButton Then
                    threadDepthSettings.AutoAllowance = True
                ElseIf sender Is ThreadBoreDepthResetButton Then
                    threadDepthSettings.AutoHoleDepth = True
                    ' As on a switch to a blind end, making the bore depth automatic turns
                    ' full-depth threading off.
                    ThreadFullCheck.Checked = False
                End If
                RecalculateThreadDepths()
            Finally
                initializing = False
            End Try
            UpdateEnabledInputs()
            SyncSettings()
        End If
    End Sub

    ''' <summary>
    ''' Sets the depth tab's enabled states, reset-button captions, and summary and result texts
    ''' from the thread, full-depth and end choices.
    ''' </summary>
    Private Sub UpdateThreadDepthInputs()
        Dim threadEnabled As Boolean = ThreadEnabledCheck.Checked
        Dim depthEditable As Boolean = threadEnabled AndAlso Not ThreadFullCheck.Checked
        For Each item As Control In ThreadDepthPage.Controls
            ' The note label stays enabled even when threads are off.
            item.Enabled = threadEnabled OrElse item Is ThreadDepthNoteLabel
        Next
        ThreadDepthInput.Enabled = depthEditable
        ThreadDepthModeCombo.Enabled = depthEditable
        ThreadDepthResetButton.Enabled = depthEditable
        ThreadRunoutCheck.Enabled = depthEditable
        ThreadRunoutInput.Enabled = depthEditable
        ThreadRunoutResetButton.Enabled = depthEditable
        ' Bore depth applies only to a blind hole (end index 1); allowance and tool tip
        ' additionally need editable thread depths.
        Dim bottoming As Boolean = threadEnabled AndAlso EndCombo.SelectedIndex = 1
        ThreadBoreDepthInput.Enabled = bottoming
        ThreadBoreDepthResetButton.Enabled = bottoming
        ThreadAllowanceInput.Enabled = bottoming AndAlso depthEditable
        ThreadAllowanceResetButton.Enabled = ThreadAllowanceInput.Enabled
        ThreadToolTipInput.Enabled = ThreadAllowanceInput.Enabled

        ' When automatic, the caption shows the factor formatted with "0.#" plus a D or P suffix,
        ' e.g. 1.5 shows as 1.5 and 2 as 2. Otherwise it offers a return to automatic.
        ThreadDepthResetButton.Text = If(threadDepthSettings.AutoThreadDepth,
            DialogText.Get("自動：") & threadDepthSettings.DepthFactor.ToString("0.#", CultureInfo.InvariantCulture) & "D",
            DialogText.Get("自動に戻す"))
        ThreadRunoutResetButton.Text = If(threadDepthSettings.AutoRunout,
            DialogText.Get("自動：") & threadDepthSettings.RunoutPitchFactor.ToString("0.#", CultureInfo.InvariantCulture) & "P",
            DialogText.Get("自動に戻す"))
        ThreadAllowanceResetButton.Text = If(threadDepthSettings.AutoAllowance,
            DialogText.Get("自動：") & threadDepthSettings.AllowancePitchFactor.ToString("0.#", CultureInfo.InvariantCulture) & "P",
            DialogText.Get("自動に戻す"))
        ' The bore depth caption reads as automatic only when full-depth threading is off.
        ThreadBoreDepthResetButton.Text = If(threadDepthSettings.AutoHoleDepth AndAlso Not ThreadFullCheck.Checked,
            DialogText.Get("自動計算"), DialogText.Get("自動に戻す"))

        ThreadDepthSummary.Text = If(threadEnabled,
            If(bottoming, DialogText.Get("止まり穴：下穴深さをねじ深さから計算できます。"),
               DialogText.Get("貫通穴：下穴深さの自動計算は行いません。")) & vbCrLf &
            DialogText.Get("穴の終端は「穴の形状」で変更できます。"),
            DialogText.Get("「ねじ」タブでねじ情報を有効にしてください。"))

        ThreadDepthResultLabel.Text = ""

        If threadEnabled Then
            If bottoming Then
                Dim hole As HoleDefinition = DepthCalculationHole()
                ' Cone height of a pointed bottom is half the diameter over the tangent of half
                ' the tip angle (degrees times π/360). For example, diameter 5 and 118° give 2.5 /
                ' tan 59° ≈ 1.502 mm. Flat bottoms add nothing.
                Dim tip As Double = If(hole.FlatBottom, 0, hole.Diameter / (2 * Math.Tan(hole.TipAngle * Math.PI / 360)))
                ThreadDepthResultLabel.Text = String.Format(CultureInfo.InvariantCulture, DialogText.Get("下穴の円筒部：{0:0.###} mm　先端まで：{1:0.###} mm"), hole.Depth, hole.Depth + tip)
                If Not hole.Thread.FullDepth Then
                    ' Guide depth is where EndDepth says the thread ends, plus runout, bottom
                    ' allowance and tool-tip length.
                    Dim need As Double = hole.Thread.EndDepth(hole) + hole.Thread.RunoutLength + CDbl(ThreadAllowanceInput.Value) + CDbl(ThreadToolTipInput.Value)
                    ThreadDepthResultLabel.Text &= vbCrLf & String.Format(CultureInfo.InvariantCulture, DialogText.Get("設定した加工余裕を含む目安：{0:0.###} mm"), need)
                    ' The 1e-6 tolerance keeps a bore depth that equals the guide value, up to
                    ' rounding, from being reported as too shallow.
                    If hole.Depth + 0.000001 < need Then
                        ThreadDepthResultLabel.Text &= vbCrLf & DialogText.Get("手動の下穴深さは、この目安より浅くなっています。")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs from the constructor while initializing is still True, so filling and selecting here
    ''' trigger no handler work.
    ''' </summary>
    Private Sub InitializeThreads()
        ' One size entry per distinct nominal diameter, formatted with up to three decimals: 1.6
        ' becomes M1.6 and 10 becomes M10.
        For Each diameter As Double In MetricThreadCatalog.All.Select(Function(r) r.Nominal).Distinct()
            ThreadSizeCombo.Items.Add("M" & diameter.ToString("0.###", CultureInfo.InvariantCulture))
        Next
        ThreadSizeCombo.SelectedItem = "M6"
        FillThreadPitches()
        ThreadHandCombo.SelectedIndex = 0
        InitializeThreadDepths()
        ShowThreadDimensions()
    End Sub

    ''' <summary>
    ''' Rebuilds the pitch list by parsing the text after the M prefix and listing every catalog row
    ''' with exactly that nominal, then selects the first. When nothing parses or matches, the list
    ''' stays empty, and CurrentThreadDimensions returns Nothing unless saved dimensions are held.
    ''' </summary>
    Private Sub FillThreadPitches()
        ThreadPitchCombo.Items.Clear()
        Dim nominal As Double
        If ThreadSizeCombo.SelectedItem IsNot Nothing AndAlso
           Double.TryParse(ThreadSizeCombo.SelectedItem.ToString().Substring(1), NumberStyles.Float, CultureInfo.InvariantCulture, nominal) Then
            For Each row As MetricThreadSize In MetricThreadCatalog.All.Where(Function(r) r.Nominal = nominal)
                ThreadPitchCombo.Items.Add(row)
            Next
            If ThreadPitchCombo.Items.Count > 0 Then ThreadPitchCombo.SelectedIndex = 0
        End If
    End Sub

    Private Function CurrentThreadDimensions() As ThreadSpecification
        ' Saved dimensions take precedence over the catalog. A pitch added as plain text by
        ' LoadThread is not a MetricThreadSize, so TryCast yields Nothing, and so does this
        ' function once the saved dimensions are cleared.
        Return If(savedThreadDimensions, TryCast(ThreadPitchCombo.SelectedItem, MetricThreadSize)?.Create())
    End Function

    Private Sub ShowThreadDimensions()
        Dim thread As ThreadSpecification = CurrentThreadDimensions()
        ' The text is left empty when no dimensions are available.
        ThreadDiametersLabel.Text = If(thread Is Nothing, "",
            String.Format(CultureInfo.InvariantCulture,
                DialogText.Get("外径 D：{0:0.###}　有効径 D2：{1:0.###}") & vbCrLf &
                DialogText.Get("基本の内径 D1：{2:0.###} mm"),
                thread?.MajorDiameter, thread?.PitchDiameter, thread?.MinorDiameter))
    End Sub

    ''' <summary>
    ''' Restores the thread tab from an edited hole's thread; Nothing only clears the enable check.
    ''' Sizes and pitches missing from the catalog are added as text entries so that they still
    ''' display.
    ''' </summary>
    Private Sub LoadThread(saved As ThreadSpecification)
        ThreadEnabledCheck.Checked = saved IsNot Nothing
        If saved IsNot Nothing Then
            Dim nominal As String = "M" & saved.Nominal.ToString("0.###", CultureInfo.InvariantCulture)
            If Not ThreadSizeCombo.Items.Contains(nominal) Then ThreadSizeCombo.Items.Add(nominal)
            ThreadSizeCombo.SelectedItem = nominal
            FillThreadPitches()
            Dim row As MetricThreadSize = ThreadPitchCombo.Items.Cast(Of MetricThreadSize)().FirstOrDefault(Function(r) r.Pitch = saved.Pitch)
            If row IsNot Nothing Then
                ThreadPitchCombo.SelectedItem = row
            Else
                ThreadPitchCombo.Items.Add(saved.Pitch.ToString("0.###", CultureInfo.InvariantCulture))
                ThreadPitchCombo.SelectedIndex = ThreadPitchCombo.Items.Count - 1
            End If
            ' Assigned after the combo selections, which run under Attach's guard, so
            ' ThreadParametersChanged does not clear it; from here on these dimensions take
            ' precedence over the combo.
            savedThreadDimensions = saved
            ThreadFullCheck.Checked = saved.FullDepth
            ThreadDepthInput.Value = saved.Depth
            ThreadOffsetInput.Value = saved.Offset
            ThreadHandCombo.SelectedIndex = If(saved.LeftHand, 1, 0)
            ThreadClassText.Text = saved.ToleranceClass
            ThreadModelCheck.Checked = saved.ShowModel
            ThreadDrawingCheck.Checked = saved.ShowDrawing
            LoadThreadDepths(saved)
            ShowThreadDimensions()
        End If
    End Sub

    ''' <summary>
    ''' Kind index 2 turns threads on and any other kind turns them off. When on, the hole diameter
    ''' takes the thread's minor diameter, and full-depth threading is cleared for a blind hole with
    ''' automatic bore depth. All of this happens under the guard.
    ''' </summary>
    Private Sub ThreadKindChanged()
        initializing = True
        Try
            ThreadEnabledCheck.Checked = KindCombo.SelectedIndex = 2
            If ThreadEnabledCheck.Checked AndAlso CurrentThreadDimensions() IsNot Nothing Then
                DiameterInput.Value = CurrentThreadDimensions().MinorDiameter
            End If
            If ThreadEnabledCheck.Checked AndAlso EndCombo.SelectedIndex = 1 AndAlso threadDepthSettings.AutoHoleDepth Then
                ThreadFullCheck.Checked = False
            End If
        Finally
            initializing = False
        End Try
    End Sub

    ''' <summary>
    ''' Only the enable check and note label stay usable on the thread tab while threads are off;
    ''' the depth tab follows through UpdateThreadDepthInputs.
    ''' </summary>
    Private Sub UpdateThreadInputs()
        Dim enabled As Boolean = ThreadEnabledCheck.Checked
        For Each item As Control In ThreadPage.Controls
            item.Enabled = enabled OrElse item Is ThreadEnabledCheck OrElse item Is ThreadNoteLabel
        Next
        ThreadDepthInput.Enabled = enabled AndAlso Not ThreadFullCheck.Checked
        UpdateThreadDepthInputs()
        ' The designation can be typed only for kinds from index 2 on and without a thread; with a
        ' thread it is generated below.
        DesignationText.Enabled = KindCombo.SelectedIndex >= 2 AndAlso Not enabled
        If enabled AndAlso CurrentThreadDimensions() IsNot Nothing Then
            ' The previous guard value is restored rather than cleared, so a call made while a
            ' caller holds the guard leaves that guard in place.
            Dim changing As Boolean = initializing
            initializing = True
            Try
                DesignationText.Text = GetThread().Designation
            Finally
                initializing = changing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when threads are off and throws when they are on without dimensions;
    ''' SyncSettings shows that exception's message in the status text. Otherwise it returns a fresh
    ''' specification that combines the stored diameters with the current tab inputs.
    ''' </summary>
    Private Function GetThread() As ThreadSpecification
        If Not ThreadEnabledCheck.Checked Then
            Return Nothing
        End If
        Dim dimensions As ThreadSpecification = CurrentThreadDimensions()
        If dimensions Is Nothing Then
            Throw New ArgumentException(DialogText.Get("ねじの呼びとピッチを選んでください。"))
        End If
        Return New ThreadSpecification With {
            .Nominal = dimensions.Nominal,
            .Pitch = dimensions.Pitch,
            .MajorDiameter = dimensions.MajorDiameter,
            .PitchDiameter = dimensions.PitchDiameter,
            .MinorDiameter = dimensions.MinorDiameter,
            .FullDepth = ThreadFullCheck.Checked,
            .Depth = ThreadDepthInput.Value,
            .Offset = ThreadOffsetInput.Value,
            .LeftHand = ThreadHandCombo.SelectedIndex = 1,
            .ToleranceClass = ThreadClassText.Text.Trim(),
            .ShowModel = ThreadModelCheck.Checked,
            .ShowDrawing = ThreadDrawingCheck.Checked,
            .RunoutLength = ThreadRunoutInput.Value,
            .ShowRunout = ThreadRunoutCheck.Checked,
            .DepthSettings = ReadThreadDepthSettings()}
    End Function

    ''' <summary>
    ''' Handles thread-tab controls under the guard, then refreshes enabled states and syncs once
    ''' the guard is released.
    ''' </summary>
    Private Sub ThreadParametersChanged(sender As Object, e As EventArgs) _
            Handles ThreadEnabledCheck.CheckedChanged, ThreadSizeCombo.SelectedIndexChanged, ThreadPitchCombo.SelectedIndexChanged,
                ThreadFullCheck.CheckedChanged, ThreadDepthInput.ValueChanged, ThreadOffsetInput.ValueChanged,
                ThreadHandCombo.SelectedIndexChanged, ThreadClassText.TextChanged, ThreadModelCheck.CheckedChanged,
                ThreadDrawingCheck.CheckedChanged
        If Not initializing Then
            initializing = True
            Try
                TrackThreadDepthEdit(sender)
                If sender Is ThreadSizeCombo OrElse sender Is ThreadPitchCombo Then
                    ' A user choice of size or pitch replaces loaded dimensions with the catalog
                    ' row, and the hole diameter follows that row's minor diameter.
                    savedThreadDimensions = Nothing
                    If sender Is ThreadSizeCombo Then FillThreadPitches()
                    If CurrentThreadDimensions() IsNot Nothing Then
                        DiameterInput.Value = CurrentThreadDimensions().MinorDiameter
                    End If
                End If
                If sender Is ThreadEnabledCheck AndAlso ThreadEnabledCheck.Checked Then
                    ' Turning threads on also switches the kind to index 2; the guard suppresses
                    ' the resulting ParametersChanged.
                    KindCombo.SelectedIndex = 2
                    If EndCombo.SelectedIndex = 1 AndAlso threadDepthSettings.AutoHoleDepth Then ThreadFullCheck.Checked = False
                    ' A diameter at or above the major diameter, e.g. 6.6 against a major diameter
                    ' of 6, is replaced by the minor diameter; smaller diameters are kept.
                    If CurrentThreadDimensions() IsNot Nothing AndAlso DiameterInput.Value >= CDec(CurrentThreadDimensions().MajorDiameter) Then
                        DiameterInput.Value = CurrentThreadDimensions().MinorDiameter
                    End If
                End If
                ShowThreadDimensions()
                RecalculateThreadDepths()
            Finally
                initializing = False
            End Try
            UpdateEnabledInputs()
            SyncSettings()
        End If
    End Sub

    ''' <summary>
    ''' Sets the diameter without the guard, so ParametersChanged runs and syncs the change.
    ''' </summary>
    Private Sub UseBasicThreadDiameter(sender As Object, e As EventArgs) Handles ThreadUseBasicButton.Click
        If CurrentThreadDimensions() IsNot Nothing Then
            DiameterInput.Value = CurrentThreadDimensions().MinorDiameter
        End If
    End Sub

    ''' <summary>
    ''' Because initializing starts True, handlers ignore the SelectedIndex assignments below and in
    ''' InitializeThreads; the guard is released only once every control holds its default.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        DialogLocalization.LocalizeChoices(KindCombo)
        DialogLocalization.LocalizeChoices(PresetCombo)
        PresetCombo.DisplayMember = "DisplayLabel"
        DialogLocalization.LocalizeChoices(EndCombo)
        DialogLocalization.LocalizeChoices(BottomCombo)
        DialogLocalization.LocalizeChoices(EntryCombo)
        DialogLocalization.LocalizeChoices(ModeCombo)
        DialogLocalization.LocalizeChoices(ThreadDepthModeCombo)
        DialogLocalization.LocalizeChoices(ThreadHandCombo)
        For Each preset As BoltHolePreset In BoltHolePreset.All
            PresetCombo.Items.Add(preset)
        Next
        For Each combo As ComboBox In New ComboBox() {KindCombo, PresetCombo, EndCombo, BottomCombo, EntryCombo, ModeCombo}
            combo.SelectedIndex = 0
        Next
        InitializeThreads()
        initializing = False
        UpdateEnabledInputs()
    End Sub

    ''' <summary>
    ''' Connects the form to an action: its Changed event refreshes the state and its Closed event
    ''' closes the form. For an edited hole, every input is loaded from its definition under the
    ''' guard. The form's settings are then pushed to the action once.
    ''' </summary>
    Public Sub Attach(action As HolePlacementAction)
        placementAction = action
        AddHandler action.Changed, AddressOf RefreshState
        AddHandler action.Closed, AddressOf ActionClosed
        If action.IsEditing Then
            initializing = True
            Try
                Dim hole As HoleDefinition = action.Definition
                ' An unknown kind (IndexOf returns -1) falls back to index 0.
                KindCombo.SelectedIndex = Math.Max(0, KindCombo.Items.IndexOf(hole.Kind))
                ' Index 0 stays selected unless a preset matches, in which case the first matching
                ' preset is chosen.
                PresetCombo.SelectedIndex = 0
                For Each preset As BoltHolePreset In BoltHolePreset.All
                    If preset.Matches(hole) Then
                        PresetCombo.SelectedItem = preset
                        Exit For
                    End If
                Next
                DesignationText.Text = hole.Designation
                DiameterInput.Value = CDec(hole.Diameter)
                EndCombo.SelectedIndex = If(hole.Through, 0, 1)
                DepthInput.Value = CDec(hole.Depth)
                BottomCombo.SelectedIndex = If(hole.FlatBottom, 1, 0)
                TipInput.Value = CDec(hole.TipAngle)
                ' The stored entry is used directly as an index; since SyncSettings stores index 3
                ' as 1, such holes reload with index 1.
                EntryCombo.SelectedIndex = hole.Entry
                EntryDiameterInput.Value = CDec(hole.EntryDiameter)
                EntryDepthInput.Value = CDec(hole.EntryDepth)
                EntryAngleInput.Value = CDec(hole.EntryAngle)
                LoadThread(hole.Thread)
                Text = DialogText.Get("穴の編集（同じ操作で作成した穴）")
                ApplyButton.Text = DialogText.Get("変更を適用")
                CreateButton.Text = DialogText.Get("変更して閉じる")
                PlacementPage.Enabled = False
                PositionsLabel.Text = DialogText.Format("編集対象：{0}個", action.PlacementCount)
            Finally
                initializing = False
            End Try
            UpdateEnabledInputs()
        End If
        SyncSettings()
        RefreshState()
    End Sub

    ''' <summary>
    ''' Derives enabled states and labels from the combo choices. Depth and bottom apply only to a
    ''' blind end, the tip angle only to a pointed bottom (index 0), entry depth to entries 1 and 3,
    ''' and entry angle to entry 2. Thread inputs are refreshed last and can override
    ''' DesignationText.
    ''' </summary>
    Private Sub UpdateEnabledInputs()
        PresetCombo.Enabled = KindCombo.SelectedIndex = 1
        DiameterLabel.Text = If(KindCombo.SelectedIndex = 1, DialogText.Get("キリ穴径 d′ (mm)"), DialogText.Get("穴径 / 下穴径 (mm)"))
        DepthInput.Enabled = EndCombo.SelectedIndex = 1
        BottomCombo.Enabled = DepthInput.Enabled
        TipInput.Enabled = DepthInput.Enabled AndAlso BottomCombo.SelectedIndex = 0
        EntryDiameterInput.Enabled = EntryCombo.SelectedIndex > 0
        EntryDepthInput.Enabled = EntryCombo.SelectedIndex = 1 OrElse EntryCombo.SelectedIndex = 3
        EntryAngleInput.Enabled = EntryCombo.SelectedIndex = 2
        EntryDiameterLabel.Text = If(EntryDepthInput.Enabled, DialogText.Get("座ぐり径 D (mm)"), DialogText.Get("入口径 (mm)"))
        EntryDepthLabel.Text = DialogText.Get("座ぐり深さ H2 (mm)")
        DesignationText.Enabled = KindCombo.SelectedIndex >= 2
        CircleCountInput.Enabled = ModeCombo.SelectedIndex = 1
        PcdInput.Enabled = CircleCountInput.Enabled
        SweepInput.Enabled = CircleCountInput.Enabled
        CountXInput.Enabled = ModeCombo.SelectedIndex = 2
        CountYInput.Enabled = CountXInput.Enabled
        PitchXInput.Enabled = CountXInput.Enabled
        PitchYInput.Enabled = CountXInput.Enabled
        AngleInput.Enabled = ModeCombo.SelectedIndex <> 0
        UpdateThreadInputs()
    End Sub

    ''' <summary>
    ''' Handles shape and placement inputs. A kind change updates threads, and any shape change may
    ''' recalculate thread depths. For kind 1 the preset is then applied or dropped before enabled
    ''' states are refreshed and settings synced.
    ''' </summary>
    Private Sub ParametersChanged(sender As Object, e As EventArgs) _
            Handles KindCombo.SelectedIndexChanged, DiameterInput.ValueChanged, EndCombo.SelectedIndexChanged,
                DepthInput.ValueChanged, BottomCombo.SelectedIndexChanged, TipInput.ValueChanged,
                EntryCombo.SelectedIndexChanged, EntryDiameterInput.ValueChanged, EntryDepthInput.ValueChanged,
                EntryAngleInput.ValueChanged, DesignationText.TextChanged, ModeCombo.SelectedIndexChanged,
                CircleCountInput.ValueChanged, PcdInput.ValueChanged, SweepInput.ValueChanged,
                CountXInput.ValueChanged, CountYInput.ValueChanged, PitchXInput.ValueChanged,
                PitchYInput.ValueChanged, AngleInput.ValueChanged
        If Not initializing Then
            If sender Is KindCombo Then ThreadKindChanged()
            UpdateThreadDepthsFromShape(sender)
            Dim preset As BoltHolePreset = TryCast(PresetCombo.SelectedItem, BoltHolePreset)
            If KindCombo.SelectedIndex = 1 AndAlso preset IsNot Nothing Then
                ' Choosing kind 1 applies the whole preset; switching the entry to a choice with a
                ' depth (1 or 3) applies only the counterbore values.
                If sender Is KindCombo Then
                    ApplyPreset(preset, True)
                ElseIf sender Is EntryCombo AndAlso (EntryCombo.SelectedIndex = 1 OrElse EntryCombo.SelectedIndex = 3) Then
                    ApplyPreset(preset, False)
                ElseIf (sender Is DiameterInput AndAlso DiameterInput.Value <> preset.Diameter) OrElse
                       ((sender Is EntryDiameterInput OrElse sender Is EntryDepthInput) AndAlso
                        (EntryCombo.SelectedIndex = 1 OrElse EntryCombo.SelectedIndex = 3) AndAlso
                        (EntryDiameterInput.Value <> preset.CounterboreDiameter OrElse EntryDepthInput.Value <> preset.CounterboreDepth)) Then
                    ' When the diameter or a counterbore value no longer equals the preset, e.g. 7
                    ' against a preset diameter of 6.6, the preset combo resets to index 0. This
                    ' happens under the guard so that PresetChanged does not apply a preset again.
                    initializing = True
                    Try
                        PresetCombo.SelectedIndex = 0
                    Finally
                        initializing = False
                    End Try
                End If
            End If
            UpdateEnabledInputs()
            SyncSettings()
        End If
    End Sub

    ''' <summary>
    ''' Selecting a preset for kind 1 copies its diameter and counterbore values.
    ''' </summary>
    Private Sub PresetChanged(sender As Object, e As EventArgs) Handles PresetCombo.SelectedIndexChanged
        If Not initializing Then
            Dim preset As BoltHolePreset = TryCast(PresetCombo.SelectedItem, BoltHolePreset)
            If KindCombo.SelectedIndex = 1 AndAlso preset IsNot Nothing Then
                ApplyPreset(preset, True)
            End If
            UpdateEnabledInputs()
            SyncSettings()
        End If
    End Sub

    ''' <summary>
    ''' The values are set under the guard so ParametersChanged never sees a half-applied state in
    ''' which one value still differs from the preset, which would reset the preset combo.
    ''' </summary>
    Private Sub ApplyPreset(preset As BoltHolePreset, setDiameter As Boolean)
        initializing = True
        Try
            If setDiameter Then
                DiameterInput.Value = preset.Diameter
            End If
            ' Entry index 2 uses an angle input instead of a depth, so its diameter and depth are
            ' left unchanged.
            If EntryCombo.SelectedIndex <> 2 Then
                EntryDiameterInput.Value = preset.CounterboreDiameter
                EntryDepthInput.Value = preset.CounterboreDepth
            End If
        Finally
            initializing = False
        End Try
    End Sub

    ''' <summary>
    ''' Walks the control tree; reading a NumericUpDown's Value makes it validate text typed but not
    ''' yet committed, so values read afterwards are current. NumericUpDown controls themselves are
    ''' not searched further.
    ''' </summary>
    Private Shared Sub CommitPendingNumericInputs(parent As Control)
        For Each child As Control In parent.Controls
            Dim numeric As NumericUpDown = TryCast(child, NumericUpDown)
            If numeric IsNot Nothing Then
                ' Only the read matters; the variable is never used.
                Dim committed As Decimal = numeric.Value
            Else
                CommitPendingNumericInputs(child)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a HoleDefinition and the placement parameters from the form and passes them to the
    ''' action's Configure. Returns False without doing anything when no action is attached, the
    ''' action is busy or a sync is already running. Also returns False after any exception, whose
    ''' message is shown while Apply and Create are disabled.
    ''' </summary>
    Private Function SyncSettings() As Boolean
        If placementAction Is Nothing OrElse placementAction.IsBusy OrElse syncingSettings Then
            Return False
        End If
        syncingSettings = True
        Try
            ' Committing may raise ValueChanged handlers that call SyncSettings; syncingSettings
            ' makes those calls return immediately.
            CommitPendingNumericInputs(Me)
            Dim hole As New HoleDefinition With {
                .Kind = CStr(KindCombo.SelectedItem),
                .Designation = If(KindCombo.SelectedIndex = 1, PresetCombo.SelectedItem.ToString(), DesignationText.Text.Trim()),
                .Diameter = CDbl(DiameterInput.Value),
                .Through = EndCombo.SelectedIndex = 0,
                .Depth = CDbl(DepthInput.Value),
                .FlatBottom = BottomCombo.SelectedIndex = 1,
                .TipAngle = CDbl(TipInput.Value),
                .Entry = If(EntryCombo.SelectedIndex = 3, 1, EntryCombo.SelectedIndex),
                .EntryDiameter = CDbl(EntryDiameterInput.Value),
                .EntryDepth = CDbl(EntryDepthInput.Value),
                .EntryAngle = CDbl(EntryAngleInput.Value)}
            hole.Thread = GetThread()
            If hole.Thread IsNot Nothing Then
                ' A thread's own designation replaces the one chosen above.
                hole.Designation = hole.Thread.Designation
            End If
            ' Set before Configure so that RefreshState, called below, can enable the apply
            ' buttons.
            settingsValid = True
            placementAction.Configure(hole, ModeCombo.SelectedIndex, CInt(CountXInput.Value), CInt(CountYInput.Value), CInt(CircleCountInput.Value), CDbl(PitchXInput.Value), CDbl(PitchYInput.Value), CDbl(PcdInput.Value), CDbl(AngleInput.Value), CDbl(SweepInput.Value))
            RefreshState()
            Return True
        Catch ex As Exception
            settingsValid = False
            StatusLabel.Text = ex.Message
            CreateButton.Enabled = False
            ApplyButton.Enabled = False
            Return False
        Finally
            syncingSettings = False
        End Try
    End Function

    ''' <summary>
    ''' Mirrors the action's state into the form. Because it is also the Changed handler, it does
    ''' nothing once the form is disposed or detached.
    ''' </summary>
    Private Sub RefreshState()
        If Not IsDisposed AndAlso placementAction IsNot Nothing Then
            Dim busy As Boolean = placementAction.IsBusy
            Tabs.Enabled = Not busy
            ' Removing or clearing positions needs an idle action, placement rather than editing,
            ' and a selection.
            RemoveButton.Enabled = Not busy AndAlso Not placementAction.IsEditing AndAlso placementAction.HasPlacementSelection
            ClearButton.Enabled = RemoveButton.Enabled
            ' Applying needs an idle action, valid settings and at least one position.
            ApplyButton.Enabled = Not busy AndAlso settingsValid AndAlso placementAction.PlacementCount > 0
            CreateButton.Enabled = ApplyButton.Enabled
            ' While busy, the close button cancels the calculation instead of closing; see
            ' CloseClicked.
            CloseButton.Text = If(busy, DialogText.Get("計算を中止"), DialogText.Get("閉じる"))
            PositionsLabel.Text = DialogText.Format(If(placementAction.IsEditing, "編集対象：{0}個", "配置位置：{0}個"), placementAction.PlacementCount)
            ' BeginUpdate/EndUpdate avoids a repaint for each added item, and the Finally makes
            ' EndUpdate run even if filling fails.
            PositionsList.BeginUpdate()
            Try
                PositionsList.Items.Clear()
                PositionsList.Items.AddRange(placementAction.Descriptions)
            Finally
                PositionsList.EndUpdate()
            End Try
            StatusLabel.Text = placementAction.Message
        End If
    End Sub

    Private Sub RemoveClicked(sender As Object, e As EventArgs) Handles RemoveButton.Click
        placementAction?.RemoveLast()
    End Sub

    Private Sub ClearClicked(sender As Object, e As EventArgs) Handles ClearButton.Click
        placementAction?.Clear()
    End Sub

    ''' <summary>
    ''' While a calculation runs, a click only cancels it; a later click closes the form.
    ''' </summary>
    Private Sub CloseClicked(sender As Object, e As EventArgs) Handles CloseButton.Click
        If placementAction IsNot Nothing AndAlso placementAction.IsBusy Then
            placementAction.CancelCalculation()
            Return
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Handler for the action's Closed event; closes the form unless it is already disposed.
    ''' </summary>
    Private Sub ActionClosed()
        If Not IsDisposed Then
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Detaches before cancelling and closing the action. Clearing the field first means handlers
    ''' reached during teardown see no action, and unsubscribing keeps the action's later events
    ''' away from this form.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        Dim action As HolePlacementAction = placementAction
        placementAction = Nothing
        If action IsNot Nothing Then
            RemoveHandler action.Changed, AddressOf RefreshState
            RemoveHandler action.Closed, AddressOf ActionClosed
            action.CancelCalculation()
            action.RequestClose()
        End If
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>
    ''' Handles both Apply and Create. Settings are synced first, and nothing is applied if that
    ''' fails. Create also closes the form after a successful apply; the form may already be closed
    ''' by the end of the await, hence the IsDisposed check.
    ''' </summary>
    Private Async Sub ApplyClicked(sender As Object, e As EventArgs) Handles ApplyButton.Click, CreateButton.Click
        If SyncSettings() Then
            Dim closeAfter As Boolean = sender Is CreateButton
            Dim applied As Boolean = Await placementAction.ApplyAsync()
            If applied AndAlso closeAfter AndAlso Not IsDisposed Then
                Close()
            End If
        End If
    End Sub

End Class
