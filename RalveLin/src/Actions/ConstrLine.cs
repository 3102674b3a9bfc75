/*
 * Constructs one or two lines from points, lines and curves picked in the drawing plane; the mode
 * given to the constructor picks the construction. Each accepted input writes into the shared
 * arrays and calls Update, which rebuilds the result list and the feedback from whatever is set so
 * far. When the input that completes its mode leaves Update with no line, that input is rolled
 * back and refused. Earlier inputs are accepted even when they give no line yet. OnDone adds the
 * result to the model in one undo step, and centre lines also get the centre-line attributes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Lines constructed from other objects in the drawing plane: from a point with length and angle; parallel
    /// to a line at a distance (on the mouse's side) or through a point; from a point perpendicular to a curve;
    /// the perpendicular bisector of two points; the bisector of the angle of two lines; the centre line between
    /// two lines; tangents from a point to a curve, to two curves, or to a curve in a direction; the centre mark
    /// (two crossing lines) of a circle. Input that gives no line is refused.
    /// </summary>
    internal class ConstrLine : ConstructAction
    {
        internal enum LineMode
        {
            PointLengthAngle,
            ParallelDist,
            ParallelPoint,
            PointPerp,
            MiddlePerp,
            BisectAngle,
            CenterBetween,
            PointTangent,
            TwoTangents,
            TangentAngle,
            CenterMark
        }

        private readonly LineMode mode;
        /// <summary>
        /// Slot 0 holds the first point and slot 1 the second. The matching given flag tells
        /// whether a slot has been set, because the array's default value can't mark an unset slot.
        /// </summary>
        private readonly GeoPoint[] points = new GeoPoint[2];
        private readonly bool[] given = new bool[2];
        private readonly ICurve[] curves = new ICurve[2];
        /// <summary>
        /// The mouse position at the moment each curve was picked. Update uses it to choose among
        /// several solutions, such as which touch point or which side of an angle.
        /// </summary>
        private readonly GeoPoint[] picks = new GeoPoint[2];
        private double length, distance;
        private Angle angle;
        /// <summary>
        /// Either +1 or -1. DistanceFromLine sets it from the mouse position, and it decides on
        /// which side of the reference the parallel goes.
        /// </summary>
        private int side = 1;
        private GeoObjectList result = new GeoObjectList();

        public ConstrLine(LineMode mode)
        {
            this.mode = mode;
        }

        public override string GetID()
        {
            return "Constr.Line." + mode;
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            given[0] = given[1] = false;
            curves[0] = curves[1] = null;
            // Start values for each run. TangentAngle has no length input, so its line always has
            // this length.
            length = WorldViewSize > 0.0 ? WorldViewSize / 5.0 : 10.0;
            distance = length / 4.0;
            angle = new Angle(0.0);
            switch (mode)
            {
                case LineMode.PointLengthAngle:
                    LengthInput lengthInput = new LengthInput("Line.Length");
                    lengthInput.SetLengthEvent += l => l > Precision.eps && Changed(() => length = l);
                    lengthInput.GetLengthEvent += () => length;
                    lengthInput.CalculateLengthEvent += p => points[0] | p;
                    SetInput(PointInput(0, "Line.StartPoint"), lengthInput, AngleInputOf(true));
                    break;
                case LineMode.ParallelDist:
                    LengthInput distanceInput = new LengthInput("Line.Distance");
                    // The sign of a typed distance is dropped; the side comes only from the mouse,
                    // through side.
                    distanceInput.SetLengthEvent += d => Math.Abs(d) > Precision.eps && Changed(() => distance = Math.Abs(d));
                    distanceInput.GetLengthEvent += () => distance;
                    distanceInput.CalculateLengthEvent += p => DistanceFromLine(p);
                    SetInput(CurveInputOf(0, "Line.Reference", c => c is Line), distanceInput);
                    break;
                case LineMode.ParallelPoint:
                    SetInput(CurveInputOf(0, "Line.Reference", c => c is Line), PointInput(0, "Line.ThroughPoint"));
                    break;
                case LineMode.PointPerp:
                    SetInput(CurveInputOf(0, "Line.Curve", c => true), PointInput(0, "Line.StartPoint"));
                    break;
                case LineMode.MiddlePerp:
                    SetInput(PointInput(0, "Line.FirstPoint"), PointInput(1, "Line.SecondPoint"));
                    break;
                case LineMode.BisectAngle:
                case LineMode.CenterBetween:
                    SetInput(CurveInputOf(0, "Line.FirstLine", c => c is Line), CurveInputOf(1, "Line.SecondLine", c => c is Line));
                    break;
                case LineMode.PointTangent:
                    SetInput(PointInput(0, "Line.StartPoint"), CurveInputOf(0, "Line.Curve", c => true));
                    break;
                case LineMode.TwoTangents:
                    SetInput(CurveInputOf(0, "Line.FirstCurve", c => true), CurveInputOf(1, "Line.SecondCurve", c => true));
                    break;
                case LineMode.TangentAngle:
                    SetInput(CurveInputOf(0, "Line.Curve", c => true), AngleInputOf(false));
                    break;
                // Only CenterMark reaches this branch, and its input accepts only circles.
                default:
                    SetInput(CurveInputOf(0, "Line.Circle", c => c is Ellipse e && e.IsCircle));
                    break;
            }
            base.OnSetAction();
        }

        private bool Changed(System.Action change)
        {
            change();
            Update();
            return true;
        }

        private AngleInput AngleInputOf(bool fromStart)
        {
            AngleInput input = new AngleInput("Line.Angle", angle);
            input.SetAngleEvent += a => Changed(() => angle = a);
            input.GetAngleEvent += () => angle;
            // The angle is measured in plane coordinates, from the start point (PointLengthAngle)
            // or from the pick on the curve (TangentAngle) to the mouse. A mouse 1 right and 1 up
            // of that point gives Atan2(1, 1), that is 45°.
            input.CalculateAngleEvent += p =>
            {
                GeoPoint2D c = ActiveDrawingPlane.Project(fromStart ? points[0] : picks[0]), q = ActiveDrawingPlane.Project(p);
                return Math.Atan2(q.y - c.y, q.x - c.x);
            };
            return input;
        }

        private GeoPointInput PointInput(int index, string resourceId)
        {
            GeoPointInput input = new GeoPointInput(resourceId) { DefinesBasePoint = index == 0 };
            input.SetGeoPointExEvent += (p, didSnap) =>
            {
                // A second point equal to the first is refused, since the two points would give no
                // bisector.
                if (index == 1 && Precision.IsEqual(p, points[0])) return false;
                GeoPoint old = points[index];
                bool wasGiven = given[index];
                points[index] = p;
                given[index] = true;
                // The point is kept when Update builds a line, or when this input does not
                // complete its mode. Otherwise the old point and flag come back and the input is
                // refused, so the last good state stays in the fields.
                if (Update() || !Completes(index)) return true;
                points[index] = old;
                given[index] = wasGiven;
                return false;
            };
            input.GetGeoPointEvent += () => points[index];
            return input;
        }

        /// <summary>True if the point input is the one that completes the construction.</summary>
        private bool Completes(int index)
        {
            return mode == LineMode.ParallelPoint || mode == LineMode.PointPerp || (mode == LineMode.MiddlePerp && index == 1);
        }

        private CurveInput CurveInputOf(int index, string resourceId, Func<ICurve, bool> accept)
        {
            CurveInput input = new CurveInput(resourceId);
            input.MouseOverCurvesEvent += (sender, picked, up) =>
            {
                // Takes the first picked curve that suits the mode and is not the curve already
                // held in the other slot. So BisectAngle, CenterBetween and TwoTangents need two
                // different objects.
                ICurve curve = picked.FirstOrDefault(c => accept(c) && !ReferenceEquals(c, curves[1 - index]));
                if (curve == null) return false;
                ICurve old = curves[index];
                GeoPoint oldPick = picks[index];
                curves[index] = curve;
                picks[index] = CurrentMousePosition;
                sender.SetCurves(new[] { curve }, curve);
                // Tells whether this curve pick completes its mode; the same rollback as for
                // points follows. For PointTangent the curve is the second input, whatever its
                // index.
                bool completes = mode == LineMode.CenterMark || (index == 1 && (mode == LineMode.BisectAngle || mode == LineMode.CenterBetween || mode == LineMode.TwoTangents)) || mode == LineMode.PointTangent;
                if (Update() || !completes) return true;
                curves[index] = old;
                picks[index] = oldPick;
                return false;
            };
            return input;
        }

        private double DistanceFromLine(GeoPoint p)
        {
            if (!(curves[0] is Line line)) return distance;
            ICurve2D l2d = line.GetProjectedCurve(ActiveDrawingPlane);
            GeoPoint2D q = ActiveDrawingPlane.Project(p);
            GeoVector2D d = l2d.EndPoint - l2d.StartPoint;
            // This is the sign of the 2D cross product of the line's direction and the vector from
            // its start to the mouse. With the line running from (0,0) along +x, a mouse at (3,2)
            // gives 1·2 − 0·3 = 2, so side is 1. A mouse at (3,−2) gives side −1. Update then
            // offsets by side times the normalised Normal ^ direction.
            side = d.x * (q.y - l2d.StartPoint.y) - d.y * (q.x - l2d.StartPoint.x) >= 0.0 ? 1 : -1;
            // The projected line's MinDistance to the mouse becomes the distance while the mouse
            // moves.
            return l2d.MinDistance(q);
        }

        /// <summary>Builds the result lines from what is given; false if they can't be built (yet).</summary>
        private bool Update()
        {
            Plane plane = ActiveDrawingPlane;
            List<Line> lines = new List<Line>();
            switch (mode)
            {
                case LineMode.PointLengthAngle:
                    // The end is found in plane coordinates: a start projecting to (1, 1), with
                    // length 10 and angle 90°, gives (1, 11), which is then mapped back to global
                    // space.
                    if (given[0]) lines.Add(Line.TwoPoints(points[0], plane.ToGlobal(plane.Project(points[0]) + length * new GeoVector2D(Math.Cos(angle), Math.Sin(angle)))));
                    break;
                case LineMode.ParallelDist:
                    if (curves[0] is Line reference)
                    {
                        // The cross product lies at right angles to the reference. It is a null
                        // vector for a reference of no length or one along the normal, and then no
                        // line is made.
                        GeoVector offset = plane.Normal ^ (reference.EndPoint - reference.StartPoint);
                        if (!offset.IsNullVector()) lines.Add(Line.TwoPoints(reference.StartPoint + side * distance * offset.Normalized, reference.EndPoint + side * distance * offset.Normalized));
                    }
                    break;
                case LineMode.ParallelPoint:
                    // The parallel has the reference's direction and length and starts at the
                    // given point.
                    if (curves[0] is Line parallel && given[0]) lines.Add(Line.TwoPoints(points[0], points[0] + (parallel.EndPoint - parallel.StartPoint)));
                    break;
                case LineMode.PointPerp:
                    if (curves[0] != null && given[0])
                    {
                        GeoPoint2D[] feet = curves[0].GetProjectedCurve(plane).PerpendicularFoot(plane.Project(points[0]));
                        if (feet.Length > 0)
                        {
                            GeoPoint2D start = plane.Project(points[0]);
                            // Of several perpendicular feet, the one nearest the start point is
                            // used. A start point lying on the curve gives no line.
                            GeoPoint foot = plane.ToGlobal(feet.OrderBy(f => f | start).First());
                            if ((foot | points[0]) > Precision.eps) lines.Add(Line.TwoPoints(points[0], foot));
                        }
                    }
                    break;
                case LineMode.MiddlePerp:
                    if (given[1])
                    {
                        GeoPoint middle = new GeoPoint(points[0], points[1]);
                        GeoVector across = plane.Normal ^ (points[1] - points[0]);
                        // across is at right angles to both the normal and the segment. The line
                        // runs half of it to each side of middle.
                        if (!across.IsNullVector()) lines.Add(Line.TwoPoints(middle - 0.5 * across, middle + 0.5 * across));
                    }
                    break;
                case LineMode.BisectAngle:
                    if (curves[0] is Line a && curves[1] is Line b && Crossing(plane, a, b, out GeoPoint vertex))
                    {
                        GeoVector d1 = Leg(a, vertex, picks[0]), d2 = Leg(b, vertex, picks[1]);
                        // Adding the unit legs gives the bisector of the two picked sides. Legs
                        // along +x and +y give (1, 1), that is 45°. Opposite legs cancel to a null
                        // vector and give no line. The bisector gets the mean length of the two
                        // legs.
                        GeoVector bisector = d1.Normalized + d2.Normalized;
                        if (!bisector.IsNullVector()) lines.Add(Line.TwoPoints(vertex, vertex + ((d1.Length + d2.Length) / 2.0) * bisector.Normalized));
                    }
                    break;
                case LineMode.CenterBetween:
                    if (curves[0] is Line c1 && curves[1] is Line c2)
                    {
                        // Ends are paired start with start and end with end, unless crosswise
                        // pairing is shorter in total, so lines drawn in opposite directions still
                        // pair up correctly. For example, take c1 from (0,0) to (10,0) and c2 from
                        // (10,2) to (0,2). Straight pairing sums about 10.2 + 10.2 = 20.4,
                        // crosswise pairing sums 2 + 2 = 4, so reversed is true.
                        bool reversed = (c1.StartPoint | c2.StartPoint) + (c1.EndPoint | c2.EndPoint) > (c1.StartPoint | c2.EndPoint) + (c1.EndPoint | c2.StartPoint);
                        GeoPoint s = new GeoPoint(c1.StartPoint, reversed ? c2.EndPoint : c2.StartPoint), e = new GeoPoint(c1.EndPoint, reversed ? c2.StartPoint : c2.EndPoint);
                        if ((s | e) > Precision.eps) lines.Add(Line.TwoPoints(s, e));
                    }
                    break;
                case LineMode.PointTangent:
                    if (given[0] && curves[0] != null)
                    {
                        GeoPoint2D from = plane.Project(points[0]);
                        GeoPoint2D[] touches = curves[0].GetProjectedCurve(plane).TangentPoints(from, plane.Project(picks[0]));
                        // The pick on the curve guides TangentPoints and also chooses, of several
                        // touch points, the one nearest to it.
                        if (touches.Length > 0) lines.Add(Line.TwoPoints(points[0], plane.ToGlobal(touches.OrderBy(t => t | plane.Project(picks[0])).First())));
                    }
                    break;
                case LineMode.TwoTangents:
                    if (curves[0] != null && curves[1] != null)
                    {
                        GeoPoint2D[] pairs = Curves2D.TangentLines(curves[0].GetProjectedCurve(plane), curves[1].GetProjectedCurve(plane), plane.Project(picks[0]), plane.Project(picks[1]));
                        // Only the first two points returned are used, as the line's two ends.
                        if (pairs.Length >= 2) lines.Add(Line.TwoPoints(plane.ToGlobal(pairs[0]), plane.ToGlobal(pairs[1])));
                    }
                    break;
                case LineMode.TangentAngle:
                    if (curves[0] != null)
                    {
                        GeoVector direction = plane.ToGlobal(new GeoVector2D(Math.Cos(angle), Math.Sin(angle)));
                        double[] positions = curves[0].TangentPosition(direction);
                        if (positions.Length > 0)
                        {
                            // Of the curve's points with a tangent in that direction, the one
                            // nearest the pick is used. The line is centred on it.
                            GeoPoint touch = positions.Select(t => curves[0].PointAt(t)).OrderBy(p => p | picks[0]).First();
                            lines.Add(Line.TwoPoints(touch - (length / 2.0) * direction, touch + (length / 2.0) * direction));
                        }
                    }
                    break;
                default:
                    if (curves[0] is Ellipse circle)
                    {
                        // Each arm reaches 20% beyond the circle: a radius of 5 gives half = 6, so
                        // each line is 12 long.
                        double half = circle.Radius * 1.2;
                        lines.Add(Line.TwoPoints(circle.Center - half * plane.DirectionX.Normalized, circle.Center + half * plane.DirectionX.Normalized));
                        lines.Add(Line.TwoPoints(circle.Center - half * plane.DirectionY.Normalized, circle.Center + half * plane.DirectionY.Normalized));
                    }
                    break;
            }
            // The feedback and result are made anew on every call. Lines shorter than
            // Precision.eps are dropped, and the return value, which tells whether any line
            // remains, drives the rollback of a completing input.
            FeedBack.ClearAll();
            result = new GeoObjectList();
            foreach (Line line in lines)
            {
                if (line.Length < Precision.eps) continue;
                Frame.Project?.SetDefaults(line);
                result.Add(line);
                FeedBack.Add(line);
            }
            return result.Count > 0;
        }

        private static bool Crossing(Plane plane, Line a, Line b, out GeoPoint vertex)
        {
            vertex = GeoPoint.Origin;
            GeoPoint2DWithParameter[] crossing = a.GetProjectedCurve(plane).Intersect(b.GetProjectedCurve(plane));
            // Parallel lines have no crossing, so BisectAngle gives no line for them.
            if (crossing.Length == 0) return false;
            vertex = plane.ToGlobal(crossing[0].p);
            return true;
        }

        /// <summary>The direction of the line from the vertex towards the picked side, as long as the line reaches there.</summary>
        private static GeoVector Leg(Line line, GeoPoint vertex, GeoPoint pick)
        {
            // The end nearer the pick sets the leg's direction from the vertex. If that end is the
            // vertex itself, the line's own direction is used instead.
            GeoPoint far = (line.StartPoint | pick) < (line.EndPoint | pick) ? line.StartPoint : line.EndPoint;
            GeoVector leg = far - vertex;
            return leg.IsNullVector() ? line.EndPoint - line.StartPoint : leg;
        }

        public override void OnDone()
        {
            FeedBack.ClearAll();
            Model model = (CurrentMouseView ?? Frame.ActiveView)?.Model;
            // Nothing is added when the last Update built no line.
            if (result.Count == 0 || model == null) return;
            using (Frame.Project.Undo.UndoFrame)
            {
                if (mode == LineMode.CenterBetween || mode == LineMode.CenterMark)
                {
                    // centre lines go on the shared centre-line layer; one made now is not yet among the visible layers of the views
                    bool made = Frame.Project.LayerList.Find(CenterLineAttributes.LayerName) == null;
                    CenterLineAttributes.Apply(Frame.Project, result.OfType<Line>());
                    if (made) foreach (ModelView view in Frame.AllViews.OfType<ModelView>()) view.SetLayerVisibility(result[0].Layer, true);
                }
                model.Add(result);
            }
        }
    }
}
