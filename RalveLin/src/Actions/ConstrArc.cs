/*
 * Builds one shared preview arc from inputs that can come in any order. Each point, radius or
 * angle setter stores its value for a trial, calls Update to rebuild the Ellipse for the chosen
 * mode, and keeps the value only if an arc results; the first point, the angles and the
 * centre-radius radius are always kept. The points and given arrays hold what has been entered so
 * far, by input position, and Update reads them together with radius and the angles. The arc stays
 * hidden until Update succeeds, so OnSetAction must run before any input arrives.
 */
using System;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Circular arcs in the drawing plane, counterclockwise seen from the plane's normal: from the centre,
    /// a start point and an end point; from the centre, radius, start and end angle; from start and end point
    /// and a radius (the centre on the side of the mouse); or through three points. Input that gives no arc
    /// (coincident or collinear points, a radius too small) is refused.
    /// </summary>
    internal class ConstrArc : ConstructAction
    {
        /// <summary>
        /// Chosen at construction; it decides which inputs OnSetAction creates and which branch of
        /// Update builds the arc.
        /// </summary>
        internal enum ArcMode
        {
            CenterStartEnd,
            CenterRadius,
            TwoPointsRadius,
            ThreePoints
        }

        private readonly ArcMode mode;
        /// <summary>
        /// Entered points by input position: centre, start and end for CenterStartEnd; start and
        /// end for TwoPointsRadius; start, middle and end for ThreePoints; only the centre for
        /// CenterRadius.
        /// </summary>
        private readonly GeoPoint[] points = new GeoPoint[3];
        /// <summary>
        /// Whether the point at the same index has been entered; without it the point holds an old
        /// or default value that Update must not use.
        /// </summary>
        private readonly bool[] given = new bool[3];
        private Ellipse arc;
        /// <summary>
        /// Used by CenterRadius (all three) and by TwoPointsRadius (radius only); reset in
        /// OnSetAction.
        /// </summary>
        private double radius, startAngle, endAngle;

        public ConstrArc(ArcMode mode)
        {
            this.mode = mode;
        }

        public override string GetID()
        {
            switch (mode)
            {
                case ArcMode.CenterStartEnd: return "Constr.Arc.CenterStartEnd";
                case ArcMode.CenterRadius: return "Constr.Arc.CenterRadius";
                case ArcMode.TwoPointsRadius: return "Constr.Arc.2PointsRadius";
                default: return "Constr.Arc.3Points";
            }
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            arc = Ellipse.Construct();
            Frame.Project?.SetDefaults(arc);
            // The default radius is a tenth of the visible world size, or 10 when that size is
            // unknown, so a preview appears before a radius is typed; the default angles give a
            // quarter arc.
            radius = WorldViewSize > 0.0 ? WorldViewSize / 10.0 : 10.0;
            startAngle = 0.0;
            endAngle = Math.PI / 2.0;
            for (int i = 0; i < 3; i++) given[i] = false;
            switch (mode)
            {
                case ArcMode.CenterStartEnd:
                    SetInput(PointInput(0, "Arc.Center"), PointInput(1, "Arc.StartPoint"), PointInput(2, "Arc.EndPoint"));
                    break;
                case ArcMode.CenterRadius:
                    LengthInput radiusInput = new LengthInput("Arc.Radius");
                    // Radii at or below Precision.eps are refused; any other is kept through
                    // Apply, which returns true even when no centre is set yet.
                    radiusInput.SetLengthEvent += r => r > Precision.eps && Apply(() => radius = r);
                    radiusInput.GetLengthEvent += () => radius;
                    // Moving the mouse proposes its distance from the centre as the radius.
                    radiusInput.CalculateLengthEvent += p => points[0] | p;
                    SetInput(PointInput(0, "Arc.Center"), radiusInput, AngleInputOf("Arc.StartAngle", false), AngleInputOf("Arc.EndAngle", true));
                    break;
                case ArcMode.TwoPointsRadius:
                    LengthInput twoPointRadius = new LengthInput("Arc.Radius");
                    // A radius that makes no arc with the given points, such as one shorter than
                    // half their distance, is undone and refused.
                    twoPointRadius.SetLengthEvent += r =>
                    {
                        double old = radius;
                        radius = r;
                        if (Update()) return true;
                        radius = old;
                        return false;
                    };
                    twoPointRadius.GetLengthEvent += () => radius;
                    // The mouse's distance from the chord's midpoint, never below half the chord,
                    // so the proposed radius always fits: with points 10 apart and the mouse on
                    // the midpoint it gives 5.
                    twoPointRadius.CalculateLengthEvent += p => Math.Max(p | new GeoPoint(points[0], points[1]), (points[0] | points[1]) / 2.0);
                    SetInput(PointInput(0, "Arc.StartPoint"), PointInput(1, "Arc.EndPoint"), twoPointRadius);
                    break;
                default:
                    SetInput(PointInput(0, "Arc.StartPoint"), PointInput(1, "Arc.MiddlePoint"), PointInput(2, "Arc.EndPoint"));
                    break;
            }
            // The arc is the active object from the start but stays hidden until Update succeeds.
            ActiveObject = arc;
            ShowActiveObject = false;
            base.OnSetAction();
        }

        private GeoPointInput PointInput(int index, string resourceId)
        {
            // Only the first input sets the base point for relative input of the following ones.
            GeoPointInput input = new GeoPointInput(resourceId) { DefinesBasePoint = index == 0 };
            input.SetGeoPointExEvent += (p, didSnap) =>
            {
                // A point equal to any earlier entered point is refused, since it would make a
                // degenerate arc.
                for (int i = 0; i < index; i++) if (given[i] && Precision.IsEqual(points[i], p)) return false;
                GeoPoint old = points[index];
                bool wasGiven = given[index];
                points[index] = p;
                given[index] = true;
                // The first point is taken on its own; a later point is kept only if Update can
                // build an arc, otherwise the previous value and flag are put back and the preview
                // is hidden.
                if (index == 0 || Update()) return true;
                points[index] = old;
                given[index] = wasGiven;
                ShowActiveObject = false;
                return false;
            };
            input.GetGeoPointEvent += () => points[index];
            return input;
        }

        private AngleInput AngleInputOf(string resourceId, bool end)
        {
            AngleInput input = new AngleInput(resourceId);
            input.SetAngleEvent += a => Apply(() => { if (end) endAngle = a; else startAngle = a; });
            input.GetAngleEvent += () => end ? endAngle : startAngle;
            // The angle of the mouse about the centre, both projected into the drawing plane, in
            // the range -π..π as Atan2 returns it.
            input.CalculateAngleEvent += p =>
            {
                GeoPoint2D c = ActiveDrawingPlane.Project(points[0]), q = ActiveDrawingPlane.Project(p);
                return Math.Atan2(q.y - c.y, q.x - c.x);
            };
            return input;
        }

        private bool Apply(System.Action change)
        {
            change();
            // The change is always accepted; Update only refreshes the preview.
            return Update() || true;
        }

        /// <summary>Makes the arc from what is given; false if it makes none.</summary>
        private bool Update()
        {
            Plane plane = ActiveDrawingPlane;
            bool ok = false;
            switch (mode)
            {
                case ArcMode.CenterStartEnd:
                    // Nothing is built until the start point exists.
                    if (given[1])
                    {
                        GeoPoint2D c = plane.Project(points[0]), s = plane.Project(points[1]);
                        // Without an end point, the end is the start point turned a quarter
                        // counterclockwise about the centre, so the preview shows a quarter arc: c
                        // (0,0) and s (1,0) give e (0,1).
                        GeoPoint2D e = given[2] ? plane.Project(points[2]) : c + new GeoVector2D(s.y - c.y, c.x - s.x) * -1.0;
                        ok = (c | s) > Precision.eps && (c | e) > Precision.eps;
                        // Only the direction of the end point counts, because it is scaled onto
                        // the circle through the start point: c (0,0), s (2,0) and e (0,4) end the
                        // arc at (0,2).
                        if (ok) arc.SetArcPlaneCenterStartEndPoint(plane, c, s, c + (c | s) / (c | e) * (e - c), plane, true);
                    }
                    break;
                case ArcMode.CenterRadius:
                    double sweep = endAngle - startAngle;
                    while (sweep <= 0.0) sweep += 2.0 * Math.PI;
                    arc.SetArcPlaneCenterRadiusAngles(plane, points[0], radius, startAngle, sweep);
                    // The arc is set even before the centre is known, but it is shown only once
                    // the centre is given.
                    ok = given[0];
                    break;
                case ArcMode.TwoPointsRadius:
                    if (given[1]) ok = SetTwoPointsRadius(plane);
                    break;
                default:
                    if (given[2]) ok = arc.SetArc3Points(points[0], points[1], points[2], plane);
                    else if (given[1])
                    {
                        // the middle point is taken; the arc shows once the end point follows the mouse
                        ShowActiveObject = false;
                        // Returning true keeps the middle point although no arc exists yet.
                        return true;
                    }
                    break;
            }
            ShowActiveObject = ok;
            return ok;
        }

        /// <summary>The arc from start to end point with <see cref="radius"/>, its centre on the mouse's side.</summary>
        private bool SetTwoPointsRadius(Plane plane)
        {
            GeoPoint2D a = plane.Project(points[0]), b = plane.Project(points[1]), m = plane.Project(CurrentMousePosition);
            double half = (a | b) / 2.0;
            // Refused when the points coincide or the radius is shorter than half the chord, since
            // no circle of that radius passes through both.
            if (half < Precision.eps || radius < half - Precision.eps) return false;
            GeoPoint2D mid = new GeoPoint2D((a.x + b.x) / 2.0, (a.y + b.y) / 2.0);
            // The normal to the left of a->b, made unit length on the next line.
            GeoVector2D normal = new GeoVector2D(a.y - b.y, b.x - a.x);
            normal = (1.0 / normal.Length) * normal;
            // The distance of the centre from the chord's midpoint; Max guards against a tiny
            // negative value when the radius equals half the chord. With a (0,0), b (6,0) and
            // radius 5, half is 3 and h is 4.
            double h = Math.Sqrt(Math.Max(0.0, radius * radius - half * half));
            bool mouseLeft = (m - mid) * normal >= 0.0;
            // The centre goes to the side away from the mouse, so the shorter arc lies on the
            // mouse's side: with the mouse at (3,2) above that chord the centre is (3,-4).
            GeoPoint2D center = mid + (mouseLeft ? -h : h) * normal;
            // the arc bulges towards the mouse: counterclockwise from a to b when the mouse is right of a->b
            arc.SetArcPlaneCenterStartEndPoint(plane, center, a, b, plane, !mouseLeft);
            return true;
        }
    }
}
