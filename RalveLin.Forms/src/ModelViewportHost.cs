/*
 * Splits the model area into one to four panes, each a gray bordered panel around its own canvas
 * and view. Pane 0 is the primary canvas showing the base model view, and the other panes show
 * clones made from that view. SetLayout removes old clones, creates new canvases and clones, sets
 * pane bounds, shows and registers each clone with the frame, then zooms all panes to the area
 * that was visible before. Frame events keep the base view in step with the primary canvas, colour
 * the active pane's border, and post a collapse to a single pane when a non-model view becomes
 * active. Shutdown unsubscribes from those events and disposes the secondary panes, and the
 * shuttingDown flag stops later work.
 */
using System.Linq;
using static RalveLin.Geometry;

namespace RalveLin.Forms;

/// <summary>
/// Model viewport host. Each pane has its own actual display View,
/// while model-side data remains shared through ModelView.
/// </summary>
[System.ComponentModel.ToolboxItem(false)]
public sealed class ModelViewportHost : System.Windows.Forms.UserControl
{
	/// <summary>
	/// Pixel gap left between panes, where the host's darker background shows through as a divider.
	/// </summary>
	private const int SplitterWidth = 4;

	private readonly CadFrame frame;
	private readonly CadCanvas primaryCanvas;
	/// <summary>
	/// Index 0 is the primary pane added by the constructor; ClearSecondaryPanes removes panes only
	/// down to index 1, so it stays first.
	/// </summary>
	private readonly System.Collections.Generic.List<ViewportPane> panes = new();

	/// <summary>
	/// Model view the clones are made from; null until a layout or primary-canvas activation sets
	/// it, and reset when the project closes.
	/// </summary>
	private ModelView? baseModelView;
	private bool shuttingDown;
	/// <summary>
	/// True while a collapse callback is queued through BeginInvoke, so repeated view changes post
	/// only one.
	/// </summary>
	private bool collapsePosted;
	private ModelViewportLayout viewportLayout = ModelViewportLayout.Single;

	/// <summary>
	/// Creates a viewport host for the main CAD canvas.
	/// </summary>
	public ModelViewportHost(CadFrame frame, CadCanvas primaryCanvas)
	{
		this.frame = frame ?? throw new System.ArgumentNullException(nameof(frame));
		this.primaryCanvas = primaryCanvas ?? throw new System.ArgumentNullException(nameof(primaryCanvas));

		this.SetStyle(
			System.Windows.Forms.ControlStyles.AllPaintingInWmPaint |
			System.Windows.Forms.ControlStyles.UserPaint |
			System.Windows.Forms.ControlStyles.OptimizedDoubleBuffer |
			System.Windows.Forms.ControlStyles.ResizeRedraw,
			true);

		this.BackColor = System.Drawing.Color.FromArgb(78, 78, 78);
		this.Dock = System.Windows.Forms.DockStyle.Fill;

		primaryCanvas.Dock = System.Windows.Forms.DockStyle.Fill;
		primaryCanvas.Margin = System.Windows.Forms.Padding.Empty;

		// The primary canvas may not hold a ModelView yet, leaving pane 0's View null until
		// OnActiveViewChanged assigns one.
		this.AddPane(primaryCanvas, ((ICanvas)primaryCanvas).GetView() as ModelView, isPrimary: true);

		frame.ActiveViewChangedEvent += this.OnActiveViewChanged;
		frame.ProjectClosedEvent += this.OnProjectClosed;
		this.UpdateActiveBorder(frame.ActiveView);
	}

	/// <summary>
	/// Current viewport layout.
	/// </summary>
	public ModelViewportLayout ViewportLayout => this.viewportLayout;

