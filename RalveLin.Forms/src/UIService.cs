using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using RalveLin.UserInterface;

namespace RalveLin.Forms
{
	/// <summary>
	/// What the kernel asks of the user interface, answered with Windows Forms: message boxes, file
	/// dialogs, the progress window (or the owner's status bar when the frame has a
	/// <see cref="CadFrame.ProgressAction"/>), the parts list and block attribute dialogs, bitmap
	/// painters, keys and the mouse.
	/// </summary>
	public class UIService : IUIService
	{
		private readonly CadFrame frame;
		private readonly Dictionary<string, string> lastDirectories = new Dictionary<string, string>();
		private ProgressForm progressForm;

		public UIService(CadFrame frame)
		{
			this.frame = frame;
		}

		private IWin32Window Owner => frame.OwnerWindow;

		public Substitutes.DialogResult ShowMessageBox(string text, string caption, Substitutes.MessageBoxButtons buttons)
		{
			return (Substitutes.DialogResult)(int)MessageBox.Show(Owner, text, caption, (MessageBoxButtons)(int)buttons);
		}

		public Substitutes.DialogResult ShowSaveFileDlg(string id, string title, string filter, ref int filterIndex, ref string fileName)
		{
			using (SaveFileDialog dialog = new SaveFileDialog { Title = title, Filter = filter, FilterIndex = filterIndex, FileName = fileName ?? string.Empty })
			{
				if (id != null && lastDirectories.TryGetValue(id, out string dir)) dialog.InitialDirectory = dir;
				DialogResult result = dialog.ShowDialog(Owner);
				if (result == DialogResult.OK)
				{
					filterIndex = dialog.FilterIndex;
					fileName = dialog.FileName;
					if (id != null) lastDirectories[id] = Path.GetDirectoryName(fileName);
				}
				return (Substitutes.DialogResult)(int)result;
			}
		}

		public Substitutes.DialogResult ShowOpenFileDlg(string id, string title, string filter, ref int filterIndex, out string fileName)
		{
			fileName = null;
			using (OpenFileDialog dialog = new OpenFileDialog { Title = title, Filter = filter, FilterIndex = filterIndex })
			{
				if (id != null && lastDirectories.TryGetValue(id, out string dir)) dialog.InitialDirectory = dir;
				DialogResult result = dialog.ShowDialog(Owner);
				if (result == DialogResult.OK)
				{
					filterIndex = dialog.FilterIndex;
					fileName = dialog.FileName;
					if (id != null) lastDirectories[id] = Path.GetDirectoryName(fileName);
				}
				return (Substitutes.DialogResult)(int)result;
			}
		}

		private ProgressForm Progress
		{
			get
			{
				if (progressForm == null || progressForm.IsDisposed) progressForm = new ProgressForm { Owner = (Owner as Control)?.FindForm() };
				return progressForm;
			}
		}

		public void ShowProgressBar(bool show, double percent, string title)
		{
			if (frame.ProgressAction != null)
			{
				frame.ProgressAction(show, percent, title);
				// The box that ShowCancellableProgress opened follows (and closes) with the status bar.
				if (progressForm != null && progressForm.Visible) progressForm.ShowProgressBar(show, percent, title);
			}
			else if (show || progressForm != null) Progress.ShowProgressBar(show, percent, title);
		}

		public void ShowCancellableProgress(string title, Action cancel)
		{
			Progress.ShowCancellableProgress(title, cancel);
		}

		public bool ShowPartsListDialog(PartsListDialogData data)
		{
			return PartsListDialog.ShowDialog(Owner, data);
		}

		public bool ShowBlockAttributeValuesDialog(string blockName, IList<BlockAttributePromptValue> values)
		{
			return BlockAttributeValuesDialog.ShowDialog(Owner, blockName, values);
		}

		public bool ShowGeometricToleranceDialog(RalveLin.GeoObject.GeometricToleranceData data)
		{
			return GeometricToleranceDialog.ShowDialog(Owner, data);
		}

