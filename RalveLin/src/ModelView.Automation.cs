using System;
using System.Drawing;
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin
{
    public partial class ModelView
    {
        /// <summary>
        /// Paints the model of this view (its visible layers, seen as this view sees it) with <paramref name="paintTo3D"/>
        /// into <paramref name="rectangle"/>: fitted with the <paramref name="margin"/> (1.1: 10 % border) or, when
        /// <paramref name="placementFactor"/> is positive, with that many pixels per unit, moved by the offsets (pixels),
        /// on <paramref name="background"/>. With <paramref name="showDrawingPlane"/> and a positive
        /// <paramref name="drawingPlaneSize"/> the axes of the drawing plane are painted that long.
        /// <paramref name="precision"/> is the display precision of curved objects (world units). The caller finishes
        /// the painting (FinishPaint).
        /// </summary>
        public void PaintModelPreview(IPaintTo3D paintTo3D, Rectangle rectangle, double margin, double placementFactor, Color background,
            double offsetX, double offsetY, bool showDrawingPlane, double drawingPlaneSize, double precision)
        {
            Projection projection = Projection.Clone();
            BoundingRect extent = BoundingRect.EmptyBoundingRect;
            BoundingCube cube = Model?.Extent ?? BoundingCube.EmptyBoundingCube;
            if (!cube.IsEmpty) foreach (GeoPoint p in cube.Points) extent.MinMax(projection.ProjectUnscaled(p));
            if (extent.IsEmpty()) extent = new BoundingRect(-1, -1, 1, 1);
            double w = Math.Max(extent.Width, Precision.eps), h = Math.Max(extent.Height, Precision.eps);
            double f = placementFactor > 0 ? placementFactor : Math.Min(rectangle.Width / w, rectangle.Height / h) / Math.Max(Math.Abs(margin), Precision.eps);
            double cx = (extent.Left + extent.Right) / 2.0, cy = (extent.Bottom + extent.Top) / 2.0;
            projection.SetPlacement(f, rectangle.Left + rectangle.Width / 2.0 - f * cx + offsetX, rectangle.Top + rectangle.Height / 2.0 + f * cy + offsetY);
            paintTo3D.SetProjection(projection);
            paintTo3D.Clear(background);
            if (Model != null)
            {
                if (precision > 0) foreach (IGeoObject go in Model) go.PrepareDisplayList(precision);
                bool live = SectionPlaneManager.TryGetLivePlane(Model, out Plane section);
                if (live) paintTo3D.SetClipPlane(section);
                foreach (IGeoObject go in Model)
                {
                    if (go.IsVisible && (go.Layer == null || IsLayerVisible(go.Layer))) go.PaintTo3D(paintTo3D);
                }
                if (live && section.Normal * projection.Direction < 0.0) foreach (Face cap in SectionPlaneIntersection.CreateLiveCaps(Model, section)) cap.PaintTo3D(paintTo3D);
                paintTo3D.SetClipPlane(null);
            }
            if (showDrawingPlane && drawingPlaneSize > 0)
            {
                Plane plane = projection.DrawingPlane;
                paintTo3D.SetColor(Color.Red);
                paintTo3D.Polyline(plane.Location, plane.Location + drawingPlaneSize * plane.DirectionX.Normalized);
                paintTo3D.SetColor(Color.Green);
                paintTo3D.Polyline(plane.Location, plane.Location + drawingPlaneSize * plane.DirectionY.Normalized);
            }
        }
    }
}