	/// <summary>
	/// Currently active viewport canvas.
	/// </summary>
	public CadCanvas ActiveCanvas
	{
		get
		{
			IView active = this.frame.ActiveView;
			// Views are matched by reference; an active view owned by no pane, such as a non-model
			// view, falls back to the primary canvas.
			var pane = this.panes.FirstOrDefault(p => ReferenceEquals(p.View, active));
			return pane?.Canvas ?? this.primaryCanvas;
		}
	}

	/// <summary>
	/// Views owned by viewport panes that represent model-side ModelView data.
	/// </summary>
	public System.Collections.Generic.IReadOnlyList<ModelView> ModelViews =>
		this.panes.Where(p => p.View != null).Select(p => p.View!).ToArray();

	/// <summary>
	/// Applies a viewport layout.
	/// </summary>
	public bool SetLayout(ModelViewportLayout layout)
	{
		if (this.shuttingDown)
		{
			return false;
		}

		// This is a no-op only when both the layout and the pane count already match.
		if (layout == this.viewportLayout && this.panes.Count == GetPaneCount(layout))
		{
			return true;
		}

		// Collapsing while a non-model view is active must not switch the frame back to the base
		// model view.
		bool wasLogicalView = layout == ModelViewportLayout.Single && this.frame.ActiveView is not ModelView;
		var sourceView = this.ResolveSourceModelView();
		// Multi-pane layouts need a model view to clone; a single layout can go ahead without one.
		if (layout != ModelViewportLayout.Single && sourceView == null)
		{
			return false;
		}

		// Captured before any pane changes so the new panes can be zoomed to the same region.
		var previousVisibleArea = GetVisibleArea(sourceView);
		if (sourceView != null && !wasLogicalView)
		{
			// Stores the source's ViewportSource as the base and makes it active if the primary
			// canvas shows something else.
			this.baseModelView = sourceView.ViewportSource;
			if (!ReferenceEquals(((ICanvas)this.primaryCanvas).GetView(), this.baseModelView))
			{
				this.frame.ActiveView = this.baseModelView;
			}
		}

		// Disposes any earlier clones and resets the layout to Single, so the new layout must be
		// assigned after this call.
		this.ClearSecondaryPanes();

		this.viewportLayout = layout;
		int requiredPaneCount = GetPaneCount(layout);
		var createdPanes = new System.Collections.Generic.List<ViewportPane>();
		if (requiredPaneCount > 1)
		{
			// Prefers the base stored above; it stays null on the non-model path, so the source is
			// resolved again.
			sourceView = this.baseModelView ?? this.ResolveSourceModelView();
			if (sourceView == null)
			{
				// With nothing to clone, the host falls back to a single pane and lays out the
				// primary alone.
				this.viewportLayout = ModelViewportLayout.Single;
				this.PerformLayout();
				return false;
			}

			// Enabled while clones exist; ClearSecondaryPanes turns it off again.
			sourceView.SetViewportPointerActivation(true);

			// Starts at 1 because pane 0 is the primary; Four, for example, creates three clones.
			for (int i = 1; i < requiredPaneCount; i++)
			{
				var clone = ModelView.CreateViewportClone(this.frame.Project, sourceView);
				var canvas = new CadCanvas
				{
					Frame = this.frame,
					Dock = System.Windows.Forms.DockStyle.Fill,
					Margin = System.Windows.Forms.Padding.Empty,
					TabStop = true,
					AllowDrop = true,
					LastRepeatableCommandId = this.primaryCanvas.LastRepeatableCommandId
				};

				// AddPane overrides the AllowDrop set above with the clone's own value.
				createdPanes.Add(this.AddPane(canvas, clone, isPrimary: false));
			}
		}

		// Bounds are set before handles are created and views shown, so each canvas already has
		// its final size when it is reframed.
		this.PerformLayout();
		foreach (var pane in this.panes)
		{
			pane.Border.PerformLayout();
		}

		foreach (var pane in createdPanes)
		{
			// The handle must exist before ShowView attaches the clone to the canvas.
			if (!pane.Canvas.IsHandleCreated)
			{
				pane.Canvas.CreateControl();
			}

			((ICanvas)pane.Canvas).ShowView(pane.View);
			// Each clone registered here is unregistered in ClearSecondaryPanes before disposal.
			this.frame.RegisterViewportView(pane.View);
		}

		this.ReframeAndRedraw(previousVisibleArea);
		this.UpdateActiveBorder(this.frame.ActiveView);
		this.Invalidate(true);
		return true;
	}

