/*
 * Keeps the centre, the corner and the corner count in fields, and Update rebuilds the closed
 * polyline from them. The polygon stays hidden until Update produces corners. The count is
 * remembered between uses.
 */
using System;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// A regular polygon (closed polyline) in the drawing plane from its centre, one corner and the number
    /// of corners (at least 3).
    /// </summary>
    internal class ConstrPolygon : ConstructAction
    {
        /// <summary>
        /// Static, so the corner count carries over to the next use of the action.
        /// </summary>
        private static int lastCornerCount = 6;
        private Polyline polygon;
        private GeoPoint center, corner;
        private int cornerCount;

        public override string GetID()
        {
            return "Constr.Polygon";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            polygon = Polyline.Construct();
            Frame.Project?.SetDefaults(polygon);
            cornerCount = lastCornerCount;
            center = ActiveDrawingPlane.Location;
            GeoPointInput centerInput = new GeoPointInput("Polygon.Center") { DefinesBasePoint = true };
            // The centre input does not call Update; the polygon is refreshed by the next corner
            // or count input.
            centerInput.SetGeoPointEvent += p => center = p;
            centerInput.GetGeoPointEvent += () => center;
            GeoPointInput cornerInput = new GeoPointInput("Polygon.Corner");
            cornerInput.SetGeoPointExEvent += (p, didSnap) =>
            {
                if (Precision.IsEqual(p, center)) return false;
                corner = p;
                Update();
                return true;
            };
            cornerInput.GetGeoPointEvent += () => corner;
            DoubleInput countInput = new DoubleInput("Polygon.CornerCount", cornerCount) { Optional = true };
            countInput.SetDoubleEvent += d =>
            {
                // Rounded to the nearest whole number: 2.6 gives 3 and is accepted, while 2.4
                // gives 2 and is refused.
                int n = (int)Math.Round(d);
                if (n < 3) return false;
                cornerCount = lastCornerCount = n;
                Update();
                return true;
            };
            countInput.GetDoubleEvent += () => cornerCount;
            SetInput(centerInput, cornerInput, countInput);
            ActiveObject = polygon;
            ShowActiveObject = false;
            base.OnSetAction();
        }

        private void Update()
        {
            Plane plane = ActiveDrawingPlane;
            GeoPoint2D c = plane.Project(center), q = plane.Project(corner);
            // The start angle puts the first corner exactly on the given corner point. For centre
            // (0,0), corner (10,0) and 4 corners, the corners are (10,0), (0,10), (-10,0) and
            // (0,-10).
            double radius = c | q, start = Math.Atan2(q.y - c.y, q.x - c.x);
            // A corner whose projection falls on the centre leaves the polygon as it was.
            if (radius < Precision.eps) return;
            GeoPoint[] points = new GeoPoint[cornerCount];
            for (int i = 0; i < cornerCount; i++)
            {
                double a = start + 2.0 * Math.PI * i / cornerCount;
                points[i] = plane.ToGlobal(new GeoPoint2D(c.x + radius * Math.Cos(a), c.y + radius * Math.Sin(a)));
            }
            polygon.SetPoints(points, true);
            ShowActiveObject = true;
        }
    }
}
