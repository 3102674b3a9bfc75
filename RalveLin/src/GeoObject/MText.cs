/*
 * Holds a multiline formatted-text entity whose raw content carries inline formatting codes, and
 * turns that content into ordinary Text objects for painting, picking, extents and export. Parse
 * reads the raw string into styled characters with paragraph settings, Wrap breaks them into lines
 * against the rectangle width, and FinalizeLine groups each line into same-style runs that
 * EnsureLayout places as Text children. The layout lives in non-serialized fields and is rebuilt
 * lazily whenever a key built from every layout input changes, so callers never run layout
 * themselves. Further helpers convert between the raw string and a flat list of editor spans, and
 * strip explicit black from one specific all-black content shape.
 */
using RalveLin.Shapes;
using RalveLin.UserInterface;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.Serialization;
using System.Text;
using Attribute = RalveLin.Attribute;

namespace RalveLin.GeoObject
{
    /// <summary> Native IxviTo multiline text entity, modeled after DXF MTEXT. </summary>
    [Serializable]
    public class MText : Text, ISerializable, IJsonSerialize
    {
        /// <summary>
        /// Numbered 1 to 9 row by row, top row first; GetTopLeft reads the column (left, center,
        /// right) and the row (top, middle, bottom) to offset the box from Location.
        /// </summary>
        public enum AttachmentPoint { TopLeft = 1, TopCenter = 2, TopRight = 3, MiddleLeft = 4, MiddleCenter = 5, MiddleRight = 6, BottomLeft = 7, BottomCenter = 8, BottomRight = 9 }
        /// <summary>
        /// Justified and Distributed are parsed and kept in editor spans, but EnsureLayout places
        /// such lines like Left, at offset zero.
        /// </summary>
        public enum ParagraphAlignment { Left = 0, Center = 1, Right = 2, Justified = 3, Distributed = 4 }
        /// <summary>
        /// Exact makes every line advance TextSize × factor × 1.2 regardless of run heights;
        /// AtLeast uses that value only when it exceeds the line's natural height (see
        /// GetLineAdvance).
        /// </summary>
        public enum SpacingStyle { AtLeast = 1, Exact = 2 }

        /// <summary>
        /// The stored content; the base TextString is kept equal to its parsed plain text by
        /// SyncPlainText.
        /// </summary>
        private string rawContent;
        /// <summary>
        /// Wrapping width; a value not above Precision.eps means lines never wrap and the box width
        /// falls back to the widest line.
        /// </summary>
        private double rectangleWidth;
        /// <summary>
        /// Read only by GetRectangleCorners and the layout key; layout and vertical attachment use
        /// the measured height instead.
        /// </summary>
        private double rectangleHeight;
        /// <summary>
        /// Multiplier on the base line pitch of TextSize × 1.2; the setter keeps it at 0.25 or
        /// more.
        /// </summary>
        private double lineSpacingFactor;
        private SpacingStyle lineSpacingStyle;
        private AttachmentPoint attachment;
        /// <summary>
        /// The background settings do not affect layout and are left out of the layout key;
        /// PaintBackground and GetExchangeGeometry read them directly.
        /// </summary>
        private bool backgroundFill;
        /// <summary>
        /// Margin scale: the background grows on each side by (factor − 1) × TextSize / 2, so 1.5
        /// with TextSize 2 adds 0.5.
        /// </summary>
        private double backgroundScaleFactor;
        private Attribute.ColorDef backgroundColor;

        /// <summary>
        /// Cached layout: one positioned Text per styled run, rebuilt by EnsureLayout; null means
        /// not yet built or invalidated.
        /// </summary>
        [NonSerialized] private List<Text> layoutRuns;
        /// <summary>
        /// Key the cached runs were built for; EnsureLayout compares it with CurrentLayoutKey to
        /// decide whether to rebuild.
        /// </summary>
        [NonSerialized] private string layoutKey;
        /// <summary>
        /// Measured size of the laid-out text, valid only after EnsureLayout; GetTopLeft reads
        /// actualHeight, so it must be computed before runs are anchored.
        /// </summary>
        [NonSerialized] private double actualWidth;
        [NonSerialized] private double actualHeight;
        [NonSerialized] private int layoutLineCount;

        /// <summary> Constructs an empty native MText object. </summary>
        protected MText()
        {
            // These defaults equal the fallbacks used by the deserialization constructor, so a new
            // object and one read from a stream lacking these keys start alike.
            rawContent = string.Empty;
            rectangleWidth = 0.0;
            rectangleHeight = 0.0;
            lineSpacingFactor = 1.0;
            lineSpacingStyle = SpacingStyle.AtLeast;
            attachment = AttachmentPoint.TopLeft;
            backgroundScaleFactor = 1.5;
        }

        /// <summary> Deserialization constructor. </summary>
        protected MText(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            // Each field is read with a fallback, so a stream lacking any MText key still loads;
            // missing content falls back to the TextString the base constructor restored.
            rawContent = GetValueOrDefault(info, "MTextRawContent", TextString ?? string.Empty);
            rectangleWidth = GetValueOrDefault(info, "MTextRectangleWidth", 0.0);
            rectangleHeight = GetValueOrDefault(info, "MTextRectangleHeight", 0.0);
            lineSpacingFactor = GetValueOrDefault(info, "MTextLineSpacingFactor", 1.0);
            lineSpacingStyle = GetValueOrDefault(info, "MTextLineSpacingStyle", SpacingStyle.AtLeast);
            attachment = GetValueOrDefault(info, "MTextAttachment", AttachmentPoint.TopLeft);
            backgroundFill = GetValueOrDefault(info, "MTextBackgroundFill", false);
            backgroundScaleFactor = GetValueOrDefault(info, "MTextBackgroundScaleFactor", 1.5);
            backgroundColor = GetValueOrDefault<Attribute.ColorDef>(info, "MTextBackgroundColor", null);
            // Normalization and SyncPlainText run after all fields are read because both parse
            // with the base Font, Bold and Italic; the layout cache stays null and is built on
            // first use.
            rawContent = NormalizeLegacyEditorDefaultBlackStream(rawContent, Font, Bold, Italic);
            SyncPlainText();
        }

        /// <summary>
        /// Public factory for the protected constructor; Clone uses it as well.
        /// </summary>
        public static MText Construct() => new MText();

        /// <summary> Raw DXF-compatible content, including MTEXT formatting codes. </summary>
        public string RawContent
        {
            get => rawContent ?? string.Empty;
            set
            {
                // Null is stored as empty; normalization runs before the equality check, so
                // assigning content that normalizes to the stored value changes nothing.
                if (value == null) value = string.Empty;
                value = NormalizeLegacyEditorDefaultBlackStream(value, Font, Bold, Italic);
                if (value == rawContent) return;
                using (new Changing(this, "RawContent"))
                {
                    // Plain text is synchronized and the layout dropped inside the Changing scope,
                    // so TextString and the cached runs follow the new content together.
                    rawContent = value; SyncPlainText(); InvalidateLayout();
                }
            }
        }

        /// <summary> Displayable content with MTEXT control codes interpreted. </summary>
        public string PlainText => Parse(rawContent ?? string.Empty, Font, Bold, Italic).PlainText;

        public double RectangleWidth
        {
            get => rectangleWidth;
            set
            {
                // Negative widths are clamped to zero, which turns wrapping off.
                value = Math.Max(0.0, value);
                if (Precision.IsEqual(value, rectangleWidth)) return;
                using (new Changing(this, nameof(RectangleWidth))) { rectangleWidth = value; InvalidateLayout(); }
            }
        }

        public double RectangleHeight
        {
            get => rectangleHeight;
            set
            {
                value = Math.Max(0.0, value);
                if (Precision.IsEqual(value, rectangleHeight)) return;
                using (new Changing(this, nameof(RectangleHeight))) { rectangleHeight = value; InvalidateLayout(); }
            }
        }

