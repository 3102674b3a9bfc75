/*
 * A small owner-positioned tool window that shows a title and a progress bar scaled 0–1000,
 * optionally with a cancel button also triggered by Escape. ShowProgressBar is the entry point,
 * can be called from any thread, and marshals itself onto the UI thread. It lays out the window
 * through Init when it first shows it. The stored cancel callback determines both the layout and
 * whether cancellation is possible, and hiding clears it.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using RalveLin.UserInterface;

namespace RalveLin.Forms
{
	public class ProgressForm : Form
	{
		private readonly Button cancelButton;
		private System.Windows.Forms.ProgressBar? progressBar;
		private System.Windows.Forms.Label? label;
		private Action? cancel;

		public ProgressForm()
		{
			progressBar = new System.Windows.Forms.ProgressBar();
			Controls.Add(progressBar);
			progressBar.Minimum = 0;
			// The bar counts tenths of a percent, so 45.6% becomes 456.
			progressBar.Maximum = 1000;

			label = new System.Windows.Forms.Label();
			Controls.Add(label);

			cancelButton = new Button
			{
				Text = DialogText.Get("中止 (Esc)"),
				Visible = false
			};
			cancelButton.Click += (object? sender, EventArgs args) =>
			{
				CancelOperation();
			};
			Controls.Add(cancelButton);
		}

		/// <summary>
		/// The callback must be stored before ShowProgressBar so Init sizes the window for the
		/// button; Init runs again here to relayout a window that was already visible.
		/// </summary>
		public void ShowCancellableProgress(string title, Action callback)
		{
			cancel = callback;
			cancelButton.Enabled = true;
			ShowProgressBar(true, 0.0, title);
			Init(title);
		}

		private void CancelOperation()
		{
			// Disabling the button first makes repeated clicks or Escape presses invoke the
			// callback only once.
			cancelButton.Enabled = false;
			cancel?.Invoke();
		}

		protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
		{
			if (keyData == Keys.Escape && cancel != null && cancelButton.Enabled)
			{
				CancelOperation();
				return true;
			}
			return base.ProcessCmdKey(ref msg, keyData);
		}

		/// <summary>
		/// Requires Owner to be set, since the owner's bounds set the width to a third and the
		/// vertical placement at the middle.
		/// </summary>
		public void Init(string? title)
		{
			ControlBox = false;
			MaximizeBox = false;
			MinimizeBox = false;
			ShowInTaskbar = false;
			FormBorderStyle = FormBorderStyle.FixedToolWindow;

			Rectangle parentRectScreen =
				RectangleToScreen(Owner!.Bounds);
			int width = parentRectScreen.Width / 3;
			// Five font heights without a cancel button, eight with one to make room for the
			// button below the bar.
			int height = (cancel == null ? 5 : 8) * FontHeight;
			Rectangle rectScreen = new(
				parentRectScreen.Left + width,
				parentRectScreen.Top + parentRectScreen.Height / 2,
				width,
				height);
			DesktopBounds = RectangleToClient(rectScreen);

			Rectangle rectClient = ClientRectangle;

			// Without cancellation the label fills the top two thirds and the bar is centred in
			// the bottom third.
			int top = 2 * rectClient.Height / 3;
			progressBar!.Location = new System.Drawing.Point(
				FontHeight,
				top + (rectClient.Height - top - FontHeight) / 2);
			progressBar.Width = rectClient.Width - 2 * FontHeight;
			progressBar.Height = FontHeight;

			cancelButton.Visible = cancel != null;
			// With cancellation the label shrinks to three font heights, the bar sits right below
			// it, and a 120-pixel button is centred two font heights lower.
			if (cancel != null)
			{
				top = 3 * FontHeight;
				progressBar.Top = top;
				cancelButton.SetBounds(
					rectClient.Width / 2 - 60,
					top + 2 * FontHeight,
					120,
					2 * FontHeight);
			}
			label!.Location = new System.Drawing.Point(0, 0);
			label.Width = rectClient.Width;
			label.Height = top;
			label.Text = title;
			label.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			label.AutoEllipsis = true;
		}

		public void ShowProgressBar(
			bool show,
			double percent,
			string? title)
		{
			if (InvokeRequired)
			{
				BeginInvoke(() => ShowProgressBar(show, percent, title));
				return;
			}

			if (!show)
			{
				// Hiding drops the callback, so a later show without cancellation lays out without
				// the button.
				cancel = null;
				cancelButton.Visible = false;
			}

			if (Owner == null)
			{
				return;
			}

			if (show && !Visible)
			{
				Init(title);
				Show();
			}
			else if (!show && Visible)
			{
				Hide();
			}

			if (show)
			{
				if (title != null)
				{
					if (InvokeRequired)
					{
						BeginInvoke(() =>
						{
							label!.Text = title;
							Update();
						});
					}
					else
					{
						label!.Text = title;
						Update();
					}
				}

				// Values are clamped, so 150.0 gives 1000 and −3.0 gives 0, and the bar is only
				// repainted when the value changes.
				int newValue = Math.Max(0, Math.Min(1000,
					(int)(percent * 10.0)));
				if (newValue != progressBar!.Value)
				{
					if (InvokeRequired)
					{
						BeginInvoke(() =>
						{
							progressBar.Value = newValue;
							Update();
						});
					}
					else
					{
						progressBar.Value = newValue;
						Update();
					}
				}
			}
		}
	}
}