	/// <summary>
	/// Applies a 2x2 standard-view layout and fits each plane view.
	/// </summary>
	public bool ApplyStandardFourViews()
	{
		if (!this.SetLayout(ModelViewportLayout.Four))
		{
			return false;
		}

		// Guards the fixed indices 0 to 3 below instead of assuming SetLayout produced four panes.
		if (this.panes.Count != 4)
		{
			return false;
		}

		// Panes 0 to 2 look along +Y, -Z and -X (front, top and right side, as the view direction
		// commands) with their given up vectors; pane 3 looks along the normalized (-1,-1,-1) diagonal.
		SetDirectionAndFit(this.panes[0].View, GeoVector.YAxis, GeoVector.ZAxis);
		SetDirectionAndFit(this.panes[1].View, -GeoVector.ZAxis, GeoVector.YAxis);
		SetDirectionAndFit(this.panes[2].View, -GeoVector.XAxis, GeoVector.ZAxis);

		var isometricDirection = new GeoVector(-1.0, -1.0, -1.0);
		isometricDirection.Norm();
		SetDirectionAndFit(this.panes[3].View, isometricDirection, GeoVector.ZAxis);

		return true;
	}

	/// <summary>
	/// Invalidates all existing viewport Views.
	/// </summary>
	public void InvalidateAllViewports()
	{
		// Panes whose View is null are skipped.
		foreach (var pane in this.panes)
		{
			((IView?)pane.View)?.InvalidateAll();
		}
	}

	/// <summary>
	/// Releases viewport event subscriptions before closing.
	/// </summary>
	public void Shutdown()
	{
		if (this.shuttingDown)
		{
			return;
		}

		// Set first so the event handlers and ClearSecondaryPanes see it; during shutdown
		// ClearSecondaryPanes no longer changes the active view.
		this.shuttingDown = true;
		this.frame.ActiveViewChangedEvent -= this.OnActiveViewChanged;
		this.frame.ProjectClosedEvent -= this.OnProjectClosed;
		this.ClearSecondaryPanes();
	}

	/// <inheritdoc />
	protected override void Dispose(bool disposing)
	{
		if (disposing)
		{
			// Only the managed disposal path releases the subscriptions and panes.
			this.Shutdown();
		}

		base.Dispose(disposing);
	}

	/// <inheritdoc />
	protected override void OnLayout(System.Windows.Forms.LayoutEventArgs e)
	{
		base.OnLayout(e);
		// Inside this class the call binds to the private PerformLayout below, which only sets
		// pane bounds.
		this.PerformLayout();
	}

	private ViewportPane AddPane(CadCanvas canvas, ModelView? view, bool isPrimary)
	{
		if (view != null)
		{
			// The canvas takes the view's drop setting; a canvas with no view keeps its own.
			canvas.AllowDrop = view.AllowDrop;
		}

		// The two-pixel padding is the visible frame that UpdateActiveBorder recolours.
		var border = new System.Windows.Forms.Panel
		{
			Padding = new System.Windows.Forms.Padding(2),
			Margin = System.Windows.Forms.Padding.Empty,
			BackColor = System.Drawing.Color.FromArgb(96, 96, 96)
		};
		border.Controls.Add(canvas);

		this.Controls.Add(border);
		var pane = new ViewportPane
		{
			Border = border,
			Canvas = canvas,
			View = view,
			IsPrimary = isPrimary
		};
		this.panes.Add(pane);
		return pane;
	}

