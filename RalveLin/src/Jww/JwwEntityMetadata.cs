/*
 * Captures a JWW entity's drawing attributes and its exact stored geometry, then decides later
 * whether an edited model shape can take those exact values back. FromEntity fills the snapshot
 * and sets at most one Has…Geometry flag, chosen by the entity's runtime type. ApplyTo copies the
 * non-geometric attributes back onto a target. Each TryRestore method rebuilds the expected shape
 * from the stored values multiplied by modelScale and compares it with the model object using
 * NearlyEqual. The target's geometry is overwritten only when every compared part matches;
 * otherwise it returns false and leaves the target's geometry alone.
 */
using System;
using RalveLin.GeoObject;
using Point = RalveLin.GeoObject.Point;

namespace RalveLin.Jww
{
    /// <summary>
    /// Snapshot of an entity's attributes and its original geometry. If an edited shape still
    /// matches within tolerance, the exact stored values are written back instead of values
    /// recomputed through scaling.
    /// </summary>
    [Serializable]
    public sealed class JwwEntityMetadata : ICloneable
    {
        /// <summary>
        /// Common attributes shared by every entity kind; FromEntity reads them from any source and
        /// ApplyTo writes them to any target.
        /// </summary>
        public uint CurveGroup { get; set; }
        /// <summary>
        /// Pen style and colour default to 1, so a snapshot built without FromEntity still carries
        /// those values into ApplyTo.
        /// </summary>
        public byte PenStyle { get; set; } = 1;
        public ushort PenColor { get; set; } = 1;
        public ushort PenWidth { get; set; }
        public ushort Layer { get; set; }
        public ushort LayerGroup { get; set; }
        public ushort Flags { get; set; }
        /// <summary>
        /// Set to the runtime type name of the captured entity, for example "JwwLine" for a line
        /// source.
        /// </summary>
        public string SourceKind { get; set; } = string.Empty;

        /// <summary>
        /// Defaults to 1.0; ApplyTo writes it onto any JwwPoint target, so a snapshot that never
        /// saw a point still gives that target a scale of 1.
        /// </summary>
        public double PointScale { get; set; } = 1.0;

        /// <summary>
        /// Multiplies the radius to give the minor-axis length in TryRestoreArcGeometry; the
        /// default of 1.0 makes both axes equal.
        /// </summary>
        public double ArcFlatness { get; set; } = 1.0;

        /// <summary>
        /// Used directly as the lengths of the expected block x and y axes, without modelScale; the
        /// defaults of 1 mean unscaled axes.
        /// </summary>
        public double BlockScaleX { get; set; } = 1.0;
        public double BlockScaleY { get; set; } = 1.0;

        public uint PointTemporary { get; set; }
        public uint PointCode { get; set; }
        public double PointRotation { get; set; }
        public uint TextType { get; set; }
        public double TextSpacing { get; set; }
        public uint SolidColor { get; set; }

        /// <summary>
        /// Each Has…Geometry flag gates its TryRestore method; FromEntity sets at most one of them,
        /// because its switch takes only the first matching case.
        /// </summary>
        public bool HasLineGeometry { get; set; }
        public double LineStartX { get; set; }
        public double LineStartY { get; set; }
        public double LineEndX { get; set; }
        public double LineEndY { get; set; }

        public bool HasArcGeometry { get; set; }
        public double ArcCenterX { get; set; }
        public double ArcCenterY { get; set; }
        public double ArcRadius { get; set; }
        public double ArcStartAngle { get; set; }
        public double ArcSweepAngle { get; set; }
        /// <summary>
        /// Passed straight to Math.Cos and Math.Sin, so it is read as radians.
        /// </summary>
        public double ArcTiltAngle { get; set; }
        /// <summary>
        /// Any nonzero value marks the arc as a full circle in TryRestoreArcGeometry.
        /// </summary>
        public uint ArcFullCircle { get; set; }

