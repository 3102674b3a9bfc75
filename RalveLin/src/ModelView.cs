using System;
using System.Drawing;
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// The view of a model through a projection, with its own set of visible layers. A viewport
    /// clone shows the same model in another pane with its own projection.
    /// </summary>
    public partial class ModelView : ViewBase, Actions.IActionInputView
    {
        public delegate void LayerVisibilityChangedDelegate(ModelView sender, Layer layer, bool visible);

        /// <summary>Raised when a layer is shown or hidden in any model view.</summary>
        public static event LayerVisibilityChangedDelegate LayerVisibilityChangedEvent;

        private readonly ProjectedModel projectedModel;

        public ModelView(Project project, ProjectedModel projectedModel) : base(projectedModel.Model, projectedModel.Projection)
        {
            Project = project;
            this.projectedModel = projectedModel;
        }

        public Project Project { get; }
        public override ProjectedModel ProjectedModel => projectedModel;
        public override Projection Projection
        {
            get { return projectedModel.Projection; }
            set { projectedModel.Projection = value; }
        }
        public bool AllowDrag { get; set; }
        public bool AllowDrop { get; set; }
        public Color BackgroundColor { get; set; } = Color.White;
        private ModelView viewportSource;
        /// <summary>The view this one is a viewport clone of; a view that is no clone is its own source.</summary>
        public ModelView ViewportSource => viewportSource ?? this;
        public bool IsViewportClone => viewportSource != null;

        public override bool IsLayerVisible(Layer l)
        {
            return projectedModel.IsLayerVisible(l);
        }

        public void SetLayerVisibility(Layer l, bool visible)
        {
            Project?.Undo.AddUndoStep(new ReversibleChange(this, nameof(SetLayerVisibility), l, IsLayerVisible(l)));
            if (visible) projectedModel.AddVisibleLayer(l);
            else projectedModel.RemoveVisibleLayer(l);
            LayerVisibilityChangedEvent?.Invoke(this, l, visible);
            InvalidateAll();
        }

        public Layer[] GetVisibleLayers()
        {
            return projectedModel.GetVisibleLayers();
        }

        /// <summary>A view of the same model and layers with a copy of the projection, for a second viewport pane.</summary>
        public static ModelView CreateViewportClone(Project project, ModelView source)
        {
            ProjectedModel pm = new ProjectedModel(source.Model, source.Projection.Clone());
            foreach (Layer l in source.GetVisibleLayers()) pm.AddVisibleLayer(l);
            return new ModelView(project, pm) { viewportSource = source, Name = source.Name };
        }

        /// <summary>A viewport clone reacts to the mouse only while its pane is active.</summary>
        public bool ViewportPointerActive { get; private set; } = true;

        public void SetViewportPointerActivation(bool active)
        {
            ViewportPointerActive = active;
        }

        /// <summary>Detaches a viewport clone from its source.</summary>
        public void DisposeViewportClone()
        {
            if (Canvas != null) Disconnect(Canvas);
            viewportSource = null;
        }

        /// <summary>The area of the projection plane visible in the canvas.</summary>
        public BoundingRect GetVisibleBoundingRect()
        {
            Rectangle r = DisplayRectangle;
            if (r.Width <= 0 || r.Height <= 0) return BoundingRect.EmptyBoundingRect;
            return Projection.BoundingRectWorld2d(r.Left, r.Right, r.Bottom, r.Top);
        }

        /// <summary>Zooms so that <paramref name="visibleRect"/> (projection plane) fills the canvas.</summary>
        public void ZoomToRect(BoundingRect visibleRect)
        {
            ZoomToRect(visibleRect, 1.0);
        }

        /// <summary>Repaints everything, also the cached display lists.</summary>
        public void ForceInvalidateAll()
        {
            InvalidateAll();
        }

        /// <summary>The extent of the visible model in the projection plane (for print previews).</summary>
        public BoundingRect GetModelPreviewExtent()
        {
            return ProjectedExtent(Model?.Extent ?? BoundingCube.EmptyBoundingCube);
        }

        /// <summary>A projection that fits the model into <paramref name="bounds"/> (pixels) for a preview or print.</summary>
        /// <remarks>The model extent is centred in <paramref name="bounds"/>; a positive <paramref name="placementFactor"/> is the
        /// scale (pixels per world unit), otherwise the extent is fitted with |<paramref name="margin"/>| as enlargement. The offsets
        /// (pixels) move the result. Null when the model is empty.</remarks>
        public Projection CreatePreviewProjection(Rectangle bounds, double margin, double placementFactor, double placementOffsetX, double placementOffsetY, bool showDrawingPlane)
        {
            BoundingRect extent = GetModelPreviewExtent();
            if (extent.IsEmpty() || bounds.Width <= 0 || bounds.Height <= 0) return null;
            Projection res = Projection.Clone();
            double width = Math.Max(extent.Width, Precision.eps), height = Math.Max(extent.Height, Precision.eps);
            double f = placementFactor > 0.0 && double.IsFinite(placementFactor) ? placementFactor
                : Math.Min(bounds.Width / width, bounds.Height / height) / Math.Max(Math.Abs(margin), Precision.eps);
            double cx = (extent.Left + extent.Right) / 2.0, cy = (extent.Bottom + extent.Top) / 2.0;
            res.SetPlacement(f, bounds.Left + bounds.Width / 2.0 - f * cx + placementOffsetX, bounds.Top + bounds.Height / 2.0 + f * cy + placementOffsetY);
            res.ShowDrawingPlane = showDrawingPlane;
            return res;
        }
    }
}