        public double LineSpacingFactor
        {
            get => lineSpacingFactor;
            set
            {
                // Clamped to at least 0.25, so even Exact spacing keeps lines at least TextSize ×
                // 0.3 apart.
                value = Math.Max(0.25, value);
                if (Precision.IsEqual(value, lineSpacingFactor)) return;
                using (new Changing(this, nameof(LineSpacingFactor))) { lineSpacingFactor = value; InvalidateLayout(); }
            }
        }

        public SpacingStyle LineSpacingMode
        {
            get => lineSpacingStyle;
            set
            {
                if (value == lineSpacingStyle) return;
                using (new Changing(this, nameof(LineSpacingMode))) { lineSpacingStyle = value; InvalidateLayout(); }
            }
        }

        public AttachmentPoint Attachment
        {
            get => attachment;
            set
            {
                if (value == attachment) return;
                // Every run moves with the attachment, because GetTopLeft derives the box corner
                // from it.
                using (new Changing(this, nameof(Attachment))) { attachment = value; InvalidateLayout(); }
            }
        }

        /// <summary>
        /// Unlike the layout setters, these three assign without a Changing scope or layout
        /// invalidation; only background drawing and export read them.
        /// </summary>
        public bool BackgroundFill
        {
            get => backgroundFill;
            set => backgroundFill = value;
        }

        public double BackgroundScaleFactor
        {
            get => backgroundScaleFactor;
            // Clamped to at least 1.0 so the margin computed from (factor − 1) is not negative.
            set => backgroundScaleFactor = Math.Max(1.0, value);
        }

        public Attribute.ColorDef BackgroundColor { get => backgroundColor; set => backgroundColor = value; }
        /// <summary>
        /// These build the layout on read, so they are valid without a prior paint.
        /// </summary>
        public double ActualWidth { get { EnsureLayout(); return actualWidth; } }
        public double ActualHeight { get { EnsureLayout(); return actualHeight; } }
        public int LayoutLineCount { get { EnsureLayout(); return layoutLineCount; } }

        /// <summary>
        /// Returns the background as a Face, when enabled and there is text, followed by
        /// independent clones of each laid-out run.
        /// </summary>
        internal GeoObjectList GetExchangeGeometry()
        {
            EnsureLayout();
            GeoObjectList result = new GeoObjectList();
            if (backgroundFill && layoutRuns.Count > 0)
            {
                // Null direction vectors fall back to the world axes before normalizing, the same
                // guard EnsureLayout uses, so the background lines up with the runs.
                GeoVector xDir = LineDirection, yDir = GlyphDirection;
                if (xDir.IsNullVector()) xDir = GeoVector.XAxis;
                if (yDir.IsNullVector()) yDir = GeoVector.YAxis;
                xDir.Norm(); yDir.Norm();
                // Without a rectangle width the box is as wide as the widest line.
                double boxWidth = rectangleWidth > Precision.eps ? rectangleWidth : actualWidth;
                // Example: scale factor 1.5 and TextSize 2.5 give a margin of 0.5 × 2.5 × 0.5 =
                // 0.625 on every side.
                double offset = Math.Max(0.0, backgroundScaleFactor - 1.0) * Math.Max(TextSize, Precision.eps) * 0.5;
                double width = Math.Max(actualWidth, boxWidth) + 2.0 * offset;
                double height = Math.Max(TextSize, actualHeight) + 2.0 * offset;
                // The origin is the box's top-left corner pushed out by the margin: back along the
                // line direction and up along the glyph direction.
                GeoPoint origin = GetTopLeft(xDir, yDir, boxWidth) - offset * xDir + offset * yDir;
                // The plane's second axis is −yDir, so 2D v grows downward and the border from
                // (0,0) to (width,height) spans from the top-left corner down and to the right.
                PlaneSurface plane = new PlaneSurface(origin, xDir, -yDir);
                SimpleShape shape = new SimpleShape(new Border(new[] { new GeoPoint2D(0, 0), new GeoPoint2D(width, 0), new GeoPoint2D(width, height), new GeoPoint2D(0, height) }));
                Face face = Face.MakeFace(plane, shape);
                // Attributes are copied first so the color can then be replaced by the background
                // color, white when none is set.
                face.CopyAttributes(this);
                face.ColorDef = new Attribute.ColorDef("MTEXT background", backgroundColor?.Color ?? System.Drawing.Color.White); result.Add(face);
            }
            foreach (Text run in layoutRuns)
            {
                // Clones leave the cached runs untouched; each gets this entity's layer and a
                // color passed through the layer resolver together with the run's own color.
                Text clone = (Text)run.Clone();
                clone.Layer = Layer;
                clone.ColorDef = Attribute.LayerAttributeResolver.ResolveColor(this, run.ColorDef);
                result.Add(clone);
            }
            return result;
        }

        /// <summary>
        /// Returns the frame corners as top-left, top-right, bottom-right, bottom-left;
        /// EnsureLayout runs first because GetTopLeft and the fallbacks read measured sizes.
        /// </summary>
        public GeoPoint[] GetRectangleCorners()
        {
            EnsureLayout();
            GeoVector xDir = LineDirection, yDir = GlyphDirection;
            if (xDir.IsNullVector()) xDir = GeoVector.XAxis;
            if (yDir.IsNullVector()) yDir = GeoVector.YAxis;
            xDir.Norm(); yDir.Norm();
            // Without an explicit width or height the frame uses the measured size, but at least
            // one TextSize wide and one pitch of TextSize × 1.2 high; TextSize 2.5 with empty
            // content gives 2.5 by 3.
            double boxWidth = rectangleWidth > Precision.eps ? rectangleWidth : Math.Max(actualWidth, TextSize);
            double boxHeight = rectangleHeight > Precision.eps ? rectangleHeight : Math.Max(actualHeight, TextSize * 1.2);
            GeoPoint topLeft = GetTopLeft(xDir, yDir, boxWidth);
            GeoPoint topRight = topLeft + boxWidth * xDir;
            GeoPoint bottomLeft = topLeft - boxHeight * yDir;
            return new GeoPoint[] { topLeft, topRight, topRight - boxHeight * yDir, bottomLeft };
        }

        public override IGeoObject Clone()
        {
            // CopyMTextGeometryFrom runs after CopyTextGeometryFrom, so its SyncPlainText parses
            // with whatever the base copy set; the clone's layout cache starts empty and is built
            // lazily.
            MText clone = Construct();
            clone.CopyTextGeometryFrom(this);
            clone.CopyMTextGeometryFrom(this);
            clone.CopyAttributes(this);
            return clone;
        }

        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            // A non-MText source updates only the base text geometry; the layout is invalidated
            // either way because base fields feed the layout.
            base.CopyGeometry(toCopyFrom);
            if (toCopyFrom is MText source) CopyMTextGeometryFrom(source);
            InvalidateLayout();
        }

        /// <summary>
        /// Copies every serialized MText field straight into the backing fields, bypassing setter
        /// clamping and Changing scopes, then refreshes plain text and drops the layout.
        /// </summary>
        private void CopyMTextGeometryFrom(MText source)
        {
            rawContent = source.rawContent;
            rectangleWidth = source.rectangleWidth;
            rectangleHeight = source.rectangleHeight;
            lineSpacingFactor = source.lineSpacingFactor;
            lineSpacingStyle = source.lineSpacingStyle;
            attachment = source.attachment;
            backgroundFill = source.backgroundFill;
            backgroundScaleFactor = source.backgroundScaleFactor;
            backgroundColor = source.backgroundColor;
            SyncPlainText();
            InvalidateLayout();
        }


        public override void Modify(ModOp m)
        {
            // Runs hold absolute positions and directions, so after a transform they are stale and
            // get rebuilt on next use.
            base.Modify(m);
            InvalidateLayout();
        }