	private static BoundingRect GetVisibleArea(ModelView? view)
	{
		// An empty rect is returned for a missing or zero-size canvas or a degenerate area, so
		// ReframeAndRedraw falls back to ZoomTotal.
		if (view == null || ((IView)view).Canvas == null)
		{
			return BoundingRect.EmptyBoundingRect;
		}

		var clientRectangle = ((IView)view).Canvas.ClientRectangle;
		if (clientRectangle.Width <= 0 || clientRectangle.Height <= 0)
		{
			return BoundingRect.EmptyBoundingRect;
		}

		var area = view.GetVisibleBoundingRect();
		if (area.IsEmpty() || !IsFinite(area.Width) || !IsFinite(area.Height) || area.Width <= Precision.eps || area.Height <= Precision.eps)
		{
			return BoundingRect.EmptyBoundingRect;
		}

		return area;
	}

	private static bool IsFinite(double value)
	{
		return !double.IsNaN(value) && !double.IsInfinity(value);
	}

	private void ReframeAndRedraw(BoundingRect previousVisibleArea)
	{
		// The area is usable only if it is non-empty, finite and larger than Precision.eps in both
		// directions.
		bool previousAreaIsUsable = !previousVisibleArea.IsEmpty() &&
			IsFinite(previousVisibleArea.Width) &&
			IsFinite(previousVisibleArea.Height) &&
			previousVisibleArea.Width > Precision.eps &&
			previousVisibleArea.Height > Precision.eps;

		foreach (var pane in this.panes)
		{
			if (pane.View == null)
			{
				continue;
			}

			// Panes with no client area yet are skipped instead of zoomed.
			if (pane.Canvas.ClientSize.Width <= 0 || pane.Canvas.ClientSize.Height <= 0)
			{
				continue;
			}

			if (previousAreaIsUsable)
			{
				// Every pane gets the same rectangle, so the clones open on the region the source
				// showed.
				pane.View.ZoomToRect(previousVisibleArea);
			}
			else if (pane.View.Model != null)
			{
				// With no usable area, panes with a model fit it with ZoomTotal, using the same
				// 1.1 factor as SetDirectionAndFit.
				pane.View.ZoomTotal(1.1);
			}

			((IView)pane.View).InvalidateAll();
			pane.Canvas.Invalidate();
		}
	}

	private ModelView? ResolveSourceModelView()
	{
		// Resolution order: an active non-clone model view; for an active clone, the stored base
		// or the clone's source; then the primary canvas view's source; then the stored base.
		if (this.frame.ActiveView is ModelView activeModelView)
		{
			if (!activeModelView.IsViewportClone)
			{
				return activeModelView;
			}

			return this.baseModelView ?? activeModelView.ViewportSource;
		}

		if (((ICanvas)this.primaryCanvas).GetView() is ModelView headView)
		{
			return headView.ViewportSource;
		}

		return this.baseModelView;
	}

	private void ClearSecondaryPanes()
	{
		// An active clone is swapped for the base before it is disposed below; this is skipped
		// during shutdown.
		if (this.frame.ActiveView is ModelView activeClone &&
			activeClone.IsViewportClone &&
			this.baseModelView != null &&
			!this.shuttingDown)
		{
			this.frame.ActiveView = this.baseModelView;
		}

		// Iterates backwards so RemoveAt does not shift the panes still to visit, and stops before
		// the primary.
		for (int i = this.panes.Count - 1; i >= 1; i--)
		{
			var pane = this.panes[i];
			// Moves any mouse action bound to the clone over to the base view before the clone
			// goes away.
			this.frame.ActionStack.ReplaceCurrentMouseView(pane.View, this.baseModelView);
			this.frame.UnregisterViewportView(pane.View);

			// The border leaves the host and the canvas leaves the border before either is
			// disposed.
			this.Controls.Remove(pane.Border);
			pane.Border.Controls.Remove(pane.Canvas);
			pane.Canvas.Dispose();
			pane.View?.DisposeViewportClone();
			pane.Border.Dispose();
			this.panes.RemoveAt(i);
		}

		// Pointer activation on the base is needed only while clones exist.
		this.baseModelView?.SetViewportPointerActivation(false);
		this.viewportLayout = ModelViewportLayout.Single;
	}

