/*
 * Builds a closed four-point polyline in the active drawing plane from a first and a second
 * diagonal corner. The first point input stores its corner in a field that the second input reads.
 * The preview stays hidden until SetCorners accepts a second corner with both width and height.
 */
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// A rectangle (closed polyline) in the drawing plane from two diagonal corners. A second corner
    /// that gives no width or no height is refused.
    /// </summary>
    internal class ConstrRect2Points : ConstructAction
    {
        private Polyline rectangle;
        private GeoPoint first;
        private GeoPointInput secondInput;

        public override string GetID()
        {
            return "Constr.Rect.2DiagonalPoints";
        }

        public override void OnSetAction()
        {
            TitleId = "Constr.Rect.2DiagonalPoints";
            // The first corner defaults to the drawing plane's origin until a point is set.
            first = ActiveDrawingPlane.Location;
            rectangle = Polyline.Construct();
            Frame.Project?.SetDefaults(rectangle);
            GeoPointInput firstInput = new GeoPointInput("Rect.StartPoint") { DefinesBasePoint = true };
            firstInput.SetGeoPointEvent += p =>
            {
                first = p;
                // A new first corner hides the preview unless the second corner is already fixed;
                // it shows again once SetCorners succeeds.
                if (!secondInput.Fixed) ShowActiveObject = false;
            };
            firstInput.GetGeoPointEvent += () => first;
            secondInput = new GeoPointInput("Rect.EndPoint");
            // SetCorners' result decides whether the second point is taken, so a degenerate corner
            // is refused.
            secondInput.SetGeoPointExEvent += (p, didSnap) => SetCorners(first, p);
            SetInput(firstInput, secondInput);
            ActiveObject = rectangle;
            ShowActiveObject = false;
            base.OnSetAction();
        }

        private bool SetCorners(GeoPoint a, GeoPoint b)
        {
            Plane plane = ActiveDrawingPlane;
            GeoPoint2D p = plane.Project(a), q = plane.Project(b);
            // Width and height are measured in plane coordinates: p=(0,0) and q=(5,0) give zero
            // height and are refused.
            if (System.Math.Abs(q.x - p.x) < Precision.eps || System.Math.Abs(q.y - p.y) < Precision.eps) return false;
            // The corners run p, (q.x,p.y), q, (p.x,q.y), and the polyline is closed. For example,
            // p=(0,0) and q=(4,3) give (0,0),(4,0),(4,3),(0,3).
            rectangle.SetPoints(new[] { plane.ToGlobal(p), plane.ToGlobal(new GeoPoint2D(q.x, p.y)), plane.ToGlobal(q), plane.ToGlobal(new GeoPoint2D(p.x, q.y)) }, true);
            ShowActiveObject = true;
            return true;
        }
    }
}
