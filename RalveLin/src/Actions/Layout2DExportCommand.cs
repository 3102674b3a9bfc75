/*
 * Exports a layout view as a flat 2D drawing file. The frame's save dialog supplies a name and a
 * filter, and the format derived from them must be one of four accepted codes and pass the
 * project's permission check. Layout2DExportOperations.CreateProject then builds the drawing, and
 * ExportDrawingOperations.Write stores it. Any failure while building or writing is shown in one
 * message box, and the progress bar is hidden on every path out of the export.
 */
using System;
using System.IO;
using System.Drawing;
using RalveLin.GeoObject;
using RalveLin.UserInterface;
using Path = System.IO.Path;

namespace RalveLin.Actions
{
    internal static class Layout2DExportCommand
    {
        /// <summary>
        /// Starting filter of the next dialog; it is updated only once a choice passes the format
        /// and permission checks.
        /// </summary>
        private static int lastFilterIndex = 1;
        /// <summary>
        /// Set for the duration of an export, so a call arriving meanwhile returns at the guard
        /// without doing anything.
        /// </summary>
        private static bool exportInProgress;

        internal static void Execute(LayoutView layoutView, IFrame frame)
        {
            if (layoutView == null || frame?.UIService == null || exportInProgress) return;
            string filter = StringTable.GetString("File.RalveLin.Filter") + "|"
                          + StringTable.GetString("File.Dwg.Filter") + "|"
                          + StringTable.GetString("File.Dxf.Filter") + "|"
                          + StringTable.GetString("File.Jww.Filter");
            string fileName = GetDefaultName(layoutView.Layout);
            int filterIndex = lastFilterIndex;
            if (frame.UIService.ShowSaveFileDlg("MenuId.LayoutView.Export2D", StringTable.GetString("MenuId.LayoutView.Export2D"), filter, ref filterIndex, ref fileName) != Substitutes.DialogResult.OK)
                return;
            string format = ExportDrawingOperations.GetFormat(fileName, filterIndex);
            if (format != "jdc" && format != "dwg" && format != "dxf" && format != "jww")
            {
                frame.UIService.ShowMessageBox(StringTable.GetFormattedString("ExportDrawing.Error.Unsupported", Path.GetExtension(fileName)), StringTable.GetString("MenuId.LayoutView.Export2D"), Substitutes.MessageBoxButtons.OK);
                return;
            }
            if (!Project.CheckExportFormatPermission(format)) return;
            lastFilterIndex = filterIndex;
            fileName = ExportDrawingOperations.EnsureExtension(fileName, format);
            try
            {
                exportInProgress = true;
                frame.UIService.ShowProgressBar(true, 1.0, StringTable.GetString("Layout.Export2D.Progress"));
                Project project = Layout2DExportOperations.CreateProject(layoutView, out Layout2DExportStatistics statistics);
                // An empty result is turned into an exception so it reaches the same message as a
                // write error; a null model compares unequal to zero and goes on to Write.
                if (project.GetActiveModel()?.Count == 0)
                    throw new InvalidOperationException(StringTable.GetString("Layout.Export2D.Error.Empty"));
                if (!ExportDrawingOperations.Write(project, fileName, format, null, default(Color?)))
                    throw new InvalidOperationException(StringTable.GetString("ExportDrawing.Error.ExportReturnedFalse"));
            }
            catch (Exception ex)
            {
                frame.UIService.ShowMessageBox(StringTable.GetFormattedString("ExportDrawing.Error.WriteFailed", ex.Message), StringTable.GetString("MenuId.LayoutView.Export2D"), Substitutes.MessageBoxButtons.OK);
            }
            finally
            {
                exportInProgress = false;
                frame.UIService.ShowProgressBar(false, 0.0, null);
            }
        }

        private static string GetDefaultName(Layout layout)
        {
            // Blank or null names become "Layout" and invalid file name characters become
            // underscores, so " Plan/A " yields "Plan_A_2D".
            string name = string.IsNullOrWhiteSpace(layout?.Name) ? "Layout" : layout.Name.Trim();
            foreach (char invalid in Path.GetInvalidFileNameChars()) name = name.Replace(invalid, '_');
            return name + "_2D";
        }
    }
}