        public bool HasTextGeometry { get; set; }
        public double TextStartX { get; set; }
        public double TextStartY { get; set; }
        public double TextEndX { get; set; }
        public double TextEndY { get; set; }
        public double TextSizeX { get; set; }
        public double TextSizeY { get; set; }
        /// <summary>
        /// Held in degrees and turned into radians only inside TryRestoreTextGeometry.
        /// </summary>
        public double TextAngleDegrees { get; set; }
        public bool HasSolidGeometry { get; set; }
        public double SolidPoint1X { get; set; }
        public double SolidPoint1Y { get; set; }
        public double SolidPoint2X { get; set; }
        public double SolidPoint2Y { get; set; }
        public double SolidPoint3X { get; set; }
        public double SolidPoint3Y { get; set; }
        public double SolidPoint4X { get; set; }
        public double SolidPoint4Y { get; set; }
        public bool HasPointGeometry { get; set; }
        public double PointX { get; set; }
        public double PointY { get; set; }
        public bool HasBlockGeometry { get; set; }
        public double BlockX { get; set; }
        public double BlockY { get; set; }
        /// <summary>
        /// Passed straight to Math.Cos and Math.Sin, so it is read as radians, unlike the text
        /// angle.
        /// </summary>
        public double BlockRotation { get; set; }

        /// <summary>
        /// Shallow copy. Every member is a value type or a string.
        /// </summary>
        public object Clone() => MemberwiseClone();

        /// <summary>
        /// The source must not be null. The geometry flag is set only for the matching kind, so
        /// restore calls for the other kinds return false.
        /// </summary>
        internal static JwwEntityMetadata FromEntity(JwwEntity source)
        {
            // The common attributes are copied before the switch so that every kind of entity
            // keeps them.
            var metadata = new JwwEntityMetadata
            {
                CurveGroup = source.CurveGroup,
                PenStyle = source.PenStyle,
                PenColor = source.PenColor,
                PenWidth = source.PenWidth,
                Layer = source.Layer,
                LayerGroup = source.LayerGroup,
                Flags = source.Flags,
                SourceKind = source.GetType().Name
            };

            // An entity kind with no case here keeps only the common attributes, leaves every flag
            // false and so makes every restore call return false.
            switch (source)
            {
                case JwwLine line:
                    metadata.HasLineGeometry = true;
                    metadata.LineStartX = line.StartX;
                    metadata.LineStartY = line.StartY;
                    metadata.LineEndX = line.EndX;
                    metadata.LineEndY = line.EndY;
                    break;
                case JwwArc arc:
                    metadata.HasArcGeometry = true;
                    metadata.ArcCenterX = arc.CenterX;
                    metadata.ArcCenterY = arc.CenterY;
                    metadata.ArcRadius = arc.Radius;
                    metadata.ArcStartAngle = arc.StartAngle;
                    metadata.ArcSweepAngle = arc.SweepAngle;
                    metadata.ArcTiltAngle = arc.TiltAngle;
                    metadata.ArcFlatness = arc.Flatness;
                    metadata.ArcFullCircle = arc.FullCircle;
                    break;
                case JwwPoint point:
                    metadata.HasPointGeometry = true;
                    metadata.PointX = point.X;
                    metadata.PointY = point.Y;
                    metadata.PointTemporary = point.Temporary;
                    metadata.PointCode = point.Code;
                    metadata.PointRotation = point.Rotation;
                    metadata.PointScale = point.Scale;
                    break;
                // Text type and spacing are stored for ApplyTo; the remaining text fields feed
                // TryRestoreTextGeometry.
                case JwwText text:
                    metadata.TextType = text.TextType;
                    metadata.TextSpacing = text.Spacing;
                    metadata.HasTextGeometry = true;
                    metadata.TextStartX = text.StartX;
                    metadata.TextStartY = text.StartY;
                    metadata.TextEndX = text.EndX;
                    metadata.TextEndY = text.EndY;
                    metadata.TextSizeX = text.SizeX;
                    metadata.TextSizeY = text.SizeY;
                    metadata.TextAngleDegrees = text.AngleDegrees;
                    break;
                case JwwSolid solid:
                    metadata.SolidColor = solid.Color;
                    metadata.HasSolidGeometry = true;
                    metadata.SolidPoint1X = solid.Point1X;
                    metadata.SolidPoint1Y = solid.Point1Y;
                    metadata.SolidPoint2X = solid.Point2X;
                    metadata.SolidPoint2Y = solid.Point2Y;
                    metadata.SolidPoint3X = solid.Point3X;
                    metadata.SolidPoint3Y = solid.Point3Y;
                    metadata.SolidPoint4X = solid.Point4X;
                    metadata.SolidPoint4Y = solid.Point4Y;
                    break;
                case JwwBlockInsert block:
                    metadata.HasBlockGeometry = true;
                    metadata.BlockX = block.X;
                    metadata.BlockY = block.Y;
                    metadata.BlockScaleX = block.ScaleX;
                    metadata.BlockScaleY = block.ScaleY;
                    metadata.BlockRotation = block.Rotation;
                    break;
            }
            return metadata;
        }

