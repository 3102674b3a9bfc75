/*
 * Curve, point and radius inputs each store their value in shared fields and call Update. Update
 * gathers candidate centres for the mode, takes the one nearest to the picks, and rebuilds the
 * single Ellipse as a full circle or, with asArc, as the arc between its contacts. When the radius
 * is given, centres come from intersecting parallel offsets of the picked curves. Otherwise, a
 * simplex search in Minimize looks for a point equally far from the curves and the point. Inputs
 * can be entered in any order, so a value that gives no circle is refused only when it completes
 * the input.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Circles (or the arcs between their points of contact) in the drawing plane that touch curves: touching
    /// two curves with a radius; touching a curve, through a point, with a radius; touching two curves and
    /// through a point; touching three curves; touching a curve with the centre on another curve and a radius.
    /// Of the possible circles the one nearest to the picks is taken. Input that gives no circle is refused.
    /// </summary>
    internal class ConstrCircleTangent : ConstructAction
    {
        /// <summary>
        /// Chosen at construction; it fixes how many curves are picked, whether a point or radius
        /// input exists, and how Update finds centres.
        /// </summary>
        internal enum TangentMode
        {
            TwoTangentsRadius,
            TangentPointRadius,
            TwoTangentsPoint,
            ThreeTangents,
            TangentCenterCurveRadius
        }

        private readonly TangentMode mode;
        /// <summary>
        /// True to build the arc between the contact points instead of the full circle.
        /// </summary>
        private readonly bool asArc;
        /// <summary>
        /// Picked curves by input position, null until picked; only the first CurveCount are used.
        /// </summary>
        private readonly ICurve[] curves = new ICurve[3];
        /// <summary>
        /// The mouse position at each curve pick; it decides among candidate centres and among
        /// contact points.
        /// </summary>
        private readonly GeoPoint[] picks = new GeoPoint[3];
        private GeoPoint point;
        private bool pointGiven;
        /// <summary>
        /// The given radius for the radius modes; the point and three-curve modes compute their own
        /// in Update.
        /// </summary>
        private double radius;
        private Ellipse circle;

        public ConstrCircleTangent(TangentMode mode, bool asArc)
        {
            this.mode = mode;
            this.asArc = asArc;
        }

        public override string GetID()
        {
            // The enum name completes the ID, for example Constr.Arc.ThreeTangents.
            return (asArc ? "Constr.Arc." : "Constr.Circle.") + mode;
        }

        /// <summary>
        /// For TangentCenterCurveRadius the second curve is the one the centre lies on.
        /// </summary>
        private int CurveCount => mode == TangentMode.ThreeTangents ? 3 : mode == TangentMode.TangentPointRadius ? 1 : 2;
        /// <summary>Not all the curves are picked yet.</summary>
        private bool CurvesMissing => curves.Take(CurveCount).Contains(null);

        public override void OnSetAction()
        {
            TitleId = GetID();
            for (int i = 0; i < 3; i++) curves[i] = null;
            pointGiven = false;
            // The default radius is a twentieth of the visible world size, or 5 when that size is
            // unknown.
            radius = WorldViewSize > 0.0 ? WorldViewSize / 20.0 : 5.0;
            circle = Ellipse.Construct();
            Frame.Project?.SetDefaults(circle);
            List<object> inputs = new List<object>();
            // Inputs appear in the order curves, then point, then radius.
            for (int i = 0; i < CurveCount; i++) inputs.Add(CurveInputOf(i));
            if (mode == TangentMode.TangentPointRadius || mode == TangentMode.TwoTangentsPoint)
            {
                GeoPointInput pointInput = new GeoPointInput("Circle.Point");
                pointInput.SetGeoPointExEvent += (p, didSnap) =>
                {
                    GeoPoint old = point;
                    bool wasGiven = pointGiven;
                    point = p;
                    pointGiven = true;
                    // with a radius given before it the point must give a circle
                    if (Update() || mode == TangentMode.TangentPointRadius && !Inputs.All(i => i.Fixed || ReferenceEquals(i, pointInput))) return true;
                    point = old;
                    pointGiven = wasGiven;
                    return false;
                };
                pointInput.GetGeoPointEvent += () => point;
                inputs.Add(pointInput);
            }
            if (mode == TangentMode.TwoTangentsRadius || mode == TangentMode.TangentPointRadius || mode == TangentMode.TangentCenterCurveRadius)
            {
                LengthInput radiusInput = new LengthInput("Circle.Radius");
                radiusInput.SetLengthEvent += r =>
                {
                    // Radii at or below Precision.eps are refused.
                    if (r <= Precision.eps) return false;
                    double old = radius;
                    radius = r;
                    // before the curves are picked (and the point given) the radius is kept for them
                    if (Update() || !Inputs.All(i => i.Fixed || ReferenceEquals(i, radiusInput))) return true;
                    radius = old;
                    // Rebuilds the preview with the radius that was kept.
                    Update();
                    return false;
                };
                radiusInput.GetLengthEvent += () => radius;
                // the mouse gives no radius before the curves are picked (0 is refused), only a typed one is kept for them
                if (mode != TangentMode.TangentPointRadius) radiusInput.CalculateLengthEvent += p => CurvesMissing ? 0.0 : Math.Max(Distance(ActiveDrawingPlane, 0, p), Precision.eps * 10);
                else radiusInput.CalculateLengthEvent += p => CurvesMissing ? 0.0 : Math.Max((p | point) / 2.0, Precision.eps * 10);
                inputs.Add(radiusInput);
            }
            SetInput(inputs.ToArray());
            ActiveObject = circle;
            ShowActiveObject = false;
            base.OnSetAction();
        }

        private CurveInput CurveInputOf(int index)
        {
            CurveInput input = new CurveInput("Circle.TangentCurve" + (index + 1));
            input.MouseOverCurvesEvent += (sender, picked, up) =>
            {
                // Takes the first curve under the mouse that an earlier input has not already
                // taken, so one curve cannot be picked twice; if none is left, the pick is
                // refused.
                ICurve curve = picked.FirstOrDefault(c => !curves.Take(index).Contains(c));
                if (curve == null) return false;
                // Only the chosen curve is highlighted.
                sender.SetCurves(new[] { curve }, curve);
                curves[index] = curve;
                // The mouse position at the pick is kept for choosing centres and contacts.
                picks[index] = CurrentMousePosition;
                // the last curve must give a circle also when the radius or point was given before it
                bool last = index == CurveCount - 1 && (mode == TangentMode.ThreeTangents || Inputs.All(i => i.Fixed || ReferenceEquals(i, input)));
                // A curve that is not the last is kept even when no circle results yet.
                return Update() || !last;
            };
            return input;
        }

        /// <summary>Distance of <paramref name="p"/> from curve <paramref name="index"/> in the plane (lines count as endless).</summary>
        private double Distance(Plane plane, int index, GeoPoint p)
        {
            // A curve not yet picked counts as infinitely far (double.MaxValue).
            return Distance(curves[index]?.GetProjectedCurve(plane), plane.Project(p));
        }

        private static double Distance(ICurve2D curve, GeoPoint2D p)
        {
            if (curve == null) return double.MaxValue;
            if (curve is Line2D line)
            {
                GeoVector2D d = line.EndPoint - line.StartPoint;
                double l = d.Length;
                // The distance from the endless line through the segment, found as the cross
                // product over its length: segment (0,0)-(2,0) and point (5,3) give |2·3|/2 = 3. A
                // zero-length line falls through to MinDistance.
                if (l > 0.0) return Math.Abs(d.x * (p.y - line.StartPoint.y) - d.y * (p.x - line.StartPoint.x)) / l;
            }
            return curve.MinDistance(p);
        }

        /// <summary>The centres of the circles of <see cref="radius"/> touching curve <paramref name="index"/>: its parallels on both sides.</summary>
        private IEnumerable<ICurve2D> Parallels(Plane plane, int index)
        {
            ICurve2D c = curves[index].GetProjectedCurve(plane);
            foreach (double side in new[] { 1.0, -1.0 })
            {
                // Offsets the curve by the radius to each side; a side where Parallel gives null
                // adds no candidates.
                ICurve2D parallel = c.Parallel(side * radius, false, Precision.eps, 0.0);
                if (parallel != null) yield return parallel;
            }
        }

        private bool Update()
        {
            Plane plane = ActiveDrawingPlane;
            List<GeoPoint2D> centers = new List<GeoPoint2D>();
            // The given radius, replaced by the computed one in the point and three-curve modes.
            double r = radius;
            // Candidates are ranked by their distance to this point, which is the first pick
            // unless a mode sets another.
            GeoPoint2D near = plane.Project(picks[0]);
            switch (mode)
            {
                case TangentMode.TwoTangentsRadius:
                case TangentMode.TangentCenterCurveRadius:
                    if (curves[0] == null || curves[1] == null) break;
                    // With two curves, the reference is the midpoint of both picks.
                    near = new GeoPoint2D(plane.Project(picks[0]), plane.Project(picks[1]));
                    // With two tangents, centres lie on parallels of both curves; with a centre
                    // curve, they lie on a parallel of the first curve and on the second curve
                    // itself.
                    IEnumerable<ICurve2D> others = mode == TangentMode.TwoTangentsRadius ? Parallels(plane, 1) : new[] { curves[1].GetProjectedCurve(plane) };
                    foreach (ICurve2D a in Parallels(plane, 0)) foreach (ICurve2D b in others) centers.AddRange(a.Intersect(b).Select(x => x.p));
                    break;
                case TangentMode.TangentPointRadius:
                    if (curves[0] == null || !pointGiven) break;
                    // Centres at the radius from the point lie on this circle, which is
                    // intersected with the parallels of the curve.
                    Circle2D around = new Circle2D(plane.Project(point), radius);
                    foreach (ICurve2D a in Parallels(plane, 0)) centers.AddRange(a.Intersect(around).Select(x => x.p));
                    break;
                case TangentMode.TwoTangentsPoint:
                    if (curves[0] == null || curves[1] == null || !pointGiven) break;
                    {
                        GeoPoint2D q = plane.Project(point);
                        ICurve2D c1 = curves[0].GetProjectedCurve(plane), c2 = curves[1].GetProjectedCurve(plane);
                        // |c - q| = d1(c) = d2(c)
                        GeoPoint2D start = new GeoPoint2D(new GeoPoint2D(plane.Project(picks[0]), plane.Project(picks[1])), q);
                        // The search starts halfway between the point and the midpoint of the
                        // picks; only a near-zero minimum counts as a centre.
                        if (Minimize(c => Sqr(Distance(c1, c) - (c | q)) + Sqr(Distance(c2, c) - (c | q)), start, out GeoPoint2D center))
                        {
                            centers.Add(center);
                            // The radius is the distance to the point.
                            r = center | q;
                        }
                    }
                    break;
                default:
                    if (curves[0] == null || curves[1] == null || curves[2] == null) break;
                    {
                        ICurve2D c1 = curves[0].GetProjectedCurve(plane), c2 = curves[1].GetProjectedCurve(plane), c3 = curves[2].GetProjectedCurve(plane);
                        GeoPoint2D p1 = plane.Project(picks[0]), p2 = plane.Project(picks[1]), p3 = plane.Project(picks[2]);
                        // The search starts at the centroid of the three picks.
                        GeoPoint2D start = new GeoPoint2D((p1.x + p2.x + p3.x) / 3, (p1.y + p2.y + p3.y) / 3);
                        if (Minimize(c => Sqr(Distance(c2, c) - Distance(c1, c)) + Sqr(Distance(c3, c) - Distance(c1, c)), start, out GeoPoint2D center))
                        {
                            centers.Add(center);
                            // The radius is the distance to the first curve; at a found minimum
                            // the other two distances agree with it.
                            r = Distance(c1, center);
                        }
                    }
                    break;
            }
            // No candidate, or a radius that is effectively zero, hides the preview and refuses
            // the input.
            if (centers.Count == 0 || r <= Precision.eps)
            {
                ShowActiveObject = false;
                return false;
            }
            // Of several intersections, the one nearest the reference point wins; the search modes
            // give only one.
            GeoPoint2D best = centers.OrderBy(c => c | near).First();
            // Without asArc, or when no contacts are found, a full circle is built instead.
            if (asArc && TryContacts(plane, best, out GeoPoint2D from, out GeoPoint2D to))
            {
                // The sign of the cross product of the two radius vectors is positive when to lies
                // counterclockwise of from within half a turn, so the shorter arc is taken. Centre
                // (0,0), from (1,0) and to (0,1) give 1, a counterclockwise quarter arc.
                bool ccw = ((from.x - best.x) * (to.y - best.y) - (from.y - best.y) * (to.x - best.x)) > 0.0;
                circle.SetArcPlaneCenterStartEndPoint(plane, best, from, to, plane, ccw);
                // with two tangents and a point the arc between the contacts is the one through the point
                if (mode == TangentMode.TwoTangentsPoint && circle.DistanceTo(point) > Precision.eps) circle.SetArcPlaneCenterStartEndPoint(plane, best, from, to, plane, !ccw);
            }
            else circle.SetCirclePlaneCenterRadius(plane, plane.ToGlobal(best), r);
            ShowActiveObject = true;
            return true;
        }

        /// <summary>The points where the circle about <paramref name="center"/> touches the first curve and the second curve (or, with one curve, goes through the point).</summary>
        private bool TryContacts(Plane plane, GeoPoint2D center, out GeoPoint2D from, out GeoPoint2D to)
        {
            from = to = center;
            // Feet of the perpendiculars from the centre onto the first curve; the one nearest its
            // pick is the contact.
            GeoPoint2D[] feet = curves[0].GetProjectedCurve(plane).PerpendicularFoot(center);
            if (feet.Length == 0) return false;
            from = feet.OrderBy(f => f | plane.Project(picks[0])).First();
            // In TangentPointRadius the arc runs from the contact to the given point.
            if (pointGiven && mode == TangentMode.TangentPointRadius)
            {
                to = plane.Project(point);
                return true;
            }
            // The centre-curve mode has no second contact, so it falls back to a full circle.
            if (curves[1] == null || mode == TangentMode.TangentCenterCurveRadius) return false;
            GeoPoint2D[] feet2 = curves[1].GetProjectedCurve(plane).PerpendicularFoot(center);
            if (feet2.Length == 0) return false;
            // The second contact is the foot on the second curve nearest its pick.
            to = feet2.OrderBy(f => f | plane.Project(picks[1])).First();
            // a point given on a tangent curve is where the circle touches it
            if (pointGiven && Distance(plane, 0, point) < Precision.eps) from = plane.Project(point);
            else if (pointGiven && Distance(plane, 1, point) < Precision.eps) to = plane.Project(point);
            // Coinciding contacts give no arc.
            return (from | to) > Precision.eps;
        }

        private static double Sqr(double d) => d * d;

        /// <summary>A minimum of <paramref name="f"/> near <paramref name="start"/> by the simplex method; true if it is (nearly) zero.</summary>
        private static bool Minimize(Func<GeoPoint2D, double> f, GeoPoint2D start, out GeoPoint2D result)
        {
            // The first simplex spans one drawing unit in x and in y from the start.
            double step = 1.0;
            GeoPoint2D[] simplex = { start, new GeoPoint2D(start.x + step, start.y), new GeoPoint2D(start.x, start.y + step) };
            double[] values = simplex.Select(f).ToArray();
            // The search takes at most 2000 steps.
            for (int iteration = 0; iteration < 2000; iteration++)
            {
                int[] order = { 0, 1, 2 };
                Array.Sort(order, (a, b) => values[a].CompareTo(values[b]));
                GeoPoint2D best = simplex[order[0]], middle = simplex[order[1]], worst = simplex[order[2]];
                // Stops when the best value is practically zero or the simplex has shrunk nearly
                // to a point.
                if (values[order[0]] < 1e-20 || (best | worst) < 1e-12) break;
                // The midpoint of the two better corners.
                GeoPoint2D centroid = new GeoPoint2D(best, middle);
                // Reflects the worst corner through that midpoint.
                GeoPoint2D reflected = centroid + (centroid - worst);
                double fr = f(reflected);
                // A reflection better than the best corner is tried twice as far out.
                if (fr < values[order[0]])
                {
                    GeoPoint2D expanded = centroid + 2.0 * (centroid - worst);
                    double fe = f(expanded);
                    if (fe < fr) { simplex[order[2]] = expanded; values[order[2]] = fe; }
                    else { simplex[order[2]] = reflected; values[order[2]] = fr; }
                }
                else if (fr < values[order[1]])
                {
                    // A reflection between the best and middle values replaces the worst corner.
                    simplex[order[2]] = reflected;
                    values[order[2]] = fr;
                }
                else
                {
                    // Otherwise a point halfway between the midpoint and the worst corner is
                    // tried, and kept if it improves on the worst.
                    GeoPoint2D contracted = centroid + 0.5 * (worst - centroid);
                    double fc = f(contracted);
                    if (fc < values[order[2]]) { simplex[order[2]] = contracted; values[order[2]] = fc; }
                    else
                    {
                        // shrink towards the best point
                        for (int k = 1; k < 3; k++)
                        {
                            // Each other corner moves to its midpoint with the best corner.
                            simplex[order[k]] = new GeoPoint2D(best, simplex[order[k]]);
                            values[order[k]] = f(simplex[order[k]]);
                        }
                    }
                }
            }
            // The order array may be stale after the last step, so the smallest value is looked up
            // again.
            int bestIndex = values[0] <= values[1] ? (values[0] <= values[2] ? 0 : 2) : (values[1] <= values[2] ? 1 : 2);
            result = simplex[bestIndex];
            // f is a sum of squared differences of distances, so a value below 1e-12 means they
            // agree to about 1e-6.
            return values[bestIndex] < 1e-12;
        }
    }
}