        public override IPropertyEntry GetShowProperties(IFrame frame) => new ShowPropertyMText(this, frame);

        /// <summary>
        /// The extent is the union of the run extents; with no runs, as for empty content, it
        /// collapses to the projected Location so the entity still has a position.
        /// </summary>
        public override BoundingRect GetExtent(Projection projection, ExtentPrecision extentPrecision)
        {
            EnsureLayout();
            BoundingRect result = BoundingRect.EmptyBoundingRect;
            if (layoutRuns.Count == 0) { result.MinMax(projection.ProjectUnscaled(Location)); return result; }
            foreach (Text run in layoutRuns) result.MinMax(run.GetExtent(projection, extentPrecision));
            return result;
        }

        public override BoundingCube GetBoundingCube()
        {
            EnsureLayout();
            BoundingCube result = BoundingCube.EmptyBoundingCube;
            // Same fallback as GetExtent: empty content yields a cube around Location only.
            if (layoutRuns.Count == 0) result.MinMax(Location);
            foreach (Text run in layoutRuns) result.MinMax(run.GetBoundingCube());
            return result;
        }

        public override bool HitTest(ref BoundingCube cube, double precision)
        {
            EnsureLayout();
            // A cube hits the entity when it hits any run; empty content never hits.
            foreach (Text run in layoutRuns) if (run.HitTest(ref cube, precision)) return true;
            return false;
        }

        public override bool HitTest(Projection projection, BoundingRect rect, bool onlyInside)
        {
            EnsureLayout();
            // With onlyInside every run must lie inside and at least one run must exist, so empty
            // content is never inside; otherwise touching one run suffices.
            if (onlyInside) { foreach (Text run in layoutRuns) if (!run.HitTest(projection, rect, true)) return false; return layoutRuns.Count > 0; }
            foreach (Text run in layoutRuns) if (run.HitTest(projection, rect, false)) return true;
            return false;
        }

        public override bool HitTest(Projection.PickArea area, bool onlyInside)
        {
            EnsureLayout();
            if (onlyInside) { foreach (Text run in layoutRuns) if (!run.HitTest(area, true)) return false; return layoutRuns.Count > 0; }
            foreach (Text run in layoutRuns) if (run.HitTest(area, false)) return true;
            return false;
        }

        public override double Position(GeoPoint fromHere, GeoVector direction, double precision)
        {
            EnsureLayout();
            // Nearest run position along the direction; double.MaxValue when there are no runs.
            double result = double.MaxValue;
            foreach (Text run in layoutRuns) result = Math.Min(result, run.Position(fromHere, direction, precision));
            return result;
        }

        public override void PrePaintTo3D(IPaintTo3D paintTo3D)
        {
            EnsureLayout();
            foreach (Text run in layoutRuns) run.PrePaintTo3D(paintTo3D);
        }

        public override void PaintTo3DList(IPaintTo3D paintTo3D, ICategorizedDislayLists lists)
        {
            // When the painter triangulates text, the whole entity is registered as an annotation
            // on its layer instead of going through the base class.
            if (paintTo3D.TriangulateText)
            {
                lists.AddAnnotation(Layer, this);
                return;
            }
            base.PaintTo3DList(paintTo3D, lists);
        }

        public override void PaintTo3D(IPaintTo3D paintTo3D)
        {
            EnsureLayout();
            // The background triangles are emitted before any run is painted.
            PaintBackground(paintTo3D);
            foreach (Text run in layoutRuns) run.PaintTo3D(paintTo3D);
        }