        /// <summary>
        /// Copies back the common attributes plus the non-geometric extras for points, text and
        /// solids. Geometry is not touched here and goes through the TryRestore methods.
        /// </summary>
        internal void ApplyTo(JwwEntity target)
        {
            target.CurveGroup = CurveGroup;
            target.PenStyle = PenStyle;
            target.PenColor = PenColor;
            target.PenWidth = PenWidth;
            target.Layer = Layer;
            target.LayerGroup = LayerGroup;
            target.Flags = Flags;

            // Lines, arcs and block inserts have no extra attributes here, so those targets
            // receive only the common fields above.
            switch (target)
            {
                case JwwPoint point:
                    point.Temporary = PointTemporary;
                    point.Code = PointCode;
                    point.Rotation = PointRotation;
                    point.Scale = PointScale;
                    break;
                case JwwText text:
                    text.TextType = TextType;
                    text.Spacing = TextSpacing;
                    break;
                case JwwSolid solid:
                    solid.Color = SolidColor;
                    break;
            }
        }

        /// <summary>
        /// Restores the original coordinates only when both endpoints still match the scaled
        /// originals. Otherwise the target is left unchanged.
        /// </summary>
        internal bool TryRestoreLineGeometry(Line source, JwwLine target, double modelScale)
        {
            // A missing snapshot, source or target gives false before any comparison is made.
            if (!HasLineGeometry || source == null || target == null)
            {
                return false;
            }

            // The comparison happens in model units. For example, a stored start of (10,5) with
            // modelScale 2 must match a model start of (20,10).
            if (!NearlyEqual(source.StartPoint, ScaledPoint(LineStartX, LineStartY, modelScale))
                || !NearlyEqual(source.EndPoint, ScaledPoint(LineEndX, LineEndY, modelScale)))
            {
                return false;
            }

            // The stored, unscaled values are written back, so no rounding from dividing by the
            // scale reaches the target.
            target.StartX = LineStartX;
            target.StartY = LineStartY;
            target.EndX = LineEndX;
            target.EndY = LineEndY;
            return true;
        }

        internal bool TryRestoreArcGeometry(Ellipse source, JwwArc target, double modelScale)
        {
            if (!HasArcGeometry || source == null || target == null)
            {
                return false;
            }

            // Rebuilds the expected axes from radius, tilt and flatness. For example, radius 2,
            // flatness 0.5, tilt 0 and scale 1 give a major axis of (2,0) and a minor axis of
            // (0,1).
            double cos = Math.Cos(ArcTiltAngle);
            double sin = Math.Sin(ArcTiltAngle);
            var majorAxis = new GeoVector(ArcRadius * modelScale * cos, ArcRadius * modelScale * sin, 0);
            var minorAxis = new GeoVector(-ArcRadius * ArcFlatness * modelScale * sin,
                ArcRadius * ArcFlatness * modelScale * cos, 0);
            // A full circle is recognised by the stored flag or by a sweep of ±2π. For such arcs
            // the start angle is not compared, because it carries no shape.
            bool fullCircle = ArcFullCircle != 0 || Math.Abs(Math.Abs(ArcSweepAngle) - 2.0 * Math.PI) < 1e-9;

            // Centre and both axes must match before any angle is checked.
            if (!NearlyEqual(source.Center, ScaledPoint(ArcCenterX, ArcCenterY, modelScale))
                || !NearlyEqual(source.MajorAxis, majorAxis)
                || !NearlyEqual(source.MinorAxis, minorAxis))
            {
                return false;
            }

            // A partial arc must also match its start and sweep parameters; these are angles, so
            // they are compared without modelScale.
            if (!fullCircle
                && (!NearlyEqual(source.StartParameter, ArcStartAngle)
                    || !NearlyEqual(source.SweepParameter, ArcSweepAngle)))
            {
                return false;
            }
            // The full-circle sweep is checked with the looser absolute tolerance of 1e-8.
            if (fullCircle && Math.Abs(Math.Abs(source.SweepParameter) - 2.0 * Math.PI) >= 1e-8)
            {
                return false;
            }

            // All eight arc fields are restored together, including the full-circle flag, so the
            // target ends up exactly as it was captured.
            target.CenterX = ArcCenterX;
            target.CenterY = ArcCenterY;
            target.Radius = ArcRadius;
            target.StartAngle = ArcStartAngle;
            target.SweepAngle = ArcSweepAngle;
            target.TiltAngle = ArcTiltAngle;
            target.Flatness = ArcFlatness;
            target.FullCircle = ArcFullCircle;
            return true;
        }

