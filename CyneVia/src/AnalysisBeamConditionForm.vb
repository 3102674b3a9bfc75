' Shows a dialog that edits a copy of one beam condition in a property grid, listing only the
' fields that fit its kind and whether the analysis is 2D or 3D. When OK is clicked, the copy is
' validated inside a temporary beam before the dialog closes. SetCondition must run before the
' form is shown, because Apply uses the length, dimension and Condition it stores.
Imports System.Text.Json
Imports RalveLin.Analysis
Imports RalveLin.UserInterface

Public Class AnalysisBeamConditionForm
    Public Property Condition As BeamCondition2D
    Private length As Double
    Private dimension As Integer = 2

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub SetCondition(value As BeamCondition2D, beamLength As Double, Optional analysisDimension As Integer = 2)
        ' Round-tripping through JSON gives a separate instance, so grid edits never reach the
        ' caller's object until it reads Condition after OK.
        Condition = JsonSerializer.Deserialize(Of BeamCondition2D)(JsonSerializer.Serialize(value))
        length = beamLength
        dimension = analysisDimension
        Text = DialogText.Get(value.Label)
        ' Position is always listed, and the kind adds more fields: a 3D point shows Position, X,
        ' Y and Z, while a 2D support shows only Position.
        Dim filter As New List(Of String) From {"Position"}
        Select Case value.Kind
            Case "point"
                filter.AddRange({"X", "Y"})
            Case "moment"
                filter.Add("Moment")
            Case "distributed"
                filter.AddRange({"End", "StartLoad", "EndLoad"})
        End Select
        If dimension = 3 Then
            Select Case value.Kind
                Case "point"
                    filter.Add("Z")
                Case "moment"
                    filter.AddRange({"MomentX", "MomentY"})
                Case "distributed"
                    filter.Add("LoadAxis")
                Case "support"
                    filter.AddRange({"FixX", "FixY", "FixZ", "FixRX", "FixRY", "FixRZ"})
            End Select
        End If

        ValuesGrid.SelectedObject = New AnalysisPropertyView(Condition, filter)
        NotesLabel.Text = DialogText.Format("位置は梁始点からの距離（0～{0:G6} mm）。", length) + vbCrLf +
                          DialogText.Get("Y荷重：上向き＋／下向き－。モーメント：反時計回り＋。") + vbCrLf +
                          DialogText.Get("等分布は両端同値、三角形は片側0、台形は両端別値。")
        If dimension = 3 Then
            ' In 3D this replaces the 2D notes entirely.
            NotesLabel.Text = DialogText.Format("位置：梁始点からの距離（0～{0:G6} mm）。", length) + vbCrLf +
                              DialogText.Get("荷重・拘束は梁図の局所XYZ。モーメントは右ねじ方向＋。") + vbCrLf +
                              DialogText.Get("分布は両端同値で等分布、片側0で三角形、別値で台形。")
        End If
    End Sub

    Private Sub Apply(sender As Object, e As EventArgs) Handles OkActionButton.Click
        ' Moving focus from the grid to the button commits any cell still being edited before
        ' validation reads Condition.
        ValuesGrid.Focus()
        OkActionButton.Focus()
        Try
            ' The condition is checked against the same length and dimension that the notes
            ' describe, with the beam ending at (length, 0, 0).
            Dim beam As New BeamDefinition2D With {
                .Dimension = dimension,
                .[End] = {length, 0, 0},
                .Conditions = New List(Of BeamCondition2D) From {Condition}
            }
            beam.Validate()
            DialogResult = DialogResult.OK
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
