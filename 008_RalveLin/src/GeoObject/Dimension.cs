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
    public class Dimension : IGeoObjectImpl, IColorDef
    {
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
            public string DimText;
            public string Prefix;
            public string Postfix;
            public double TextPos = 0.5;
        }

        [ThreadStatic]
        private static Model displayUnitsModel;

        private EDimType dimType;
        private readonly List<GeoPoint> points = new List<GeoPoint>();
        private readonly List<SegmentText> texts = new List<SegmentText>();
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
            set { using (new ChangingAttribute(this, "DimensionStyle", dimensionStyle)) { dimensionStyle = value; } }
        }

        public ColorDef ColorDef
        {
            get => colorDef;
            set { using (new ChangingAttribute(this, "ColorDef", colorDef)) { colorDef = value; } }
        }

        public void SetTopLevel(ColorDef newValue, bool overwriteChildNullColor = false) => ColorDef = newValue;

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

        public DatumIdentifierData DatumIdentifier => datumIdentifier;

        public void SetDatumIdentifier(DatumIdentifierData data)
        {
            using (new Changing(this, "SetDatumIdentifier")) { datumIdentifier = data; }
        }

        /// <summary>The text of a callout given by the user (instead of a number).</summary>
        public string ExplicitCalloutText
        {
            get => explicitCalloutText;
            set { using (new Changing(this, "ExplicitCalloutText")) { explicitCalloutText = value ?? string.Empty; } }
        }

        public int CalloutAttributeCount => calloutAttributeNames.Length;

        public string GetCalloutAttributeName(int index) => calloutAttributeNames[index];

        public string GetCalloutAttributeValue(int index) => calloutAttributeValues[index];

        /// <summary>Sets all callout attributes (names and values of the same length).</summary>
        public void SetCalloutAttributes(string[] names, string[] values)
        {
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
            if (newPoints == null || newPoints.Length == 0 || newDirection.IsNullVector() || newNormal.IsNullVector()) return false;
            void Apply()
            {
                points.Clear();
                points.AddRange(newPoints);
                while (texts.Count < Math.Max(1, points.Count - 1)) texts.Add(new SegmentText());
                dimLineRef = newDimLineRef;
                dimLineDirection = newDirection;
                radius = newRadius;
                normal = newNormal;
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
            using (new Changing(this, "SetPoint")) { points[index] = point; }
        }

        public void AddPoint(GeoPoint point)
        {
            using (new Changing(this, "AddPoint"))
            {
                points.Add(point);
                while (texts.Count < Math.Max(1, points.Count - 1)) texts.Add(new SegmentText());
            }
        }

        public void RemovePoint(int index)
        {
            using (new Changing(this, "RemovePoint"))
            {
                points.RemoveAt(index);
                if (texts.Count > Math.Max(1, points.Count - 1)) texts.RemoveAt(Math.Min(index, texts.Count - 1));
            }
        }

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

        /// <summary>A length as shown by this dimension: scaled and rounded by the dimension style.</summary>
        public string FormatLengthForDisplay(double length)
        {
            double value = length * (dimensionStyle?.Scale ?? 1.0);
            double round = dimensionStyle?.Round ?? 0.01;
            if (round > 0.0) value = Math.Round(value / round) * round;
            int decimals = round > 0.0 ? Math.Max(0, (int)Math.Ceiling(-Math.Log10(round) - 1e-9)) : 6;
            return value.ToString("0." + new string('#', Math.Max(1, decimals)), CultureInfo.InvariantCulture).TrimEnd('.');
        }

        /// <summary>Rebuilds the display geometry after a change of points or style.</summary>
        public void Recalc()
        {
            using (new Changing(this, "Recalc")) { }
        }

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
            using (new Changing(this)) { CopyDimensionData((Dimension)toCopyFrom); }
        }

        public override void CopyAttributes(IGeoObject toCopyFrom)
        {
            base.CopyAttributes(toCopyFrom);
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
                radius *= m.Factor;
            }
        }

        /// <summary>The box of the measured points and the dimension line reference (without texts).</summary>
        public override BoundingCube GetBoundingCube()
        {
            BoundingCube result = BoundingCube.EmptyBoundingCube;
            foreach (GeoPoint p in points) result.MinMax(p);
            result.MinMax(dimLineRef);
            return result;
        }

        /// <summary>The lines, arcs, symbols and texts the dimension consists of.</summary>
        public override GeoObjectList Decompose()
        {
            throw new NotImplementedException();
        }

        public override void PaintTo3D(IPaintTo3D paintTo3D)
        {
            foreach (IGeoObject part in Decompose()) part.PaintTo3D(paintTo3D);
        }

        public override void PaintTo3DList(IPaintTo3D paintTo3D, ICategorizedDislayLists lists)
        {
            lists.AddAnnotation(Layer, this);
        }
    }
}