        internal bool TryRestorePointGeometry(Point source, JwwPoint target, double modelScale)
        {
            if (!HasPointGeometry || source == null || target == null)
            {
                return false;
            }
            // Only the location is compared; the point's code, rotation and scale are handled by
            // ApplyTo.
            if (!NearlyEqual(source.Location, ScaledPoint(PointX, PointY, modelScale)))
            {
                return false;
            }
            target.X = PointX;
            target.Y = PointY;
            return true;
        }

        /// <summary>
        /// The angle is in degrees. The expected directions carry the text sizes as lengths,
        /// floored at 1e-6 so that a zero size still gives a direction.
        /// </summary>
        internal bool TryRestoreTextGeometry(Text source, JwwText target, double modelScale)
        {
            if (!HasTextGeometry || source == null || target == null)
            {
                return false;
            }
            // Degrees become radians here, so the line direction points along the text angle and
            // the glyph direction is that angle turned 90 degrees.
            double angle = TextAngleDegrees * Math.PI / 180.0;
            var line = new GeoVector(Math.Cos(angle), Math.Sin(angle), 0);
            var glyph = new GeoVector(-Math.Sin(angle), Math.Cos(angle), 0);
            // Setting Length scales each unit direction to the scaled text size; for example,
            // SizeX 3 with modelScale 2 gives a line direction of length 6.
            line.Length = Math.Max(Math.Abs(TextSizeX * modelScale), 1e-6);
            glyph.Length = Math.Max(Math.Abs(TextSizeY * modelScale), 1e-6);
            if (!NearlyEqual(source.LineDirection, line) || !NearlyEqual(source.GlyphDirection, glyph))
            {
                return false;
            }
            // A moved text keeps its original size and angle. The end point shifts by the same
            // offset as the start. An unmoved start keeps the exact stored values.
            double offsetX = source.Location.x / modelScale - TextStartX;
            double offsetY = source.Location.y / modelScale - TextStartY;
            // Each axis is handled on its own: in the example above StartX becomes 12, EndX goes
            // from 15 to 17, and an unmoved Y axis keeps its stored values.
            target.StartX = NearlyEqual(offsetX, 0) ? TextStartX : source.Location.x / modelScale;
            target.StartY = NearlyEqual(offsetY, 0) ? TextStartY : source.Location.y / modelScale;
            target.EndX = NearlyEqual(offsetX, 0) ? TextEndX : TextEndX + offsetX;
            target.EndY = NearlyEqual(offsetY, 0) ? TextEndY : TextEndY + offsetY;
            // Size and angle are always the stored values, because the direction check above has
            // already proved they are unchanged.
            target.SizeX = TextSizeX;
            target.SizeY = TextSizeY;
            target.AngleDegrees = TextAngleDegrees;
            return true;
        }

