' Shows a dialog where each solid of an analysis mesh gets a material and each face contact
' between solids can be kept bonded or released, with a 3D preview that highlights the selected
' row. Configure fills both grids and the preview, and the Materials and ExcludedGroups properties
' read the user's choices back. The preparing flag stops highlight updates while the grids are
' being filled. ApplyButton validates the chosen materials before closing with OK.
Imports System.Text.Json
Imports RalveLin
Imports RalveLin.Analysis

Public Class AnalysisAssemblyForm
    Private contactData() As AnalysisContact = {}
    Private names() As String = {}
    ''' <summary>
    ''' While True, UpdateHighlight returns at once. This stops selection events fired by Rows.Clear
    ''' and Rows.Add from reaching the preview before the source is set.
    ''' </summary>
    Private preparing As Boolean = True

    Public Sub New()
        InitializeComponent()
        Toolbar.Bind(Preview, True)
        Preview.SourceTitle = UserInterface.DialogText.Get("ソリッドと接合面の確認")
        Preview.SourceHint =
            UserInterface.DialogText.Get("左の一覧でソリッドまたは接合面を選択します。") & vbCrLf &
            UserInterface.DialogText.Get("ホイール：拡大・縮小　中央ドラッグ：移動　右ドラッグ：回転")
        preparing = False
    End Sub

    Public Sub Configure(
        source As AnalysisMesh,
        bodyNames() As String,
        assignments() As AnalysisMaterial,
        materials As IEnumerable(Of AnalysisMaterial),
        contacts() As AnalysisContact,
        canChangeContacts As Boolean)
        preparing = True
        names = bodyNames
        contactData = contacts
        MaterialsGrid.Rows.Clear()
        ContactsGrid.Rows.Clear()
        ' Merges the library and current materials and drops duplicates by comparing their JSON,
        ' keeping the first. Each Id is its position in the array, so a combo value can index
        ' materialOptions directly. For example, library {A, B} plus assignments {B, C} gives A=0,
        ' B=1, C=2.
        materialOptions = materials.Concat(assignments).GroupBy(Function(m) JsonSerializer.Serialize(m)).Select(Function(group) group.First()).Select(Function(m, i) New MaterialOption With {.Id = i, .Name = m.DisplayName, .Material = m}).ToArray
        DirectCast(MaterialsGrid.Columns("Material"),
                   DataGridViewComboBoxColumn).DataSource = materialOptions
        For i = 0 To names.Length - 1
            Dim material = assignments(i)
            Dim serialized = JsonSerializer.Serialize(material)
            ' Each assigned material is also in materialOptions, so First finds its JSON match.
            MaterialsGrid.Rows.Add(
                names(i),
                materialOptions.First(Function(optionItem) JsonSerializer.Serialize(optionItem.Material) = serialized).Id)
        Next
        For Each contact In contacts
            ContactsGrid.Rows.Add(contact.Enabled,
                                  $"{names(contact.Body1 - 1)} ↔ {names(contact.Body2 - 1)}",
                                  $"{contact.Area:G6}")
        Next
        ContactsGrid.Columns("Bonded").ReadOnly = Not canChangeContacts
        If contacts.Length = 0 Then
            InfoLabel.Text =
                UserInterface.DialogText.Get("面で接する接合箇所はありません。") & vbCrLf &
                UserInterface.DialogText.Get("材料は各ソリッドに個別に設定します。") & vbCrLf &
                UserInterface.DialogText.Get("離れた部品・稜線や点だけで接する部品は独立です。") & vbCrLf &
                UserInterface.DialogText.Get("解析には独立した各部品の境界条件が必要です。")
        End If
        If Not canChangeContacts AndAlso contacts.Length > 0 Then
            InfoLabel.Text &= vbCrLf &
                UserInterface.DialogText.Get("接合変更には元のソリッドを取り込み直してください。")
        End If
        Preview.SetSource(source)
        ' Cleared before UpdateHighlight so the first selection is drawn.
        preparing = False
        UpdateHighlight()
    End Sub

    Public ReadOnly Property Materials() As AnalysisMaterial()
        Get
            ' Returns copies, so changes to the returned materials leave the shared options
            ' unchanged.
            Return MaterialsGrid.Rows.Cast(Of DataGridViewRow).Select(
                Function(row) materialOptions(CInt(row.Cells("Material").Value)).Material.Copy).ToArray
        End Get
    End Property

    Public ReadOnly Property ExcludedGroups() As Integer()
        Get
            ' Contact rows were added in contactData order, so row i matches contactData(i). The
            ' group of each unchecked contact is returned.
            Return Enumerable.Range(0, contactData.Length).Where(
                Function(i) Not CBool(ContactsGrid.Rows(i).Cells("Bonded").Value)).Select(
                Function(i) contactData(i).Group).ToArray
        End Get
    End Property

    Private Sub UpdateHighlight() Handles Tabs.SelectedIndexChanged, MaterialsGrid.SelectionChanged, ContactsGrid.SelectionChanged
        If preparing Then Return
        If Tabs.SelectedTab Is ContactsPage AndAlso ContactsGrid.CurrentRow IsNot Nothing Then
            Dim contact = contactData(ContactsGrid.CurrentRow.Index)
            Preview.ShowAssemblySelection({contact.Body1, contact.Body2}, contact.Outline)
        ElseIf MaterialsGrid.CurrentRow IsNot Nothing Then
            Preview.ShowAssemblySelection({MaterialsGrid.CurrentRow.Index + 1}, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Commits a checkbox click at once, so the Bonded value is current without first leaving the
    ''' cell.
    ''' </summary>
    Private Sub CommitCheck(sender As Object, e As EventArgs) Handles ContactsGrid.CurrentCellDirtyStateChanged
        If ContactsGrid.IsCurrentCellDirty Then
            ContactsGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    Private Sub ApplyButton_Click(sender As Object, e As EventArgs) Handles ApplyButton.Click
        If MaterialsGrid.EndEdit AndAlso ContactsGrid.EndEdit Then
            Try
                ' Validation runs on copies. The first exception is shown, and the dialog stays
                ' open.
                For Each material In Materials
                    material.Validate()
                Next
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End Try
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    Private materialOptions() As MaterialOption = {}

    Private Class MaterialOption
        Public Property Id As Integer
        Public Property Name As String
        Public Property Material As AnalysisMaterial
    End Class
End Class
