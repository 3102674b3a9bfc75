/*
 * Builds one shared preview circle from points entered one after the other. Each point input
 * stores its point for a trial in the points and given arrays and asks Update to rebuild the
 * Ellipse for the mode; a point that gives no circle is put back and refused. Update builds a
 * diameter circle from two points or a three-point circle (with the first two points as diameter
 * while the third is missing). For two points and a radius, it uses a centre that TryCenter places
 * on the side of the mouse.
 */
using System;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Circles in the drawing plane through points: the diameter's two end points, three points on
    /// the circle, or two points and a radius (the centre on the side of the mouse). Points that give
    /// no circle (coincident, collinear, radius too small) are refused.
    /// </summary>
    internal class ConstrCircle : ConstructAction
    {
        /// <summary>
        /// Chosen at construction; it fixes the number of point inputs and the branch that Update
        /// takes.
        /// </summary>
        internal enum CircleMode
        {
            TwoPoints,
            ThreePoints,
            TwoPointsRadius
        }

        private readonly CircleMode mode;
        private readonly GeoPoint[] points = new GeoPoint[3];
        private readonly bool[] given = new bool[3];
        /// <summary>
        /// Three inputs for ThreePoints, two otherwise.
        /// </summary>
        private GeoPointInput[] pointInputs;
        private Ellipse circle;
        private double radius;

        public ConstrCircle(CircleMode mode)
        {
            this.mode = mode;
        }

        public override string GetID()
        {
            switch (mode)
            {
                case CircleMode.TwoPoints: return "Constr.Circle.2Points";
                case CircleMode.ThreePoints: return "Constr.Circle.3Points";
                default: return "Constr.Circle.TwoPointsRadius";
            }
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            circle = Ellipse.Construct();
            Frame.Project?.SetDefaults(circle);
            int count = mode == CircleMode.ThreePoints ? 3 : 2;
            pointInputs = new GeoPointInput[count];
            for (int i = 0; i < count; i++)
            {
                // Each closure needs its own copy of the index, because the loop variable is
                // shared by all iterations.
                int index = i;
                given[i] = false;
                pointInputs[i] = new GeoPointInput("Circle.Point" + (i + 1)) { DefinesBasePoint = i == 0 };
                pointInputs[i].SetGeoPointExEvent += (p, didSnap) => SetPoint(index, p);
                pointInputs[i].GetGeoPointEvent += () => points[index];
            }
            if (mode == CircleMode.TwoPointsRadius)
            {
                // The default radius is a tenth of the visible world size, or 10 when that size is
                // unknown.
                radius = WorldViewSize > 0.0 ? WorldViewSize / 10.0 : 10.0;
                LengthInput radiusInput = new LengthInput("Circle.Radius");
                // A radius that gives no centre for the current points and mouse side is undone
                // and refused.
                radiusInput.SetLengthEvent += r =>
                {
                    double old = radius;
                    radius = r;
                    if (Update(CurrentMousePosition)) return true;
                    radius = old;
                    return false;
                };
                radiusInput.GetLengthEvent += () => radius;
                // The mouse's distance from the midpoint of the two points, never below half their
                // distance, so the proposed radius always fits.
                radiusInput.CalculateLengthEvent += p => Math.Max(p | new GeoPoint(points[0], points[1]), (points[0] | points[1]) / 2.0);
                SetInput(pointInputs[0], pointInputs[1], radiusInput);
            }
            else
            {
                SetInput(pointInputs);
            }
            ActiveObject = circle;
            ShowActiveObject = false;
            base.OnSetAction();
        }

        private bool SetPoint(int index, GeoPoint p)
        {
            // A point equal to an earlier one is refused.
            for (int i = 0; i < index; i++) if (Precision.IsEqual(points[i], p)) return false;
            GeoPoint old = points[index];
            bool wasGiven = given[index];
            points[index] = p;
            given[index] = true;
            // The first point is taken alone; a later one must give a circle, and in
            // TwoPointsRadius the new point itself decides the side of the centre.
            if (index == 0 || Update(p)) return true;
            // a point that makes no circle is not taken; while the mouse moves only the preview hides
            points[index] = old;
            given[index] = wasGiven;
            ShowActiveObject = false;
            return false;
        }

        /// <summary>Makes the circle from the given points; false if they make none.</summary>
        private bool Update(GeoPoint mouse)
        {
            Plane plane = ActiveDrawingPlane;
            bool ok;
            switch (mode)
            {
                case CircleMode.TwoPoints:
                    // The two points are the ends of a diameter: the centre is at their midpoint
                    // and the radius is half their distance.
                    ok = given[1];
                    if (ok) circle.SetCirclePlaneCenterRadius(plane, new GeoPoint(points[0], points[1]), (points[0] | points[1]) / 2.0);
                    break;
                case CircleMode.ThreePoints:
                    // With only two of the three points, the preview is the circle that has them
                    // as diameter; once the third point is there, SetCircle3Points decides.
                    ok = given[2] ? circle.SetCircle3Points(points[0], points[1], points[2], plane) : given[1];
                    if (!given[2] && ok) circle.SetCirclePlaneCenterRadius(plane, new GeoPoint(points[0], points[1]), (points[0] | points[1]) / 2.0);
                    break;
                default:
                    // SetCenter always returns true, so this chain fails only when a point is
                    // missing or TryCenter finds no centre.
                    ok = given[1] && TryCenter(plane, mouse, out GeoPoint center) && SetCenter(plane, center);
                    break;
            }
            ShowActiveObject = ok;
            return ok;
        }

        private bool SetCenter(Plane plane, GeoPoint center)
        {
            circle.SetCirclePlaneCenterRadius(plane, center, radius);
            return true;
        }

        /// <summary>The centre at <see cref="radius"/> from both points, on the side of <paramref name="mouse"/>.</summary>
        private bool TryCenter(Plane plane, GeoPoint mouse, out GeoPoint center)
        {
            // Origin is returned only together with false.
            center = GeoPoint.Origin;
            GeoPoint2D a = plane.Project(points[0]), b = plane.Project(points[1]), m = plane.Project(mouse);
            double half = (a | b) / 2.0;
            // There is no centre when the points coincide or the radius is shorter than half their
            // distance.
            if (radius < half - Precision.eps || half < Precision.eps) return false;
            GeoPoint2D mid = new GeoPoint2D((a.x + b.x) / 2.0, (a.y + b.y) / 2.0);
            // The normal to the left of a->b, made unit length on the next line.
            GeoVector2D normal = new GeoVector2D(a.y - b.y, b.x - a.x);
            normal = (1.0 / normal.Length) * normal;
            // The distance of the centre from the midpoint: a (0,0), b (6,0) and radius 5 give 4.
            double h = Math.Sqrt(Math.Max(0.0, radius * radius - half * half));
            // The centre goes to the mouse's side of the chord: with the mouse at (3,2) it is
            // (3,4), and at (3,-2) it is (3,-4).
            if ((m - mid) * normal < 0.0) h = -h;
            center = plane.ToGlobal(mid + h * normal);
            return true;
        }
    }
}