	private void OnProjectClosed(Project project, IFrame sender)
	{
		if (this.shuttingDown)
		{
			return;
		}

		this.ClearSecondaryPanes();
		// Dropped so the next layout resolves its source from the frame again.
		this.baseModelView = null;
		this.PerformLayout();
	}

	private void OnActiveViewChanged(IView view)
	{
		if (this.shuttingDown)
		{
			return;
		}

		// Only a non-clone model view on the primary canvas becomes the base and pane 0's view.
		if (view is ModelView modelView && !modelView.IsViewportClone && ReferenceEquals(((IView)modelView).Canvas, this.primaryCanvas))
		{
			if (!ReferenceEquals(this.baseModelView, modelView))
			{
				// A replaced base loses pointer activation so that only the current base has it.
				this.baseModelView?.SetViewportPointerActivation(false);
			}

			this.panes[0].View = modelView;
			this.baseModelView = modelView;

			// The new base gets activation only while clones are shown.
			if (this.panes.Count > 1)
			{
				this.baseModelView.SetViewportPointerActivation(true);
			}
		}

		this.UpdateActiveBorder(view);

		// A non-model view cannot share the split panes, so a collapse to Single is posted once.
		if (view is not ModelView && this.panes.Count > 1 && !this.collapsePosted && this.IsHandleCreated)
		{
			this.collapsePosted = true;
			this.BeginInvoke(new System.Action(() =>
			{
				this.collapsePosted = false;
				// The callback checks again, because the active view may have returned to a model
				// view before it ran.
				if (!this.shuttingDown && this.frame.ActiveView is not ModelView)
				{
					this.SetLayout(ModelViewportLayout.Single);
				}
			}));
		}
	}

	private void UpdateActiveBorder(IView? activeView)
	{
		foreach (var pane in this.panes)
		{
			// The active pane turns blue and the others return to the gray set in AddPane.
			pane.Border.BackColor = ReferenceEquals(pane.View, activeView)
				? System.Drawing.Color.DodgerBlue
				: System.Drawing.Color.FromArgb(96, 96, 96);
		}
	}

	private static void SetDirectionAndFit(ModelView? view, GeoVector direction, GeoVector top)
	{
		// Views without a model are left unchanged.
		if (view == null || view.Model == null)
		{
			return;
		}

		view.Projection.SetDirection(direction, top, view.Model.Extent, true);
		((IView)view).InvalidateAll();
		view.ZoomTotal(1.1);
	}

	private static int GetPaneCount(ModelViewportLayout layout)
	{
		// Single and any other value fall to the default of one pane.
		switch (layout)
		{
			case ModelViewportLayout.TwoVertical:
			case ModelViewportLayout.TwoHorizontal:
				return 2;
			case ModelViewportLayout.ThreeVertical:
			case ModelViewportLayout.ThreeHorizontal:
			case ModelViewportLayout.ThreeLeft:
			case ModelViewportLayout.ThreeRight:
			case ModelViewportLayout.ThreeTop:
			case ModelViewportLayout.ThreeBottom:
				return 3;
			case ModelViewportLayout.Four:
				return 4;
			default:
				return 1;
		}
	}

