/*
 * Models a single- or multi-line text as geometry: a reference point plus two direction vectors
 * whose lengths scale the glyphs, with vertical alignment of the whole text and horizontal
 * alignment of each line. Character advances and kerning come from the global font cache, while
 * glyph outlines come from GDI+ paths, flattened into closed 2D loops in the text's own frame. The
 * loops are cached until InvalidateSecondaryData clears them, which the geometry and font setters,
 * Set, Modify and copying call. ToWorld maps the frame into the world through LineDirection and
 * GlyphDirection, so painting, shapes and hatches all share the same loops, and FourPoints gives
 * the box used for bounds, hit tests, picking and snapping. State is saved through both
 * ISerializable and the JSON interface.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.Linq;
using System.Runtime.Serialization;
using RalveLin.Attribute;
using RalveLin.Curve2D;
using RalveLin.Shapes;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A text of one or more lines (separated by line breaks, each line below the one before). Location is the
    /// reference point; LineDirection runs along the baseline and GlyphDirection up the glyphs, both with the
    /// length TextSize. Alignment (vertical) and LineAlignment (horizontal, of each line) tell where Location
    /// lies on the text box. A text can also be the attribute definition (tag) of a block.
    /// </summary>
    [Serializable]
    public class Text : IGeoObjectImpl, IColorDef, ISerializable, IJsonSerialize
    {
        /// <summary>
        /// Vertical placement: Baseline leaves the first baseline at Location; FirstBaselineOffset
        /// turns the other values into an offset in text sizes.
        /// </summary>
        public enum AlignMode
        {
            Baseline,
            Bottom,
            Center,
            Top
        }

        /// <summary>
        /// Each line is shifted back by none, half or all of its own width, so Location marks its
        /// left end, middle or right end.
        /// </summary>
        public enum LineAlignMode
        {
            Left,
            Center,
            Right
        }

        /// <summary>The part of the glyph height below the baseline, relative to TextSize.</summary>
        private const double DescentFactor = 0.2;
        /// <summary>The distance from one baseline to the next, relative to TextSize: the em (1 / 0.7) and a gap, so full-width glyphs stay apart.</summary>
        private const double LineAdvanceFactor = 1.6;

        private GeoPoint location;
        /// <summary>
        /// The unit axes as defaults give a fresh text a size of 1, running along x with glyphs
        /// upright in the xy plane.
        /// </summary>
        private GeoVector lineDirection = GeoVector.XAxis;
        private GeoVector glyphDirection = GeoVector.YAxis;
        /// <summary>
        /// Set, TextString and the JSON reader replace null by the empty string, which Lines turns
        /// into one empty line.
        /// </summary>
        private string textString = string.Empty;
        /// <summary>
        /// An empty or unknown family name makes GlyphLoops fall back to the generic sans-serif
        /// family.
        /// </summary>
        private string font = "Arial";
        private bool bold;
        private bool italic;
        private bool underline;
        private bool strikeout;
        private AlignMode alignment = AlignMode.Baseline;
        private LineAlignMode lineAlignment = LineAlignMode.Left;
        private ColorDef colorDef;
        /// <summary>
        /// Non-null only while the text is a block attribute definition; it is written to the JSON
        /// data but not to the ISerializable data.
        /// </summary>
        private BlockAttributeDefinition blockAttributeDefinition;

        /// <summary>
        /// Instances come from Construct; the fields keep their declared defaults.
        /// </summary>
        protected Text()
        {
        }

        /// <summary>
        /// Reads the keys that GetObjectData(SerializationInfo, ...) writes, so both must use the
        /// same names and types.
        /// </summary>
        protected Text(SerializationInfo info, StreamingContext context)
        {
            location = (GeoPoint)info.GetValue("Location", typeof(GeoPoint));
            lineDirection = (GeoVector)info.GetValue("LineDirection", typeof(GeoVector));
            glyphDirection = (GeoVector)info.GetValue("GlyphDirection", typeof(GeoVector));
            textString = info.GetString("TextString");
            font = info.GetString("Font");
            bold = info.GetBoolean("Bold");
            italic = info.GetBoolean("Italic");
            underline = info.GetBoolean("Underline");
            strikeout = info.GetBoolean("Strikeout");
            alignment = (AlignMode)info.GetValue("Alignment", typeof(AlignMode));
            lineAlignment = (LineAlignMode)info.GetValue("LineAlignment", typeof(LineAlignMode));
            colorDef = info.GetValue("ColorDef", typeof(ColorDef)) as ColorDef;
            Layer = info.GetValue("Layer", typeof(Layer)) as Layer;
        }

        public static Text Construct() => new Text();

        public GeoPoint Location
        {
            get => location;
            // Each geometry setter runs inside a Changing scope and then drops the cached glyph
            // outlines, so the next paint rebuilds them from the new value.
            set { using (new Changing(this, "Location")) { location = value; InvalidateSecondaryData(); } }
        }

        public GeoVector LineDirection
        {
            get => lineDirection;
            set { using (new Changing(this, "LineDirection")) { lineDirection = value; InvalidateSecondaryData(); } }
        }

        public GeoVector GlyphDirection
        {
            get => glyphDirection;
            set { using (new Changing(this, "GlyphDirection")) { glyphDirection = value; InvalidateSecondaryData(); } }
        }

        /// <summary>Sets all data of the text at once (the directions' lengths give the text size).</summary>
        public void Set(GeoVector lineDirection, GeoVector glyphDirection, GeoPoint location, string font, string textString, System.Drawing.FontStyle fontStyle, AlignMode alignment, LineAlignMode lineAlignment)
        {
            // One Changing scope covers every field, so the whole assignment counts as a single
            // change; the FontStyle flags are split into the four booleans.
            using (new Changing(this, "Set"))
            {
                this.lineDirection = lineDirection;
                this.glyphDirection = glyphDirection;
                this.location = location;
                this.font = font;
                this.textString = textString ?? string.Empty;
                bold = (fontStyle & System.Drawing.FontStyle.Bold) != 0;
                italic = (fontStyle & System.Drawing.FontStyle.Italic) != 0;
                underline = (fontStyle & System.Drawing.FontStyle.Underline) != 0;
                strikeout = (fontStyle & System.Drawing.FontStyle.Strikeout) != 0;
                this.alignment = alignment;
                this.lineAlignment = lineAlignment;
                InvalidateSecondaryData();
            }
        }

        /// <summary>Sets both directions as given: their lengths are the text's width and height (TextSize).</summary>
        public void SetDirections(GeoVector lineDirection, GeoVector glyphDirection)
        {
            // The lengths are kept as given, so the two directions may differ in length and
            // stretch the glyphs.
            using (new Changing(this, "SetDirections"))
            {
                this.lineDirection = lineDirection;
                this.glyphDirection = glyphDirection;
                InvalidateSecondaryData();
            }
        }

        /// <summary>The height of the glyphs (the length of GlyphDirection).</summary>
        public double TextSize
        {
            get => glyphDirection.Length;
            set
            {
                // A zero or negative size is ignored and the text stays unchanged.
                if (value <= 0.0) return;
                using (new Changing(this, "TextSize"))
                {
                    // Both directions get the same length: LineDirection (4,0,0) and
                    // GlyphDirection (0,2,0) set to 3 become (3,0,0) and (0,3,0), so any width
                    // stretch is lost.
                    glyphDirection = value * glyphDirection.Normalized;
                    lineDirection = value * lineDirection.Normalized;
                    InvalidateSecondaryData();
                }
            }
        }

        public string TextString
        {
            get => textString;
            // A null string is stored as empty, so Lines and LineLength never see null.
            set { using (new Changing(this, "TextString")) { textString = value ?? string.Empty; InvalidateSecondaryData(); } }
        }

        public string Font
        {
            get => font;
            set { using (new Changing(this, "Font")) { font = value; InvalidateSecondaryData(); } }
        }

        public bool Bold
        {
            get => bold;
            set { using (new Changing(this, "Bold")) { bold = value; InvalidateSecondaryData(); } }
        }

        public bool Italic
        {
            get => italic;
            set { using (new Changing(this, "Italic")) { italic = value; InvalidateSecondaryData(); } }
        }

        public bool Underline
        {
            get => underline;
            // Underline and strikeout are not part of the glyph outlines; PaintTo3D draws them as
            // separate lines.
            set { using (new Changing(this, "Underline")) { underline = value; } }
        }

        public bool Strikeout
        {
            get => strikeout;
            set { using (new Changing(this, "Strikeout")) { strikeout = value; } }
        }

        public AlignMode Alignment
        {
            get => alignment;
            set { using (new Changing(this, "Alignment")) { alignment = value; } }
        }

        public LineAlignMode LineAlignment
        {
            get => lineAlignment;
            set { using (new Changing(this, "LineAlignment")) { lineAlignment = value; } }
        }

        public ColorDef ColorDef
        {
            get => colorDef;
            // Reported through ChangingAttribute with the old colour, as an attribute change
            // rather than a geometry change.
            set { using (new ChangingAttribute(this, "ColorDef", colorDef)) { colorDef = value; } }
        }

        public void SetTopLevel(ColorDef newValue, bool overwriteChildNullColor = false) => ColorDef = newValue;

        /// <summary>The font style flags as used by the font cache: 1 bold, 2 italic, 4 underline, 8 strikeout.</summary>
        private int FontAttributes => (bold ? 1 : 0) | (italic ? 2 : 0) | (underline ? 4 : 0) | (strikeout ? 8 : 0);

        /// <summary>The advance width of the text along the baseline (of its longest line) in world units.</summary>
        public double Length => Lines.Max(LineLength) * lineDirection.Length;

        /// <summary>The lines of the text (a text without line breaks has one).</summary>
        private string[] Lines => textString.Replace("\r\n", "\n").Replace('\r', '\n').Split('\n');

        /// <summary>The advance width of one line in text sizes.</summary>
        private double LineLength(string line)
        {
            // Each character adds its advance, and each character after the first also adds the
            // kerning between it and the one before.
            double width = 0.0;
            char previous = '\0';
            foreach (char c in line)
            {
                FontCache.GlobalFontCache.Get(font, FontAttributes, c, out double advance);
                width += advance;
                if (previous != '\0') width += FontCache.GlobalFontCache.GetKerning(font, FontAttributes, previous, c);
                previous = c;
            }
            return width;
        }

        /// <summary>
        /// The baseline of the first line above Location in text sizes, as Alignment places the whole text box:
        /// the last line's lower edge at Bottom, the box's middle at Center, the first line's top at Top.
        /// </summary>
        private double FirstBaselineOffset(int lineCount)
        {
            // With three lines below is 3.2: Bottom gives 3.4, so the last line's descent edge
            // (3.4 - 3.2 - 0.2) lands on Location; Center gives 1.1, putting the first cap top at
            // 2.1 and the last baseline at -2.1, centred on Location; Top gives -1, so the first
            // cap top is at Location.
            double below = (lineCount - 1) * LineAdvanceFactor;
            switch (alignment)
            {
                case AlignMode.Bottom: return DescentFactor + below;
                case AlignMode.Center: return (below - 1.0) / 2.0;
                case AlignMode.Top: return -1.0;
                default: return 0.0;
            }
        }

        /// <summary>
        /// The corners of the text box: lower left, lower right, upper right, upper left (the lower
        /// edge lies below the baseline by the descent).
        /// </summary>
        public GeoPoint[] FourPoints
        {
            get
            {
                // Corners are built with normalized directions and scaled by TextSize, so a
                // LineDirection longer than GlyphDirection widens the box only through Length.
                double size = TextSize;
                // A null direction falls back to an axis so the box stays defined.
                GeoVector along = lineDirection.IsNullVector() ? GeoVector.XAxis : lineDirection.Normalized;
                GeoVector up = glyphDirection.IsNullVector() ? GeoVector.YAxis : glyphDirection.Normalized;
                // Length already includes the length of LineDirection, so width is in world units
                // and pairs with the normalized along.
                double width = Length;
                // The whole box is shifted by the longest line's width, while GlyphLoops and
                // PaintTo3D shift each line by its own width.
                double dx = lineAlignment == LineAlignMode.Left ? 0.0 : (lineAlignment == LineAlignMode.Center ? width / 2.0 : width);
                int lineCount = Lines.Length;
                double firstBaseline = FirstBaselineOffset(lineCount);
                GeoPoint left = location - dx * along;
                // One Baseline line, Left, size 2, width 10: the corners are Location - 0.4·up,
                // that plus 10·along, Location + 10·along + 2·up and Location + 2·up.
                GeoPoint lowerLeft = left + (firstBaseline - (lineCount - 1) * LineAdvanceFactor - DescentFactor) * size * up;
                GeoPoint upperLeft = left + (firstBaseline + 1.0) * size * up;
                return new GeoPoint[] { lowerLeft, lowerLeft + width * along, upperLeft + width * along, upperLeft };
            }
        }

        /// <summary>Called when the geometry changed: cached data must be recomputed.</summary>
        protected virtual void InvalidateSecondaryData()
        {
            // Only the outline cache depends on the geometry; derived types can override this to
            // drop their own cached data as well.
            glyphLoops = null;
        }

        public bool IsBlockAttributeDefinition => blockAttributeDefinition != null;

        /// <summary>Makes this text the definition of a block attribute: TextString shows the tag.</summary>
        public void SetBlockAttributeDefinition(string tag, string prompt, string defaultValue, BlockAttributeFlags flags)
        {
            using (new Changing(this, "SetBlockAttributeDefinition"))
            {
                // Null arguments are stored as empty strings, so the definition never holds null
                // text.
                blockAttributeDefinition = new BlockAttributeDefinition { Tag = tag ?? string.Empty, Prompt = prompt ?? string.Empty, DefaultValue = defaultValue ?? string.Empty, Flags = flags };
                // The shown text becomes the tag itself.
                textString = tag ?? string.Empty;
            }
        }

        /// <summary>The block attribute definition of this text, with a clone of the text as template.</summary>
        public BlockAttributeDefinition CreateBlockAttributeDefinition()
        {
            if (blockAttributeDefinition == null) return null;
            BlockAttributeDefinition result = blockAttributeDefinition.Clone();
            // A full clone keeps colour, layer and geometry in the template.
            Text template = (Text)Clone();
            // The template drops its own definition so that it is a plain text.
            template.blockAttributeDefinition = null;
            result.TextTemplate = template;
            return result;
        }

        [NonSerialized]
        private List<List<GeoPoint2D[]>> glyphLoops;

        /// <summary>
        /// The closed outlines of the glyphs, one list per visible character, in the text's frame: x along
        /// LineDirection and y along GlyphDirection in text sizes (the cap height), the origin at Location.
        /// </summary>
        private List<List<GeoPoint2D[]>> GlyphLoops()
        {
            // The cached result is returned as long as no change has cleared it.
            if (glyphLoops != null) return glyphLoops;
            List<List<GeoPoint2D[]>> result = new List<List<GeoPoint2D[]>>();
            string[] lines = Lines;
            double firstBaseline = FirstBaselineOffset(lines.Length);
            // Only bold and italic enter the GDI+ style; underline and strikeout are painted
            // separately.
            FontStyle style = (bold ? FontStyle.Bold : FontStyle.Regular) | (italic ? FontStyle.Italic : FontStyle.Regular);
            // Outlines are taken at a large em size so that the flattening is fine before they are
            // scaled down to text sizes.
            const float em = 1000.0f;
            FontFamily family;
            // The FontFamily constructor throws ArgumentException for a family that is not
            // installed, which is caught here to use sans serif instead.
            try { family = string.IsNullOrEmpty(font) ? new FontFamily(GenericFontFamilies.SansSerif) : new FontFamily(font); }
            catch (ArgumentException) { family = new FontFamily(GenericFontFamilies.SansSerif); }
            using (family)
            {
                // A style the family lacks would make AddString fail, so Regular is used instead.
                if (!family.IsStyleAvailable(style)) style = FontStyle.Regular;
                // the same scale as FontCache: the cap height (0.7 em) is one text size; y up from the baseline
                double scale = 1.0 / (0.7 * em);
                // AddString puts the baseline where its text layout's metrics say, not at GetCellAscent: where an H stands
                double ascent;
                // The bottom of H's bounds is the baseline in path coordinates, where y grows
                // downward.
                using (GraphicsPath h = new GraphicsPath()) { h.AddString("H", family, (int)style, em, PointF.Empty, StringFormat.GenericTypographic); ascent = h.GetBounds().Bottom; }
                for (int lineIndex = 0; lineIndex < lines.Length; lineIndex++)
                {
                    // Each line gets its own alignment shift and sits LineAdvanceFactor text sizes
                    // below the one before.
                    double lineWidth = LineLength(lines[lineIndex]);
                    double dx = lineAlignment == LineAlignMode.Left ? 0.0 : (lineAlignment == LineAlignMode.Center ? lineWidth / 2.0 : lineWidth);
                    // dy is the drop of this line's baseline below Location: for the first line it
                    // is just -firstBaseline.
                    double dy = -firstBaseline + lineIndex * LineAdvanceFactor;
                    double x = 0.0;
                    char previous = '\0';
                    foreach (char c in lines[lineIndex])
                    {
                        // Kerning is added before the glyph is placed, so it moves this character
                        // relative to the previous one.
                        if (previous != '\0') x += FontCache.GlobalFontCache.GetKerning(font, FontAttributes, previous, c);
                        previous = c;
                        List<GeoPoint2D[]> loops = new List<GeoPoint2D[]>();
                        // Whitespace has no outline but still advances x below, and adds no entry
                        // to the result.
                        if (!char.IsWhiteSpace(c))
                        {
                            using (GraphicsPath path = new GraphicsPath())
                            {
                                path.AddString(c.ToString(), family, (int)style, em, PointF.Empty, StringFormat.GenericTypographic);
                                // A flatness of 0.5 em units is a deviation of about 0.5 / 700 of
                                // a text size.
                                path.Flatten(null, 0.5f);
                                if (path.PointCount > 0)
                                {
                                    PointF[] pathPoints = path.PathPoints;
                                    byte[] types = path.PathTypes;
                                    List<GeoPoint2D> loop = new List<GeoPoint2D>();
                                    for (int i = 0; i < pathPoints.Length; i++)
                                    {
                                        // The low three bits being 0 mark a PathPointType.Start
                                        // point, which begins a new figure, so the loop so far is
                                        // closed off.
                                        if ((types[i] & 0x07) == 0 && loop.Count > 0) { AddLoop(loops, loop); loop = new List<GeoPoint2D>(); }
                                        // Path y is flipped about the baseline and both axes are
                                        // scaled: for one Left, Baseline line, the path point
                                        // (350, ascent - 700) at x = 0 maps to (0.5, 1.0), half a
                                        // text size along and the cap height up.
                                        loop.Add(new GeoPoint2D(x + pathPoints[i].X * scale - dx, (ascent - pathPoints[i].Y) * scale - dy));
                                        // The CloseSubpath flag (0x80) ends a figure, so the loop
                                        // is finished at once.
                                        if ((types[i] & 0x80) != 0) { AddLoop(loops, loop); loop = new List<GeoPoint2D>(); }
                                    }
                                    // A figure that is not explicitly closed is added at the end;
                                    // an empty list is rejected by AddLoop.
                                    AddLoop(loops, loop);
                                }
                            }
                        }
                        // Only glyphs with at least one loop are added, so the list has no empty
                        // entries.
                        if (loops.Count > 0) result.Add(loops);
                        FontCache.GlobalFontCache.Get(font, FontAttributes, c, out double advance);
                        x += advance;
                    }
                }
            }
            // The result is stored as the cache before it is returned.
            return glyphLoops = result;
        }

        /// <summary>Adds the loop closed (first point repeated) when it encloses an area.</summary>
        private static void AddLoop(List<GeoPoint2D[]> loops, List<GeoPoint2D> loop)
        {
            // Fewer than three points cannot enclose an area.
            if (loop.Count < 3) return;
            // The first point is repeated only if the loop does not already end on it, so closed
            // figures are not doubled.
            if ((loop[0] | loop[loop.Count - 1]) > 1e-9) loop.Add(loop[0]);
            GeoPoint2D[] closed = loop.ToArray();
            // Loops with (almost) zero area, such as collapsed figures, are dropped.
            if (Math.Abs(GeoPoint2D.Area(closed)) > 1e-9) loops.Add(closed);
        }

        /// <summary>The point of the text's frame (see GlyphLoops) in the world.</summary>
        private GeoPoint ToWorld(GeoPoint2D p) => location + p.x * lineDirection + p.y * glyphDirection;

        /// <summary>The glyph outlines as shapes, one per character, in the text's frame (x along LineDirection, y along GlyphDirection, origin at Location).</summary>
        public CompoundShape[] GetShapes()
        {
            List<CompoundShape> result = new List<CompoundShape>();
            foreach (List<GeoPoint2D[]> loops in GlyphLoops())
            {
                // Each loop becomes a polyline, and CompoundShape.CreateFromList joins them with a
                // 1e-6 tolerance, so holes and outlines are sorted out there.
                ICurve2D[] curves = loops.Select(loop => (ICurve2D)new Polyline2D(loop)).ToArray();
                CompoundShape shape = CompoundShape.CreateFromList(curves, 1e-6);
                // Glyphs whose loops give no shape or an empty one are skipped, so the count can
                // be lower than the number of glyphs.
                if (shape != null && !shape.Empty) result.Add(shape);
            }
            return result.ToArray();
        }

        /// <summary>
        /// The glyph outlines in the world: with <paramref name="curvesOnly"/> as closed polylines, otherwise as solid
        /// hatches (one per character, in the text's colour and layer).
        /// </summary>
        public GeoObjectList GetOutline(bool curvesOnly = false)
        {
            GeoObjectList result = new GeoObjectList();
            if (curvesOnly)
            {
                foreach (List<GeoPoint2D[]> loops in GlyphLoops())
                {
                    foreach (GeoPoint2D[] loop in loops)
                    {
                        Polyline polyline = Polyline.Construct();
                        // The repeated closing point is left out because SetPoints is told to
                        // close the polyline itself.
                        polyline.SetPoints(loop.Take(loop.Length - 1).Select(ToWorld).ToArray(), true);
                        polyline.Layer = Layer;
                        polyline.ColorDef = colorDef;
                        result.Add(polyline);
                    }
                }
                return result;
            }
            // The full vectors are kept here (not normalized) because the frame's units are scaled
            // by their lengths.
            GeoVector along = lineDirection.IsNullVector() ? GeoVector.XAxis : lineDirection;
            GeoVector up = glyphDirection.IsNullVector() ? GeoVector.YAxis : glyphDirection;
            Plane plane = new Plane(location, along, up);
            // the text frame into the plane's (orthonormal) coordinates
            ModOp2D toPlane = new ModOp2D(along * plane.DirectionX, up * plane.DirectionX, 0.0, along * plane.DirectionY, up * plane.DirectionY, 0.0);
            foreach (CompoundShape shape in GetShapes())
            {
                Hatch hatch = Hatch.Construct();
                hatch.Plane = plane;
                // Shapes are built in text-frame units and mapped into the hatch plane, so they
                // appear at world size and with any shear of the two directions.
                hatch.CompoundShape = shape.GetModified(toPlane);
                hatch.HatchStyle = new HatchStyleSolid();
                hatch.ColorDef = colorDef;
                hatch.Layer = Layer;
                result.Add(hatch);
            }
            return result;
        }

        protected void CopyTextGeometryFrom(Text other)
        {
            // Only text data is copied; colour and layer come from CopyAttributes.
            location = other.location;
            lineDirection = other.lineDirection;
            glyphDirection = other.glyphDirection;
            textString = other.textString;
            font = other.font;
            bold = other.bold;
            italic = other.italic;
            underline = other.underline;
            strikeout = other.strikeout;
            alignment = other.alignment;
            lineAlignment = other.lineAlignment;
            // The definition is cloned so that the copy does not share it with the source.
            blockAttributeDefinition = other.blockAttributeDefinition?.Clone();
            InvalidateSecondaryData();
        }

        public override IGeoObject Clone()
        {
            // Geometry first, then attributes, so that colour and layer are set on the finished
            // copy.
            Text result = Construct();
            result.CopyTextGeometryFrom(this);
            result.CopyAttributes(this);
            return result;
        }

        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            // The cast throws InvalidCastException if the source is not a Text.
            using (new Changing(this)) { CopyTextGeometryFrom((Text)toCopyFrom); }
        }

        public override void CopyAttributes(IGeoObject toCopyFrom)
        {
            base.CopyAttributes(toCopyFrom);
            // The colour is taken from any source that has one, not only from a Text.
            if (toCopyFrom is IColorDef other) colorDef = other.ColorDef;
        }

        public override void Modify(ModOp m)
        {
            using (new Changing(this, "Modify"))
            {
                // The direction vectors are transformed with the point, so scaling changes the
                // text size and a mirror or shear carries over into the glyph frame.
                location = m * location;
                lineDirection = m * lineDirection;
                glyphDirection = m * glyphDirection;
                InvalidateSecondaryData();
            }
        }

        public override BoundingCube GetBoundingCube()
        {
            // The box is built from the four corners of the text box, not from the glyph outlines.
            BoundingCube result = BoundingCube.EmptyBoundingCube;
            foreach (GeoPoint p in FourPoints) result.MinMax(p);
            return result;
        }

        public override BoundingRect GetExtent(Projection projection, ExtentPrecision extentPrecision)
        {
            BoundingRect result = BoundingRect.EmptyBoundingRect;
            // The four corners are projected, so the extent is that of the projected text box.
            foreach (GeoPoint p in FourPoints) result.MinMax(projection.ProjectUnscaled(p));
            return result;
        }

        public override bool HitTest(ref BoundingCube cube, double precision)
        {
            // A coarse test: the bounding cube widened by the precision must meet the cube.
            BoundingCube box = GetBoundingCube();
            box.Expand(precision);
            return box.Interferes(cube);
        }

        public override bool HitTest(Projection projection, BoundingRect rect, bool onlyInside)
        {
            BoundingRect extent = GetExtent(projection, ExtentPrecision.Raw);
            // onlyInside asks for the whole projected box inside the rectangle; otherwise any
            // overlap is enough.
            return onlyInside ? rect.Contains(extent) : rect.Interferes(extent);
        }

        public override bool HitTest(Projection.PickArea area, bool onlyInside) => HitTest(area.Projection, area.Area, onlyInside);

        public override double Position(GeoPoint fromHere, GeoVector direction, double precision)
        {
            GeoPoint[] p = FourPoints;
            // A plane through the box's lower-left corner, spanned by its bottom and left edges.
            Plane plane = new Plane(p[0], p[1] - p[0], p[3] - p[0]);
            // A ray parallel to the plane has no hit and counts as missing the text.
            if (!plane.Intersect(fromHere, direction, out GeoPoint hit)) return double.MaxValue;
            GeoPoint2D q = plane.Project(hit);
            GeoPoint2D far = plane.Project(p[2]);
            // The hit must lie within precision of the rectangle from the lower-left corner to the
            // projected upper-right corner.
            if (q.x < -precision || q.y < -precision || q.x > far.x + precision || q.y > far.y + precision) return double.MaxValue;
            // The signed distance along the ray; a hit behind fromHere gives a negative value.
            return (hit - fromHere) * direction.Normalized;
        }

        /// <summary>
        /// Filled glyphs (triangles) where the target triangulates text, otherwise the glyph outlines; in the
        /// colour of the text.
        /// </summary>
        public override void PaintTo3D(IPaintTo3D paintTo3D)
        {
            // Colour and other attributes are set before anything is drawn, so lines and glyphs
            // share them.
            SetPaintAttributes(paintTo3D);
            if (underline || strikeout)
            {
                // under each line (just above the descent below its baseline) and through the middle of its glyphs
                GeoVector along = lineDirection.IsNullVector() ? GeoVector.XAxis : lineDirection.Normalized;
                GeoVector up = glyphDirection.IsNullVector() ? GeoVector.YAxis : glyphDirection.Normalized;
                string[] lines = Lines;
                double firstBaseline = FirstBaselineOffset(lines.Length);
                for (int i = 0; i < lines.Length; i++)
                {
                    // Each line's own width, so underline and strikeout cover just that line.
                    double width = LineLength(lines[i]) * TextSize;
                    double dx = lineAlignment == LineAlignMode.Left ? 0.0 : (lineAlignment == LineAlignMode.Center ? width / 2.0 : width);
                    // The start of line i: shifted back by its alignment and dropped
                    // i·LineAdvanceFactor text sizes below the first baseline.
                    GeoPoint start = location - dx * along + (firstBaseline - i * LineAdvanceFactor) * TextSize * up;
                    // The underline lies 0.1 text size below the baseline, and the strikeout at
                    // 0.35, about half the cap height.
                    if (underline) paintTo3D.Polyline(start - 0.1 * TextSize * up, start + width * along - 0.1 * TextSize * up);
                    if (strikeout) paintTo3D.Polyline(start + 0.35 * TextSize * up, start + width * along + 0.35 * TextSize * up);
                }
            }
            List<List<GeoPoint2D[]>> glyphs = GlyphLoops();
            // Where the target does not triangulate text, each loop is drawn as a closed polyline.
            if (!paintTo3D.TriangulateText)
            {
                foreach (List<GeoPoint2D[]> loops in glyphs)
                    foreach (GeoPoint2D[] loop in loops) paintTo3D.Polyline(loop.Select(ToWorld).ToArray());
                return;
            }
            // Every vertex shares the normal of the text plane; with parallel directions the z
            // axis is used instead.
            GeoVector normal = lineDirection ^ glyphDirection;
            normal = normal.IsNullVector() ? GeoVector.ZAxis : normal.Normalized;
            // the glyphs are the text's strokes: filled also where only curves are painted (a wireframe print)
            paintTo3D.PushState();
            // Must be matched by the PopState at the end so the target's paint mode is restored.
            paintTo3D.PaintFaces(RalveLin.PaintTo3D.PaintMode.All);
            foreach (List<GeoPoint2D[]> loops in glyphs)
            {
                // a loop inside an even number of others is an outline, the holes belong to the smallest outline around them
                int[] depth = new int[loops.Count];
                // For an "O", the outer loop lies in no other loop (depth 0) and the inner one in
                // the outer (depth 1), so the outer becomes a region with the inner as its hole.
                for (int i = 0; i < loops.Count; i++)
                    for (int j = 0; j < loops.Count; j++)
                        if (i != j && Inside(loops[i][0], loops[j])) depth[i]++;
                for (int i = 0; i < loops.Count; i++)
                {
                    // Odd depths are holes; they are added to the region of their outline below.
                    if (depth[i] % 2 != 0) continue;
                    List<GeoPoint2D[]> region = new List<GeoPoint2D[]> { loops[i] };
                    for (int j = 0; j < loops.Count; j++)
                        if (depth[j] == depth[i] + 1 && Inside(loops[j][0], loops[i])) region.Add(loops[j]);
                    Triangulation triangulation = new Triangulation(region.ToArray(), null, 1e-6, Angle.A45);
                    // Triangles come back in frame coordinates (uv) with indices; the 3D points
                    // are not used.
                    triangulation.GetSimpleTriangles(out GeoPoint2D[] uv, out GeoPoint[] _, out int[] indices, true);
                    if (indices.Length == 0)
                    {
                        // an outline that crosses itself (a synthesised bold face) gives no triangles: drawn as its outline
                        foreach (GeoPoint2D[] loop in region) paintTo3D.Polyline(loop.Select(ToWorld).ToArray());
                        continue;
                    }
                    // One normal per vertex, all the same, as the flat text needs.
                    GeoVector[] normals = new GeoVector[uv.Length];
                    for (int k = 0; k < normals.Length; k++) normals[k] = normal;
                    paintTo3D.Triangle(uv.Select(ToWorld).ToArray(), normals, indices);
                }
            }
            paintTo3D.PopState();
        }

        /// <summary>Whether the point lies inside the closed polygon (crossing count).</summary>
        private static bool Inside(GeoPoint2D p, GeoPoint2D[] polygon)
        {
            // A ray is cast from p toward +x and the edges it crosses are counted; an odd count
            // means inside.
            bool inside = false;
            for (int i = 0, j = polygon.Length - 1; i < polygon.Length; j = i++)
            {
                // An edge counts only if it straddles p.y with exactly one end above it, so a
                // vertex on the ray is counted once, and only if the crossing lies right of p.
                if ((polygon[i].y > p.y) != (polygon[j].y > p.y) && p.x < (polygon[j].x - polygon[i].x) * (p.y - polygon[i].y) / (polygon[j].y - polygon[i].y) + polygon[i].x) inside = !inside;
            }
            return inside;
        }

        /// <summary>Snaps to the reference point and the corners of the text box.</summary>
        public override void FindSnapPoint(SnapPointFinder spf)
        {
            // Nothing is snapped unless the finder accepts this object and object snap points are
            // on.
            if (!spf.Accept(this) || !spf.SnapToObjectSnapPoint) return;
            spf.Check(location, this, SnapPointFinder.DidSnapModes.DidSnapToObjectSnapPoint);
            foreach (GeoPoint corner in FourPoints) spf.Check(corner, this, SnapPointFinder.DidSnapModes.DidSnapToObjectSnapPoint);
        }

        public override void PaintTo3DList(IPaintTo3D paintTo3D, ICategorizedDislayLists lists)
        {
            // The text goes into the annotation list of its layer instead of the list of ordinary
            // curves and faces.
            lists.AddAnnotation(Layer, this);
        }

        public virtual void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            // The keys must match those read by the serialization constructor.
            info.AddValue("Location", location, typeof(GeoPoint));
            info.AddValue("LineDirection", lineDirection, typeof(GeoVector));
            info.AddValue("GlyphDirection", glyphDirection, typeof(GeoVector));
            info.AddValue("TextString", textString);
            info.AddValue("Font", font);
            info.AddValue("Bold", bold);
            info.AddValue("Italic", italic);
            info.AddValue("Underline", underline);
            info.AddValue("Strikeout", strikeout);
            info.AddValue("Alignment", alignment, typeof(AlignMode));
            info.AddValue("LineAlignment", lineAlignment, typeof(LineAlignMode));
            // A null colour is stored as null and read back as null through the as cast.
            info.AddValue("ColorDef", colorDef);
            info.AddValue("Layer", Layer);
        }

        public override void GetObjectData(IJsonWriteData data)
        {
            base.GetObjectData(data);
            data.AddProperty("Location", location);
            data.AddProperty("LineDirection", lineDirection);
            data.AddProperty("GlyphDirection", glyphDirection);
            data.AddProperty("TextString", textString);
            data.AddProperty("Font", font);
            data.AddProperty("Bold", bold);
            data.AddProperty("Italic", italic);
            data.AddProperty("Underline", underline);
            data.AddProperty("Strikeout", strikeout);
            data.AddProperty("Alignment", alignment);
            data.AddProperty("LineAlignment", lineAlignment);
            // Optional values are written only when set; the reader uses GetPropertyOrDefault for
            // them.
            if (colorDef != null) data.AddProperty("ColorDef", colorDef);
            if (blockAttributeDefinition != null) data.AddProperty("BlockAttributeDefinition", blockAttributeDefinition);
        }

        public override void SetObjectData(IJsonReadData data)
        {
            base.SetObjectData(data);
            // Position and directions are read as required; the remaining values fall back to
            // their defaults if missing.
            location = data.GetProperty<GeoPoint>("Location");
            lineDirection = data.GetProperty<GeoVector>("LineDirection");
            glyphDirection = data.GetProperty<GeoVector>("GlyphDirection");
            // A missing text string becomes empty, in line with the setters.
            textString = data.GetPropertyOrDefault<string>("TextString") ?? string.Empty;
            font = data.GetPropertyOrDefault<string>("Font");
            bold = data.GetPropertyOrDefault<bool>("Bold");
            italic = data.GetPropertyOrDefault<bool>("Italic");
            underline = data.GetPropertyOrDefault<bool>("Underline");
            strikeout = data.GetPropertyOrDefault<bool>("Strikeout");
            alignment = data.GetPropertyOrDefault<AlignMode>("Alignment");
            lineAlignment = data.GetPropertyOrDefault<LineAlignMode>("LineAlignment");
            // Missing colour or definition stay null, so a plain text stays plain.
            colorDef = data.GetPropertyOrDefault<ColorDef>("ColorDef");
            blockAttributeDefinition = data.GetPropertyOrDefault<BlockAttributeDefinition>("BlockAttributeDefinition");
        }
    }
}
