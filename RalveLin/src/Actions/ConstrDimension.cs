/*
 * Builds one dimension object for a chosen kind and keeps it as a hidden active object while the
 * inputs arrive. Point inputs fill the points and given arrays by index, and curve inputs fill
 * curves and curvePicks. Every accepted input calls Update, which clears the dimension's points
 * and rebuilds them from what is given so far. The preview appears only once Update succeeds. The
 * final placement input sets the dimension line reference. On a layout, OnDone links the finished
 * dimension to the model edges of the first patch that accepts it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Dimensions in the drawing plane with the project's current dimension style: horizontal, vertical or
    /// aligned (sloping) between two points; the distance of a point from a line; the radius or diameter of a
    /// circle or arc; the angle between two lines, of three points (vertex first) or of two lines given by
    /// two points each. The last input places the dimension line (or the text) where the mouse is. Input
    /// that measures nothing (coincident points, parallel lines, a curve that is no circle) is refused.
    /// </summary>
    internal class ConstrDimension : ConstructAction
    {
        /// <summary>
        /// The kind decides the ID, the input list in OnSetAction and the branch taken in Update.
        /// </summary>
        internal enum DimensionKind
        {
            Horizontal,
            Vertical,
            Sloping,
            Distance,
            Radius,
            Diameter,
            AngleObjects,
            Angle3Points,
            Angle4Points
        }

        private readonly DimensionKind kind;
        private Dimension dimension;
        private readonly GeoPoint[] points = new GeoPoint[4];
        /// <summary>
        /// Flags which point slots hold an input, since a slot's default point cannot tell that.
        /// </summary>
        private readonly bool[] given = new bool[4];
        private readonly ICurve[] curves = new ICurve[2];
        /// <summary>
        /// Mouse positions at the time each curve was picked; SetAngle uses them to choose the side
        /// of each line.
        /// </summary>
        private readonly GeoPoint[] curvePicks = new GeoPoint[2];
        private GeoPoint place;

        public ConstrDimension(DimensionKind kind)
        {
            this.kind = kind;
        }

        public override string GetID()
        {
            switch (kind)
            {
                case DimensionKind.AngleObjects: return "Constr.Angle.Dimension.Objects";
                case DimensionKind.Angle3Points: return "Constr.Angle.Dimension.3p";
                case DimensionKind.Angle4Points: return "Constr.Angle.Dimension.4p";
                // For example, Radius gives "Constr.Radius.Dimension".
                default: return "Constr." + kind + ".Dimension";
            }
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            // Clears given points and picked curves so a new run starts empty.
            for (int i = 0; i < 4; i++) given[i] = false;
            curves[0] = curves[1] = null;
            dimension = Dimension.Construct();
            Frame.Project?.SetDefaults(dimension);
            // The project's current style is used only when there is one; otherwise the dimension
            // keeps its defaults.
            if (Frame.Project?.DimensionStyleList?.Current != null) dimension.DimensionStyle = Frame.Project.DimensionStyleList.Current;
            dimension.Normal = ActiveDrawingPlane.Normal;
            GeoPointInput placeInput = new GeoPointInput("Dimension.Position");
            placeInput.SetGeoPointExEvent += (p, didSnap) => { place = p; return Update(); };
            placeInput.GetGeoPointEvent += () => place;
            switch (kind)
            {
                case DimensionKind.Horizontal:
                case DimensionKind.Vertical:
                case DimensionKind.Sloping:
                    SetInput(PointInput(0, "Dimension.FirstPoint"), PointInput(1, "Dimension.SecondPoint"), placeInput);
                    break;
                case DimensionKind.Distance:
                    // The point shares slot 0 with the line, so LastPointIndex is 0 for this kind.
                    SetInput(CurveInputOf(0, "Dimension.Line", c => c is Line), PointInput(0, "Dimension.Point"), placeInput);
                    break;
                case DimensionKind.Radius:
                case DimensionKind.Diameter:
                    // Only ellipses that are circles are accepted, so radius and diameter always
                    // have a single radius.
                    SetInput(CurveInputOf(0, "Dimension.Circle", c => c is Ellipse e && e.IsCircle), placeInput);
                    break;
                case DimensionKind.AngleObjects:
                    SetInput(CurveInputOf(0, "Dimension.FirstLine", c => c is Line), CurveInputOf(1, "Dimension.SecondLine", c => c is Line), placeInput);
                    break;
                case DimensionKind.Angle3Points:
                    SetInput(PointInput(0, "Dimension.Vertex"), PointInput(1, "Dimension.FirstPoint"), PointInput(2, "Dimension.SecondPoint"), placeInput);
                    break;
                default:
                    SetInput(PointInput(0, "Dimension.FirstLineStart"), PointInput(1, "Dimension.FirstLineEnd"), PointInput(2, "Dimension.SecondLineStart"), PointInput(3, "Dimension.SecondLineEnd"), placeInput);
                    break;
            }
            ActiveObject = dimension;
            // The dimension stays hidden until Update returns true.
            ShowActiveObject = false;
            base.OnSetAction();
        }

        /// <summary>A dimension placed on a drawing view of a layout is linked to the model edges it measures (a point
        /// within the pick radius of an edge or of its end is taken onto it), so that it follows the model.</summary>
        public override void OnDone()
        {
            if ((CurrentMouseView ?? Frame.ActiveView) is LayoutView sheet)
            {
                // Converts the pick radius from device units to world units on the sheet.
                double tolerance = sheet.PickRadius * sheet.Projection.DeviceToWorldFactor;
                foreach (LayoutPatch patch in sheet.Layout.Patches)
                {
                    // Only the first patch whose edges the dimension can be tied to is used,
                    // because of the break below.
                    if (!AssociativeDimensionSupport.TryCreate(patch, dimension, tolerance, out AssociativeDimensionData data)) continue;
                    dimension.ChangeAssociativeDimension(data);
                    AssociativeDimensionSupport.Update(patch, dimension, AssociativeDimensionSupport.BuildEdgeLookup(patch.Model), false);
                    break;
                }
            }
            base.OnDone();
        }

        private GeoPointInput PointInput(int index, string resourceId)
        {
            // Only the first point of a kind sets the base point.
            GeoPointInput input = new GeoPointInput(resourceId) { DefinesBasePoint = index == 0 };
            input.SetGeoPointExEvent += (p, didSnap) =>
            {
                // the end of a leg or line must differ from where it starts
                if (index % 2 == 1 && given[index - 1] && Precision.IsEqual(p, points[index - 1])) return false;
                // The vertex is slot 0, so the second leg's end is checked against it; slot 1
                // against the vertex is covered by the line above.
                if (kind == DimensionKind.Angle3Points && index == 2 && Precision.IsEqual(p, points[0])) return false;
                GeoPoint old = points[index];
                points[index] = p;
                given[index] = true;
                // The dimension line follows the newest point until the placement input moves it.
                place = p;
                // Earlier points are accepted even though Update fails without the later inputs.
                if (Update() || index != LastPointIndex) return true;
                // the last point must give something to measure
                points[index] = old;
                given[index] = false;
                return false;
            };
            input.GetGeoPointEvent += () => points[index];
            return input;
        }

        /// <summary>
        /// The index of the point input that must complete a measurable dimension.
        /// </summary>
        private int LastPointIndex
        {
            get
            {
                switch (kind)
                {
                    case DimensionKind.Angle3Points: return 2;
                    case DimensionKind.Angle4Points: return 3;
                    case DimensionKind.Distance: return 0;
                    default: return 1;
                }
            }
        }

        private CurveInput CurveInputOf(int index, string resourceId, Func<ICurve, bool> accept)
        {
            CurveInput input = new CurveInput(resourceId);
            input.MouseOverCurvesEvent += (sender, picked, up) =>
            {
                // Candidates are the picked curves and, for radius or diameter on a layout, the
                // view circles. A curve already held in the other slot is skipped, so the two
                // angle lines differ.
                ICurve curve = picked.Concat(DrawingViewCircles()).FirstOrDefault(c => accept(c) && !ReferenceEquals(c, curves[1 - index]));
                if (curve == null) return false;
                sender.SetCurves(new[] { curve }, curve);
                curves[index] = curve;
                curvePicks[index] = CurrentMousePosition;
                return true;
            };
            return input;
        }

        /// <summary>For a radius or diameter on a layout: the circles (in paper coordinates) that the drawing views show of the
        /// model's circular edges under the mouse.</summary>
        private IEnumerable<ICurve> DrawingViewCircles()
        {
            // Yields circles only for radius or diameter with the mouse over a layout view.
            if ((kind != DimensionKind.Radius && kind != DimensionKind.Diameter) || !(CurrentMouseView is LayoutView sheet)) yield break;
            double tolerance = sheet.PickRadius * sheet.Projection.DeviceToWorldFactor;
            foreach (LayoutPatch patch in sheet.Layout.Patches)
            {
                if (!patch.ViewVisible || patch.Projection == null) continue;
                // A paper point is factor times the unscaled projection plus (dx, dy).
                patch.Projection.GetPlacement(out double factor, out double dx, out double dy);
                foreach (Edge edge in AssociativeDimensionSupport.EnumerateEdges(patch.Model))
                {
                    // a circle that faces the view is seen as a circle
                    if (!(edge.Curve3D is Ellipse ellipse) || !ellipse.IsCircle || !Precision.SameDirection(ellipse.Normal, patch.Projection.Direction, true)) continue;
                    GeoPoint2D projected = patch.Projection.ProjectUnscaled(ellipse.Center);
                    GeoPoint center = new GeoPoint(factor * projected.x + dx, factor * projected.y + dy, 0.0);
                    // With factor 0.5 and radius 20, the paper radius is 10. A mouse 10.3 from the
                    // center is accepted when the tolerance is at least 0.3.
                    if (Math.Abs((CurrentMousePosition - center).Length - Math.Abs(factor) * ellipse.Radius) > tolerance) continue;
                    Ellipse circle = Ellipse.Construct();
                    // The absolute value keeps the radius positive when the factor is negative.
                    circle.SetCirclePlaneCenterRadius(Plane.XYPlane, center, Math.Abs(factor) * ellipse.Radius);
                    yield return circle;
                }
            }
        }

        /// <summary>Makes the dimension from what is given; false if it measures nothing.</summary>
        private bool Update()
        {
            Plane plane = ActiveDrawingPlane;
            while (dimension.PointCount > 0) dimension.RemovePoint(0);
            bool ok = false;
            switch (kind)
            {
                case DimensionKind.Horizontal:
                case DimensionKind.Vertical:
                case DimensionKind.Sloping:
                    if (!given[1]) break;
                    // Horizontal measures along the plane's X axis, vertical along its Y axis, and
                    // sloping along the line between the two points.
                    GeoVector direction = kind == DimensionKind.Horizontal ? plane.DirectionX : kind == DimensionKind.Vertical ? plane.DirectionY : points[1] - points[0];
                    ok = SetLinear(kind == DimensionKind.Sloping ? Dimension.EDimType.DimParallel : Dimension.EDimType.DimLinear, direction, points[0], points[1]);
                    break;
                case DimensionKind.Distance:
                    if (!(curves[0] is Line line) || !given[0]) break;
                    GeoVector along = line.EndPoint - line.StartPoint;
                    // The foot of the perpendicular from the point onto the line.
                    GeoPoint foot = line.PointAt(line.PositionOf(points[0]));
                    // A point on the line has no distance to measure.
                    if ((foot | points[0]) < Precision.eps) break;
                    // Measures along the perpendicular from the foot to the point.
                    ok = SetLinear(Dimension.EDimType.DimParallel, foot - points[0], foot, points[0]);
                    break;
                case DimensionKind.Radius:
                case DimensionKind.Diameter:
                    if (!(curves[0] is Ellipse circle)) break;
                    dimension.DimType = kind == DimensionKind.Radius ? Dimension.EDimType.DimRadius : Dimension.EDimType.DimDiameter;
                    dimension.AddPoint(circle.Center);
                    dimension.Radius = circle.Radius;
                    dimension.DimLineRef = place;
                    ok = true;
                    break;
                case DimensionKind.AngleObjects:
                    // The pick positions tell which side of each line the angle lies on.
                    if (curves[0] is Line l1 && curves[1] is Line l2) ok = SetAngle(l1.StartPoint, l1.EndPoint, curvePicks[0], l2.StartPoint, l2.EndPoint, curvePicks[1]);
                    break;
                case DimensionKind.Angle3Points:
                    if (!given[2]) break;
                    dimension.SetAngleLegs(points[0], points[1], points[2], place);
                    ok = true;
                    break;
                default:
                    // The second point of each line serves as its pick, so each leg points toward
                    // that point.
                    if (given[3]) ok = SetAngle(points[0], points[1], points[1], points[2], points[3], points[3]);
                    break;
            }
            ShowActiveObject = ok;
            // The dimension is recalculated only when its data is complete.
            if (ok) dimension.Recalc();
            return ok;
        }

        private bool SetLinear(Dimension.EDimType type, GeoVector direction, GeoPoint a, GeoPoint b)
        {
            // Refuses when the points' separation along the direction is under eps. For example,
            // horizontal with (0,0) and (0,5) gives (b-a)·X = 0 and is refused.
            if (direction.IsNullVector() || Math.Abs((b - a) * direction.Normalized) < Precision.eps) return false;
            dimension.DimType = type;
            dimension.DimLineDirection = direction;
            dimension.AddPoint(a);
            dimension.AddPoint(b);
            dimension.DimLineRef = place;
            return true;
        }

        /// <summary>The angle between the lines through (s1, e1) and (s2, e2) at their crossing, measured on the sides of the picks.</summary>
        private bool SetAngle(GeoPoint s1, GeoPoint e1, GeoPoint pick1, GeoPoint s2, GeoPoint e2, GeoPoint pick2)
        {
            Plane plane = ActiveDrawingPlane;
            GeoPoint2D a1 = plane.Project(s1), b1 = plane.Project(e1), a2 = plane.Project(s2), b2 = plane.Project(e2);
            GeoVector2D d1 = b1 - a1, d2 = b2 - a2;
            double det = d1.x * d2.y - d1.y * d2.x;
            // Treats the lines as parallel when the cross product is tiny relative to both
            // lengths.
            if (Math.Abs(det) < Precision.eps * d1.Length * d2.Length) return false;
            double t = ((a2.x - a1.x) * d2.y - (a2.y - a1.y) * d2.x) / det;
            GeoPoint vertex = plane.ToGlobal(a1 + t * d1);
            // the legs point from the vertex towards the picked parts
            GeoVector leg1 = plane.ToGlobal(b1) - plane.ToGlobal(a1), leg2 = plane.ToGlobal(b2) - plane.ToGlobal(a2);
            // a pick on the vertex tells no side: the line's other point does
            if ((pick1 - vertex).Length < Precision.eps) pick1 = s1;
            if ((pick2 - vertex).Length < Precision.eps) pick2 = s2;
            // Continuing the example, a pick at (0.5,0) gives pick - vertex = (-1.5,0) against
            // leg1 (1,0). The dot product is negative, so leg1 becomes (-1,0).
            if ((pick1 - vertex) * leg1 < 0.0) leg1 = -leg1;
            if ((pick2 - vertex) * leg2 < 0.0) leg2 = -leg2;
            dimension.SetAngleLegs(vertex, vertex + leg1, vertex + leg2, place);
            return true;
        }

    }
}
