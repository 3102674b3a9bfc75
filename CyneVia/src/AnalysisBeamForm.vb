' Sets up a 2D or 3D beam study, edits its section, supports and loads, solves it in a worker
' process, and shows, exports or places the results in the drawing. Attach must run first: it
' binds the frame, project and selection callback, restores any study saved in the project's user
' data, and fills the property grid from that study. Edits from the grid, the conditions table,
' the preview control and CAD pick actions all change the shared study and then call
' InvalidateResult, which drops the last result. Run and ImportSection share one
' CancellationTokenSource created by SetBusy, and while it exists edits are ignored and closing
' waits for cancellation. Drawing objects used for an imported section are watched, so a changed
' source blocks solving until the section is imported again.
Imports System.ComponentModel
Imports System.Text.Json
Imports System.Threading
Imports RalveLin
Imports RalveLin.Actions
Imports RalveLin.Analysis
Imports RalveLin.Attribute
Imports RalveLin.Forms
Imports RalveLin.GeoObject
Imports RalveLin.UserInterface

Public Class AnalysisBeamForm
    Inherits Form

    ''' <summary>
    ''' Object shown in SectionGrid through AnalysisPropertyView. Only Length, Area, Inertia and
    ''' Fiber are listed in 2D, while 3D lists all nine properties. Attach overwrites every default
    ''' here from the study, so these initial values only matter until it runs.
    ''' </summary>
    Public Class BeamInputs
        <LocalizedDisplayName("梁の長さ (mm)"), TypeConverter(GetType(BeamNumberConverter))>
        Public Property Length As Double = 1000
        <LocalizedDisplayName("断面積 A (mm²)"), TypeConverter(GetType(BeamNumberConverter))>
        Public Property Area As Double = 100
        <LocalizedDisplayName("断面二次 Iz (mm⁴)"), TypeConverter(GetType(BeamNumberConverter))>
        Public Property Inertia As Double = 10000 / 12
        ''' <summary>
        ''' A zero Fiber is also what ChangeGraph checks before it allows the stress result mode for
        ''' a manual section.
        ''' </summary>
        <LocalizedDisplayName("外縁距離 c (mm)"), LocalizedDescription("手入力断面の応力計算用。0の場合は曲げ応力を評価しません。"), TypeConverter(GetType(BeamNumberConverter))>
        Public Property Fiber As Double = 5
        <LocalizedDisplayName("断面二次 Iy (mm⁴)"), TypeConverter(GetType(BeamNumberConverter))>
        Public Property InertiaY As Double = 10000 / 12
        <LocalizedDisplayName("ねじり定数 J (mm⁴)"), LocalizedDescription("ねじり時は断面に合った値を入力。0は未設定。Iy+Izとは異なります。"), TypeConverter(GetType(BeamNumberConverter))>
        Public Property Torsion As Double = 1406
        <LocalizedDisplayName("断面の回転角 (度)"), TypeConverter(GetType(BeamNumberConverter))>
        Public Property Rotation As Double
        <LocalizedDisplayName("Z外縁距離 cz (mm)"), TypeConverter(GetType(BeamNumberConverter))>
        Public Property FiberZ As Double = 5
        <LocalizedDisplayName("変形表示倍率"), TypeConverter(GetType(BeamNumberConverter))>
        Public Property Magnification As Double = 1
    End Class

    ''' <summary>
    ''' Formats doubles with the "G10" format when the grid turns them into text. Conversion from
    ''' text and every other type still goes through DoubleConverter.
    ''' </summary>
    Public Class BeamNumberConverter
        Inherits DoubleConverter

        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object, destinationType As Type) As Object
            If destinationType Is GetType(String) AndAlso TypeOf value Is Double Then
                ' For example, 10000 / 12 is shown as 833.3333333 instead of the full round-trip
                ' digits.
                Return CDbl(value).ToString("G10", culture)
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
    End Class

    Private ReadOnly Property StorageKey As String
        Get
            ' The dimension is part of the key, so 2D and 3D studies are stored separately in one
            ' project. study.Dimension must already be set before the key is read, which Attach
            ' does before it looks up stored data.
            Return $"CyneVia.Analysis.Members.v1.{study.Dimension}.beam"
        End Get
    End Property

    ''' <summary>
    ''' Frame and project captured by Attach. CheckProject compares them so that actions fail once
    ''' the frame shows a different project.
    ''' </summary>
    Private frame As IFrame
    Private drawingProject As Project
    Private selection As Func(Of GeoObjectList)
    ''' <summary>
    ''' Default study used when the project holds nothing loadable. Attach may replace it with the
    ''' deserialized stored study.
    ''' </summary>
    Private study As New MemberProblem With {.Dimension = 2, .SimpleBeam = True}
    ''' <summary>
    ''' Last solver output. Nothing means there is no result, or the conditions changed after the
    ''' last solve.
    ''' </summary>
    Private result As MemberResult
    ''' <summary>
    ''' Non-null only between SetBusy(True) and SetBusy(False). Edit, move and delete handlers
    ''' return early while it exists.
    ''' </summary>
    Private cancellation As CancellationTokenSource
    ''' <summary>
    ''' Set while PickSectionObjectsAsync waits for the user to pick section objects in the model
    ''' view. It blocks a second import and lets closing abort the pick.
    ''' </summary>
    Private cadSectionPick As AnalysisSourcePickAction
    ''' <summary>
    ''' Suppresses InvalidateResult, SectionChanged, AxisChanged and SelectRow while controls are
    ''' being filled from code.
    ''' </summary>
    Private loading As Boolean
    ''' <summary>
    ''' Set when the user closes during a running task. SetBusy(False) then closes the form after
    ''' the cancellation has finished.
    ''' </summary>
    Private closeAfterCancel As Boolean
    Private settings As New BeamInputs
    ''' <summary>
    ''' Drawing objects whose DidChangeEvent is currently hooked to SourceChanged. WatchSources
    ''' replaces the array and moves the handlers along with it.
    ''' </summary>
    Private sources As IGeoObject() = New IGeoObject() {}
    ''' <summary>
    ''' Set when a watched source object changes. Problem refuses to build a snapshot while it is
    ''' set.
    ''' </summary>
    Private sourceDirty As Boolean
    ''' <summary>
    ''' Maps KindCombo.SelectedIndex to a condition kind string, so its order must match the combo
    ''' items. Attach replaces it for 3D together with the combo items.
    ''' </summary>
    Private kinds As String() = {"fixed", "pin", "roller", "rollerX", "guide", "point", "moment", "distributed"}

    Public Sub New()
        InitializeComponent()

        MaterialCombo.DisplayMember = "DisplayName"
        DialogLocalization.LocalizeChoices(AxisCombo)
        DialogLocalization.LocalizeChoices(ResultModeCombo)
        DialogLocalization.LocalizeChoices(KindCombo)
        ViewToolbar.Bind(Preview, False)
        ' In the 2D kinds array, index 5 is "point".
        KindCombo.SelectedIndex = 5
        ResultModeCombo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Must be called once before the form is used. loading stays true while stored data is copied
    ''' into the controls, so no handler clears results or rebuilds the grid halfway through.
    ''' </summary>
    Public Sub Attach(ownerFrame As IFrame, getSelection As Func(Of GeoObjectList), Optional dimension As Integer = 2)
        frame = ownerFrame
        drawingProject = frame.Project
        selection = getSelection
        loading = True
        study.Dimension = dimension
        Text = DialogText.Format("{0}次元 梁計算", dimension)
        ViewToolbar.Bind(Preview, dimension = 3)
        If dimension = 3 Then
            ' The 3D kinds and the combo items are replaced together so each index still lines up;
            ' index 2 selects "point" here.
            kinds = {"fixed", "support", "point", "moment", "distributed"}
            KindCombo.Items.Clear()
            KindCombo.Items.AddRange(New Object() {"固定端", "拘束（自由設定）", "集中荷重", "モーメント", "分布荷重"})
            KindCombo.SelectedIndex = 2
            AxisCombo.Items.Clear()
            AxisCombo.Items.Add("局所z：強軸　局所y：弱軸")
            ResultModeCombo.Items.Clear()
            ' Result mode indices are used elsewhere by number: 0 shows supports and loads, 1 is
            ' displacement (3D deformed shape in PlaceGraph), and 4 is stress, which ChangeGraph
            ' checks.
            ResultModeCombo.Items.AddRange(New Object() {"支点・荷重", "変位量（3D変形）", "せん断力 Y", "曲げモーメント Z", "垂直応力（絶対値）", "変位 Y", "変位 Z", "せん断力 Z", "曲げモーメント Y", "ねじりモーメント X", "ねじれ角 X", "軸力 X"})
            ResultModeCombo.SelectedIndex = 0
            InputNotes.Text = DialogText.Get("局所X：梁軸、Y・Z：断面主軸。荷重・拘束も局所座標。") & vbCrLf & DialogText.Get("断面取り込み後、ねじり時はJを入力してください。")
        End If

        ' Each catalog material is added as its Copy, so a selection in the combo does not hand
        ' out the catalog's own object.
        For Each material In New MaterialCatalogStore(Nothing).Load().Materials
            MaterialCombo.Items.Add(material.Copy)
        Next
        If MaterialCombo.Items.Count > 0 Then MaterialCombo.SelectedIndex = 0

        Dim stored = TryCast(drawingProject.UserData.GetData(StorageKey), String)
        If Not String.IsNullOrWhiteSpace(stored) Then
            Try
                Dim loaded = JsonSerializer.Deserialize(Of MemberProblem)(stored)
                ' A stored study is accepted only if it parses, has the same dimension and is not
                ' a truss. Otherwise the default study stays, and a parse error is reported in the
                ' status text.
                If loaded IsNot Nothing AndAlso loaded.Dimension = dimension AndAlso Not loaded.Truss Then
                    study = loaded
                    ' The stored material is flagged as a snapshot, added as an extra combo entry
                    ' and selected, so the saved material is used even if the catalog has changed.
                    study.Material.IsStudySnapshot = True
                    MaterialCombo.Items.Add(study.Material)
                    MaterialCombo.SelectedItem = study.Material
                    StatusLabel.Text = DialogText.Get("図面に格納した梁の条件を読み込みました。")
                End If
            Catch ex As Exception
                StatusLabel.Text = DialogText.Get("保存条件を読み込めませんでした：") & ex.Message
            End Try
        End If
        If study.Beam Is Nothing Then
            ' Studies without a Beam object are converted from the older fields. Only a brand-new
            ' study, with nothing stored at all, gets the manual fiber distance 5.
            study.Beam = BeamDefinition2D.FromLegacy(study)
            If String.IsNullOrEmpty(stored) Then study.Beam.ManualFiber = 5
        End If
        settings.Length = study.Beam.Length
        study.Beam.Dimension = dimension
        settings.Area = study.Section.Area
        settings.Inertia = study.Section.Iz
        settings.Fiber = study.Beam.ManualFiber
        settings.InertiaY = study.Section.Iy
        settings.Torsion = study.Section.Torsion
        settings.Rotation = study.Beam.RotationDegrees
        settings.FiberZ = study.Beam.ManualFiberZ
        settings.Magnification = study.Beam.DisplayDeformationScale
        ' AxisCombo holds a single item in 3D, so index 0 is forced there. In 2D the index follows
        ' MajorAxis.
        AxisCombo.SelectedIndex = If(dimension = 3 OrElse study.Beam.MajorAxis, 0, 1)
        ' If the study carries an imported section, this overwrites the grid values copied above
        ' with ones derived from that section.
        UpdateSectionInputs()
        loading = False
        FillConditions()
        RefreshPreview()
    End Sub

    Private Sub CheckProject()
        ' Every action that touches the drawing or builds a problem calls this. It stops work
        ' against a project that is no longer the frame's current one.
        If frame Is Nothing OrElse Not ReferenceEquals(frame.Project, drawingProject) Then Throw New ArgumentException(DialogText.Get("図面が切り替わりました。梁計算画面を開き直してください。"))
    End Sub

    ''' <summary>
    ''' Syncs the grid with the current section. With an imported section, Area, Inertia and Fiber
    ''' (and in 3D InertiaY and FiberZ) are derived from it, so manual values are overwritten.
    ''' Without one, settings keep their manual values.
    ''' </summary>
    Private Sub UpdateSectionInputs()
        Dim section = study.Beam.Section
        ' Choosing the bending axis makes sense only for an imported 2D section; manual 2D values
        ' already refer to the chosen axis.
        AxisCombo.Enabled = section IsNot Nothing AndAlso study.Dimension = 2
        If section IsNot Nothing Then
            settings.Area = section.Area
            ' The major axis (always in 3D) uses principal inertia I1, and the minor axis uses I2.
            settings.Inertia = If(study.Dimension = 3 OrElse study.Beam.MajorAxis, section.I1, section.I2)
            ' The fiber distance is the largest absolute fiber offset for that axis. For example,
            ' offsets {-30, 45} give 45.
            settings.Fiber = section.Fibers(study.Dimension = 3 OrElse study.Beam.MajorAxis).Select(Function(v) Math.Abs(v)).Max
            If study.Dimension = 3 Then
                settings.InertiaY = section.I2
                settings.FiberZ = section.Fibers(False).Select(Function(v) Math.Abs(v)).Max
            End If
        End If
        SectionGrid.SelectedObject = New AnalysisPropertyView(settings,
            If(study.Dimension = 3, New List(Of String) From {"Length", "Area", "Inertia", "InertiaY", "Torsion", "Rotation", "Fiber", "FiberZ", "Magnification"}, New List(Of String) From {"Length", "Area", "Inertia", "Fiber"}))
        SectionGrid.Refresh()
        SectionPicture.Invalidate()
    End Sub

    ''' <summary>
    ''' Runs after the grid has already written the new value into settings. All values are
    ''' validated first; on any failure the old value is written back, so settings never keep an
    ''' invalid entry.
    ''' </summary>
    Private Sub SectionChanged(sender As Object, e As PropertyValueChangedEventArgs) Handles SectionGrid.PropertyValueChanged
        If loading OrElse study.Beam Is Nothing Then Return
        Try
            If Double.IsFinite(settings.Length) = False OrElse settings.Length <= 0 OrElse Not Double.IsFinite(settings.Area) OrElse settings.Area <= 0 OrElse Not Double.IsFinite(settings.Inertia) OrElse settings.Inertia <= 0 OrElse Not Double.IsFinite(settings.Fiber) OrElse settings.Fiber < 0 Then
                Throw New ArgumentException(DialogText.Get("長さ・断面積・断面二次モーメントは正の値、外縁距離は0以上にしてください。"))
            End If
            If study.Dimension = 3 Then
                Dim values As Double() = {settings.InertiaY, settings.Torsion, settings.Rotation, settings.FiberZ, settings.Magnification}
                If values.Any(Function(v) Not Double.IsFinite(v)) OrElse settings.InertiaY <= 0 OrElse settings.Torsion < 0 OrElse settings.FiberZ < 0 OrElse settings.Magnification < 0 Then
                    Throw New ArgumentException(DialogText.Get("Iyは正、J・Z外縁距離・変形倍率は0以上にしてください。"))
                End If
            End If
            ' A new length keeps the start point and moves the end along the current direction.
            ' For example, start (0,0,0), end (1000,0,0) and length 1500 give end (1500,0,0);
            ' ChangeAxis then rescales the conditions.
            If e.ChangedItem.PropertyDescriptor.Name = "Length" Then
                Dim beam = study.Beam
                Dim direction As Double() = beam.End.Zip(beam.Start, Function(a, b) (a - b) / beam.Length).ToArray
                ChangeAxis(beam.Start, beam.Start.Zip(direction, Function(a, d) a + d * settings.Length).ToArray)
            ElseIf e.ChangedItem.PropertyDescriptor.Name = "Magnification" Then
                study.Beam.DisplayDeformationScale = settings.Magnification
                RefreshPreview()
            ElseIf e.ChangedItem.PropertyDescriptor.Name = "Rotation" Then
                study.Beam.RotationDegrees = settings.Rotation
                RefreshPreview()
            ElseIf e.ChangedItem.PropertyDescriptor.Name = "Torsion" Then
                study.Section.Torsion = settings.Torsion
                InvalidateResult()
            Else
                WatchSources(New IGeoObject() {})
                study.Beam.Section = Nothing
                study.Beam.ManualFiber = settings.Fiber
                study.Section.Area = settings.Area
                study.Section.Iz = settings.Inertia
                study.Section.Iy = settings.InertiaY
                study.Beam.ManualFiberZ = settings.FiberZ
                UpdateSectionInputs()
                InvalidateResult()
                StatusLabel.Text = DialogText.Get("手入力の断面値に切り替えました。外縁距離は選択した曲げ軸からの距離です。")
            End If
        Catch ex As Exception
            ' Restores the previous value through the same descriptor the grid used, then
            ' refreshes the grid so it shows that value.
            e.ChangedItem.PropertyDescriptor.SetValue(settings, e.OldValue)
            SectionGrid.Refresh()
            ShowError(ex)
        End Try
    End Sub

    Private Sub AxisChanged(sender As Object, e As EventArgs) Handles AxisCombo.SelectedIndexChanged
        If loading OrElse study.Beam Is Nothing OrElse study.Dimension = 3 Then Return
        study.Beam.MajorAxis = AxisCombo.SelectedIndex = 0
        UpdateSectionInputs()
        InvalidateResult()
    End Sub

    ''' <summary>
    ''' Moves the change handlers from the old source objects to the new ones. An empty array stops
    ''' all watching, and sourceDirty is reset because the new set has not changed yet.
    ''' </summary>
    Private Sub WatchSources(objects As IGeoObject())
        For Each obj In sources : RemoveHandler obj.DidChangeEvent, AddressOf SourceChanged : Next
        sources = objects
        sourceDirty = False
        For Each obj In sources : AddHandler obj.DidChangeEvent, AddressOf SourceChanged : Next
    End Sub

    Private Sub SourceChanged(obj As IGeoObject, change As GeoObjectChange)
        ' The flag is set straight away so that Problem rejects a solve even before the posted UI
        ' update has run.
        sourceDirty = True
        ' The UI work is posted with BeginInvoke, which needs a live window handle; without a
        ' handle only the flag is set.
        If Not IsDisposed AndAlso IsHandleCreated Then BeginInvoke(New System.Action(Sub()
                                                                                         If Not IsDisposed Then
                                                                                             InvalidateResult()
                                                                                             StatusLabel.Text = DialogText.Get("取り込んだ断面の元図形が変更されました。断面を取り込み直してください。")
                                                                                         End If
                                                                                     End Sub))
    End Sub

    ''' <summary>
    ''' Draws the imported section outline centred on the picture, with its bending axis or axes, or
    ''' a hint text when the section was typed in by hand.
    ''' </summary>
    Private Sub DrawSection(sender As Object, e As PaintEventArgs) Handles SectionPicture.Paint
        Dim section = study.Beam?.Section
        With e.Graphics
            .SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            If section Is Nothing OrElse section.Loops.Length = 0 Then
                .DrawString(DialogText.Get("断面：手入力") & vbCrLf & DialogText.Get("図面で外周と穴を選択して取り込むと、") & vbCrLf & DialogText.Get("面積・重心・断面二次モーメントを計算します。"), Font, Brushes.DimGray, New RectangleF(10, 12, Math.Max(1, SectionPicture.ClientSize.Width - 20), Math.Max(1, SectionPicture.ClientSize.Height - 24)))
                Exit Sub
            End If

            Dim points = section.Loops.SelectMany(Function(ring) ring).ToArray
            ' Scales the largest absolute coordinate to half the picture minus a 16 px margin. For
            ' example, 200 px and a largest coordinate of 50 give (200 - 32) / 100 = 1.68 px per
            ' unit. The 0.000001 floor avoids dividing by zero.
            Dim zoom = (Math.Min(SectionPicture.Width, SectionPicture.Height) - 32) / (2 * Math.Max(Math.Max(points.Select(Function(p) Math.Abs(p(0))).Max, points.Select(Function(p) Math.Abs(p(1))).Max), 0.000001))
            Dim origin As New PointF(SectionPicture.Width / 2, SectionPicture.Height / 2)
            ' Alternate fill leaves holes, drawn as inner loops, unfilled where they lie inside
            ' the outer loop.
            Using route As New Drawing2D.GraphicsPath(Drawing2D.FillMode.Alternate)
                Using outlinePen As New Pen(Color.SteelBlue)
                    For Each boundary In section.Loops
                        ' Y is negated because screen Y grows downward, while section Y grows
                        ' upward.
                        route.AddPolygon(boundary.Select(Function(p) New PointF(origin.X + p(0) * zoom, origin.Y - p(1) * zoom)).ToArray)
                    Next
                    .FillPath(Brushes.LightSteelBlue, route)
                    .DrawPath(outlinePen, route)
                End Using
            End Using

            ' The principal angle plus 90° for minor-axis bending in 2D gives the direction of the
            ' bending axis.
            Dim angle = section.Angle + If(study.Dimension = 3 OrElse study.Beam.MajorAxis, 0, Math.PI / 2)
            Dim length As Single = Math.Min(SectionPicture.Width, SectionPicture.Height) / 2 - 5
            Using axis As New Pen(Color.Red, 1.5F) With {.DashStyle = Drawing2D.DashStyle.Dash}
                .DrawLine(axis, CSng(origin.X - length * Math.Cos(angle)), CSng(origin.Y + length * Math.Sin(angle)), CSng(origin.X + length * Math.Cos(angle)), CSng(origin.Y - length * Math.Sin(angle)))
            End Using
            .FillEllipse(Brushes.Red, origin.X - 3, origin.Y - 3, 6, 6)
            If study.Dimension = 3 Then
                Using axis As New Pen(Color.Green, 1.5F) With {.DashStyle = Drawing2D.DashStyle.Dash}
                    ' In 3D a second line perpendicular to the first marks local y.
                    .DrawLine(axis, CSng(origin.X - length * Math.Sin(angle)), CSng(origin.Y - length * Math.Cos(angle)), CSng(origin.X + length * Math.Sin(angle)), CSng(origin.Y + length * Math.Cos(angle)))
                End Using
            End If
            .DrawString(If(study.Dimension = 3, DialogText.Get("赤：局所z（強軸）　緑：局所y　点：重心"), DialogText.Get("赤線：曲げ軸　赤点：重心")), Font, Brushes.DarkRed, 4, 2)
        End With
    End Sub

    Private Sub AxisImport(sender As Object, e As EventArgs) Handles AxisImportButton.Click
        Try
            CheckProject()
            Dim objects = selection()
            ' Exactly one Line must be selected. Its start and end become the beam axis endpoints.
            If objects Is Nothing OrElse objects.Count <> 1 OrElse TypeOf objects(0) IsNot Line Then Throw New ArgumentException(DialogText.Get("梁の軸にする線分を1本選択してください。"))

            Dim axisLine = DirectCast(objects(0), Line)
            ChangeAxis(Coordinates(axisLine.StartPoint), Coordinates(axisLine.EndPoint))
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Shared Function Coordinates(p As GeoPoint) As Double()
        Return {p.x, p.y, p.z}
    End Function

    ''' <summary>
    ''' Builds and validates a temporary beam first, so an invalid axis throws before the study
    ''' changes. Condition positions are scaled by the length ratio: going from 1000 to 1500 moves a
    ''' load at 400 to 600, and clamping keeps positions within the new length.
    ''' </summary>
    Private Sub ChangeAxis(a As Double(), b As Double())
        Dim beam As New BeamDefinition2D With {.Start = a, .End = b}
        beam.Validate()
        Dim ratio = beam.Length / study.Beam.Length
        For Each condition In study.Beam.Conditions
            condition.Position = Math.Clamp(condition.Position * ratio, 0, beam.Length)
            condition.End = Math.Clamp(condition.End * ratio, 0, beam.Length)
        Next
        study.Beam.Start = a
        study.Beam.End = b
        settings.Length = beam.Length
        SectionGrid.Refresh()
        FillConditions()
        InvalidateResult()
        ' The view is refitted because the beam may now lie in a different place or at a different
        ' scale.
        Preview.FitView()
        StatusLabel.Text = DialogText.Format("梁の長さ {0:G6} mm。支点・荷重の位置は長さの比率に合わせて移動しました。", beam.Length)
    End Sub

    Private Sub PickAxis(sender As Object, e As EventArgs) Handles AxisPickButton.Click
        ' Two picked CAD points become the beam start and end through ChangeAxis.
        StartCadPick(2, Sub(points)
                            ChangeAxis(Coordinates(points(0)), Coordinates(points(1)))
                        End Sub, DialogText.Get("CADで梁の始点・終点をクリックしてください。Escで取り消します。"))
    End Sub

    ''' <summary>
    ''' Hides the form while a CAD pick action runs. The first callback receives the picked points,
    ''' and the second shows and activates the form again.
    ''' </summary>
    Private Sub StartCadPick(count As Integer, callback As Action(Of GeoPoint()), message As String)
        Try
            CheckProject()
            StatusLabel.Text = message
            Dim pickAction As New AnalysisBeamPickAction(count, Sub(points)
                                                                    If Not IsDisposed Then
                                                                        Try
                                                                            ' The project is checked again because the frame may
                                                                            ' have switched projects while the form was hidden.
                                                                            ' Errors from the callback are shown rather than
                                                                            ' lost inside the pick action.
                                                                            CheckProject()
                                                                            callback(points)
                                                                        Catch ex As Exception
                                                                            ShowError(ex)
                                                                        End Try
                                                                    End If
                                                                End Sub, Sub()
                                                                             If Not IsDisposed Then
                                                                                 Show()
                                                                                 Activate()
                                                                             End If
                                                                         End Sub)
            Hide()
            frame.SetAction(pickAction)
        Catch ex As Exception
            ' If the action could not be started, the form is shown again so it does not stay
            ' hidden.
            Show()
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the conditions table from the study. loading keeps SelectRow from pushing
    ''' intermediate selections to the preview while the grid is rebound. chosen reselects a row,
    ''' and -1 leaves nothing selected.
    ''' </summary>
    Private Sub FillConditions(Optional chosen As Integer = -1)
        loading = True
        Dim table As New DataTable
        For Each header In {DialogText.Get("番号"), DialogText.Get("種類"), DialogText.Get("位置／開始 mm"), DialogText.Get("終了 mm"), DialogText.Get("荷重・モーメント")}
            table.Columns.Add(header)
        Next
        For index = 0 To study.Beam.Conditions.Count - 1
            Dim condition = study.Beam.Conditions(index)
            ' 3D text comes from BeamAnalysis3D.ConditionText. 2D text is formatted by kind, and
            ' supports get an empty detail.
            Dim detail = If(study.Dimension = 3, BeamAnalysis3D.ConditionText(condition), If(condition.Kind = "point", $"Fx={condition.X:G6}, Fy={condition.Y:G6} N", If(condition.Kind = "moment", $"{condition.Moment:G6} N·mm", If(condition.Kind = "distributed", $"{condition.StartLoad:G6} → {condition.EndLoad:G6} N/mm", ""))))
            ' The end column is filled only for distributed loads, which span Position to End.
            table.Rows.Add(index + 1, DialogText.Get(condition.Label), condition.Position.ToString("G8"), If(condition.Kind = "distributed", condition.End.ToString("G8"), ""), detail)
        Next
        ConditionsGrid.DataSource = table
        For Each column As DataGridViewColumn In ConditionsGrid.Columns
            column.SortMode = DataGridViewColumnSortMode.NotSortable
        Next
        ConditionsGrid.Columns(0).FillWeight = 30
        ConditionsGrid.Columns(4).FillWeight = 170
        ConditionsGrid.ClearSelection()
        If chosen >= 0 AndAlso chosen < table.Rows.Count Then ConditionsGrid.CurrentCell = ConditionsGrid.Rows(chosen).Cells(0)
        Preview.SelectedCondition = chosen
        loading = False
    End Sub

    Private Sub EditCondition(index As Integer)
        ' Ignored while a task is running, since the study must not change under it.
        If index < 0 OrElse index >= study.Beam.Conditions.Count OrElse cancellation IsNot Nothing Then Return

        Using conditionForm As New AnalysisBeamConditionForm
            conditionForm.SetCondition(study.Beam.Conditions(index), study.Beam.Length, study.Dimension)
            If conditionForm.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            ' The edited condition from the dialog replaces the list entry; Cancel leaves the
            ' study untouched.
            study.Beam.Conditions(index) = conditionForm.Condition
            FillConditions(index)
            InvalidateResult()
        End Using
    End Sub

    Private Sub AddCondition(a As Double, b As Double)
        ' The number of conditions is capped at 500 before the dialog opens.
        If study.Beam.Conditions.Count >= 500 Then
            ShowError(New ArgumentException(DialogText.Get("支点・荷重は合計500個までです。")))
            Exit Sub
        End If

        ' The kind comes from KindCombo through kinds. a and b are the start and end positions,
        ' and b matters only for distributed loads.
        Dim condition = New BeamCondition2D With {.Kind = kinds(KindCombo.SelectedIndex), .Position = a, .End = b}
        Using conditionForm As New AnalysisBeamConditionForm
            conditionForm.SetCondition(condition, study.Beam.Length, study.Dimension)
            If conditionForm.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            study.Beam.Conditions.Add(conditionForm.Condition)
            FillConditions(study.Beam.Conditions.Count - 1)
            InvalidateResult()
        End Using
    End Sub

    Private Sub AddNumeric(sender As Object, e As EventArgs) Handles AddButton.Click
        ' Numeric entry starts at the beam start, and a distributed load starts by spanning the
        ' whole length.
        AddCondition(0, study.Beam.Length)
    End Sub

    Private Sub AddGraph(sender As Object, e As EventArgs) Handles PickButton.Click
        ' Arms the preview for picking: two clicks for a distributed load, one otherwise. The
        ' preview then raises Placement, which reaches AddCondition.
        Preview.PickCount = If(kinds(KindCombo.SelectedIndex) = "distributed", 2, 1)
        Preview.Focus()
        Preview.Invalidate()
    End Sub

    Private Sub KindChanged(sender As Object, e As EventArgs) Handles KindCombo.SelectedIndexChanged
        ' Changing the kind cancels any armed preview pick so the click count cannot mismatch the
        ' kind.
        Preview.PickCount = 0
    End Sub

    Private Sub AddCad(sender As Object, e As EventArgs) Handles CadPickButton.Click
        Dim count = If(kinds(KindCombo.SelectedIndex) = "distributed", 2, 1)
        StartCadPick(count, Sub(points)
                                Dim length = study.Beam.Length
                                ' Projects each picked point onto the beam axis as the dot product
                                ' of (point - start) with the unit direction. For example, start
                                ' (0,0,0), end (1000,0,0) and pick (300,50,0) give 300.
                                Dim positions() As Double = points.Select(Function(p) Coordinates(p).Zip(study.Beam.Start, Function(v, a) v - a).Zip(study.Beam.End.Zip(study.Beam.Start, Function(v, a) (v - a) / length), Function(v, d) v * d).Sum).ToArray
                                ' Points more than 0.000001 mm outside the span are rejected.
                                ' Taking min and max means the two clicks of a distributed load
                                ' may come in either order.
                                If positions.Any(Function(s) s < -0.000001 OrElse s > length + 0.000001) Then Throw New ArgumentException(DialogText.Get("梁の始点と終点の間の位置を指定してください。"))
                                AddCondition(Math.Clamp(positions.Min, 0, length), Math.Clamp(positions.Max, 0, length))
                            End Sub, DialogText.Get("CADで荷重・支点の位置をクリックしてください。分布荷重は開始・終了の2点です。"))
    End Sub

    Private Sub PlaceCondition(a As Double, b As Double) Handles Preview.Placement
        AddCondition(a, b)
    End Sub

    Private Sub EditGraph(index As Integer) Handles Preview.ConditionEditRequested
        EditCondition(index)
    End Sub

    Private Sub MoveGraph(index As Integer, delta As Double) Handles Preview.ConditionMoveRequested
        ' Moves a condition along the beam by delta. The delta is clamped so the whole condition,
        ' including a distributed load's end, stays within 0 to the length. For example, a load
        ' from 200 to 500 on a 1000 beam moved by 700 lands at 500 to 1000.
        If index < 0 OrElse index >= study.Beam.Conditions.Count OrElse cancellation IsNot Nothing Then Return
        Dim condition = study.Beam.Conditions(index)
        Dim last As Double = If(condition.Kind = "distributed", condition.End, condition.Position)
        delta = Math.Clamp(delta, -condition.Position, study.Beam.Length - last)
        ' Positions are rounded to 4 decimals to keep dragged values tidy, then clamped again.
        condition.Position = Math.Clamp(Math.Round(condition.Position + delta, 4), 0, study.Beam.Length)
        If condition.Kind = "distributed" Then condition.End = Math.Clamp(Math.Round(condition.End + delta, 4), 0, study.Beam.Length)
        FillConditions(index)
        InvalidateResult()
    End Sub

    ''' <summary>
    ''' Syncs preview to grid: a condition chosen in the preview selects its row and brings the
    ''' conditions tab forward.
    ''' </summary>
    Private Sub SelectGraph(index As Integer) Handles Preview.ConditionSelected
        If index < 0 OrElse index >= ConditionsGrid.Rows.Count Then Return
        ResultTabs.SelectedTab = ConditionsPage
        ConditionsGrid.CurrentCell = ConditionsGrid.Rows(index).Cells(0)
    End Sub

    ''' <summary>
    ''' Syncs grid to preview. It is skipped during FillConditions, which sets
    ''' Preview.SelectedCondition itself.
    ''' </summary>
    Private Sub SelectRow(sender As Object, e As EventArgs) Handles ConditionsGrid.CurrentCellChanged
        If loading Then Exit Sub
        Preview.SelectedCondition = If(ConditionsGrid.CurrentRow Is Nothing, -1, ConditionsGrid.CurrentRow.Index)
        Preview.Invalidate()
    End Sub

    Private Sub EditRow(sender As Object, e As DataGridViewCellEventArgs) Handles ConditionsGrid.CellDoubleClick
        EditCondition(e.RowIndex)
    End Sub

    Private Sub EditClick(sender As Object, e As EventArgs) Handles EditButton.Click
        ' Edit and delete act on the preview's selection, which SelectRow keeps in step with the
        ' grid.
        EditCondition(Preview.SelectedCondition)
    End Sub

    Private Sub DeleteClick(sender As Object, e As EventArgs) Handles DeleteButton.Click
        DeleteCondition(Preview.SelectedCondition)
    End Sub

    Private Sub DeleteCondition(index As Integer) Handles Preview.DeleteRequested
        ' After removal the table is rebuilt with no selection, because the old index may now
        ' point at another condition.
        If index < 0 OrElse index >= study.Beam.Conditions.Count OrElse cancellation IsNot Nothing Then Exit Sub
        study.Beam.Conditions.RemoveAt(index)
        FillConditions()
        InvalidateResult()
    End Sub

    ''' <summary>
    ''' Clears the result and its table whenever inputs change, so stale output cannot be exported
    ''' or placed. It is skipped while loading.
    ''' </summary>
    Private Sub InvalidateResult()
        If loading Then Exit Sub
        result = Nothing
        ResultsGrid.DataSource = Nothing
        StatusLabel.Text = DialogText.Get("条件が変わりました。計算を実行してください。")
        RefreshPreview()
    End Sub

    Private Sub MaterialChanged(sender As Object, e As EventArgs) Handles MaterialCombo.SelectedIndexChanged
        InvalidateResult()
    End Sub

    Private Sub ChangeGraph(sender As Object, e As EventArgs) Handles ResultModeCombo.SelectedIndexChanged
        ' Stress mode (index 4) needs either an imported section or a nonzero manual fiber
        ' distance, and in 3D either c or cz. Otherwise the mode falls back to 0 with a hint.
        If ResultModeCombo.SelectedIndex = 4 AndAlso study.Beam IsNot Nothing AndAlso study.Beam.Section Is Nothing AndAlso study.Beam.ManualFiber = 0 AndAlso (study.Dimension = 2 OrElse study.Beam.ManualFiberZ = 0) Then
            ResultModeCombo.SelectedIndex = 0
            StatusLabel.Text = DialogText.Get("応力を表示するには断面を取り込むか、外縁距離 c を入力してください。")
        End If
        RefreshPreview()
    End Sub

    Private Sub RefreshPreview()
        Preview.SetData(study.Beam, result, ResultModeCombo.SelectedIndex)
        ' Export needs a result and no running task. Placing a graph also needs a result mode
        ' other than 0.
        ExportButton.Enabled = result IsNot Nothing AndAlso cancellation Is Nothing
        PlaceButton.Enabled = result IsNot Nothing AndAlso ResultModeCombo.SelectedIndex > 0 AndAlso cancellation Is Nothing
    End Sub

    ''' <summary>
    ''' Builds the problem sent to the solver, to saving and to export. It rejects changed sources
    ''' and a missing material, writes the grid values and a copy of the selected material into the
    ''' study, and returns an independent copy made by a JSON round trip, so later edits cannot
    ''' reach a running solve.
    ''' </summary>
    Private Function Problem() As MemberProblem
        CheckProject()
        If sourceDirty Then Throw New ArgumentException(DialogText.Get("断面の元図形が変更されています。断面を取り込み直してください。"))
        Dim material = TryCast(MaterialCombo.SelectedItem, AnalysisMaterial)
        If material Is Nothing Then Throw New ArgumentException(DialogText.Get("材料を選択してください。"))
        study.Material = material.Copy
        study.Beam.Validate()
        study.Section.Area = settings.Area
        study.Section.Iz = settings.Inertia
        study.Section.Length = settings.Length
        If study.Dimension = 3 Then
            study.Section.Iy = settings.InertiaY
            study.Section.Torsion = settings.Torsion
            study.Beam.RotationDegrees = settings.Rotation
            study.Beam.ManualFiberZ = settings.FiberZ
        End If
        Return JsonSerializer.Deserialize(Of MemberProblem)(JsonSerializer.Serialize(study))
    End Function

    ''' <summary>
    ''' Each row is the station position, followed by that station's displacements, then its
    ''' reactions. The header count must match: 7 columns in 2D (3 + 3 values) and 13 in 3D (6 + 6).
    ''' </summary>
    Private Sub FillResults()
        Dim table As New DataTable
        For Each header In If(study.Dimension = 3, {DialogText.Get("位置 mm"), "Ux mm", "Uy mm", "Uz mm", "Rx rad", "Ry rad", "Rz rad", DialogText.Get("反力 Fx N"), DialogText.Get("反力 Fy N"), DialogText.Get("反力 Fz N"), DialogText.Get("反力 Mx N·mm"), DialogText.Get("反力 My N·mm"), DialogText.Get("反力 Mz N·mm")}, {DialogText.Get("位置 mm"), "Ux mm", "Uy mm", DialogText.Get("回転 rad"), DialogText.Get("反力 Fx N"), DialogText.Get("反力 Fy N"), DialogText.Get("反力 Mz N·mm")})
            table.Columns.Add(header, GetType(Double))
        Next
        For index = 0 To result.BeamStations.Length - 1
            Dim station As Object() = {result.BeamStations(index)}
            table.Rows.Add(station.Concat(result.Displacements(index).Cast(Of Object)).Concat(result.Reactions(index).Cast(Of Object)).ToArray)
        Next
        ResultsGrid.DataSource = table
        For Each column As DataGridViewColumn In ResultsGrid.Columns
            column.DefaultCellStyle.Format = "G6"
        Next
    End Sub

    Private Async Sub ImportSection(sender As Object, e As EventArgs) Handles SectionImportButton.Click
        ' Only one import or solve at a time. started records whether SetBusy(True) ran, so
        ' Finally undoes busy state only in that case.
        If cancellation IsNot Nothing OrElse cadSectionPick IsNot Nothing Then Exit Sub
        Dim started As Boolean = False
        Try
            CheckProject()
            Dim objects = selection()
            ' Uses the current selection if there is one, otherwise asks the user to pick in the
            ' model view. An empty pick keeps the old section and result.
            If objects Is Nothing OrElse objects.Count = 0 Then objects = Await PickSectionObjectsAsync()
            ' The form may have been closed while the pick was awaited.
            If IsDisposed OrElse Disposing Then Exit Sub
            If objects Is Nothing OrElse objects.Count = 0 Then
                StatusLabel.Text = DialogText.Get("断面の選択を中止しました。元の断面・条件・計算結果は保持しています。")
                Exit Sub
            End If
            CheckProject()
            Dim selected = objects.Cast(Of IGeoObject).ToArray
            ' The calculation runs on clones on a thread-pool thread, so drawing objects are not
            ' read off the UI thread. The originals are watched meanwhile, and any change during
            ' the calculation rejects the result.
            Dim copies = selected.Select(Function(o) o.Clone()).ToArray
            Dim changed As Boolean = False
            started = True
            SetBusy(True)
            StatusLabel.Text = DialogText.Get("選択した断面の面積・断面二次モーメントを計算しています…")
            Dim changedHandler As ChangeDelegate = Sub() changed = True
            For Each obj In selected : AddHandler obj.DidChangeEvent, changedHandler : Next
            Dim section As BeamSectionProperties
            Try
                ' cancellation exists here because SetBusy(True) ran just above, so CancelWork or
                ' closing can stop the calculation.
                section = Await Task.Run(Function() BeamSectionCalculation.Calculate(copies, cancellation.Token), cancellation.Token)
            Finally
                For Each obj In selected : RemoveHandler obj.DidChangeEvent, changedHandler : Next
            End Try

            CheckProject()
            If changed Then Throw New InvalidOperationException(DialogText.Get("取り込み中に断面図形が変更されました。取り込み直してください。"))

            study.Beam.Section = section
            If study.Dimension = 3 Then
                ' J cannot be taken from the imported properties, so in 3D torsion is reset to 0
                ' (unset) and the user is asked to enter it.
                settings.Torsion = 0
                study.Section.Torsion = 0
            End If
            ' The originals, not the clones, are watched, so later edits in the drawing mark the
            ' section stale.
            WatchSources(selected)
            UpdateSectionInputs()
            InvalidateResult()
            StatusLabel.Text = DialogText.Format("断面を取り込みました。A={0:G6} mm²　重心=({1:G6}, {2:G6}) mm　Ix={3:G6}、Iy={4:G6}、Ixy={5:G6} mm⁴", section.Area, section.Cx, section.Cy, section.Ix, section.Iy, section.Ixy)
            If study.Dimension = 3 Then StatusLabel.Text &= vbCrLf & DialogText.Get("主軸I1を局所z、I2を局所yに配置します。ねじり定数Jは未設定です。ねじり荷重がある場合に入力してください。")
        Catch ex As OperationCanceledException
            If Not IsDisposed AndAlso Not Disposing Then StatusLabel.Text = DialogText.Get("断面の取り込みを中止しました。")
        Catch ex As Exception
            If Not IsDisposed AndAlso Not Disposing Then ShowError(ex)
        Finally
            If started AndAlso Not IsDisposed AndAlso Not Disposing Then SetBusy(False)
        End Try
    End Sub

    Private Async Function PickSectionObjectsAsync() As Task(Of GeoObjectList)
        ' RunContinuationsAsynchronously keeps the awaiting code from running inline inside the
        ' pick action's callback.
        Dim datum As New TaskCompletionSource(Of GeoObjectList)(TaskCreationOptions.RunContinuationsAsynchronously)
        cadSectionPick = New AnalysisSourcePickAction(2, Sub(objects) datum.TrySetResult(objects))
        Try
            Hide()
            Owner?.Activate()
            frame.SetAction(cadSectionPick)
            ' If the frame did not accept the action, waiting would never end, so this throws
            ' instead.
            If Not ReferenceEquals(frame.ActiveAction, cadSectionPick) Then Throw New InvalidOperationException(DialogText.Get("モデルビューで断面の外周と穴、または平面の面を選択してください。"))
            Return Await datum.Task
        Finally
            ' Finally ends the action if it is still active, for example when the await was
            ' abandoned, and clears the field. It reshows the form unless the form or its owner is
            ' gone.
            If ReferenceEquals(frame.ActiveAction, cadSectionPick) Then DirectCast(cadSectionPick, ConstructAction).OnEscape()
            cadSectionPick = Nothing
            If Not IsDisposed AndAlso Not Disposing AndAlso (Owner Is Nothing OrElse Not Owner.IsDisposed) Then
                Show()
                Activate()
            End If
        End Try
    End Function

    Private Async Sub Run(sender As Object, e As EventArgs) Handles RunButton.Click
        If cancellation IsNot Nothing Then Exit Sub
        Try
            ' The snapshot is taken before InvalidateResult, so a validation error leaves the
            ' previous result in place.
            Dim snapshot = Problem()
            InvalidateResult()
            SetBusy(True)
            StatusLabel.Text = DialogText.Get("梁を計算しています…")
            ' The timeout comes from TimeoutInput, and the token lets CancelWork or closing the
            ' form stop the worker.
            result = Await AnalysisWorkerProcess.SolveMembersAsync(snapshot, CInt(TimeoutInput.Value), cancellation.Token)
            StatusLabel.Text = result.Summary & vbCrLf & DialogText.Format("釣合い・拘束の残差 {0:G3}。力：N、長さ：mm。反力は「変位・支点反力」タブに表示します。", result.RelativeResidual)
            FillResults()
            ' After a successful solve, mode 0 (supports and loads) is switched to displacement so
            ' the result is visible.
            If ResultModeCombo.SelectedIndex = 0 Then ResultModeCombo.SelectedIndex = 1
        Catch ex As OperationCanceledException
            StatusLabel.Text = DialogText.Get("計算を中止しました。")
        Catch ex As Exception
            ShowError(ex)
        Finally
            ' Always leaves busy state and redraws, even when the solve failed or was cancelled.
            SetBusy(False)
            RefreshPreview()
        End Try
    End Sub

    ''' <summary>
    ''' Creates or disposes the shared token source and enables or disables inputs to match.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean)
        If busy Then
            cancellation = New CancellationTokenSource
        Else
            cancellation?.Dispose()
            cancellation = Nothing
        End If
        InputsLayout.Enabled = Not busy
        ConditionTools.Enabled = Not busy
        ConditionsGrid.Enabled = Not busy
        Preview.Enabled = Not busy
        RunButton.Enabled = Not busy
        SaveButton.Enabled = Not busy
        CancelWorkButton.Enabled = busy
        RefreshPreview()
        ' If closing was deferred during the task, the form closes now. ClosingForm then no longer
        ' cancels, because cancellation is Nothing.
        If Not busy AndAlso closeAfterCancel Then Close()
    End Sub

    Private Sub CancelWork(sender As Object, e As EventArgs) Handles CancelWorkButton.Click
        cancellation?.Cancel()
    End Sub

    Private Sub SaveConditions(sender As Object, e As EventArgs) Handles SaveButton.Click
        Try
            ' Stores the problem snapshot as JSON under StorageKey, which Attach reads back.
            ' Marking the project modified prompts saving the drawing.
            drawingProject.UserData(StorageKey) = JsonSerializer.Serialize(Problem())
            drawingProject.IsModified = True
            StatusLabel.Text = DialogText.Get("梁の条件と断面を図面に格納しました。図面を保存すると保持されます。")
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub Export(sender As Object, e As EventArgs) Handles ExportButton.Click
        If result Is Nothing Then Exit Sub
        Using dialog As New SaveFileDialog With {.Filter = DialogText.Get("梁計算結果 JSON|*.json"), .FileName = "梁計算結果.json"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                ' Problem runs again here, so export fails while sources are dirty. Problem and
                ' result are written together with the catalog's JSON options.
                IO.File.WriteAllText(dialog.FileName, JsonSerializer.Serialize(New With {.Problem = Problem(), .Result = result}, MaterialCatalogStore.JsonOptions))
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Using
    End Sub

    Private Sub SaveImage(sender As Object, e As EventArgs) Handles ImageButton.Click
        Using dialog As New SaveFileDialog With {.Filter = DialogText.Get("PNG画像|*.png"), .FileName = "梁計算.png"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                Using picture As Bitmap = Preview.CreateImage
                    picture.Save(dialog.FileName, Imaging.ImageFormat.Png)
                End Using
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Using
    End Sub

    Private Sub PrintImage(sender As Object, e As EventArgs) Handles PrintButton.Click
        Using picture As Bitmap = Preview.CreateImage
            Using printForm As New AnalysisPrintForm
                ' The printed title combines the form caption with the title of the current result
                ' mode.
                printForm.SetContent(picture, Text & "　" & AnalysisBeamPreviewControl.ResultTitle(ResultModeCombo.SelectedIndex, study.Dimension))
                printForm.ShowDialog(Me)
            End Using
        End Using
    End Sub

    Private Sub PlaceGraph(sender As Object, e As EventArgs) Handles PlaceButton.Click
        ' Result, mode, diagram, summary and length are captured now, so edits made while the CAD
        ' pick is pending do not change what gets placed.
        If result Is Nothing OrElse ResultModeCombo.SelectedIndex < 1 Then Exit Sub
        Dim resultMode = ResultModeCombo.SelectedIndex
        Dim diagram = result.Diagram
        Dim summary = result.Summary
        Dim length = study.Beam.Length
        StartCadPick(1, Sub(points)
                            Dim p = points(0)
                            Dim drawingPlane = frame.ActiveView.Projection.DrawingPlane
                            Dim largest = diagram.Select(Function(item) Math.Abs(AnalysisBeamPreviewControl.ResultValue(item, resultMode))).Max
                            ' Scales the largest absolute value to 15% of the beam length. For
                            ' example, length 1000 and largest 2.5 give factor 60. A zero largest
                            ' value uses 1.
                            Dim factor = If(largest = 0, 1, length * 0.15 / largest)
                            ' A 3D displacement plot is drawn in the beam's own basis, scaled by
                            ' the display deformation scale. Every other plot uses the view's
                            ' drawing plane, with the position along X and the value along Y.
                            Dim use3D As Boolean = study.Dimension = 3 AndAlso resultMode = 1
                            Dim axes As GeoVector() = If(use3D, BeamAnalysis3D.Basis(study.Beam).Select(Function(v) New GeoVector(v(0), v(1), v(2))).ToArray, {drawingPlane.DirectionX, drawingPlane.DirectionY, drawingPlane.Normal})
                            If use3D Then factor = study.Beam.DisplayDeformationScale
                            Dim objects As New GeoObjectList
                            Dim axis As Line = Line.Construct
                            axis.SetTwoPoints(p, p + length * axes(0))
                            objects.Add(axis)
                            Dim pointFunction As Func(Of BeamDiagramPoint, GeoPoint) = Function(value) If(use3D, p + (value.Position + value.AxialDisplacement * factor) * axes(0) + value.Deflection * factor * axes(1) + value.DeflectionZ * factor * axes(2), p + value.Position * drawingPlane.DirectionX + AnalysisBeamPreviewControl.ResultValue(value, resultMode) * factor * drawingPlane.DirectionY)
                            ' Each diagram segment becomes its own polyline, so separate segments
                            ' are not joined by a line.
                            For Each segment In diagram.GroupBy(Function(value) value.Segment)
                                Dim graphLine As Polyline = Polyline.Construct
                                graphLine.SetPoints(segment.Select(pointFunction).ToArray, False)
                                objects.Add(graphLine)
                            Next
                            Dim title As RalveLin.GeoObject.Text = RalveLin.GeoObject.Text.Construct
                            title.TextSize = drawingProject.DefaultTextSize
                            title.Font = drawingProject.DefaultTextFont
                            title.LineDirection = drawingPlane.DirectionX
                            title.GlyphDirection = drawingPlane.DirectionY
                            ' The title sits below the start point, offset by 20% of the beam
                            ' length along the plane's Y.
                            title.Location = p - length * 0.2 * drawingPlane.DirectionY
                            title.TextString = AnalysisBeamPreviewControl.ResultTitle(resultMode, study.Dimension) & DialogText.Format("　横：1 mm/mm　縦：{0:G6} mm/単位", factor) & vbCrLf & summary
                            If use3D Then title.TextString = DialogText.Format("3D梁の変形図　変形表示：{0:G6}倍", factor) & vbCrLf & summary
                            objects.Add(title)
                            ' Each object gets the current layer, colour and project defaults, and
                            ' all of them are added inside one undo frame so a single undo removes
                            ' the whole graph.
                            For Each obj In objects
                                obj.Layer = drawingProject.LayerList.Current
                                DirectCast(obj, IColorDef).ColorDef = drawingProject.ColorList.Current
                                drawingProject.SetDefaults(obj)
                            Next
                            Using drawingProject.Undo.UndoFrame
                                frame.ActiveView.Model.Add(objects)
                            End Using
                            frame.ActiveView.InvalidateAll()
                            StatusLabel.Text = DialogText.Get("結果グラフを図面に配置しました。縦方向の表示倍率は併記しています。")
                        End Sub, DialogText.Get("CADで結果グラフの始点をクリックしてください。"))
    End Sub

    Private Sub ShowError(ex As Exception)
        StatusLabel.Text = ex.Message
        MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    ''' <summary>
    ''' While a task runs, closing is cancelled and deferred until SetBusy(False). A pending section
    ''' pick is escaped so the waiting import can finish.
    ''' </summary>
    Private Sub ClosingForm(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If cancellation IsNot Nothing Then
            closeAfterCancel = True
            cancellation.Cancel()
            e.Cancel = True
        ElseIf cadSectionPick IsNot Nothing AndAlso ReferenceEquals(frame.ActiveAction, cadSectionPick) Then
            DirectCast(cadSectionPick, ConstructAction).OnEscape()
        End If
    End Sub

    Private Sub ClosedForm(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Detaches all source change handlers so the drawing objects no longer call into the
        ' closed form.
        WatchSources(New IGeoObject() {})
    End Sub
End Class
