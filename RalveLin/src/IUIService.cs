using System;
using System.Collections.Generic;
using System.Drawing;
using RalveLin.Substitutes;

namespace RalveLin
{
    /// <summary>
    /// What the kernel needs from the user interface (dialogs, progress, keys); the forms library
    /// implements it and the frame hands it out as <see cref="IFrame.UIService"/>.
    /// </summary>
    public interface IUIService
    {
        Substitutes.DialogResult ShowMessageBox(string text, string caption, Substitutes.MessageBoxButtons buttons);
        Substitutes.DialogResult ShowSaveFileDlg(string id, string title, string filter, ref int filterIndex, ref string fileName);
        Substitutes.DialogResult ShowOpenFileDlg(string id, string title, string filter, ref int filterIndex, out string fileName);
        void ShowProgressBar(bool show, double percent, string title);
        void ShowCancellableProgress(string title, Action cancel);
        bool ShowPartsListDialog(PartsListDialogData data);
        bool ShowBlockAttributeValuesDialog(string blockName, IList<BlockAttributePromptValue> values);
        bool ShowGeometricToleranceDialog(GeoObject.GeometricToleranceData data);
        bool ShowSurfaceFinishDialog(GeoObject.SurfaceFinishData data);
        /// <summary>Shows the result of the closed contour check and asks what is to be done about it.</summary>
        ClosedContourDialogChoice ShowClosedContourDialog(string text, string caption);
        /// <summary>Opens the multiline text editor over the text's box in the view: its OK hands the raw content to
        /// <paramref name="commit"/>, its ✕ or Escape calls <paramref name="cancel"/>.</summary>
        void ShowMTextEditor(IView view, GeoObject.MText mText, Action<string> commit, Action cancel);
        IPaintTo3D CreatePaintInterface(Bitmap paintToBitmap, double precision);
        Substitutes.Keys ModifierKeys { get; }
        System.Drawing.Point CurrentMousePosition { get; }
        event EventHandler ApplicationIdle;
    }
}