        /// <summary>
        /// Draws the padded box as two triangles, using the same box and margin as
        /// GetExchangeGeometry, so painted and exported backgrounds coincide.
        /// </summary>
        private void PaintBackground(IPaintTo3D paintTo3D)
        {
            if (!backgroundFill || layoutRuns.Count == 0 || !paintTo3D.PaintSurfaces) return;
            GeoVector xDir = LineDirection, yDir = GlyphDirection;
            if (xDir.IsNullVector()) xDir = GeoVector.XAxis;
            if (yDir.IsNullVector()) yDir = GeoVector.YAxis;
            xDir.Norm(); yDir.Norm();
            // The normal is the cross product of the two directions; parallel directions give no
            // plane, so nothing is drawn.
            GeoVector normal = xDir ^ yDir; if (normal.IsNullVector()) return; normal.Norm();
            double boxWidth = rectangleWidth > Precision.eps ? rectangleWidth : actualWidth;
            GeoPoint topLeft = GetTopLeft(xDir, yDir, boxWidth);
            double offset = Math.Max(0.0, backgroundScaleFactor - 1.0) * Math.Max(TextSize, Precision.eps) * 0.5;
            double width = Math.Max(actualWidth, boxWidth), height = Math.Max(TextSize, actualHeight);
            GeoPoint p0 = topLeft - offset * xDir + offset * yDir;
            // Corners run top-left, top-right, bottom-right, bottom-left; the indices 0,1,2 and
            // 0,2,3 split the quad along its diagonal.
            GeoPoint[] points = { p0, p0 + (width + 2.0 * offset) * xDir, p0 + (width + 2.0 * offset) * xDir - (height + 2.0 * offset) * yDir, p0 - (height + 2.0 * offset) * yDir };
            GeoVector[] normals = { normal, normal, normal, normal };
            System.Drawing.Color color = backgroundColor?.Color ?? System.Drawing.Color.White;
            paintTo3D.SetColor(color, 0);
            paintTo3D.Triangle(points, normals, new[] { 0, 1, 2, 0, 2, 3 });
        }

        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            // Key names must match the reads in the deserialization constructor.
            base.GetObjectData(info, context);
            info.AddValue("MTextRawContent", rawContent);
            info.AddValue("MTextRectangleWidth", rectangleWidth);
            info.AddValue("MTextRectangleHeight", rectangleHeight);
            info.AddValue("MTextLineSpacingFactor", lineSpacingFactor);
            info.AddValue("MTextLineSpacingStyle", lineSpacingStyle);
            info.AddValue("MTextAttachment", attachment);
            info.AddValue("MTextBackgroundFill", backgroundFill);
            info.AddValue("MTextBackgroundScaleFactor", backgroundScaleFactor);
            info.AddValue("MTextBackgroundColor", backgroundColor);
        }

        public override void GetObjectData(IJsonWriteData data)
        {
            // JSON keys mirror the binary ones and must match the reads in SetObjectData.
            base.GetObjectData(data);
            data.AddProperty("MTextRawContent", rawContent);
            data.AddProperty("MTextRectangleWidth", rectangleWidth);
            data.AddProperty("MTextRectangleHeight", rectangleHeight);
            data.AddProperty("MTextLineSpacingFactor", lineSpacingFactor);
            data.AddProperty("MTextLineSpacingStyle", lineSpacingStyle);
            data.AddProperty("MTextAttachment", attachment);
            data.AddProperty("MTextBackgroundFill", backgroundFill);
            data.AddProperty("MTextBackgroundScaleFactor", backgroundScaleFactor);
            data.AddProperty("MTextBackgroundColor", backgroundColor);
        }

        public override void SetObjectData(IJsonReadData data)
        {
            base.SetObjectData(data);
            // Missing content falls back to the base TextString, then to empty; keys read through
            // HasProperty fall back to the constructor defaults.
            rawContent = data.GetPropertyOrDefault<string>("MTextRawContent") ?? TextString ?? string.Empty;
            rectangleWidth = data.GetPropertyOrDefault<double>("MTextRectangleWidth");
            rectangleHeight = data.GetPropertyOrDefault<double>("MTextRectangleHeight");
            lineSpacingFactor = data.HasProperty("MTextLineSpacingFactor") ? data.GetProperty<double>("MTextLineSpacingFactor") : 1.0;
            lineSpacingStyle = data.HasProperty("MTextLineSpacingStyle") ? data.GetProperty<SpacingStyle>("MTextLineSpacingStyle") : SpacingStyle.AtLeast;
            attachment = data.HasProperty("MTextAttachment") ? data.GetProperty<AttachmentPoint>("MTextAttachment") : AttachmentPoint.TopLeft;
            backgroundFill = data.GetPropertyOrDefault<bool>("MTextBackgroundFill");
            backgroundScaleFactor = data.HasProperty("MTextBackgroundScaleFactor") ? data.GetProperty<double>("MTextBackgroundScaleFactor") : 1.5;
            backgroundColor = data.GetPropertyOrDefault<Attribute.ColorDef>("MTextBackgroundColor");
            // Normalization waits until the base properties are restored because detection parses
            // with the base Font, Bold and Italic.
            rawContent = NormalizeLegacyEditorDefaultBlackStream(rawContent, Font, Bold, Italic);
            SyncPlainText();
            InvalidateLayout();
        }

        /// <summary>
        /// Exposes InvalidateLayout to the rest of the assembly.
        /// </summary>
        internal void InvalidateMTextLayout() => InvalidateLayout();

        /// <summary>
        /// Keeps the base TextString equal to the parsed plain text, so base-class code sees text
        /// without formatting codes; \P and \N appear there as newline characters.
        /// </summary>
        private void SyncPlainText()
        {
            TextString = Parse(rawContent ?? string.Empty, Font, Bold, Italic).PlainText;
            InvalidateSecondaryData();
        }

        private void InvalidateLayout()
        {
            // Clearing both key and runs forces the next EnsureLayout to rebuild; the base
            // secondary data is invalidated as well.
            layoutKey = null; layoutRuns = null; InvalidateSecondaryData();
        }

        /// <summary>
        /// Joins every input that affects layout, including base properties such as Location,
        /// directions, Font, TextSize and color, so a change made through a base-class property is
        /// detected even without an explicit invalidation; doubles use round-trip invariant
        /// formatting so any value change alters the key.
        /// </summary>
        private string CurrentLayoutKey() => string.Join("|",
            rawContent ?? string.Empty, rectangleWidth.ToString("R", CultureInfo.InvariantCulture),
            rectangleHeight.ToString("R", CultureInfo.InvariantCulture), lineSpacingFactor.ToString("R", CultureInfo.InvariantCulture),
            ((int)lineSpacingStyle).ToString(CultureInfo.InvariantCulture), ((int)attachment).ToString(CultureInfo.InvariantCulture), Location.ToString(), LineDirection.ToString(), GlyphDirection.ToString(), Font ?? string.Empty, TextSize.ToString("R", CultureInfo.InvariantCulture), Bold, Italic, Underline, Strikeout, ColorDef?.Name ?? string.Empty, ColorDef?.Color.ToArgb().ToString(CultureInfo.InvariantCulture) ?? string.Empty);

        private void EnsureLayout()
        {
            string key = CurrentLayoutKey();
            // Rebuilds only when nothing is cached or an input changed since the last build.
            if (layoutRuns != null && key == layoutKey) return;
            ParsedDocument parsed = ParseContentWithLegacyEditorColorRepair();
            // Wrap measures with max(TextSize, eps) as base height, the same value FinalizeLine
            // uses when it rebuilds the run widths.
            List<LayoutLine> lines = Wrap(parsed.Tokens, Math.Max(0.0, rectangleWidth), Math.Max(TextSize, Precision.eps));
            layoutRuns = new List<Text>();
            layoutLineCount = lines.Count;
            actualWidth = lines.Count == 0 ? 0.0 : lines.Max(l => l.Width);
            // Lines stack top-down, each Y being the sum of the previous advances. Example:
            // TextSize 2 and two plain lines at factor 1 give Y = 0 and 2.4, and actualHeight 4.8.
            double currentY = 0.0;
            foreach (LayoutLine line in lines)
            {
                line.Y = currentY;
                currentY += GetLineAdvance(line);
            }
            actualHeight = lines.Count == 0 ? 0.0 : Math.Max(TextSize, currentY);
            GeoVector xDir = LineDirection, yDir = GlyphDirection;
            if (xDir.IsNullVector()) xDir = GeoVector.XAxis;
            if (yDir.IsNullVector()) yDir = GeoVector.YAxis;
            xDir.Norm(); yDir.Norm();
            // GetTopLeft needs actualHeight, which is why anchoring comes after the vertical pass.
            double boxWidth = rectangleWidth > Precision.eps ? rectangleWidth : actualWidth;
            GeoPoint topLeft = GetTopLeft(xDir, yDir, boxWidth);
            foreach (LayoutLine line in lines)
            {
                double width = boxWidth > Precision.eps ? boxWidth : line.Width;
                double x = line.Alignment switch { ParagraphAlignment.Center => Math.Max(0.0, (width - line.Width) * 0.5), ParagraphAlignment.Right => Math.Max(0.0, width - line.Width), _ => 0.0 };
                // Indents add on top of alignment; only a paragraph's first line receives the
                // first-line indent.
                x += line.LeftIndent + (line.FirstLine ? line.FirstLineIndent : 0.0);
                foreach (LayoutRun run in line.Runs)
                {
                    // Tab runs carry no text, only a width, so they just advance x.
                    if (string.IsNullOrEmpty(run.Text)) { x += run.Width; continue; }
                    // Each run becomes a Text inheriting this entity's attributes, with the font
                    // falling back to the entity font and anchoring set to Top and Left.
                    Text text = Text.Construct(); text.CopyAttributes(this);
                    text.Font = string.IsNullOrWhiteSpace(run.Style.Font) ? Font : run.Style.Font;
                    text.Bold = run.Style.Bold; text.Italic = run.Style.Italic; text.Underline = run.Style.Underline; text.Strikeout = run.Style.Strikeout;
                    text.TextString = run.Text; text.Alignment = Text.AlignMode.Top; text.LineAlignment = Text.LineAlignMode.Left;
                    // Position: the box top-left, moved x along the line direction and down by the
                    // line's Y.
                    text.Location = topLeft + x * xDir - line.Y * yDir;
                    // Example: TextSize 2 with \H1.5x; and \W0.8; gives text size 3 and a
                    // line-direction vector of length 2.4.
                    double height = Math.Max(Precision.eps, TextSize * run.Style.HeightFactor);
                    text.LineDirection = xDir; text.GlyphDirection = yDir; text.TextSize = height;
                    GeoVector direction = text.LineDirection; direction.Length = height * run.Style.WidthFactor; text.LineDirection = direction;
                    // Only runs with an explicit color override the inherited ColorDef.
                    if (run.Style.Color.HasValue) text.ColorDef = new Attribute.ColorDef("MTEXT", run.Style.Color.Value);
                    layoutRuns.Add(text); x += run.Width;
                }
            }
            // Storing the key last means a build that throws leaves the cache stale, so the next
            // call tries again.
            layoutKey = key;
        }

        /// <summary>
        /// Parses the content and, when it has the all-black shape IsLegacyEditorDefaultBlackStream
        /// detects, clears every token's color so runs inherit the entity color instead of black.
        /// </summary>
        private ParsedDocument ParseContentWithLegacyEditorColorRepair()
        {
            ParsedDocument parsed = Parse(rawContent ?? string.Empty, Font, Bold, Italic);
            if (!IsLegacyEditorDefaultBlackStream(rawContent, parsed)) return parsed;
            for (int index = 0; index < parsed.Tokens.Count; index++)
            {
                RunStyle style = parsed.Tokens[index].Style;
                style.Color = null;
                parsed.Tokens[index].Style = style;
            }
            return parsed;
        }

        /// <summary>
        /// Removes every \c0; code from content of that shape, turning explicit black into
        /// inherited color in the string itself; any other content is returned as is, with null
        /// becoming empty.
        /// </summary>
        private static string NormalizeLegacyEditorDefaultBlackStream(string raw, string defaultFont, bool defaultBold, bool defaultItalic)
        {
            if (raw == null) raw = string.Empty;
            ParsedDocument parsed = Parse(raw, defaultFont, defaultBold, defaultItalic);
            if (!IsLegacyEditorDefaultBlackStream(raw, parsed)) return raw;
            return raw.Replace("\\c0;", string.Empty, StringComparison.Ordinal);
        }

        private static bool IsLegacyEditorDefaultBlackStream(string raw, ParsedDocument parsed)
        {
            if (string.IsNullOrEmpty(raw) || parsed == null || parsed.Tokens.Count == 0) return false;
            // The shape: starts with \pq in any case, has ';' as its fifth character, contains
            // \c0;, and every parsed character is black. Example: \pql;{\c0;ab} matches and
            // normalizes to \pql;{ab}, while \pql;{\c0;a}b does not, since b has no color.
            // EncodeEditorSpans output for spans all colored black has this shape.
            bool explicitlyBlackAndDefaultAlignment = raw.StartsWith("\\pq", StringComparison.OrdinalIgnoreCase) && raw.Length >= 5 && raw[4] == ';' && raw.IndexOf("\\c0;", StringComparison.Ordinal) >= 0;
            if (!explicitlyBlackAndDefaultAlignment) return false;
            for (int index = 0; index < parsed.Tokens.Count; index++)
            {
                System.Drawing.Color? color = parsed.Tokens[index].Style.Color;
                // \c0; parses to an opaque color with zero red, green and blue, whose ARGB equals
                // that of Color.Black.
                if (!color.HasValue || color.Value.ToArgb() != System.Drawing.Color.Black.ToArgb()) return false;
            }
            return true;
        }

        /// <summary>
        /// Converts the attachment point at Location into the box's top-left corner. Example:
        /// BottomCenter with box width 20 and actualHeight 6 gives Location − 10·x + 6·y; vertical
        /// offsets use the measured height, not RectangleHeight.
        /// </summary>
        private GeoPoint GetTopLeft(GeoVector xDirection, GeoVector yDirection, double boxWidth)
        {
            double x = attachment switch { AttachmentPoint.TopCenter or AttachmentPoint.MiddleCenter or AttachmentPoint.BottomCenter => -boxWidth * 0.5, AttachmentPoint.TopRight or AttachmentPoint.MiddleRight or AttachmentPoint.BottomRight => -boxWidth, _ => 0.0 };
            double y = attachment switch { AttachmentPoint.MiddleLeft or AttachmentPoint.MiddleCenter or AttachmentPoint.MiddleRight => actualHeight * 0.5, AttachmentPoint.BottomLeft or AttachmentPoint.BottomCenter or AttachmentPoint.BottomRight => actualHeight, _ => 0.0 };
            return Location + x * xDirection + y * yDirection;
        }

        private double GetLineAdvance(LayoutLine line)
        {
            // Example: TextSize 2.5 with a run at \H2x; gives largest 5 and natural 6; factor 1
            // yields 3, so AtLeast advances 6 while Exact advances 3. A line without runs uses
            // TextSize, advancing 3 under either style.
            double largest = line.Runs.Count == 0 ? TextSize : line.Runs.Max(r => TextSize * r.Style.HeightFactor);
            double natural = Math.Max(TextSize, largest) * 1.2;
            if (lineSpacingStyle == SpacingStyle.Exact) return TextSize * lineSpacingFactor * 1.2;
            return Math.Max(natural, TextSize * lineSpacingFactor * 1.2);
        }

        /// <summary>
        /// Greedily breaks styled characters into lines: '\n' ends a line, and a character that
        /// would overflow the limit breaks the line after its last whitespace, or before that
        /// character when the line has none. Lines created by wrapping are marked not-first so they
        /// skip the first-line indent, and leading whitespace is dropped on every line.
        /// </summary>
        private List<LayoutLine> Wrap(List<StyledCharacter> source, double width, double baseHeight)
        {
            List<LayoutLine> result = new List<LayoutLine>();
            // The first line takes the paragraph state of the first character, or the default
            // state for empty content.
            LayoutLine current = NewLine(source.Count > 0 ? source[0].Paragraph : ParagraphState.Default);
            // Index in current.Characters of the most recent whitespace, or −1 while the line has
            // no break point.
            int lastBreak = -1;
            for (int i = 0; i < source.Count; i++)
            {
                StyledCharacter item = source[i];
                // A paragraph's first line takes the state of the character after the break, since
                // the paragraph's own \p code follows the \P that starts it.
                if (item.Value == '\n') { FinalizeLine(current); result.Add(current); current = NewLine((i + 1 < source.Count ? source[i + 1] : item).Paragraph); lastBreak = -1; continue; }
                double advance = CharacterWidth(item, baseHeight, current.LastCharacter, current.Width);
                // Example: width 10 with left and right indents 1 and first-line indent 2 gives
                // limit 6 on a paragraph's first line and 8 afterwards; no width means no limit,
                // and the eps clamp keeps large indents from making it negative.
                double limit = width > Precision.eps ? Math.Max(Precision.eps, width - current.LeftIndent - current.RightIndent - (current.FirstLine ? current.FirstLineIndent : 0.0)) : double.MaxValue;
                // A character alone on its line is never moved, so a glyph wider than the limit
                // still gets its own line.
                if (current.Characters.Count > 0 && current.Width + advance > limit)
                {
                    if (lastBreak >= 0)
                    {
                        // Characters after the break move to the new line, while the break
                        // whitespace and everything after it leave the current one, whose width is
                        // rebuilt. Example: with 'ab cd' overflowing at 'd', 'ab' stays and 'c'
                        // starts the next line before 'd' is added.
                        List<StyledCharacter> tail = current.Characters.Skip(lastBreak + 1).ToList();
                        current.Characters.RemoveRange(lastBreak, current.Characters.Count - lastBreak);
                        RebuildLine(current, baseHeight); FinalizeLine(current); result.Add(current);
                        current = NewLine(item.Paragraph, false);
                        foreach (StyledCharacter c in tail.Where(c => !char.IsWhiteSpace(c.Value))) AddCharacter(current, c, baseHeight);
                    }
                    else { FinalizeLine(current); result.Add(current); current = NewLine(item.Paragraph, false); }
                    lastBreak = -1;
                }
                // Whitespace at the start of a line is skipped rather than measured.
                if (current.Characters.Count == 0 && char.IsWhiteSpace(item.Value)) continue;
                AddCharacter(current, item, baseHeight);
                // The break point is recorded after adding, so the whitespace itself sits at
                // lastBreak.
                if (char.IsWhiteSpace(item.Value)) lastBreak = current.Characters.Count - 1;
            }
            // The last line is added even when empty, so content ending in a line break yields a
            // trailing empty line that still takes vertical space.
            FinalizeLine(current); result.Add(current);
            return result;
        }

        /// <summary>
        /// Copies the paragraph's alignment and indents into the line; firstLine is false for lines
        /// created by wrapping.
        /// </summary>
        private static LayoutLine NewLine(ParagraphState paragraph, bool firstLine = true) => new LayoutLine
        {
            Alignment = paragraph.Alignment,
            LeftIndent = paragraph.LeftIndent,
            RightIndent = paragraph.RightIndent,
            FirstLineIndent = paragraph.FirstLineIndent,
            FirstLine = firstLine
        };

        private void AddCharacter(LayoutLine line, StyledCharacter item, double baseHeight)
        {
            // The advance is measured against the line's current width and last character, which
            // tab stops and kerning depend on.
            double advance = CharacterWidth(item, baseHeight, line.LastCharacter, line.Width);
            line.Characters.Add(item);
            line.Width += advance;
            line.LastCharacter = item;
        }

        private void RebuildLine(LayoutLine line, double baseHeight)
        {
            // Recomputes the width from scratch after characters are removed, since each tab
            // advance and kerning pair depends on what precedes it.
            line.Width = 0.0; line.LastCharacter = null;
            foreach (StyledCharacter item in line.Characters)
            {
                line.Width += CharacterWidth(item, baseHeight, line.LastCharacter, line.Width);
                line.LastCharacter = item;
            }
        }

        private double CharacterWidth(StyledCharacter item, double baseHeight, StyledCharacter previous, double currentWidth)
        {
            if (item.Value == '\t')
            {
                // Example: stops 5 and 12 at width 6 advance 6 to reach 12. Past the last stop, or
                // without stops, tabs fall every 4 × baseHeight, so baseHeight 2.5 at width 13
                // advances 7 to reach 20. Widths here are measured from the line start, before
                // indents.
                double[] stops = item.Paragraph.TabStops;
                if (stops != null)
                    foreach (double stop in stops)
                        if (stop > currentWidth + Precision.eps) return stop - currentWidth;

                double tab = Math.Max(baseHeight * 4.0, Precision.eps);
                return tab - (currentWidth % tab);
            }
            // Attribute bits for the font cache: 1 bold, 2 italic, 4 underline, 8 strikeout.
            int attributes = 0;
            if (item.Style.Bold) attributes |= 1;
            if (item.Style.Italic) attributes |= 2;
            if (item.Style.Underline) attributes |= 4;
            if (item.Style.Strikeout) attributes |= 8;
            string font = string.IsNullOrWhiteSpace(item.Style.Font) ? Font : item.Style.Font;
            FontCache.GlobalFontCache.Get(font, attributes, item.Value, out double width);
            // Kerning is added only between neighbors of identical style, so a style change never
            // kerns.
            if (previous != null && previous.Style.Equals(item.Style)) width += FontCache.GlobalFontCache.GetKerning(font, attributes, previous.Value, item.Value);
            // Scaled by base height and both factors, and clamped so negative kerning cannot give
            // a negative advance.
            return Math.Max(0.0, width * baseHeight * item.Style.HeightFactor * item.Style.WidthFactor);
        }

        /// <summary>
        /// Trims trailing whitespace, then rebuilds runs and width: consecutive characters of equal
        /// style share one run, and each tab becomes its own text-less run carrying only its
        /// advance.
        /// </summary>
        private void FinalizeLine(LayoutLine line)
        {
            while (line.Characters.Count > 0 && char.IsWhiteSpace(line.Characters[^1].Value))
                line.Characters.RemoveAt(line.Characters.Count - 1);

            line.Runs.Clear();
            if (line.Characters.Count == 0)
            {
                // An emptied line keeps zero width and no runs, yet still advances vertically in
                // EnsureLayout.
                line.Width = 0.0;
                return;
            }
            LayoutRun currentRun = null;
            StyledCharacter previous = null;
            line.Width = 0.0;
            foreach (StyledCharacter item in line.Characters)
            {
                double advance = CharacterWidth(item, Math.Max(TextSize, Precision.eps), previous, line.Width);
                if (item.Value == '\t')
                {
                    LayoutRun tabRun = new LayoutRun(item.Style) { Width = advance };
                    line.Runs.Add(tabRun);
                    line.Width += advance;
                    // Clearing currentRun makes text after a tab start a new run, since a tab run
                    // holds no text.
                    currentRun = null;
                    previous = item;
                    continue;
                }
                if (currentRun == null || !currentRun.Style.Equals(item.Style)) { currentRun = new LayoutRun(item.Style); line.Runs.Add(currentRun); }
                currentRun.Text += item.Value;
                currentRun.Width += advance;
                line.Width += advance;
                previous = item;
            }
        }

        /// <summary>
        /// Scans the content once, keeping the current run style and paragraph state; '{' saves
        /// both on a stack, '}' restores them, and an unmatched '}' is ignored. Each emitted
        /// character stores a copy of the state then in effect, and the same characters form
        /// PlainText.
        /// </summary>
        private static ParsedDocument Parse(string raw, string defaultFont, bool defaultBold, bool defaultItalic)
        {
            ParsedDocument result = new ParsedDocument();
            RunStyle state = new RunStyle { Font = defaultFont, Bold = defaultBold, Italic = defaultItalic, HeightFactor = 1.0, WidthFactor = 1.0 };
            ParagraphState paragraph = ParagraphState.Default;
            Stack<(RunStyle, ParagraphState)> stack = new Stack<(RunStyle, ParagraphState)>();
            StringBuilder plain = new StringBuilder();
            for (int i = 0; i < raw.Length; i++)
            {
                char c = raw[i];
                if (c == '{') { stack.Push((state, paragraph)); continue; }
                if (c == '}') { if (stack.Count > 0) (state, paragraph) = stack.Pop(); continue; }
                // %%c, %%d and %%p in any case each become one fixed symbol character; any other
                // letter leaves the '%' to be emitted literally.
                if (c == '%' && i + 2 < raw.Length && raw[i + 1] == '%')
                {
                    char symbol = char.ToLowerInvariant(raw[i + 2]) switch { 'c' => '\u2300', 'd' => '\u00B0', 'p' => '\u00B1', _ => '\0' };
                    if (symbol != '\0') { AddParsed(result, plain, symbol, state, paragraph); i += 2; continue; }
                }
                // A trailing lone backslash is kept as a literal character, and a '\r' not followed
                // by '\n' becomes a line break.
                if (c != '\\' || i + 1 >= raw.Length) { AddParsed(result, plain, c == '\r' && (i + 1 >= raw.Length || raw[i + 1] != '\n') ? '\n' : c, state, paragraph); continue; }
                char code = raw[i + 1];
                // Escaped backslash and braces become literal characters.
                if (code is '\\' or '{' or '}') { AddParsed(result, plain, code, state, paragraph); i++; continue; }
                // \P and \N both become a line break.
                if (code == 'P' || code == 'N') { AddParsed(result, plain, '\n', state, paragraph); i++; continue; }
                if (code == '~') { AddParsed(result, plain, '\u00A0', state, paragraph); i++; continue; }
                // Example: \U+0041 emits 'A' and skips all seven code characters; a value that is
                // not four hex digits goes on to the generic argument handling below.
                if (code == 'U' && i + 6 < raw.Length && raw[i + 2] == '+' && int.TryParse(raw.Substring(i + 3, 4), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out int scalar)) { AddParsed(result, plain, (char)scalar, state, paragraph); i += 6; continue; }
                if (code == 'L') { state.Underline = true; i++; continue; }
                if (code == 'l') { state.Underline = false; i++; continue; }
                if (code == 'K') { state.Strikeout = true; i++; continue; }
                if (code == 'k') { state.Strikeout = false; i++; continue; }
                // \O and \o are consumed without changing the style.
                if (code is 'O' or 'o') { i++; continue; }
                // The remaining codes take an argument up to the next ';'. With no ';' left only
                // the backslash is dropped and the code letter is read again as text, so a closing
                // \X yields X.
                int end = raw.IndexOf(';', i + 2);
                if (end < 0) continue;
                string argument = raw.Substring(i + 2, end - i - 2);
                switch (code)
                {
                    case 'H': case 'h': ApplyScale(argument, ref state.HeightFactor); break;
                    case 'W': case 'w': ApplyScale(argument, ref state.WidthFactor); break;
                    case 'F': case 'f': ApplyFont(argument, ref state); break;
                    // Indices 1 to 7 set a color, other indices clear it to null, and an
                    // unparsable number leaves it unchanged.
                    case 'C': if (int.TryParse(argument, NumberStyles.Integer, CultureInfo.InvariantCulture, out int aci)) state.Color = AciColor(aci); break;
                    // The integer holds red in the low byte, then green, then blue, the layout
                    // EncodeEditorSpans writes; 255 gives pure red and 0 gives black.
                    case 'c': if (int.TryParse(argument, NumberStyles.Integer, CultureInfo.InvariantCulture, out int rgb)) state.Color = System.Drawing.Color.FromArgb(rgb & 0xFF, (rgb >> 8) & 0xFF, (rgb >> 16) & 0xFF); break;
                    // A \p code changes a copy of the current paragraph state, so settings it does
                    // not mention carry over.
                    case 'p': paragraph = ParseParagraph(argument, paragraph); break;
                    case 'S':
                        // Stacked fractions are flattened inline: \S1^2; and \S1#2; both emit 1/2
                        // as three characters.
                        string fraction = argument.Replace('^', '/').Replace('#', '/');
                        foreach (char fractionCharacter in fraction) AddParsed(result, plain, fractionCharacter, state, paragraph);
                        break;
                }
                // Any other code is skipped with its argument, so \Qabc;d yields only d.
                i = end;
            }
            result.PlainText = plain.ToString(); return result;
        }

        private static void AddParsed(ParsedDocument result, StringBuilder plain, char value, RunStyle state, ParagraphState paragraph)
        {
            // Carriage returns never become tokens, so each token matches one PlainText character
            // and their indices line up.
            if (value == '\r') return;
            result.Tokens.Add(new StyledCharacter(value, state, paragraph));
            plain.Append(value);
        }

        private static void ApplyScale(string argument, ref double value)
        {
            // Example: a current factor of 1.5 with "2x" becomes 3, "2" sets 2, and a non-number
            // or a value of zero or less leaves it unchanged.
            bool relative = argument.EndsWith("x", StringComparison.OrdinalIgnoreCase);
            string number = relative ? argument.Substring(0, argument.Length - 1) : argument;
            if (!double.TryParse(number, NumberStyles.Float, CultureInfo.InvariantCulture, out double requested) || requested <= 0.0) return;
            value = relative ? value * requested : requested;
        }

        private static void ApplyFont(string argument, ref RunStyle state)
        {
            // Example: "Sans|b1|i0" sets font Sans with bold on and italic off; a leading '@' is
            // stripped, an empty name keeps the current font, and unknown parts are ignored.
            string[] parts = argument.Split('|');
            if (parts.Length > 0 && !string.IsNullOrWhiteSpace(parts[0])) state.Font = parts[0].TrimStart('@');
            foreach (string part in parts.Skip(1))
            {
                if (part.Equals("b1", StringComparison.OrdinalIgnoreCase)) state.Bold = true;
                else if (part.Equals("b0", StringComparison.OrdinalIgnoreCase)) state.Bold = false;
                else if (part.Equals("i1", StringComparison.OrdinalIgnoreCase)) state.Italic = true;
                else if (part.Equals("i0", StringComparison.OrdinalIgnoreCase)) state.Italic = false;
            }
        }

        private static ParagraphState ParseParagraph(string argument, ParagraphState current)
        {
            ParagraphState result = current;
            foreach (string part in argument.Split(','))
            {
                string value = part.Trim();
                // Alignment is matched as a substring anywhere in the part, so these checks run
                // before the numeric ones. Example: "qc,l2,i-1" centers, sets left indent 2 and
                // first-line indent −1.
                if (value.Contains("ql", StringComparison.OrdinalIgnoreCase)) result.Alignment = ParagraphAlignment.Left;
                else if (value.Contains("qc", StringComparison.OrdinalIgnoreCase)) result.Alignment = ParagraphAlignment.Center;
                else if (value.Contains("qr", StringComparison.OrdinalIgnoreCase)) result.Alignment = ParagraphAlignment.Right;
                else if (value.Contains("qj", StringComparison.OrdinalIgnoreCase)) result.Alignment = ParagraphAlignment.Justified;
                else if (value.Contains("qd", StringComparison.OrdinalIgnoreCase)) result.Alignment = ParagraphAlignment.Distributed;
                else if (TryParagraphNumber(value, 'l', out double left)) result.LeftIndent = left;
                else if (TryParagraphNumber(value, 'r', out double right)) result.RightIndent = right;
                else if (TryParagraphNumber(value, 'i', out double indent)) result.FirstLineIndent = indent;
                else if (TryParagraphNumber(value, 't', out double tab) && tab >= 0.0)
                {
                    // Tab stops accumulate across \p codes into a new sorted array without
                    // duplicates, so earlier tokens keep their previous array.
                    List<double> stops = result.TabStops?.ToList() ?? new List<double>();
                    if (!stops.Any(existing => Precision.IsEqual(existing, tab))) stops.Add(tab);
                    stops.Sort();
                    result.TabStops = stops.ToArray();
                }
            }
            return result;
        }

        private static bool TryParagraphNumber(string part, char prefix, out double value)
        {
            value = 0.0;
            // Parses everything after the last occurrence of the prefix, so "t4" gives 4 for 't';
            // fails when the prefix is absent or the final character.
            int index = part.LastIndexOf(prefix);
            return index >= 0 && index + 1 < part.Length && double.TryParse(part.Substring(index + 1), NumberStyles.Float, CultureInfo.InvariantCulture, out value);
        }

        /// <summary>
        /// Indices 1 to 7 map to fixed colors; every other index gives null.
        /// </summary>
        private static System.Drawing.Color? AciColor(int index) => index switch
        {
            1 => System.Drawing.Color.Red, 2 => System.Drawing.Color.Yellow, 3 => System.Drawing.Color.Lime, 4 => System.Drawing.Color.Cyan,
            5 => System.Drawing.Color.Blue, 6 => System.Drawing.Color.Magenta, 7 => System.Drawing.Color.White, _ => null
        };

        private static T GetValueOrDefault<T>(SerializationInfo info, string name, T fallback)
        {
            // A missing entry raises SerializationException, which becomes the fallback; other
            // exceptions propagate.
            try { return (T)info.GetValue(name, typeof(T)); }
            catch (SerializationException) { return fallback; }
        }

        /// <summary>
        /// Editor-facing description of one stretch of equally formatted text; GetEditorSpans
        /// produces these and EncodeEditorSpans turns them back into raw content. Text may hold
        /// '\n' for paragraph breaks.
        /// </summary>
        public sealed class EditorSpan
        {
            public string Text { get; set; } = string.Empty;
            public string Font { get; set; } = string.Empty;
            public bool Bold { get; set; }
            public bool Italic { get; set; }
            public bool Underline { get; set; }
            public bool Strikeout { get; set; }
            public double HeightFactor { get; set; } = 1.0;
            public double WidthFactor { get; set; } = 1.0;
            public System.Drawing.Color? Color { get; set; }
            public ParagraphAlignment Alignment { get; set; }
        }

        public IReadOnlyList<EditorSpan> GetEditorSpans()
        {
            // Groups consecutive parsed characters into spans while style and paragraph alignment
            // stay equal; the black removal for the all-black shape applies here too. Indents, tab
            // stops and line spacing have no place in a span.
            ParsedDocument parsed = ParseContentWithLegacyEditorColorRepair();
            List<EditorSpan> result = new List<EditorSpan>();
            EditorSpan current = null;
            foreach (StyledCharacter item in parsed.Tokens)
            {
                if (current == null || !Matches(current, item.Style, item.Paragraph.Alignment))
                {
                    current = new EditorSpan
                    {
                        Font = item.Style.Font ?? Font ?? string.Empty,
                        Bold = item.Style.Bold,
                        Italic = item.Style.Italic,
                        Underline = item.Style.Underline,
                        Strikeout = item.Style.Strikeout,
                        HeightFactor = item.Style.HeightFactor,
                        WidthFactor = item.Style.WidthFactor,
                        Color = item.Style.Color,
                        Alignment = item.Paragraph.Alignment
                    };
                    result.Add(current);
                }
                current.Text += item.Value;
            }
            return result;
        }

        public static string EncodeEditorSpans(IEnumerable<EditorSpan> spans, string defaultFont, bool defaultBold, bool defaultItalic)
        {
            // Writes an alignment code whenever alignment differs from the last written span, then
            // wraps each formatted span in braces so its style ends with it; null and empty spans
            // add nothing. Example: a bold span "a{b" with default font Sans, not bold, not
            // italic, left aligned, gives \pql;{\fSans|b1|i0;a\{b}.
            if (spans == null) return string.Empty;
            StringBuilder raw = new StringBuilder();
            ParagraphAlignment? alignment = null;

            foreach (EditorSpan span in spans)
            {
                if (span == null || string.IsNullOrEmpty(span.Text)) continue;

                // The first written span always emits an alignment code, so non-empty output
                // starts with \pq, the alignment letter and ';'.
                if (!alignment.HasValue || alignment.Value != span.Alignment)
                {
                    raw.Append(span.Alignment switch
                    {
                        ParagraphAlignment.Center => "\\pqc;",
                        ParagraphAlignment.Right => "\\pqr;",
                        ParagraphAlignment.Justified => "\\pqj;",
                        ParagraphAlignment.Distributed => "\\pqd;",
                        _ => "\\pql;"
                    });
                    alignment = span.Alignment;
                }

                // Braces are written only when some property differs from the defaults.
                bool hasFormatting = !string.IsNullOrWhiteSpace(span.Font) && !string.Equals(span.Font, defaultFont, StringComparison.OrdinalIgnoreCase) ||
                    span.Bold != defaultBold || span.Italic != defaultItalic || span.Underline || span.Strikeout ||
                    !Precision.IsEqual(span.HeightFactor, 1.0) || !Precision.IsEqual(span.WidthFactor, 1.0) || span.Color.HasValue;
                if (hasFormatting) raw.Append('{');

                // A font code also carries bold and italic flags; when only those differ, the
                // default font name, or a fixed fallback when none is given, is written with them.
                if (!string.IsNullOrWhiteSpace(span.Font) && !string.Equals(span.Font, defaultFont, StringComparison.OrdinalIgnoreCase))
                {
                    raw.Append("\\f").Append(span.Font.TrimStart('@')).Append("|b").Append(span.Bold ? '1' : '0').Append("|i").Append(span.Italic ? '1' : '0').Append(';');
                }
                else if (span.Bold != defaultBold || span.Italic != defaultItalic)
                {
                    raw.Append("\\f").Append(string.IsNullOrWhiteSpace(defaultFont) ? "Arial" : defaultFont.TrimStart('@')).Append("|b").Append(span.Bold ? '1' : '0').Append("|i").Append(span.Italic ? '1' : '0').Append(';');
                }
                // Factors are written as relative values with x; spans are never nested, so they
                // multiply the top-level factor of 1.
                if (!Precision.IsEqual(span.HeightFactor, 1.0)) raw.Append("\\H").Append(span.HeightFactor.ToString("R", CultureInfo.InvariantCulture)).Append("x;");
                if (!Precision.IsEqual(span.WidthFactor, 1.0)) raw.Append("\\W").Append(span.WidthFactor.ToString("R", CultureInfo.InvariantCulture)).Append("x;");
                if (span.Color.HasValue)
                {
                    System.Drawing.Color color = span.Color.Value;
                    // Packs red, green and blue into the integer layout the \c parser unpacks.
                    int rgb = color.R | (color.G << 8) | (color.B << 16);
                    raw.Append("\\c").Append(rgb.ToString(CultureInfo.InvariantCulture)).Append(';');
                }

                // The toggles surround the text in mirrored order.
                if (span.Underline) raw.Append("\\L");
                if (span.Strikeout) raw.Append("\\K");
                AppendEscapedEditorText(raw, span.Text);
                if (span.Strikeout) raw.Append("\\k");
                if (span.Underline) raw.Append("\\l");
                if (hasFormatting) raw.Append('}');
            }

            return raw.ToString();
        }

        private static bool Matches(EditorSpan span, RunStyle style, ParagraphAlignment alignment)
            => string.Equals(span.Font, style.Font, StringComparison.OrdinalIgnoreCase) &&
               span.Bold == style.Bold && span.Italic == style.Italic && span.Underline == style.Underline &&
               span.Strikeout == style.Strikeout && Precision.IsEqual(span.HeightFactor, style.HeightFactor) &&
               Precision.IsEqual(span.WidthFactor, style.WidthFactor) && span.Color == style.Color && span.Alignment == alignment;

        private static void AppendEscapedEditorText(StringBuilder target, string value)
        {
            // Drops '\r', writes '\n' as \P and escapes backslash and braces, matching the
            // parser's handling of those characters.
            string text = value ?? string.Empty;
            for (int i = 0; i < text.Length; i++)
            {
                char character = text[i];
                if (character == '\r') continue;
                if (character == '\n' || character is '\\' or '{' or '}')
                {
                    target.Append(character == '\n' ? "\\P" : "\\" + character);
                    continue;
                }
                target.Append(character);
            }
        }

        private sealed class ParsedDocument
        {
            /// <summary>
            /// One token per emitted character; PlainText holds the same characters as a string.
            /// </summary>
            public readonly List<StyledCharacter> Tokens = new List<StyledCharacter>();
            public string PlainText = string.Empty;
        }
        /// <summary>
        /// A class, so a token's style can be replaced through the token list, as
        /// ParseContentWithLegacyEditorColorRepair does.
        /// </summary>
        private sealed class StyledCharacter
        {
            public char Value;
            public RunStyle Style;
            public ParagraphState Paragraph;
            public StyledCharacter(char value, RunStyle style, ParagraphState paragraph) { Value = value; Style = style; Paragraph = paragraph; }
        }
        private struct RunStyle : IEquatable<RunStyle>
        {
            public string Font; public bool Bold, Italic, Underline, Strikeout; public double HeightFactor, WidthFactor; public System.Drawing.Color? Color;
            /// <summary>
            /// Factors compare with tolerance and the font exactly and case-sensitively; this
            /// equality decides where runs split and whether kerning applies.
            /// </summary>
            public bool Equals(RunStyle other) => Font == other.Font && Bold == other.Bold && Italic == other.Italic && Underline == other.Underline && Strikeout == other.Strikeout && Precision.IsEqual(HeightFactor, other.HeightFactor) && Precision.IsEqual(WidthFactor, other.WidthFactor) && Color == other.Color;
        }
        /// <summary>
        /// A value type, so each token keeps the paragraph settings current when it was parsed;
        /// ParseParagraph builds a new tab stop array rather than changing an existing one.
        /// </summary>
        private struct ParagraphState
        {
            public static ParagraphState Default => new ParagraphState { Alignment = ParagraphAlignment.Left };
            public ParagraphAlignment Alignment; public double LeftIndent, RightIndent, FirstLineIndent; public double[] TabStops;
        }
        /// <summary>
        /// A text run of one style, or a tab spacer with empty Text; Width is its advance along the
        /// line.
        /// </summary>
        private sealed class LayoutRun { public RunStyle Style; public string Text = string.Empty; public double Width; public LayoutRun(RunStyle style) { Style = style; } }
        /// <summary>
        /// Working line for Wrap and FinalizeLine: Characters is the wrap input, Runs the output,
        /// and Y is set by EnsureLayout.
        /// </summary>
        private sealed class LayoutLine
        {
            public readonly List<StyledCharacter> Characters = new List<StyledCharacter>();
            public readonly List<LayoutRun> Runs = new List<LayoutRun>();
            public double Width, Y; public ParagraphAlignment Alignment; public double LeftIndent, RightIndent, FirstLineIndent;
            public bool FirstLine;
            /// <summary>
            /// Previous character for kerning and tab measurement; null at the start of the line.
            /// </summary>
            public StyledCharacter LastCharacter;
        }
    }
}