        /// <summary>
        /// Corners are matched in any order, but the number of distinct points must equal the count
        /// after deduplication.
        /// </summary>
        internal bool TryRestoreSolidGeometry(GeoPoint[] points, JwwSolid target, double modelScale)
        {
            if (!HasSolidGeometry || points == null || target == null
                || (points.Length != 3 && points.Length != 4))
            {
                return false;
            }
            // The expected boundary comes back already in scaled model coordinates, ready to
            // compare with the given points.
            GeoPoint[] expected = JwwSolidGeometry.GetBoundary(
                SolidPoint1X,
                SolidPoint1Y,
                SolidPoint2X,
                SolidPoint2Y,
                SolidPoint3X,
                SolidPoint3Y,
                SolidPoint4X,
                SolidPoint4Y,
                modelScale);
            // A three-point boundary cannot match four given points, nor the other way round.
            if (points.Length != expected.Length)
            {
                return false;
            }
            // Each expected corner is searched for across all given points, which is what lets the
            // corners appear in any order.
            foreach (GeoPoint expectedPoint in expected)
            {
                bool matched = Array.Exists(
                    points,
                    point => NearlyEqual(point, expectedPoint));
                if (!matched)
                {
                    return false;
                }
            }
            // All four stored corners are written, including the fourth, even when the boundary
            // held only three points.
            target.Point1X = SolidPoint1X;
            target.Point1Y = SolidPoint1Y;
            target.Point2X = SolidPoint2X;
            target.Point2Y = SolidPoint2Y;
            target.Point3X = SolidPoint3X;
            target.Point3Y = SolidPoint3Y;
            target.Point4X = SolidPoint4X;
            target.Point4Y = SolidPoint4Y;
            return true;
        }

        internal bool TryRestoreBlockGeometry(BlockRef source, JwwBlockInsert target, double modelScale)
        {
            if (!HasBlockGeometry || source == null || target == null)
            {
                return false;
            }
            // The expected transform is built from the stored rotation, with the stored scales as
            // the axis lengths.
            double cos = Math.Cos(BlockRotation);
            double sin = Math.Sin(BlockRotation);
            // Only the insertion point is multiplied by modelScale; for example, rotation 0 with
            // ScaleX 2 expects an x axis of (2,0,0) at any modelScale.
            GeoPoint origin = ScaledPoint(BlockX, BlockY, modelScale);
            var xAxis = new GeoVector(BlockScaleX * cos, BlockScaleX * sin, 0);
            var yAxis = new GeoVector(-BlockScaleY * sin, BlockScaleY * cos, 0);
            // Mapping the origin and the unit axes through Insertion gives its translation and its
            // two axis columns, which are compared with the expected ones.
            if (!NearlyEqual(source.Insertion * GeoPoint.Origin, origin)
                || !NearlyEqual(source.Insertion * GeoVector.XAxis, xAxis)
                || !NearlyEqual(source.Insertion * GeoVector.YAxis, yAxis))
            {
                return false;
            }
            // The stored position, scales and rotation are written back unchanged once all three
            // parts match.
            target.X = BlockX;
            target.Y = BlockY;
            target.ScaleX = BlockScaleX;
            target.ScaleY = BlockScaleY;
            target.Rotation = BlockRotation;
            return true;
        }

        /// <summary>
        /// z is always 0, so any nonzero z in a model point makes the vector and point comparisons
        /// fail.
        /// </summary>
        private static GeoPoint ScaledPoint(double x, double y, double scale) =>
            new GeoPoint(x * scale, y * scale, 0);

        /// <summary>
        /// Relative tolerance of 1e-9, never below 1e-9 absolute. For example, 1000 and
        /// 1000.0000005 are treated as equal.
        /// </summary>
        private static bool NearlyEqual(double first, double second)
        {
            // For magnitudes below 1 the limit becomes an absolute 1e-9; for example, 0.5 and
            // 0.5000000009 are equal, but 0.5 and 0.500000002 are not.
            double scale = Math.Max(1.0, Math.Max(Math.Abs(first), Math.Abs(second)));
            return Math.Abs(first - second) <= 1e-9 * scale;
        }

        /// <summary>
        /// Vectors and points match only if every component, z included, passes the scalar test on
        /// its own.
        /// </summary>
        private static bool NearlyEqual(GeoVector first, GeoVector second) =>
            NearlyEqual(first.x, second.x) && NearlyEqual(first.y, second.y) && NearlyEqual(first.z, second.z);

        private static bool NearlyEqual(GeoPoint first, GeoPoint second) =>
            NearlyEqual(first.x, second.x) && NearlyEqual(first.y, second.y) && NearlyEqual(first.z, second.z);
    }
}
