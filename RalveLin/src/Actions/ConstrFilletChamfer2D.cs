using System;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Rounding (an arc of a radius, tangent to both) or chamfering (a line cutting off a distance along each)
    /// the corner between two curves of a common plane, picked on the parts that stay. Both curves are trimmed
    /// (or lengthened) to the new arc or line, as one undo step. The radius or distance is remembered; two
    /// curves that give no corner with it are refused. The action repeats until Escape.
    /// </summary>
    internal class ConstrFilletChamfer2D : ConstructAction
    {
        private static double lastRoundRadius = 5.0, lastChamferDistance = 5.0;
        private readonly bool chamfer;
        private ICurve first, second;
        private GeoPoint firstPick, secondPick;
        private double size;

        public ConstrFilletChamfer2D(bool chamfer)
        {
            this.chamfer = chamfer;
        }

        public override string GetID()
        {
            return chamfer ? "Cut.Off" : "Round.Off";
        }

        public override bool AutoRepeat()
        {
            return true;
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            first = second = null;
            size = chamfer ? lastChamferDistance : lastRoundRadius;
            LengthInput sizeInput = new LengthInput(chamfer ? "CutOff.Distance" : "RoundOff.Radius") { Optional = true };
            sizeInput.SetLengthEvent += l =>
            {
                if (l <= Precision.eps) return false;
                size = l;
                if (chamfer) lastChamferDistance = l;
                else lastRoundRadius = l;
                return true;
            };
            sizeInput.GetLengthEvent += () => size;
            SetInput(CurveInputOf("RoundOff.FirstCurve", true), CurveInputOf("RoundOff.SecondCurve", false), sizeInput);
            base.OnSetAction();
        }

        private CurveInput CurveInputOf(string resourceId, bool isFirst)
        {
            CurveInput input = new CurveInput(resourceId);
            input.MouseOverCurvesEvent += (sender, curves, up) =>
            {
                ICurve curve = curves.FirstOrDefault(c => ((IGeoObject)c).Owner is Model && !ReferenceEquals(c, isFirst ? second : first));
                if (curve == null) return false;
                sender.SetCurves(new[] { curve }, curve);
                if (!up) return true;
                if (isFirst)
                {
                    first = curve;
                    firstPick = CurrentMouseView.Projection.DrawingPlanePoint(CurrentMousePoint); // where clicked, not snapped
                    return true;
                }
                second = curve;
                secondPick = CurrentMouseView.Projection.DrawingPlanePoint(CurrentMousePoint);
                if (Corner(out _, out _, out _)) return true;
                second = null;
                return false;
            };
            return input;
        }

        /// <summary>The new corner object and the trimmed curves; false if the curves make none with the size.</summary>
        private bool Corner(out IGeoObject corner, out ICurve firstTrimmed, out ICurve secondTrimmed)
        {
            corner = null;
            firstTrimmed = secondTrimmed = null;
            if (first == null || second == null || !Curves.GetCommonPlane(first, second, out Plane plane)) return false;
            ICurve2D c1 = first.GetProjectedCurve(plane), c2 = second.GetProjectedCurve(plane);
            GeoPoint2D pick1 = plane.Project(firstPick), pick2 = plane.Project(secondPick);
            double pos1 = c1.PositionOf(pick1), pos2 = c2.PositionOf(pick2);
            // a corner beyond the ends of the curves is sought on them lengthened (its positions are taken on the curves)
            double length = first.Length + second.Length + (first.StartPoint | second.StartPoint) + size;
            ICurve2D e1 = Lengthened(first, length).GetProjectedCurve(plane), e2 = Lengthened(second, length).GetProjectedCurve(plane);
            double t1, t2;
            // the corner: where the curves (or, if they do not cross, the curves lengthened) cross nearest to the picks, and the
            // way (+1 forwards, -1 backwards) each runs from it towards its pick
            GeoPoint2DWithParameter[] crossings = c1.Intersect(c2);
            if (crossings.Length == 0) crossings = e1.Intersect(e2);
            GeoPoint2D x = crossings.OrderBy(c => (c.p | pick1) + (c.p | pick2)).FirstOrDefault().p;
            GeoPoint[] others = crossings.Where(c => (c.p | x) > Precision.eps).Select(c => plane.ToGlobal(c.p)).ToArray();
            double x1 = first.PositionOf(plane.ToGlobal(x)), x2 = second.PositionOf(plane.ToGlobal(x));
            int s1 = Towards(first, x1, pos1, others), s2 = Towards(second, x2, pos2, others);
            if (chamfer)
            {
                // the points at the distance from the corner along the curves towards the picks
                if (crossings.Length == 0) return false;
                t1 = Along(first, x1, s1 * size);
                t2 = Along(second, x2, s2 * size);
                corner = Line.TwoPoints(plane.ToGlobal(c1.PointAt(t1)), plane.ToGlobal(c2.PointAt(t2)));
            }
            else
            {
                // the centre: where the parallels at the radius cross, each on the side where the other curve runs from the corner
                // towards its pick (a curve may turn between its pick and the corner); at the picks where the curves only touch or
                // do not cross
                GeoVector2D d1 = c1.DirectionAt(x1), d2 = c2.DirectionAt(x2);
                bool atCorner = crossings.Length > 0 && Math.Abs(d1.Normalized ^ d2.Normalized) > Precision.eps;
                int side1 = atCorner ? ((d1 ^ (s2 * d2)) >= 0.0 ? 1 : -1) : Side(c1, pos1, pick2);
                int side2 = atCorner ? ((d2 ^ (s1 * d1)) >= 0.0 ? 1 : -1) : Side(c2, pos2, pick1);
                GeoPoint2DWithParameter[] Centers(ICurve2D on1, ICurve2D on2)
                {
                    ICurve2D p1 = on1.Parallel(side1 * size, false, Precision.eps, 0.0);
                    ICurve2D p2 = on2.Parallel(side2 * size, false, Precision.eps, 0.0);
                    return p1 == null || p2 == null ? new GeoPoint2DWithParameter[0] : p1.Intersect(p2);
                }
                GeoPoint2DWithParameter[] centers = Centers(c1, c2);
                if (centers.Length == 0) centers = Centers(e1, e2);
                if (centers.Length == 0) return false;
                GeoPoint2D center = centers.OrderBy(c => (c.p | pick1) + (c.p | pick2)).First().p;
                t1 = first.PositionOf(plane.ToGlobal(e1.PointAt(e1.PositionOf(center))));
                t2 = second.PositionOf(plane.ToGlobal(e2.PointAt(e2.PositionOf(center))));
                GeoPoint2D a = c1.PointAt(t1), b = c2.PointAt(t2);
                Ellipse arc = Ellipse.Construct();
                bool ccw = ((a.x - center.x) * (b.y - center.y) - (a.y - center.y) * (b.x - center.x)) > 0.0;
                arc.SetArcPlaneCenterStartEndPoint(plane, center, a, b, plane, ccw);
                corner = arc;
                if (crossings.Length == 0) (x1, x2) = (t1, t2); // a closed curve with no corner loses nothing
            }
            if (!double.IsFinite(t1) || !double.IsFinite(t2)) return false;
            firstTrimmed = TrimTowards(first, t1, pos1, x1, s1);
            secondTrimmed = TrimTowards(second, t2, pos2, x2, s2);
            corner.CopyAttributes((IGeoObject)first);
            return firstTrimmed != null && secondTrimmed != null;
        }

        /// <summary>The side (+1 left, -1 right of the direction) of the curve at <paramref name="position"/> where <paramref name="towards"/> is.</summary>
        private static int Side(ICurve2D curve, double position, GeoPoint2D towards)
        {
            GeoPoint2D p = curve.PointAt(Math.Max(0.0, Math.Min(1.0, position)));
            GeoVector2D d = curve.DirectionAt(Math.Max(0.0, Math.Min(1.0, position)));
            return d.x * (towards.y - p.y) - d.y * (towards.x - p.x) >= 0.0 ? 1 : -1;
        }

        /// <summary>A copy of the curve lengthened at both ends by <paramref name="length"/> where it can be.</summary>
        private static ICurve Lengthened(ICurve curve, double length)
        {
            ICurve res = curve.Clone();
            res.Extend(length, length);
            return res;
        }

        /// <summary>The way (+1 forwards, -1 backwards) along the curve from the corner at <paramref name="x"/> to the pick at
        /// <paramref name="pick"/>; round a closed circle or ellipse, the way on which none of the <paramref name="others"/>
        /// crossings comes first (else the shorter way), whichever side its start point lies on.</summary>
        private static int Towards(ICurve curve, double x, double pick, GeoPoint[] others)
        {
            if (!(curve is Ellipse && curve.IsClosed)) return Math.Sign(pick - x);
            double Ahead(double p) => p - x - Math.Floor(p - x);
            bool blockedAhead = others.Any(o => Ahead(curve.PositionOf(o)) < Ahead(pick));
            bool blockedBehind = others.Any(o => Ahead(curve.PositionOf(o)) > Ahead(pick));
            return blockedAhead == blockedBehind ? (Ahead(pick) <= 0.5 ? 1 : -1) : blockedAhead ? -1 : 1;
        }

        /// <summary>The position at <paramref name="distance"/> along the curve from <paramref name="from"/> (backwards where
        /// negative): the position need not grow evenly with the length (a polyline gives each segment an equal share); round a
        /// closed curve past its start point.</summary>
        private static double Along(ICurve curve, double from, double distance)
        {
            ICurve part = curve.Clone();
            part.Trim(0.0, from);
            double length = Math.Sign(from) * part.Length + distance;
            if (curve.IsClosed) length -= Math.Floor(length / curve.Length) * curve.Length;
            return curve.PositionAtLength(length);
        }

        /// <summary>The curve from <paramref name="cut"/> to its end on the side of the <paramref name="corner"/> where <paramref name="keep"/>
        /// is; a closed circle or ellipse from the cut the <paramref name="way"/> round to the corner (a full turn where that is the cut).</summary>
        private static ICurve TrimTowards(ICurve curve, double cut, double keep, double corner, int way)
        {
            ICurve res = curve.Clone();
            if (curve is Ellipse && curve.IsClosed)
            {
                double round = way * (corner - cut);
                round -= Math.Ceiling(round) - 1.0;
                res.Trim(Math.Min(cut, cut + way * round), Math.Max(cut, cut + way * round));
            }
            else if (keep > corner) res.Trim(cut, Math.Max(1.0, keep));
            else res.Trim(Math.Min(0.0, keep), cut);
            return res.Length > Precision.eps ? res : null;
        }

        public override void OnDone()
        {
            if (!Corner(out IGeoObject corner, out ICurve firstTrimmed, out ICurve secondTrimmed)) return;
            Model model = (Model)((IGeoObject)first).Owner;
            using (Frame.Project.Undo.UndoFrame)
            {
                ((IGeoObject)first).CopyGeometry((IGeoObject)firstTrimmed);
                ((IGeoObject)second).CopyGeometry((IGeoObject)secondTrimmed);
                model.Add(corner);
            }
            (CurrentMouseView ?? Frame.ActiveView)?.InvalidateAll();
        }
    }
}
