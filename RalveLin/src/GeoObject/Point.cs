/*
 * Models a single point with a paint symbol, a symbol size and its own colour. The bounding cube,
 * hit tests, position and snapping all reduce to that one location. Each setter wraps its
 * assignment in a Changing scope, or a ChangingAttribute scope for the colour. Clone and
 * CopyAttributes carry the colour, while CopyGeometry copies only location, symbol and size.
 */
using System;
using RalveLin.Attribute;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A point object, painted with a symbol of the given size (in pixels).
    /// </summary>
    [Serializable]
    public class Point : IGeoObjectImpl, IColorDef
    {
        private GeoPoint location;
        private PointSymbol symbol = PointSymbol.Cross;
        private double size = 5.0;
        private ColorDef colorDef;

        protected Point()
        {
        }

        public static Point Construct() => new Point();

        public GeoPoint Location
        {
            get => location;
            set { using (new Changing(this, "Location")) { location = value; } }
        }

        public PointSymbol Symbol
        {
            get => symbol;
            set { using (new Changing(this, "Symbol")) { symbol = value; } }
        }

        public double Size
        {
            get => size;
            set { using (new Changing(this, "Size")) { size = value; } }
        }

        public ColorDef ColorDef
        {
            get => colorDef;
            set { using (new ChangingAttribute(this, "ColorDef", colorDef)) { colorDef = value; } }
        }

        public void SetTopLevel(ColorDef newValue, bool overwriteChildNullColor = false) => ColorDef = newValue;

        public override IGeoObject Clone()
        {
            Point result = Construct();
            result.location = location;
            result.symbol = symbol;
            result.size = size;
            // The colour is not copied here but by the CopyAttributes override below, which takes
            // it from any IColorDef source.
            result.CopyAttributes(this);
            return result;
        }

        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            Point other = (Point)toCopyFrom;
            using (new Changing(this)) { location = other.location; symbol = other.symbol; size = other.size; }
        }

        public override void CopyAttributes(IGeoObject toCopyFrom)
        {
            base.CopyAttributes(toCopyFrom);
            // A source without IColorDef leaves the colour unchanged.
            if (toCopyFrom is IColorDef other) colorDef = other.ColorDef;
        }

        public override void Modify(ModOp m)
        {
            using (new Changing(this, "Modify")) { location = m * location; }
        }

        public override BoundingCube GetBoundingCube()
        {
            // Starts empty and takes only the one location, which gives a cube of zero extent.
            BoundingCube result = BoundingCube.EmptyBoundingCube;
            result.MinMax(location);
            return result;
        }

        public override bool HitTest(ref BoundingCube cube, double precision) => cube.Contains(location, precision);

        /// <summary>
        /// Only the projected location counts; the painted size of the symbol plays no part.
        /// </summary>
        public override bool HitTest(Projection projection, BoundingRect rect, bool onlyInside) => rect.Contains(projection.ProjectUnscaled(location));

        public override bool HitTest(Projection.PickArea area, bool onlyInside) => area.Area.Contains(area.Projection.ProjectUnscaled(location));

        /// <summary>
        /// Signed distance of the point along the unit direction from fromHere. For example,
        /// location (3,4,0), fromHere at the origin and direction (0,2,0) give 4.
        /// </summary>
        public override double Position(GeoPoint fromHere, GeoVector direction, double precision) => (location - fromHere) * direction.Normalized;

        /// <summary>The point object is a snap point itself.</summary>
        public override void FindSnapPoint(SnapPointFinder spf)
        {
            if (!spf.Accept(this)) return;
            // Either snap flag makes the location a candidate, and in both cases it is reported as
            // an object snap point.
            if (spf.SnapToObjectSnapPoint || spf.SnapToObjectPoint) spf.Check(location, this, SnapPointFinder.DidSnapModes.DidSnapToObjectSnapPoint);
        }

        public override void PaintTo3D(IPaintTo3D paintTo3D)
        {
            SetPaintColor(paintTo3D, colorDef);
            paintTo3D.Points(new[] { location }, (float)size, symbol);
        }
    }
}