	private void PerformLayout()
	{
		// Nothing is laid out while the host has no area, for example while minimized.
		if (this.panes.Count == 0 || this.ClientSize.Width <= 0 || this.ClientSize.Height <= 0)
		{
			return;
		}

		int requiredPaneCount = GetPaneCount(this.viewportLayout);
		// Returns while panes are still being added, as when Controls.Add in AddPane raises
		// OnLayout during SetLayout.
		if (this.panes.Count < requiredPaneCount)
		{
			return;
		}

		var client = this.ClientRectangle;
		int w = System.Math.Max(1, client.Width);
		int h = System.Math.Max(1, client.Height);
		int gap = SplitterWidth;

		switch (this.viewportLayout)
		{
			case ModelViewportLayout.TwoVertical:
				this.SetVerticalColumns(w, h, gap, 2);
				break;
			case ModelViewportLayout.TwoHorizontal:
				this.SetHorizontalRows(w, h, gap, 2);
				break;
			case ModelViewportLayout.ThreeVertical:
				this.SetVerticalColumns(w, h, gap, 3);
				break;
			case ModelViewportLayout.ThreeHorizontal:
				this.SetHorizontalRows(w, h, gap, 3);
				break;
			case ModelViewportLayout.ThreeLeft:
				this.LayoutLargeLeft(w, h, gap);
				break;
			case ModelViewportLayout.ThreeRight:
				this.LayoutLargeRight(w, h, gap);
				break;
			case ModelViewportLayout.ThreeTop:
				this.LayoutLargeTop(w, h, gap);
				break;
			case ModelViewportLayout.ThreeBottom:
				this.LayoutLargeBottom(w, h, gap);
				break;
			case ModelViewportLayout.Four:
				this.LayoutFour(w, h, gap);
				break;
			default:
				this.panes[0].Border.Bounds = new System.Drawing.Rectangle(0, 0, w, h);
				break;
		}
	}

	private void SetVerticalColumns(int w, int h, int gap, int count)
	{
		// With w 1000 and three columns, usable width is 992, so the right edges are 331 and 661 +
		// 4 = 665, and the last column ends at 1000: widths 331, 330 and 331 with two 4-pixel
		// gaps.
		int usableWidth = System.Math.Max(count, w - gap * (count - 1));
		int left = 0;
		for (int i = 0; i < count; i++)
		{
			int right = i == count - 1
				? w
				: (int)System.Math.Round(usableWidth * (i + 1) / (double)count) + gap * i;
			this.panes[i].Border.Bounds = new System.Drawing.Rectangle(left, 0, System.Math.Max(1, right - left), h);
			left = right + gap;
		}
	}

	private void SetHorizontalRows(int w, int h, int gap, int count)
	{
		int usableHeight = System.Math.Max(count, h - gap * (count - 1));
		int top = 0;
		for (int i = 0; i < count; i++)
		{
			int bottom = i == count - 1
				? h
				: (int)System.Math.Round(usableHeight * (i + 1) / (double)count) + gap * i;
			this.panes[i].Border.Bounds = new System.Drawing.Rectangle(0, top, w, System.Math.Max(1, bottom - top));
			top = bottom + gap;
		}
	}

	private void LayoutLargeLeft(int w, int h, int gap)
	{
		// Primary on the left: with w 1000, leftWidth is 996 * 2 / 3 = 664 and the right column
		// gets 1000 - 664 - 4 = 332.
		int leftWidth = System.Math.Max(1, (w - gap) * 2 / 3);
		int rightWidth = System.Math.Max(1, w - leftWidth - gap);
		// The bottom pane takes the remainder, so an odd height still fills exactly; h 601 gives
		// 298 and 299.
		int halfHeight = System.Math.Max(1, (h - gap) / 2);
		this.panes[0].Border.Bounds = new System.Drawing.Rectangle(0, 0, leftWidth, h);
		this.panes[1].Border.Bounds = new System.Drawing.Rectangle(leftWidth + gap, 0, rightWidth, halfHeight);
		this.panes[2].Border.Bounds = new System.Drawing.Rectangle(leftWidth + gap, halfHeight + gap, rightWidth, System.Math.Max(1, h - halfHeight - gap));
	}