		public bool ShowSurfaceFinishDialog(RalveLin.GeoObject.SurfaceFinishData data)
		{
			return SurfaceFinishDialog.ShowDialog(Owner, data);
		}

		/// <summary>The check's result with its three answers: connect the gaps, remove the overlaps, close.</summary>
		public ClosedContourDialogChoice ShowClosedContourDialog(string text, string caption)
		{
			using (Form dialog = new Form { Text = caption, FormBorderStyle = FormBorderStyle.FixedDialog, MinimizeBox = false, MaximizeBox = false, ShowInTaskbar = false, StartPosition = FormStartPosition.CenterParent })
			{
				Label message = new Label { Text = text, AutoSize = true, Location = new Point(12, 12) };
				Button close = new Button { Text = DialogText.Get("閉じる"), DialogResult = DialogResult.Cancel, AutoSize = true };
				FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 36 };
				buttons.Controls.Add(close);
				buttons.Controls.Add(new Button { Text = DialogText.Get("重なりを除く"), DialogResult = DialogResult.No, AutoSize = true });
				buttons.Controls.Add(new Button { Text = DialogText.Get("切れ目をつなぐ"), DialogResult = DialogResult.Yes, AutoSize = true });
				dialog.Controls.Add(message);
				dialog.Controls.Add(buttons);
				dialog.CancelButton = close;
				dialog.ClientSize = new Size(Math.Max(message.PreferredWidth + 24, 360), message.PreferredHeight + 24 + buttons.Height);
				DialogResult answer = dialog.ShowDialog(Owner);
				return answer == DialogResult.Yes ? ClosedContourDialogChoice.ConnectGaps : answer == DialogResult.No ? ClosedContourDialogChoice.RemoveOverlaps : ClosedContourDialogChoice.Close;
			}
		}

		/// <summary>The editor lies over the text's box on the view's canvas (at least as big as its bar, moved inside the
		/// canvas), its text at the size the view shows; OK or ✕ closes it.</summary>
		public void ShowMTextEditor(IView view, RalveLin.GeoObject.MText mText, Action<string> commit, Action cancel)
		{
			if (!(view?.Canvas is Control canvas)) return;
			PointF[] corners = Array.ConvertAll(mText.GetRectangleCorners(), view.Projection.ProjectF);
			RectangleF box = RectangleF.FromLTRB(corners.Min(p => p.X), corners.Min(p => p.Y), corners.Max(p => p.X), corners.Max(p => p.Y));
			MTextEditorOverlay overlay = new MTextEditorOverlay(mText, (float)(mText.TextSize * view.Projection.WorldToDeviceFactor * 72.0 / 96.0));
			void Close()
			{
				canvas.Controls.Remove(overlay);
				overlay.Dispose();
				canvas.Focus();
			}
			overlay.CommitRequested += (s, e) => { string raw = overlay.BuildRawContent(); Close(); commit(raw); };
			overlay.CancelRequested += (s, e) => { Close(); cancel?.Invoke(); };
			canvas.Controls.Add(overlay);
			// placed once on the canvas: Mono lays the bar out when the size is set then; moved left or up to lie wholly
			// inside the canvas, so that its whole bar can be reached
			Size size = new Size(Math.Max((int)box.Width, 560), Math.Max((int)box.Height, 160));
			overlay.Bounds = new Rectangle(Math.Max(0, Math.Min((int)box.X, canvas.ClientSize.Width - size.Width)), Math.Max(0, Math.Min((int)box.Y, canvas.ClientSize.Height - size.Height)), size.Width, size.Height);
			overlay.FocusEditor();
		}

		public IPaintTo3D CreatePaintInterface(Bitmap paintToBitmap, double precision)
		{
			return new PaintToOpenGL(paintToBitmap, precision);
		}

		public Substitutes.Keys ModifierKeys => (Substitutes.Keys)(int)Control.ModifierKeys;

		public Point CurrentMousePosition => Control.MousePosition;

		public event EventHandler ApplicationIdle
		{
			add { Application.Idle += value; }
			remove { Application.Idle -= value; }
		}
	}
}
