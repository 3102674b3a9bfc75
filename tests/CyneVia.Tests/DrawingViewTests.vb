Imports System.Reflection
Imports CyneVia
Imports RalveLin

''' <summary>
''' The ribbon's drawing view drop-down in a new drawing: off in the model, on once a layout view is shown, and its
''' first entry starts the base view on that sheet.
''' </summary>
Public Class DrawingViewTests

    Public Sub New()
        Dim unused = TestProfile.Folder
    End Sub

    <Fact>
    Public Sub The_drawing_view_dropdown_is_on_only_in_a_layout_view_and_starts_the_base_view()
        Dim window = UiThread.StartOnNewDrawing()
        Try
            Dim button = UiThread.Run(Function() GetType(fmMain).GetField("_btnDrawingViews", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(window))
            Assert.False(UiThread.Run(Function() CBool(button.Enabled)))
            UiThread.Run(
                Sub()
                    Dim sheet As New LayoutView(New Layout(MdGlobal.myFrame.Project) With {.Name = "Sheet", .PaperWidth = 420, .PaperHeight = 297}, MdGlobal.myFrame.Project)
                    MdGlobal.myFrame.AddView(sheet)
                    MdGlobal.myFrame.ActiveView = sheet
                End Sub)
            Assert.True(UiThread.Run(Function() CBool(button.Enabled)))

            UiThread.Run(
                Sub()
                    Dim entry = button.KryptonContextMenu.Items(0).Items(0)
                    Dim shown = DirectCast(entry.GetType().GetMethod("CreateItems", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(entry, Nothing), IEnumerable(Of ToolStripItem))
                    shown.Single().PerformClick()
                End Sub)
            Assert.Equal("ViewBase", UiThread.Run(Function() MdGlobal.myFrame.ActiveAction.GetID()))
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

End Class