	private void LayoutLargeRight(int w, int h, int gap)
	{
		// Mirror of LayoutLargeLeft: the primary takes the right two-thirds and panes 1 and 2
		// stack in the left third (332 of 1000).
		int leftWidth = System.Math.Max(1, (w - gap) / 3);
		int rightWidth = System.Math.Max(1, w - leftWidth - gap);
		int halfHeight = System.Math.Max(1, (h - gap) / 2);
		this.panes[0].Border.Bounds = new System.Drawing.Rectangle(leftWidth + gap, 0, rightWidth, h);
		this.panes[1].Border.Bounds = new System.Drawing.Rectangle(0, 0, leftWidth, halfHeight);
		this.panes[2].Border.Bounds = new System.Drawing.Rectangle(0, halfHeight + gap, leftWidth, System.Math.Max(1, h - halfHeight - gap));
	}

	private void LayoutLargeTop(int w, int h, int gap)
	{
		// The primary spans the top two-thirds, and panes 1 and 2 split the bottom row.
		int topHeight = System.Math.Max(1, (h - gap) * 2 / 3);
		int bottomHeight = System.Math.Max(1, h - topHeight - gap);
		int halfWidth = System.Math.Max(1, (w - gap) / 2);
		this.panes[0].Border.Bounds = new System.Drawing.Rectangle(0, 0, w, topHeight);
		this.panes[1].Border.Bounds = new System.Drawing.Rectangle(0, topHeight + gap, halfWidth, bottomHeight);
		this.panes[2].Border.Bounds = new System.Drawing.Rectangle(halfWidth + gap, topHeight + gap, System.Math.Max(1, w - halfWidth - gap), bottomHeight);
	}

	private void LayoutLargeBottom(int w, int h, int gap)
	{
		// The primary spans the bottom two-thirds below a top row split between panes 1 and 2.
		int topHeight = System.Math.Max(1, (h - gap) / 3);
		int bottomHeight = System.Math.Max(1, h - topHeight - gap);
		int halfWidth = System.Math.Max(1, (w - gap) / 2);
		this.panes[0].Border.Bounds = new System.Drawing.Rectangle(0, topHeight + gap, w, bottomHeight);
		this.panes[1].Border.Bounds = new System.Drawing.Rectangle(0, 0, halfWidth, topHeight);
		this.panes[2].Border.Bounds = new System.Drawing.Rectangle(halfWidth + gap, 0, System.Math.Max(1, w - halfWidth - gap), topHeight);
	}

	private void LayoutFour(int w, int h, int gap)
	{
		// Panes go top-left, top-right, bottom-left, bottom-right; the right and bottom cells take
		// the remainder, so w 1001 gives 498 and 499.
		int halfWidth = System.Math.Max(1, (w - gap) / 2);
		int halfHeight = System.Math.Max(1, (h - gap) / 2);
		this.panes[0].Border.Bounds = new System.Drawing.Rectangle(0, 0, halfWidth, halfHeight);
		this.panes[1].Border.Bounds = new System.Drawing.Rectangle(halfWidth + gap, 0, System.Math.Max(1, w - halfWidth - gap), halfHeight);
		this.panes[2].Border.Bounds = new System.Drawing.Rectangle(0, halfHeight + gap, halfWidth, System.Math.Max(1, h - halfHeight - gap));
		this.panes[3].Border.Bounds = new System.Drawing.Rectangle(halfWidth + gap, halfHeight + gap, System.Math.Max(1, w - halfWidth - gap), System.Math.Max(1, h - halfHeight - gap));
	}

	private sealed class ViewportPane
	{
		/// <summary>
		/// Border and Canvas are set in AddPane; View stays null when the primary canvas holds no
		/// ModelView.
		/// </summary>
		public System.Windows.Forms.Panel Border = null!;
		public CadCanvas Canvas = null!;
		public ModelView? View;
		public bool IsPrimary;
	}
}
