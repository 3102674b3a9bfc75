/*
 * Stores a dimension as measured points, one text record per segment, a dimension line reference
 * and direction, a radius, a normal and a style. Its visible parts are built on demand: Decompose
 * chooses a layout method by DimType, collects lines, arcs, symbols and texts tagged with user
 * data keys, and then applies layer, colour and line width. Bounding box, painting and snapping
 * all work from Decompose or from the stored points. Numbers pass through Measured and
 * FormatLengthForDisplay, whose unit conversion depends on a thread-static model set by
 * UseDisplayUnits. Most setters wrap their assignment in a Changing scope.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using RalveLin.Attribute;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A dimension: measured points, the dimension line (through DimLineRef along
    /// DimLineDirection), per-segment texts with prefix and postfix, terminal symbols and
    /// extension lines as given by the dimension style. Also the location symbols (balloon,
    /// marker, chamfer, datum identifier) as DimLocation.
    /// </summary>
    [Serializable]
    public partial class Dimension : IGeoObjectImpl, IColorDef
    {
        /// <summary>
        /// Baseline, Coordinate, Linear and the DIM_ names share the values of the Dim names, so
        /// each alias selects the same layout. DimPoints, DimCoord, DimParallel and DimLinear all
        /// go to DecomposeLinear.
        /// </summary>
        public enum EDimType
        {
            DimPoints,
            DimCoord,
            DimParallel,
            DimLinear,
            DimAngle,
            DimRadius,
            DimDiameter,
            DimLocation,
            DimLeader,
            Baseline = DimPoints,
            Coordinate = DimCoord,
            Linear = DimLinear,
            Angle = DimAngle,
            Radius = DimRadius,
            Diameter = DimDiameter,
            Leader = DimLeader,
            DIM_BASE_LINE = DimPoints,
            DIM_COORDINATE = DimCoord,
            DIM_LINEAR = DimLinear,
            DIM_ANGLE = DimAngle,
            DIM_RADIUS = DimRadius,
            DIM_DIAMETER = DimDiameter,
            DIM_LEADER = DimLeader
        }

        public enum ECalloutSequenceType
        {
            Integer,
            Alphabetic,
            Sequential
        }

        /// <summary>
        /// In DecomposeLocation, Balloon draws a circle, DatumIdentifier a square with the
        /// identifier inside, Marker a filled circle at the leader tip, and Chamfer a shoulder line
        /// like a plain leader.
        /// </summary>
        public enum ELocationSymbolType
        {
            Balloon,
            Marker,
            Chamfer,
            DatumIdentifier
        }

        /// <summary>The text of one dimension segment.</summary>
        [Serializable]
        private class SegmentText
        {
            /// <summary>
            /// A null DimText makes the measured value appear, and null Prefix or Postfix add
            /// nothing.
            /// </summary>
            public string DimText;
            public string Prefix;
            public string Postfix;
            /// <summary>
            /// The fraction along the segment where the text sits; 0.5 is the middle.
            /// </summary>
            public double TextPos = 0.5;
        }

        /// <summary>
        /// Each thread has its own value. While it is null, lengths are formatted in model units
        /// without conversion.
        /// </summary>
        [ThreadStatic]
        private static Model displayUnitsModel;

        private EDimType dimType;
        /// <summary>
        /// texts holds at least max(1, PointCount - 1) entries, one per segment between consecutive
        /// points, and can grow further through Segment.
        /// </summary>
        private readonly List<GeoPoint> points = new List<GeoPoint>();
        private readonly List<SegmentText> texts = new List<SegmentText>();
        /// <summary>
        /// A null normal is replaced by the Z axis in Decompose and PaintTo3D.
        /// </summary>
        private GeoVector normal = GeoVector.ZAxis;
        private GeoPoint dimLineRef;
        private GeoVector dimLineDirection = GeoVector.XAxis;
        private double radius;
        private DimensionStyle dimensionStyle;
        private ColorDef colorDef;
        private ELocationSymbolType locationSymbolType;
        private ECalloutSequenceType calloutSequenceType;
        private DatumIdentifierData datumIdentifier;
        private string explicitCalloutText = string.Empty;
        /// <summary>
        /// Parallel arrays of equal length; SetCalloutAttributes enforces this.
        /// </summary>
        private string[] calloutAttributeNames = new string[0];
        private string[] calloutAttributeValues = new string[0];
        private AssociativeDimensionData associativeDimension;

        protected Dimension()
        {
        }

        public static Dimension Construct() => new Dimension();

        /// <summary>
        /// While the returned scope is open, dimension values are shown in the display units of the model.
        /// </summary>
        public static IDisposable UseDisplayUnits(Model model)
        {
            // Saves the previous model and restores it on Dispose, so nested scopes unwind
            // correctly. Because the field is thread-static, Dispose must run on the thread that
            // opened the scope.
            Model previous = displayUnitsModel;
            displayUnitsModel = model;
            return new DisplayUnitsScope(previous);
        }

        private sealed class DisplayUnitsScope : IDisposable
        {
            private readonly Model previous;
            public DisplayUnitsScope(Model previous) { this.previous = previous; }
            public void Dispose() => displayUnitsModel = previous;
        }

        public EDimType DimType
        {
            get => dimType;
            set { using (new Changing(this, "DimType")) { dimType = value; } }
        }

        public GeoVector Normal
        {
            get => normal;
            set { using (new Changing(this, "Normal")) { normal = value; } }
        }

        /// <summary>A point on the dimension line (for radius and diameter: where the text goes).</summary>
        public GeoPoint DimLineRef
        {
            get => dimLineRef;
            set { using (new Changing(this, "DimLineRef")) { dimLineRef = value; } }
        }

        public GeoVector DimLineDirection
        {
            get => dimLineDirection;
            set { using (new Changing(this, "DimLineDirection")) { dimLineDirection = value; } }
        }

        public double Radius
        {
            get => radius;
            set { using (new Changing(this, "Radius")) { radius = value; } }
        }

        public DimensionStyle DimensionStyle
        {
            get => dimensionStyle;
            // Unlike the geometry setters, ChangingAttribute also receives the previous value.
            set { using (new ChangingAttribute(this, "DimensionStyle", dimensionStyle)) { dimensionStyle = value; } }
        }

        public ColorDef ColorDef
        {
            get => colorDef;
            set { using (new ChangingAttribute(this, "ColorDef", colorDef)) { colorDef = value; } }
        }

        public void SetTopLevel(ColorDef newValue, bool overwriteChildNullColor = false) => ColorDef = newValue;

        /// <summary>
        /// These flags are plain auto-properties without a Changing scope. Flag 1 applies to point
        /// 0 and flag 2 to the last point (in angles, the two legs), not to the first and last in
        /// order along the line.
        /// </summary>
        public bool SuppressExtensionLine1 { get; set; }
        public bool SuppressExtensionLine2 { get; set; }
        public bool SuppressTerminalSymbol1 { get; set; }
        public bool SuppressTerminalSymbol2 { get; set; }
        public bool ReverseTerminalSymbol1 { get; set; }
        public bool ReverseTerminalSymbol2 { get; set; }
        /// <summary>For radius dimensions: the text outside while the arrow stays inside.</summary>
        public bool RadiusTextOutsideWithInnerArrow { get; set; }

        public ELocationSymbolType LocationSymbolType
        {
            get => locationSymbolType;
            set { using (new Changing(this, "LocationSymbolType")) { locationSymbolType = value; } }
        }

        public ECalloutSequenceType CalloutSequenceType
        {
            get => calloutSequenceType;
            set { using (new Changing(this, "CalloutSequenceType")) { calloutSequenceType = value; } }
        }

        /// <summary>
        /// Returns the stored object by reference, so edits to it bypass SetDatumIdentifier. Clone
        /// copies it through DatumIdentifierData.Clone.
        /// </summary>
        public DatumIdentifierData DatumIdentifier => datumIdentifier;

        public void SetDatumIdentifier(DatumIdentifierData data)
        {
            using (new Changing(this, "SetDatumIdentifier")) { datumIdentifier = data; }
        }

        /// <summary>The text of a callout given by the user (instead of a number).</summary>
        public string ExplicitCalloutText
        {
            get => explicitCalloutText;
            // Null is stored as an empty string, so the getter never returns null.
            set { using (new Changing(this, "ExplicitCalloutText")) { explicitCalloutText = value ?? string.Empty; } }
        }

        public int CalloutAttributeCount => calloutAttributeNames.Length;

        public string GetCalloutAttributeName(int index) => calloutAttributeNames[index];

        public string GetCalloutAttributeValue(int index) => calloutAttributeValues[index];

        /// <summary>Sets all callout attributes (names and values of the same length).</summary>
        public void SetCalloutAttributes(string[] names, string[] values)
        {
            // Null arrays count as empty. A length mismatch throws before anything changes, and
            // clones keep later edits of the caller's arrays out.
            names ??= new string[0];
            values ??= new string[0];
            if (names.Length != values.Length) throw new ArgumentException("names and values differ in length");
            using (new Changing(this, "SetCalloutAttributes"))
            {
                calloutAttributeNames = (string[])names.Clone();
                calloutAttributeValues = (string[])values.Clone();
            }
        }

        public AssociativeDimensionData AssociativeDimension => associativeDimension;

        public void ChangeAssociativeDimension(AssociativeDimensionData data)
        {
            using (new Changing(this, "ChangeAssociativeDimension")) { associativeDimension = data; }
        }

        /// <summary>
        /// Sets points, dimension line and measurement from the model (for associative dimensions);
        /// false when the data can't be applied. undoNecessary records the change for undo.
        /// </summary>
        public bool ApplyAssociativeGeometry(GeoPoint[] newPoints, GeoPoint newDimLineRef, GeoVector newDirection, double newRadius, GeoVector newNormal, double measurementScale, bool undoNecessary)
        {
            // All checks run before any field changes, so a false result leaves the dimension
            // untouched.
            if (newPoints == null || newPoints.Length == 0 || newDirection.IsNullVector() || newNormal.IsNullVector()) return false;
            // A local function, so the same assignments run with or without the Changing scope.
            void Apply()
            {
                points.Clear();
                points.AddRange(newPoints);
                while (texts.Count < Math.Max(1, points.Count - 1)) texts.Add(new SegmentText());
                dimLineRef = newDimLineRef;
                dimLineDirection = newDirection;
                radius = newRadius;
                normal = newNormal;
                // The measurement scale is kept only when associative data exists; otherwise it is
                // dropped.
                if (associativeDimension != null) associativeDimension.MeasurementScaleFactor = measurementScale;
            }
            if (undoNecessary)
            {
                using (new Changing(this, "ApplyAssociativeGeometry")) { Apply(); }
            }
            else Apply();
            return true;
        }

        public int PointCount => points.Count;

        public GeoPoint GetPoint(int index) => points[index];

        public void SetPoint(int index, GeoPoint point)
        {
            // Only the point is replaced; texts stay as they are.
            using (new Changing(this, "SetPoint")) { points[index] = point; }
        }

        public void AddPoint(GeoPoint point)
        {
            using (new Changing(this, "AddPoint"))
            {
                // Adding points grows the texts: with 1 point there is 1 entry, with 3 points
                // there are 2.
                points.Add(point);
                while (texts.Count < Math.Max(1, points.Count - 1)) texts.Add(new SegmentText());
            }
        }

        /// <summary>An angle dimension at the vertex between the legs through a and b, measured on the side of the position:
        /// it draws the counter-clockwise sweep (about its normal) from its first leg to its second, so the legs are given
        /// in the order whose sweep holds the position.</summary>
        internal void SetAngleLegs(GeoPoint vertex, GeoPoint a, GeoPoint b, GeoPoint position)
        {
            // The plane's x axis is the leg to a, and its normal is Normal's part perpendicular to
            // that leg, so angles count counter-clockwise about Normal from leg a. The points are
            // appended, and DecomposeAngle reads the first three, so this suits a dimension
            // without points.
            Plane plane = new Plane(vertex, a - vertex, Normal ^ (a - vertex));
            GeoPoint2D toB = plane.Project(b), toPlace = plane.Project(position);
            double sweep = Math.Atan2(toB.y, toB.x), at = Math.Atan2(toPlace.y, toPlace.x);
            // Both angles are moved to [0, 2π). With b at 90° and the position at 200°, the sweep
            // from a does not hold the position, so the legs swap and the sweep from b (90° to
            // 360°) holds it.
            bool swap = (at < 0.0 ? at + 2.0 * Math.PI : at) > (sweep < 0.0 ? sweep + 2.0 * Math.PI : sweep);
            DimType = EDimType.DimAngle;
            AddPoint(vertex);
            AddPoint(swap ? b : a);
            AddPoint(swap ? a : b);
            DimLineRef = position;
        }

        public void RemovePoint(int index)
        {
            using (new Changing(this, "RemovePoint"))
            {
                // When a text entry is no longer needed, the one at the removed index goes, or the
                // last one if the index is past the end. With 3 points, removing point 0 drops
                // texts[0], and the text of segment 1-2 becomes segment 0.
                points.RemoveAt(index);
                if (texts.Count > Math.Max(1, points.Count - 1)) texts.RemoveAt(Math.Min(index, texts.Count - 1));
            }
        }

        /// <summary>
        /// Grows texts up to the index, so setters can write texts for segments that do not exist
        /// yet. The getters below return defaults instead of growing the list.
        /// </summary>
        private SegmentText Segment(int index)
        {
            while (texts.Count <= index) texts.Add(new SegmentText());
            return texts[index];
        }

        /// <summary>The explicit text of a segment (null: the measured value is shown).</summary>
        public string GetDimText(int index) => index < texts.Count ? texts[index].DimText : null;

        public void SetDimText(int index, string text)
        {
            using (new Changing(this, "SetDimText")) { Segment(index).DimText = text; }
        }

        public string GetPrefix(int index) => index < texts.Count ? texts[index].Prefix : null;

        public void SetPrefix(int index, string prefix)
        {
            using (new Changing(this, "SetPrefix")) { Segment(index).Prefix = prefix; }
        }

        public string GetPostfix(int index) => index < texts.Count ? texts[index].Postfix : null;

        public void SetPostfix(int index, string postfix)
        {
            using (new Changing(this, "SetPostfix")) { Segment(index).Postfix = postfix; }
        }

        /// <summary>The position of the text along its segment (0..1, 0.5 centred).</summary>
        public double GetTextPos(int index) => index < texts.Count ? texts[index].TextPos : 0.5;

        public void SetTextPos(int index, double position)
        {
            using (new Changing(this, "SetTextPos")) { Segment(index).TextPos = position; }
        }

        /// <summary>A length as shown by this dimension: in the display unit (inside UseDisplayUnits), scaled and rounded by the dimension style.</summary>
        public string FormatLengthForDisplay(double length)
        {
            // Converts to the display unit with the scoped model's coordinate factor, then applies
            // the style's Scale, then rounds to a multiple of Round.
            if (displayUnitsModel != null) length = DrawingUnits.ToDisplay(length * displayUnitsModel.DefinitionCoordinateUnitFactor, displayUnitsModel.DisplayLengthUnit);
            double value = length * (dimensionStyle?.Scale ?? 1.0);
            double round = dimensionStyle?.Round ?? 0.01;
            if (round > 0.0) value = Math.Round(value / round) * round;
            // The number of decimals follows from Round: 0.01 gives 2 ("0.##", 12.3456 shows as
            // 12.35), 0.5 gives 1, and 5 gives 0. The format still keeps one optional place. A
            // Round of 0 or less means no rounding and 6 places.
            int decimals = round > 0.0 ? Math.Max(0, (int)Math.Ceiling(-Math.Log10(round) - 1e-9)) : 6;
            // The invariant culture always gives '.' as the decimal separator, and TrimEnd removes
            // a dangling one.
            return value.ToString("0." + new string('#', Math.Max(1, decimals)), CultureInfo.InvariantCulture).TrimEnd('.');
        }

        /// <summary>Rebuilds the display geometry after a change of points or style.</summary>
        public void Recalc()
        {
            // Changes no field; its only effect is opening and closing a Changing scope.
            using (new Changing(this, "Recalc")) { }
        }

        /// <summary>
        /// Texts, callout arrays, the datum identifier and the associative data are copied, while
        /// dimensionStyle is shared by reference. Colour is not copied here; CopyAttributes does
        /// that.
        /// </summary>
        private void CopyDimensionData(Dimension other)
        {
            dimType = other.dimType;
            points.Clear();
            points.AddRange(other.points);
            texts.Clear();
            foreach (SegmentText text in other.texts) texts.Add(new SegmentText { DimText = text.DimText, Prefix = text.Prefix, Postfix = text.Postfix, TextPos = text.TextPos });
            normal = other.normal;
            dimLineRef = other.dimLineRef;
            dimLineDirection = other.dimLineDirection;
            radius = other.radius;
            dimensionStyle = other.dimensionStyle;
            SuppressExtensionLine1 = other.SuppressExtensionLine1;
            SuppressExtensionLine2 = other.SuppressExtensionLine2;
            SuppressTerminalSymbol1 = other.SuppressTerminalSymbol1;
            SuppressTerminalSymbol2 = other.SuppressTerminalSymbol2;
            ReverseTerminalSymbol1 = other.ReverseTerminalSymbol1;
            ReverseTerminalSymbol2 = other.ReverseTerminalSymbol2;
            RadiusTextOutsideWithInnerArrow = other.RadiusTextOutsideWithInnerArrow;
            locationSymbolType = other.locationSymbolType;
            calloutSequenceType = other.calloutSequenceType;
            datumIdentifier = other.datumIdentifier?.Clone();
            explicitCalloutText = other.explicitCalloutText;
            calloutAttributeNames = (string[])other.calloutAttributeNames.Clone();
            calloutAttributeValues = (string[])other.calloutAttributeValues.Clone();
            associativeDimension = other.associativeDimension?.Clone();
            valueScaleFactor = other.valueScaleFactor;
        }

        public override IGeoObject Clone()
        {
            Dimension result = Construct();
            result.CopyDimensionData(this);
            result.CopyAttributes(this);
            return result;
        }

        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            // The cast throws for an object that is not a Dimension.
            using (new Changing(this)) { CopyDimensionData((Dimension)toCopyFrom); }
        }

        public override void CopyAttributes(IGeoObject toCopyFrom)
        {
            base.CopyAttributes(toCopyFrom);
            // The colour is taken from any source that has one, not only from dimensions.
            if (toCopyFrom is IColorDef other) colorDef = other.ColorDef;
        }

        public override void Modify(ModOp m)
        {
            using (new Changing(this, "Modify"))
            {
                for (int i = 0; i < points.Count; i++) points[i] = m * points[i];
                dimLineRef = m * dimLineRef;
                dimLineDirection = m * dimLineDirection;
                normal = m * normal;
                // Directions and the normal are transformed as vectors and not renormalised;
                // Decompose normalises them where needed. The radius is scaled by the transform's
                // factor.
                radius *= m.Factor;
            }
        }

        /// <summary>The box of the measured points, the dimension line reference and the parts (lines, symbols, texts).</summary>
        public override BoundingCube GetBoundingCube()
        {
            BoundingCube result = BoundingCube.EmptyBoundingCube;
            foreach (GeoPoint p in points) result.MinMax(p);
            result.MinMax(dimLineRef);
            // Calls Decompose on every use, so the box covers terminal symbols and texts as laid
            // out with the current style.
            foreach (IGeoObject part in Decompose()) result.MinMax(part.GetBoundingCube());
            return result;
        }

        /// <summary>
        /// The lines, arcs, symbols and texts the dimension consists of, laid out by the dimension style: dimension
        /// lines carry the user data "RalveLin.Dimension.DimensionLine", extension lines "RalveLin.Dimension.ExtensionLine"
        /// (the index of their point), filled symbols "RalveLin.Dimension.Filled".
        /// </summary>
        public override GeoObjectList Decompose()
        {
            // Without a style, a default DimensionStyle supplies every size and flag.
            DimensionStyle style = dimensionStyle ?? new DimensionStyle();
            GeoObjectList result = new GeoObjectList();
            GeoVector up = normal.IsNullVector() ? GeoVector.ZAxis : normal.Normalized;
            switch (dimType)
            {
                case EDimType.DimAngle: DecomposeAngle(style, up, result); break;
                case EDimType.DimRadius:
                case EDimType.DimDiameter: DecomposeRadius(style, up, result); break;
                case EDimType.DimLocation:
                case EDimType.DimLeader: DecomposeLocation(style, up, result); break;
                default: DecomposeLinear(style, up, result); break;
            }
            foreach (IGeoObject part in result)
            {
                part.Layer = Layer;
                // Texts take the style's text colour and other parts the dimension line colour,
                // each falling back to the dimension's own colour when the style gives none. The
                // line width is set only when the style defines one.
                ColorDef color = part is Text ? style.TextColor ?? colorDef : style.DimLineColor ?? colorDef;
                if (part is IColorDef colored) colored.ColorDef = color;
                if (part is ILineWidth widened && style.LineWidth != null) widened.LineWidth = style.LineWidth;
            }
            return result;
        }

        /// <summary>The measured value of a length: the paper length times the value scale and the measurement scale.</summary>
        private double Measured(double length) => length * valueScaleFactor * (associativeDimension?.MeasurementScaleFactor ?? 1.0);

        /// <summary>The text of a segment: prefix, the explicit text or else the measured value, postfix.</summary>
        private string SegmentString(int index, string measured) => (GetPrefix(index) ?? string.Empty) + (GetDimText(index) ?? measured) + (GetPostfix(index) ?? string.Empty);

        /// <summary>Chain (points, parallel, linear) and coordinate dimensions: the measured points projected onto the dimension line.</summary>
        private void DecomposeLinear(DimensionStyle style, GeoVector up, GeoObjectList result)
        {
            // A linear layout needs two points and a direction; otherwise nothing is added.
            if (points.Count < 2 || dimLineDirection.IsNullVector()) return;
            GeoVector dir = dimLineDirection.Normalized;
            // the order along the dimension line; the feet of the points on it
            int[] order = new int[points.Count];
            for (int i = 0; i < order.Length; i++) order[i] = i;
            // Sorts point indices by signed distance along the direction from dimLineRef, so the
            // layout does not depend on the order in which points were given.
            Array.Sort(order, (a, b) => ((points[a] - dimLineRef) * dir).CompareTo((points[b] - dimLineRef) * dir));
            // The projection of a point onto the dimension line: with dimLineRef (0,10) and
            // direction X, the point (3,0) has its foot at (3,10).
            GeoPoint Foot(int i) => dimLineRef + ((points[i] - dimLineRef) * dir) * dir;
            GeoPoint first = Foot(order[0]), last = Foot(order[order.Length - 1]);
            for (int k = 0; k < order.Length; k++)
            {
                int i = order[k];
                bool suppressed = style.DimNoExtLine || (i == 0 && SuppressExtensionLine1) || (i == points.Count - 1 && SuppressExtensionLine2);
                GeoVector toLine = Foot(i) - points[i];
                // No extension line is drawn when the point is no farther from the dimension line
                // than the gap.
                if (suppressed || toLine.Length <= style.ExtLineOffset) continue;
                GeoVector n = toLine.Normalized;
                // Starts ExtLineOffset away from the point toward the line and ends
                // ExtLineExtension beyond the foot. The user data value is the point index.
                result.Add(MakeLine(points[i] + style.ExtLineOffset * n, Foot(i) + style.ExtLineExtension * n, "RalveLin.Dimension.ExtensionLine", i));
            }
            bool arrows = style.Symbol == DimensionStyle.ESymbol.DimOpenArrow || style.Symbol == DimensionStyle.ESymbol.DimClosedArrow || style.Symbol == DimensionStyle.ESymbol.DimFilledArrow;
            double span = (last - first).Length;
            // Forced outside, or automatic when the span is too short: arrows need twice the
            // symbol size and other symbols once. With SymbolSize 3 and a span of 5, arrows go
            // outside.
            bool outside = style.SymbolPlacement == DimensionStyle.ESymbolPlacement.DimOutside
                || (style.SymbolPlacement == DimensionStyle.ESymbolPlacement.DimAutomatic && span <= (arrows ? 2.0 : 1.0) * style.SymbolSize);
            // Outside arrows extend the dimension line by two symbol sizes past each end, 6 in the
            // example above.
            double overhang = outside && arrows ? 2.0 * style.SymbolSize : 0.0;
            if (!style.DimNoDimLine) result.Add(MakeLine(first - overhang * dir, last + overhang * dir, "RalveLin.Dimension.DimensionLine", true));
            for (int k = 0; k < order.Length; k++)
            {
                int i = order[k];
                bool suppressed = (i == 0 && SuppressTerminalSymbol1) || (i == points.Count - 1 && SuppressTerminalSymbol2);
                if (suppressed) continue;
                bool reverse = i == 0 ? ReverseTerminalSymbol1 : i == points.Count - 1 && ReverseTerminalSymbol2;
                // the symbol points from the inside of the dimension line to its end (the inner ones of a chain point forward)
                GeoVector pointing = k == 0 ? -dir : dir;
                // Outside placement flips the pointing direction and the reverse flag flips it
                // back, so an outside reversed symbol points as an inside one would.
                if (outside ^ reverse) pointing = -pointing;
                AddSymbol(style, Foot(i), pointing, up, result);
            }
            bool coordinate = dimType == EDimType.DimCoord;
            for (int k = 1; k < order.Length; k++)
            {
                // A chain measures between neighbouring feet; a coordinate dimension measures from
                // the first foot. For feet at 0, 10 and 25, the texts show 10 and 15 in a chain,
                // or 10 and 25 as coordinates.
                GeoPoint from = coordinate ? first : Foot(order[k - 1]), to = Foot(order[k]);
                int segment = k - 1;
                string text = SegmentString(segment, FormatLengthForDisplay(Measured((to - from).Length)));
                GeoPoint segmentStart = coordinate ? Foot(order[k - 1]) : from;
                // In both cases the text sits within the stretch between the previous foot and
                // this foot, at the segment's TextPos.
                GeoPoint at = segmentStart + GetTextPos(segment) * (to - segmentStart);
                result.Add(MakeText(style, text, at, dir, up));
            }
        }

        /// <summary>Angle: points are the vertex and one point on each leg, the arc runs through DimLineRef's distance.</summary>
        private void DecomposeAngle(DimensionStyle style, GeoVector up, GeoObjectList result)
        {
            // Needs the vertex and both leg points, legs of nonzero length, and dimLineRef away
            // from the vertex.
            if (points.Count < 3) return;
            GeoPoint center = points[0];
            GeoVector leg1 = points[1] - center, leg2 = points[2] - center;
            double arcRadius = (dimLineRef - center).Length;
            if (leg1.IsNullVector() || leg2.IsNullVector() || arcRadius <= Precision.eps) return;
            Plane plane = new Plane(center, leg1, up ^ leg1);
            GeoVector2D d1 = plane.Project(points[1]) - GeoPoint2D.Origin, d2 = plane.Project(points[2]) - GeoPoint2D.Origin;
            // The first leg lies on the plane's x axis, so start is about 0. Sweep is brought into
            // (0, 2π], so legs along the same direction give a full turn.
            double start = Math.Atan2(d1.y, d1.x), sweep = Math.Atan2(d2.y, d2.x) - start;
            while (sweep <= 0.0) sweep += 2.0 * Math.PI;
            while (sweep > 2.0 * Math.PI) sweep -= 2.0 * Math.PI;
            Ellipse arc = Ellipse.Construct();
            arc.SetArcPlaneCenterRadiusAngles(plane, center, arcRadius, start, sweep);
            arc.UserData["RalveLin.Dimension.DimensionLine"] = true;
            for (int i = 1; i <= 2; i++)
            {
                // The extension runs from the leg point to the arc end, pointing inward when the
                // point lies outside the arc.
                GeoPoint end = i == 1 ? arc.StartPoint : arc.EndPoint;
                GeoVector extension = end - points[i];
                bool suppressed = style.DimNoExtLine || (i == 1 ? SuppressExtensionLine1 : SuppressExtensionLine2);
                if (suppressed || extension.Length <= style.ExtLineOffset) continue;
                GeoVector n = extension.Normalized;
                result.Add(MakeLine(points[i] + style.ExtLineOffset * n, end + style.ExtLineExtension * n, "RalveLin.Dimension.ExtensionLine", i));
            }
            if (!style.DimNoDimLine) result.Add(arc);
            // By default the first symbol points against the arc's start direction and the second
            // along its end direction, both away from the arc; the reverse flags turn them.
            if (!SuppressTerminalSymbol1) AddSymbol(style, arc.StartPoint, ReverseTerminalSymbol1 ? arc.StartDirection.Normalized : -arc.StartDirection.Normalized, up, result);
            if (!SuppressTerminalSymbol2) AddSymbol(style, arc.EndPoint, ReverseTerminalSymbol2 ? -arc.EndDirection.Normalized : arc.EndDirection.Normalized, up, result);
            // ArcLength shows radius times sweep in radians as a length (radius 20 and a quarter
            // turn gives 31.42). Otherwise degrees are shown, without unit conversion or the
            // style's Scale.
            string measured = style.AngleText == DimensionStyle.EAngleText.ArcLength
                ? FormatLengthForDisplay(Measured(arcRadius * sweep))
                : FormatAngle(sweep * 180.0 / Math.PI, style) + "°";
            double textPosition = GetTextPos(0);
            // TextPos is a fraction of the arc, from 0 at the first leg to 1 at the second.
            GeoPoint at = arc.PointAt(textPosition);
            result.Add(MakeText(style, SegmentString(0, measured), at, arc.DirectionAt(textPosition).Normalized, up));
        }

        /// <summary>Degrees rounded like lengths by the style's Round (without its Scale).</summary>
        private static string FormatAngle(double degrees, DimensionStyle style)
        {
            // Rounds like FormatLengthForDisplay, with the same decimals rule; the style is never
            // null here because Decompose supplies a default.
            double round = style.Round;
            if (round > 0.0) degrees = Math.Round(degrees / round) * round;
            int decimals = round > 0.0 ? Math.Max(0, (int)Math.Ceiling(-Math.Log10(round) - 1e-9)) : 6;
            return degrees.ToString("0." + new string('#', Math.Max(1, decimals)), CultureInfo.InvariantCulture).TrimEnd('.');
        }

        /// <summary>Radius and diameter: the centre is the first point, the line runs towards DimLineRef (the text position).</summary>
        private void DecomposeRadius(DimensionStyle style, GeoVector up, GeoObjectList result)
        {
            if (points.Count < 1 || radius <= Precision.eps) return;
            GeoPoint center = points[0];
            GeoVector toRef = dimLineRef - center;
            // Points toward dimLineRef, falls back to DimLineDirection when the reference is the
            // centre, and to the X axis when that is null as well.
            GeoVector radial = toRef.IsNullVector() ? (dimLineDirection.IsNullVector() ? GeoVector.XAxis : dimLineDirection.Normalized) : toRef.Normalized;
            GeoPoint tip = center + radius * radial;
            bool diameter = dimType == EDimType.DimDiameter;
            // A diameter starts on the opposite side of the circle; a radius starts at the centre.
            GeoPoint start = diameter ? center - radius * radial : center;
            double refDistance = toRef.Length;
            if (!style.DimNoDimLine)
            {
                // With the text beyond the circle, either the line continues from the tip to the
                // text, or a single line runs from start to the text. With radius 10 and the
                // reference at 15, the line runs from start to the reference.
                if (refDistance > radius && RadiusTextOutsideWithInnerArrow)
                {
                    result.Add(MakeLine(start, tip, "RalveLin.Dimension.DimensionLine", true));
                    result.Add(MakeLine(tip, dimLineRef, "RalveLin.Dimension.DimensionLine", true));
                }
                else result.Add(MakeLine(start, refDistance > radius ? dimLineRef : tip, "RalveLin.Dimension.DimensionLine", true));
            }
            // The tip symbol points outward along the radius; for a diameter, the second symbol at
            // the far end points the other way.
            if (!SuppressTerminalSymbol1) AddSymbol(style, tip, ReverseTerminalSymbol1 ? -radial : radial, up, result);
            if (diameter && !SuppressTerminalSymbol2) AddSymbol(style, start, ReverseTerminalSymbol2 ? radial : -radial, up, result);
            double value = Measured(diameter ? 2.0 * radius : radius);
            string measured = (diameter ? "φ" : "R") + FormatLengthForDisplay(value);
            // When the reference is at the centre, the text sits halfway along the radius.
            GeoPoint at = refDistance > Precision.eps ? dimLineRef : center + (radius / 2.0) * radial;
            result.Add(MakeText(style, SegmentString(0, measured), at, radial, up));
        }

        /// <summary>Leaders and location symbols: a leader from the first point to DimLineRef with the symbol and text there.</summary>
        private void DecomposeLocation(DimensionStyle style, GeoVector up, GeoObjectList result)
        {
            if (points.Count < 1) return;
            // Uses DimLineDirection unless it is null or within about 2.6° of up; then it uses the
            // X axis, or the Y axis when X is also nearly along up. The result is projected into
            // the plane perpendicular to up.
            GeoVector along = dimLineDirection.IsNullVector() || Math.Abs(dimLineDirection.Normalized * up) > 0.999 ? GeoVector.XAxis : dimLineDirection.Normalized;
            if (Math.Abs(along * up) > 0.999) along = GeoVector.YAxis;
            along = (along - (along * up) * up).Normalized;
            string content;
            // A datum identifier shows its letter, or A without data. Other types show prefix,
            // explicit callout text and postfix of segment 0.
            if (dimType == EDimType.DimLocation && locationSymbolType == ELocationSymbolType.DatumIdentifier) content = datumIdentifier?.Identifier ?? "A";
            else content = SegmentString(0, explicitCalloutText);
            Text text = MakeText(style, content, dimLineRef, along, up);
            GeoVector side = up ^ along;
            double halfWidth = text.Length / 2.0, size = style.TextSize;
            GeoPoint leaderEnd = dimLineRef;
            if (dimType == EDimType.DimLocation && (locationSymbolType == ELocationSymbolType.Balloon || locationSymbolType == ELocationSymbolType.DatumIdentifier))
            {
                // Half the width of the balloon or box: at least the text size, else half the text
                // width plus a third of the text size. TextSize 5 with halfWidth 6 gives 7.67.
                double half = Math.Max(size, halfWidth + size / 3.0);
                text.Location = dimLineRef;
                text.Alignment = Text.AlignMode.Center;
                if (locationSymbolType == ELocationSymbolType.Balloon)
                {
                    Ellipse circle = Ellipse.Construct();
                    circle.SetCirclePlaneCenterRadius(new Plane(dimLineRef, along, side), dimLineRef, half);
                    result.Add(circle);
                    GeoVector toSource = points[0] - dimLineRef;
                    // A leader from outside stops on the circle instead of reaching its centre.
                    if (toSource.Length > half) leaderEnd = dimLineRef + half * toSource.Normalized;
                }
                else
                {
                    GeoPoint[] box = { dimLineRef - half * along - half * side, dimLineRef + half * along - half * side, dimLineRef + half * along + half * side, dimLineRef - half * along + half * side };
                    Polyline frame = Polyline.Construct();
                    frame.SetPoints(box, true);
                    result.Add(frame);
                    // the leader ends on the box's edge that faces the source
                    GeoVector toSource = points[0] - dimLineRef;
                    double a = toSource * along, s = toSource * side;
                    // The larger of the two components chooses the edge. A source at (-20, 5) in
                    // (along, side) makes the leader end at the middle of the left edge.
                    leaderEnd = Math.Abs(a) > Math.Abs(s) ? dimLineRef + Math.Sign(a) * half * along : dimLineRef + (s > 0 ? half : -half) * side;
                }
            }
            else
            {
                // marker, chamfer and leader: the text stands on a shoulder line at the end of the leader
                GeoPoint shoulderEnd = dimLineRef + 2.0 * halfWidth * along;
                // The shoulder is as long as the text, and the text is centred above it and lifted
                // by 0.2 text sizes.
                result.Add(MakeLine(dimLineRef, shoulderEnd, "RalveLin.Dimension.DimensionLine", true));
                text.Location = dimLineRef + halfWidth * along + 0.2 * size * side;
                text.Alignment = Text.AlignMode.Bottom;
            }
            // The leader runs from the first point (the target) through the other points as elbows
            // to the symbol or shoulder. Segments of zero length are skipped.
            List<GeoPoint> leader = new List<GeoPoint>(points);
            leader.Add(leaderEnd);
            for (int i = 1; i < leader.Count; i++)
            {
                if ((leader[i] - leader[i - 1]).Length > Precision.eps) result.Add(MakeLine(leader[i - 1], leader[i], "RalveLin.Dimension.DimensionLine", true));
            }
            if (leader.Count > 1 && (leader[1] - leader[0]).Length > Precision.eps && !SuppressTerminalSymbol1)
            {
                // Points from the second leader point toward the first, so the symbol sits at the
                // target. Markers use a filled circle, datum identifiers a filled arrow, and plain
                // leaders the style's symbol.
                GeoVector pointing = (leader[0] - leader[1]).Normalized;
                if (locationSymbolType == ELocationSymbolType.Marker && dimType == EDimType.DimLocation) AddSymbol(style, leader[0], pointing, up, result, DimensionStyle.ESymbol.DimFilledCircle);
                else AddSymbol(style, leader[0], pointing, up, result, locationSymbolType == ELocationSymbolType.DatumIdentifier && dimType == EDimType.DimLocation ? DimensionStyle.ESymbol.DimFilledArrow : style.Symbol);
            }
            // An empty text is left out, while the shoulder or frame is still drawn.
            if (text.TextString.Length > 0) result.Add(text);
        }

        private static Line MakeLine(GeoPoint start, GeoPoint end, string userDataKey, object userDataValue)
        {
            Line line = Line.Construct();
            line.SetTwoPoints(start, end);
            // Decompose and PaintTo3D tell the parts apart by these user data keys.
            line.UserData[userDataKey] = userDataValue;
            return line;
        }

        /// <summary>A text of the style centred above the point, running along the direction but never upside down.</summary>
        private static Text MakeText(DimensionStyle style, string content, GeoPoint at, GeoVector direction, GeoVector up)
        {
            Plane plane = new Plane(at, up);
            // The direction is projected into the plane of up. It is then flipped when it points
            // toward negative DirectionX, or exactly along negative DirectionY, so that the text
            // never reads upside down.
            GeoVector along = (direction - (direction * up) * up).Normalized;
            double x = along * plane.DirectionX, y = along * plane.DirectionY;
            if (x < -1e-9 || (Math.Abs(x) <= 1e-9 && y < 0.0)) along = -along;
            GeoVector glyph = (up ^ along).Normalized;
            double size = style.TextSize;
            Text text = Text.Construct();
            // The text is placed 0.2 text sizes toward its glyph direction, so it stands above the
            // line through the point.
            text.Set(size * along, size * glyph, at + 0.2 * size * glyph, style.Font, content, System.Drawing.FontStyle.Regular, Text.AlignMode.Bottom, Text.LineAlignMode.Center);
            return text;
        }

        /// <summary>The terminal symbol at the point; <paramref name="pointing"/> is the direction the arrow points to.</summary>
        private static void AddSymbol(DimensionStyle style, GeoPoint at, GeoVector pointing, GeoVector up, GeoObjectList result, DimensionStyle.ESymbol? symbol = null)
        {
            double size = style.SymbolSize;
            // back runs one symbol size against the pointing direction, and side is a third of
            // that, perpendicular in the plane of up.
            GeoVector back = -size * pointing.Normalized, side = (size / 3.0) * (up ^ pointing).Normalized;
            switch (symbol ?? style.Symbol)
            {
                case DimensionStyle.ESymbol.DimOpenArrow:
                    result.Add(MakeLine(at, at + back + side, "RalveLin.Dimension.Symbol", true));
                    result.Add(MakeLine(at, at + back - side, "RalveLin.Dimension.Symbol", true));
                    break;
                case DimensionStyle.ESymbol.DimClosedArrow:
                case DimensionStyle.ESymbol.DimFilledArrow:
                    Polyline triangle = Polyline.Construct();
                    triangle.SetPoints(new[] { at, at + back + side, at + back - side }, true);
                    triangle.UserData["RalveLin.Dimension.Symbol"] = true;
                    if ((symbol ?? style.Symbol) == DimensionStyle.ESymbol.DimFilledArrow) triangle.UserData["RalveLin.Dimension.Filled"] = true;
                    result.Add(triangle);
                    break;
                case DimensionStyle.ESymbol.DimSlash:
                    // Half the diagonal of size along pointing and size sideways, so the slash is
                    // about 1.41 symbol sizes long and crosses the point at 45°.
                    GeoVector slash = 0.5 * (-back + 3.0 * side);
                    result.Add(MakeLine(at - slash, at + slash, "RalveLin.Dimension.Symbol", true));
                    break;
                case DimensionStyle.ESymbol.DimCircle:
                case DimensionStyle.ESymbol.DimFilledCircle:
                case DimensionStyle.ESymbol.DimSmallDot:
                    Ellipse circle = Ellipse.Construct();
                    // A small dot has radius size/8; the other circles have size/2. Every circle
                    // except DimCircle is tagged as filled, and a symbol not listed adds nothing.
                    double r = (symbol ?? style.Symbol) == DimensionStyle.ESymbol.DimSmallDot ? size / 8.0 : size / 2.0;
                    circle.SetCirclePlaneCenterRadius(new Plane(at, up), at, r);
                    circle.UserData["RalveLin.Dimension.Symbol"] = true;
                    if ((symbol ?? style.Symbol) != DimensionStyle.ESymbol.DimCircle) circle.UserData["RalveLin.Dimension.Filled"] = true;
                    result.Add(circle);
                    break;
            }
        }

        /// <summary>Paints the parts; filled symbols are filled with triangles (a fan from their first point).</summary>
        public override void PaintTo3D(IPaintTo3D paintTo3D)
        {
            GeoVector up = normal.IsNullVector() ? GeoVector.ZAxis : normal.Normalized;
            foreach (IGeoObject part in Decompose())
            {
                part.PaintTo3D(paintTo3D);
                if (!paintTo3D.PaintSurfaces || !(part is ICurve curve) || part.UserData["RalveLin.Dimension.Filled"] == null) continue;
                // Samples the outline with a step of at least one pixel and at most 64 steps per
                // curve.
                GeoPoint[] outline = IGeoObjectImpl.CurvePoints(curve, Math.Max(paintTo3D.PixelToWorld, curve.Length / 64.0));
                if (outline.Length < 3) continue;
                List<int> indices = new List<int>();
                // A fan from the first outline point: four points give the triangles (0,1,2) and
                // (0,2,3). This covers convex outlines such as the arrow triangles and the
                // circles.
                for (int i = 1; i + 1 < outline.Length; i++) indices.AddRange(new[] { 0, i, i + 1 });
                GeoVector[] normals = new GeoVector[outline.Length];
                for (int i = 0; i < normals.Length; i++) normals[i] = up;
                // filled also where only curves are painted (a wireframe print), as texts are
                paintTo3D.PushState();
                // PushState and PopState around the mode change keep the painter's state as it was
                // for the following parts.
                paintTo3D.PaintFaces(RalveLin.PaintTo3D.PaintMode.All);
                paintTo3D.Triangle(outline, normals, indices.ToArray());
                paintTo3D.PopState();
            }
        }

        /// <summary>Snaps to the measured points and the dimension line reference.</summary>
        public override void FindSnapPoint(SnapPointFinder spf)
        {
            // Snaps only when the finder accepts this object and object snap points are enabled.
            if (!spf.Accept(this) || !spf.SnapToObjectSnapPoint) return;
            foreach (GeoPoint p in points) spf.Check(p, this, SnapPointFinder.DidSnapModes.DidSnapToObjectSnapPoint);
            spf.Check(dimLineRef, this, SnapPointFinder.DidSnapModes.DidSnapToObjectSnapPoint);
        }

        public override void PaintTo3DList(IPaintTo3D paintTo3D, ICategorizedDislayLists lists)
        {
            // Passes the whole dimension to the lists as an annotation on its layer, rather than
            // adding its parts one by one.
            lists.AddAnnotation(Layer, this);
        }
    }
}
