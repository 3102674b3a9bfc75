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
                    firstPick = CurrentMousePosition;
                    return true;
                }
                second = curve;
                secondPick = CurrentMousePosition;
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
            if (chamfer)
            {
                // the corner point, then the points at the distance from it towards the picks
                GeoPoint2DWithParameter[] crossings = c1.Intersect(c2);
                if (crossings.Length == 0) crossings = e1.Intersect(e2);
                if (crossings.Length == 0) return false;
                GeoPoint x = plane.ToGlobal(crossings.OrderBy(c => (c.p | pick1) + (c.p | pick2)).First().p);
                double x1 = first.PositionOf(x), x2 = second.PositionOf(x);
                t1 = x1 + Math.Sign(pos1 - x1) * size / Math.Max(c1.Length, Precision.eps);
                t2 = x2 + Math.Sign(pos2 - x2) * size / Math.Max(c2.Length, Precision.eps);
                corner = Line.TwoPoints(plane.ToGlobal(c1.PointAt(t1)), plane.ToGlobal(c2.PointAt(t2)));
            }
            else
            {
                // the centre: where the parallels at the radius on the picks' sides cross
                GeoPoint2DWithParameter[] Centers(ICurve2D on1, ICurve2D on2)
                {
                    ICurve2D p1 = on1.Parallel(Side(c1, pos1, pick2) * size, false, Precision.eps, 0.0);
                    ICurve2D p2 = on2.Parallel(Side(c2, pos2, pick1) * size, false, Precision.eps, 0.0);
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
            }
            if (!double.IsFinite(t1) || !double.IsFinite(t2)) return false;
            firstTrimmed = TrimTowards(first, t1, pos1);
            secondTrimmed = TrimTowards(second, t2, pos2);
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

        /// <summary>The curve from <paramref name="cut"/> to its end on the side of <paramref name="keep"/>.</summary>
        private static ICurve TrimTowards(ICurve curve, double cut, double keep)
        {
            ICurve res = curve.Clone();
            if (keep > cut) res.Trim(cut, Math.Max(1.0, keep));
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
