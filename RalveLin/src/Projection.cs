using System;
using System.Drawing;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// The parallel projection of a view: UnscaledProjection turns world coordinates into the
    /// coordinates of the projection plane (x to the right, y up, z towards the viewer), the
    /// placement (factor, dx, dy) scales and moves these into window pixels (y down).
    /// </summary>
    [Serializable]
    public partial class Projection
    {
        public enum StandardProjection
        {
            FromTop,
            FromFront,
            FromBack,
            FromLeft,
            FromRight,
            FromBottom,
            Isometric
        }

        public enum DisplayMode
        {
            Wireframe,
            HiddenLines,
            Shading,
            ShadingNoEdges,
            ShadingNoEdgesHiddenLines,
            Shaded = Shading,
            DISPLAY_WIREFRAME = Wireframe,
            DISPLAY_HIDDEN_LINES = HiddenLines,
            DISPLAY_SHADED = Shading
        }

        /// <summary>
        /// A pick area: the frustum (here: the parallel prism) behind a window rectangle.
        /// </summary>
        public class PickArea
        {
            public PickArea(Projection projection, BoundingRect area)
            {
                Projection = projection;
                Area = area;
            }

            public Projection Projection { get; }
            /// <summary>The rectangle in the unscaled projection plane.</summary>
            public BoundingRect Area { get; }
            public GeoVector Direction => Projection.Direction;
        }

        private ModOp unscaledProjection;
        private ModOp inverseProjection;
        private double placementFactor = 1.0;
        private double placementX;
        private double placementY;
        private Plane drawingPlane = Plane.XYPlane;

        public Projection(StandardProjection standardProjection)
        {
            switch (standardProjection)
            {
                case StandardProjection.FromFront: SetDirection(new GeoVector(0, 1, 0), GeoVector.ZAxis); break;
                case StandardProjection.FromBack: SetDirection(new GeoVector(0, -1, 0), GeoVector.ZAxis); break;
                case StandardProjection.FromLeft: SetDirection(new GeoVector(1, 0, 0), GeoVector.ZAxis); break;
                case StandardProjection.FromRight: SetDirection(new GeoVector(-1, 0, 0), GeoVector.ZAxis); break;
                case StandardProjection.FromBottom: SetDirection(new GeoVector(0, 0, 1), new GeoVector(0, -1, 0)); break;
                case StandardProjection.Isometric: SetDirection(new GeoVector(-1, 1, -1), GeoVector.ZAxis); break;
                default: SetDirection(new GeoVector(0, 0, -1), GeoVector.YAxis); break;
            }
            // a standard view draws in its own plane (from the front: x right, z up), as the drawing views expect of it
            drawingPlane = ProjectionPlane;
        }

        /// <summary>A projection looking along direction with up pointing upwards on the screen.</summary>
        public Projection(GeoVector direction, GeoVector up)
        {
            SetDirection(direction, up);
            // it draws in the plane of its right and its up (from the front: x right, z up), so the up it was made with reads back
            drawingPlane = new Plane(GeoPoint.Origin, ProjectionPlane.DirectionX, up);
        }

        public static Projection FromTop => new Projection(StandardProjection.FromTop);

        public DisplayMode Display { get; set; } = DisplayMode.Wireframe;
        public bool ShowFaces { get; set; } = true;
        public bool ShowSurfaceEdges { get; set; } = true;
        public bool ShowDrawingPlane { get; set; }
        /// <summary>Always false: this projection is parallel.</summary>
        public bool IsPerspective => false;
        public GeoPoint PerspectiveCenter => GeoPoint.Origin - 1e6 * Direction;

        /// <summary>The viewing direction (from the eye into the scene).</summary>
        public GeoVector Direction => -(inverseProjection * GeoVector.ZAxis).Normalized;

        public ModOp UnscaledProjection => unscaledProjection;

        /// <summary>The plane through the origin on which the projection maps (x right, y up).</summary>
        public Plane ProjectionPlane => new Plane(GeoPoint.Origin, inverseProjection * GeoVector.XAxis, inverseProjection * GeoVector.YAxis);

        /// <summary>The plane in which points are constructed from mouse positions.</summary>
        public Plane DrawingPlane
        {
            get => drawingPlane;
            set => drawingPlane = value;
        }

        /// <summary>Window pixels per world unit.</summary>
        public double WorldToDeviceFactor => placementFactor;
        /// <summary>World units per window pixel.</summary>
        public double DeviceToWorldFactor => 1.0 / placementFactor;

        public void SetDirection(GeoVector direction, GeoVector up)
        {
            GeoVector z = -direction.Normalized;
            GeoVector x = up ^ z;
            if (x.IsNullVector()) x = (Math.Abs(z.x) < 0.9 ? GeoVector.XAxis : GeoVector.YAxis) ^ z;
            x = x.Normalized;
            GeoVector y = (z ^ x).Normalized;
            SetUnscaledProjection(new ModOp(x, y, z, GeoPoint.Origin).GetInverse());
        }

        /// <summary>Sets the direction and, when zoomTotal, keeps the extent's centre where it was on the screen.</summary>
        public void SetDirection(GeoVector direction, GeoVector up, BoundingCube extent, bool zoomTotal)
        {
            GeoPoint center = extent.IsEmpty ? GeoPoint.Origin : extent.GetCenter();
            GeoPoint2D before = WorldToWindow(center);
            SetDirection(direction, up);
            if (zoomTotal)
            {
                GeoPoint2D projected = ProjectUnscaled(center);
                placementX = before.x - placementFactor * projected.x;
                placementY = before.y + placementFactor * projected.y;
            }
        }

        public void SetUnscaledProjection(ModOp projection)
        {
            unscaledProjection = projection;
            inverseProjection = projection.GetInverse();
        }

        /// <summary>Window x = factor * x + dx, window y = dy - factor * y.</summary>
        public void SetPlacement(double factor, double dx, double dy)
        {
            placementFactor = factor;
            placementX = dx;
            placementY = dy;
        }

        public void GetPlacement(out double factor, out double dx, out double dy)
        {
            factor = placementFactor;
            dx = placementX;
            dy = placementY;
        }

        public GeoPoint2D ProjectUnscaled(GeoPoint p)
        {
            GeoPoint q = unscaledProjection * p;
            return new GeoPoint2D(q.x, q.y);
        }

        public GeoPoint2D WorldToWindow(GeoPoint p)
        {
            GeoPoint2D q = ProjectUnscaled(p);
            return new GeoPoint2D(placementFactor * q.x + placementX, placementY - placementFactor * q.y);
        }

        public PointF ProjectF(GeoPoint p)
        {
            GeoPoint2D q = WorldToWindow(p);
            return new PointF((float)q.x, (float)q.y);
        }

        /// <summary>The point of the unscaled projection plane under a window point.</summary>
        public GeoPoint2D WindowToProjection(PointF p) => new GeoPoint2D((p.X - placementX) / placementFactor, (placementY - p.Y) / placementFactor);

        /// <summary>The viewing ray through a window point, from the eye (as far in front as <see cref="PerspectiveCenter"/>) into the scene.</summary>
        public Axis PointBeam(System.Drawing.Point p)
        {
            GeoPoint2D q = WindowToProjection(p);
            return new Axis(inverseProjection * new GeoPoint(q.x, q.y, 1e6), Direction);
        }

        /// <summary>The point of the drawing plane under a window point; for a drawing plane seen edge-on the point of the plane
        /// through its location facing the viewer.</summary>
        public GeoPoint DrawingPlanePoint(System.Drawing.Point p)
        {
            Axis beam = PointBeam(p);
            if (drawingPlane.Intersect(beam.Location, beam.Direction, out GeoPoint ip)) return ip;
            return new Plane(drawingPlane.Location, Direction).Intersect(beam.Location, beam.Direction);
        }

        /// <summary>The rectangle of the unscaled projection plane that the window rectangle (pixels) covers.</summary>
        public BoundingRect BoundingRectWorld2d(int left, int right, int bottom, int top)
        {
            GeoPoint2D a = WindowToProjection(new PointF(left, bottom));
            GeoPoint2D b = WindowToProjection(new PointF(right, top));
            return new BoundingRect(Math.Min(a.x, b.x), Math.Min(a.y, b.y), Math.Max(a.x, b.x), Math.Max(a.y, b.y));
        }

        /// <summary>The window rectangle (pixels) of a rectangle of the unscaled projection plane.</summary>
        public Rectangle DeviceRect(BoundingRect r)
        {
            double left = placementFactor * r.Left + placementX, right = placementFactor * r.Right + placementX;
            double top = placementY - placementFactor * r.Top, bottom = placementY - placementFactor * r.Bottom;
            return Rectangle.FromLTRB((int)Math.Floor(Math.Min(left, right)), (int)Math.Floor(Math.Min(top, bottom)), (int)Math.Ceiling(Math.Max(left, right)), (int)Math.Ceiling(Math.Max(top, bottom)));
        }

        public PickArea GetPickSpace(Rectangle rect) => new PickArea(this, BoundingRectWorld2d(rect.Left, rect.Right, rect.Bottom, rect.Top));

        public Projection Clone()
        {
            Projection clone = (Projection)MemberwiseClone();
            return clone;
        }
    }
}
