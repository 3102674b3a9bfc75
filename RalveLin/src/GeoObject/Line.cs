/*
 * Represents a straight segment by its two stored points, with position 0 at the start and 1 at
 * the end. Geometric edits such as the point setters, Reverse, Trim, Extend, Modify and
 * CopyGeometry go through SetTwoPoints, which assigns both points inside a Changing scope. The
 * public constructor and Clone write the fields directly instead. Position queries map linearly
 * between parameters and points, and serialization stores both points under fixed keys after the
 * base data.
 */
using System;
using System.Runtime.Serialization;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A straight line segment from StartPoint to EndPoint.
    /// </summary>
    [Serializable]
    public class Line : GeneralCurve, ICurve, ISerializable
    {
        private GeoPoint startPoint;
        private GeoPoint endPoint;

        /// <summary>
        /// Leaves both points at their defaults; Construct uses it, and the points are set
        /// afterwards.
        /// </summary>
        protected Line() { }
        public Line(GeoPoint startPoint, GeoPoint endPoint)
        {
            this.startPoint = startPoint;
            this.endPoint = endPoint;
        }
        public static Line Construct() => new Line();
        public static Line MakeLine(GeoPoint startPoint, GeoPoint endPoint)
        {
            // Goes through SetTwoPoints, so unlike the public constructor the assignment happens
            // inside a Changing scope.
            Line res = Construct();
            res.SetTwoPoints(startPoint, endPoint);
            return res;
        }
        public static Line TwoPoints(GeoPoint startPoint, GeoPoint endPoint) => MakeLine(startPoint, endPoint);
        public void SetTwoPoints(GeoPoint startPoint, GeoPoint endPoint)
        {
            using (new Changing(this))
            {
                this.startPoint = startPoint;
                this.endPoint = endPoint;
            }
        }
        /// <summary>
        /// Moves the line of an associative center line onto its recomputed end points.
        /// </summary>
        internal bool ApplyAssociativeCenterLine(GeoPoint startPoint, GeoPoint endPoint, bool undo)
        {
            // The undo flag is not read here, and the result is always true.
            SetTwoPoints(startPoint, endPoint);
            return true;
        }

        public override GeoPoint StartPoint
        {
            get => startPoint;
            set => SetTwoPoints(value, endPoint);
        }
        public override GeoPoint EndPoint
        {
            get => endPoint;
            set => SetTwoPoints(startPoint, value);
        }
        protected override double[] GetBasePoints() => new double[] { 0.0, 1.0 };
        /// <summary>
        /// Linear interpolation: position 0.5 on a line from (0,0,0) to (4,0,0) gives (2,0,0);
        /// positions outside 0..1 give points on the extended line.
        /// </summary>
        public override GeoPoint PointAt(double position) => startPoint + position * (endPoint - startPoint);
        /// <summary>
        /// Not normalized, so its length equals the segment length, and it is the same at every
        /// position.
        /// </summary>
        public override GeoVector DirectionAt(double position) => endPoint - startPoint;
        public override bool TryPointDeriv2At(double position, out GeoPoint point, out GeoVector deriv, out GeoVector deriv2)
        {
            point = PointAt(position);
            deriv = endPoint - startPoint;
            deriv2 = GeoVector.NullVector;
            return true;
        }
        public override double Length => startPoint | endPoint;
        /// <summary>
        /// For example, length 3 on a line of length 12 gives 0.25; a zero-length line makes this a
        /// double division by zero.
        /// </summary>
        public override double PositionAtLength(double length) => length / Length;
        public override double PositionOf(GeoPoint p)
        {
            GeoVector dir = endPoint - startPoint;
            double l2 = dir * dir;
            // A degenerate line has no direction, so every point maps to position 0 rather than
            // dividing by zero.
            if (l2 == 0.0) return 0.0;
            // Projection onto the segment: start (0,0,0), end (10,0,0) and p (3,5,0) give 30 / 100
            // = 0.3; the result is not clamped to 0..1.
            return ((p - startPoint) * dir) / l2;
        }
        public override double PositionOf(GeoPoint p, Plane pl)
        {
            // The same projection, done in the plane's 2D coordinates, so offsets normal to the
            // plane are ignored.
            GeoPoint2D s = pl.Project(startPoint), e = pl.Project(endPoint), q = pl.Project(p);
            GeoVector2D dir = e - s;
            double l2 = dir * dir;
            if (l2 == 0.0) return 0.0;
            return ((q - s) * dir) / l2;
        }
        public override void Reverse()
        {
            SetTwoPoints(endPoint, startPoint);
        }
        public override void Trim(double startPos, double endPos)
        {
            SetTwoPoints(PointAt(startPos), PointAt(endPos));
        }
        public override ICurve[] Split(double position)
        {
            // A position at or beyond either end cannot split the line, so a single clone is
            // returned.
            if (position <= 0.0 || position >= 1.0) return new ICurve[] { (ICurve)Clone() };
            GeoPoint m = PointAt(position);
            Line l1 = (Line)Clone(), l2 = (Line)Clone();
            l1.SetTwoPoints(startPoint, m);
            l2.SetTwoPoints(m, endPoint);
            return new ICurve[] { l1, l2 };
        }
        public override bool Extend(double atStart, double atEnd)
        {
            GeoVector dir = endPoint - startPoint;
            double l = dir.Length;
            if (l == 0.0) return false;
            // Normalizing makes atStart and atEnd absolute distances rather than fractions of the
            // length.
            dir = (1.0 / l) * dir;
            // The start moves backwards and the end forwards; a negative value shortens that end.
            SetTwoPoints(startPoint - atStart * dir, endPoint + atEnd * dir);
            return true;
        }
        public override IGeoObject Clone()
        {
            Line res = Construct();
            res.startPoint = startPoint;
            res.endPoint = endPoint;
            res.CopyAttributes(this);
            return res;
        }
        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            Line other = (Line)toCopyFrom;
            SetTwoPoints(other.startPoint, other.endPoint);
        }
        public override void Modify(ModOp m)
        {
            SetTwoPoints(m * startPoint, m * endPoint);
        }
        public override BoundingCube GetBoundingCube()
        {
            BoundingCube res = BoundingCube.EmptyBoundingCube;
            res.MinMax(startPoint);
            res.MinMax(endPoint);
            return res;
        }
        public override bool IsClosed => false;
        /// <summary>
        /// Any segment lies in infinitely many planes, so no single plane is determined.
        /// </summary>
        public override PlanarState GetPlanarState() => PlanarState.UnderDetermined;
        public override bool IsInPlane(Plane p)
        {
            // The segment lies in the plane when both ends are within Precision.eps of it.
            return Math.Abs(p.Distance(startPoint)) < Precision.eps && Math.Abs(p.Distance(endPoint)) < Precision.eps;
        }
        public override ICurve2D GetProjectedCurve(Plane p)
        {
            return new Line2D(p.Project(startPoint), p.Project(endPoint));
        }
        public override double[] TangentPosition(GeoVector direction)
        {
            return new double[0]; // a line has the same direction everywhere, no distinct position
        }
        public override double[] GetPlaneIntersection(Plane plane)
        {
            // These are signed distances; equal values mean the line runs parallel to the plane,
            // including when it lies in it.
            double d0 = plane.Distance(startPoint), d1 = plane.Distance(endPoint);
            if (d0 == d1) return new double[0];
            // Interpolates the signed distances: d0 = 2 and d1 = -6 give 2 / 8 = 0.25; a value
            // outside 0..1 means the plane meets the extended line beyond an end.
            return new double[] { d0 / (d0 - d1) };
        }
        public override ICurve Approximate(bool linesOnly, double maxError)
        {
            return (ICurve)Clone();
        }
        public override bool SameGeometry(ICurve other, double precision)
        {
            if (!(other is Line l)) return false;
            // Both orientations are accepted, so a reversed line counts as the same geometry.
            return ((startPoint | l.startPoint) < precision && (endPoint | l.endPoint) < precision) ||
                ((startPoint | l.endPoint) < precision && (endPoint | l.startPoint) < precision);
        }

        protected Line(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            // These keys must match the ones written in GetObjectData.
            startPoint = (GeoPoint)info.GetValue("StartPoint", typeof(GeoPoint));
            endPoint = (GeoPoint)info.GetValue("EndPoint", typeof(GeoPoint));
        }
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("StartPoint", startPoint);
            info.AddValue("EndPoint", endPoint);
        }
    }
}
