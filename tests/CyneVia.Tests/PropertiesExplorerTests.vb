Imports System.Reflection
Imports CyneVia
Imports RalveLin
Imports RalveLin.UserInterface

''' <summary>
''' The main window's properties explorer: the auto save interval changed on its "Global" page re-arms the auto save
''' timer, and the auto save folder's entry offers the browse command of the main window.
''' </summary>
Public Class PropertiesExplorerTests

    Public Sub New()
        Dim unused = TestProfile.Folder
    End Sub

    <Fact>
    Public Sub The_interval_changed_on_the_Global_page_re_arms_the_auto_save_timer()
        Try
            Dim window = UiThread.StartOnNewDrawing()
            Dim result = UiThread.Run(
                Function()
                    Dim page = DirectCast(window.PropertiesExplorer1.GetPropertyPage("Global"), RalveLin.Forms.PropertyPage)
                    Dim entries = page.Controls.OfType(Of TreeView)().Single().Nodes.Cast(Of TreeNode)().Select(Function(n) DirectCast(n.Tag, IPropertyEntry)).ToList()
                    entries.Single(Function(e) e.ResourceId = "AutoSave.IntervalMinutes").EndEdit(False, True, "2")
                    Dim interval = DirectCast(GetType(fmMain).GetField("autoSaveTimer", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(window), Timer).Interval
                    Dim menu = entries.Single(Function(e) e.ResourceId = "AutoSave.Folder").ContextMenu.Single()
                    Settings.GlobalSettings.SetValue("AutoSave.IntervalMinutes", 10)
                    Return (interval, menu.ID, menu.Target)
                End Function)
            Assert.Equal(2 * 60 * 1000, result.Item1)
            Assert.Equal("MenuId.Setting.AutoSave.Folder.Browse", result.Item2)
            Assert.Same(window, result.Item3)
        Finally
            UiThread.CloseAll()
        End Try
    End Sub

End Class
