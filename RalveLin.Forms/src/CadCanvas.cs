using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using RalveLin.UserInterface;

namespace RalveLin.Forms
{
	/// <summary>
	/// The drawing control: shows one view, which paints itself through <see cref="PaintTo3D"/> (the
	/// renderer stand-in, a back buffer shown on paint), and hands mouse and keys to the view and the
	/// frame's active action. Commands started here are remembered so that Enter or Space repeats the last one.
	/// </summary>
	public class CadCanvas : UserControl, ICanvas
	{
		private static readonly Dictionary<string, Cursor> cursors = new Dictionary<string, Cursor>(StringComparer.OrdinalIgnoreCase)
		{
			{ "Arrow", Cursors.Arrow }, { "Cross", Cursors.Cross }, { "Hand", Cursors.Hand }, { "WaitCursor", Cursors.WaitCursor },
			{ "SizeAll", Cursors.SizeAll }, { "IBeam", Cursors.IBeam }, { "No", Cursors.No }, { "SizeNS", Cursors.SizeNS }, { "SizeWE", Cursors.SizeWE },
		};

		private readonly PaintToOpenGL paintTo3D = new PaintToOpenGL();
		private IView view;
		private string cursorName = "Arrow";
		private Rectangle rubberBand;
		private bool rubberBandCrossing;

		public CadCanvas()
		{
			SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.Selectable, true);
			BackColor = Color.White;
		}

		/// <summary>The frame whose actions get the mouse and keys of this canvas.</summary>
		public IFrame Frame { get; set; }

		/// <summary>The last command started with <see cref="ExecuteRepeatableCommand"/>.</summary>
		public string LastRepeatableCommandId { get; set; }

		/// <summary>Starts a command through the frame and remembers it for repetition.</summary>
		public bool ExecuteRepeatableCommand(string menuId)
		{
			if (Frame == null || string.IsNullOrEmpty(menuId)) return false;
			LastRepeatableCommandId = menuId;
			return Frame.OnCommand(menuId);
		}

		/// <summary>The canvas has no scroll bars; the view is panned and zoomed by its actions, so a repaint is all that follows.</summary>
		public void UpdateScrollBar1() => Invalidate();

		public void UpdateScrollBar2() => Invalidate();

		public IPaintTo3D PaintTo3D => paintTo3D;

		string ICanvas.Cursor
		{
			get { return cursorName; }
			set
			{
				cursorName = value ?? "Arrow";
				Cursor = cursors.TryGetValue(cursorName, out Cursor c) ? c : Cursors.Arrow;
			}
		}

		public void ShowView(IView toShow)
		{
			if (ReferenceEquals(view, toShow)) return;
			if (view != null && ReferenceEquals(view.Canvas, this)) view.Disconnect(this);
			view = toShow;
			view?.Connect(this);
			Invalidate();
		}

		public IView GetView() => view;

		public void SetRubberBand(Rectangle rectangle, bool crossing)
		{
			rubberBand = rectangle;
			rubberBandCrossing = crossing;
			Invalidate();
		}

		public void ClearRubberBand()
		{
			rubberBand = Rectangle.Empty;
			Invalidate();
		}

		public void ShowContextMenu(MenuWithHandler[] contextMenu, Point viewPosition, Action<int> collapsed = null)
		{
			if (contextMenu == null || contextMenu.Length == 0) return;
			ContextMenuWithHandler menu = new ContextMenuWithHandler(contextMenu);
			if (collapsed != null) menu.Closed += (s, e) => collapsed(menu.ChosenIndex);
			menu.Show(this, viewPosition);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			if (view == null)
			{
				e.Graphics.Clear(BackColor);
				return;
			}
			paintTo3D.Resize(ClientSize.Width, ClientSize.Height);
			paintTo3D.Projection = view.Projection;
			paintTo3D.Clear(view is ModelView modelView ? modelView.BackgroundColor : BackColor);
			view.OnPaint(e);
			paintTo3D.FinishPaint();
			e.Graphics.DrawImageUnscaled(paintTo3D.Bitmap, 0, 0);
			if (!rubberBand.IsEmpty)
			{
				using (Pen pen = new Pen(PaintTo3D_Contrast(), 1f))
				{
					if (rubberBandCrossing) pen.DashStyle = DashStyle.Dash;
					Rectangle r = rubberBand;
					if (r.Width < 0) { r.X += r.Width; r.Width = -r.Width; }
					if (r.Height < 0) { r.Y += r.Height; r.Height = -r.Height; }
					e.Graphics.DrawRectangle(pen, r);
				}
			}
		}

		private Color PaintTo3D_Contrast() => RalveLin.PaintTo3D.GetContrastAvoidColor(paintTo3D.Background);

		private static Substitutes.MouseEventArgs Convert(MouseEventArgs e) => new Substitutes.MouseEventArgs((Substitutes.MouseButtons)(int)e.Button, e.Clicks, e.X, e.Y, e.Delta);

		protected override void OnMouseDown(MouseEventArgs e)
		{
			base.OnMouseDown(e);
			if (!Focused) Focus();
			if (Frame != null && view != null && !ReferenceEquals(Frame.ActiveView, view)) Frame.ActiveView = view;
			view?.OnMouseDown(Convert(e));
		}

		protected override void OnMouseMove(MouseEventArgs e)
		{
			base.OnMouseMove(e);
			view?.OnMouseMove(Convert(e));
		}

		protected override void OnMouseUp(MouseEventArgs e)
		{
			base.OnMouseUp(e);
			view?.OnMouseUp(Convert(e));
		}

		protected override void OnMouseWheel(MouseEventArgs e)
		{
			base.OnMouseWheel(e);
			view?.OnMouseWheel(Convert(e));
		}

		protected override void OnMouseLeave(EventArgs e)
		{
			base.OnMouseLeave(e);
			view?.OnMouseLeave(e);
		}

		protected override void OnSizeChanged(EventArgs e)
		{
			Rectangle old = new Rectangle(Point.Empty, paintTo3D.Bitmap?.Size ?? Size.Empty);
			base.OnSizeChanged(e);
			view?.OnSizeChanged(old);
		}

		protected override bool IsInputKey(Keys keyData)
		{
			switch (keyData & Keys.KeyCode)
			{
				case Keys.Enter: case Keys.Escape: case Keys.Tab: case Keys.Left: case Keys.Right: case Keys.Up: case Keys.Down: return true;
			}
			return base.IsInputKey(keyData);
		}

		/// <summary>Keys go to the frame (the active action); Enter or Space with only the select action running repeats the last command.</summary>
		protected override void OnKeyDown(KeyEventArgs e)
		{
			base.OnKeyDown(e);
			if (Frame == null || e.Handled) return;
			Substitutes.KeyEventArgs args = new Substitutes.KeyEventArgs((Substitutes.Keys)(int)e.KeyData);
			if (Frame.PreProcessKeyDown(args)) { e.Handled = true; return; }
			if ((e.KeyCode == Keys.Enter || e.KeyCode == Keys.Space) && e.Modifiers == Keys.None && Frame.ActiveAction is Actions.SelectObjectsAction && !string.IsNullOrEmpty(LastRepeatableCommandId))
			{
				e.Handled = ExecuteRepeatableCommand(LastRepeatableCommandId);
			}
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (view != null && ReferenceEquals(view.Canvas, this)) view.Disconnect(this);
				view = null;
				paintTo3D.Dispose();
			}
			base.Dispose(disposing);
		}
	}
}
