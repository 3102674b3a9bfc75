using System;
using System.Runtime.Serialization;
using RalveLin.Attribute;
using RalveLin.Shapes;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A single line of text. Location is the reference point; LineDirection runs along the
    /// baseline and GlyphDirection up the glyphs, both with the length TextSize. Alignment
    /// (vertical) and LineAlignment (horizontal) tell where Location lies on the text box.
    /// A text can also be the attribute definition (tag) of a block.
    /// </summary>
    [Serializable]
    public class Text : IGeoObjectImpl, IColorDef, ISerializable, IJsonSerialize
    {
        public enum AlignMode
        {
            Baseline,
            Bottom,
            Center,
            Top
        }

        public enum LineAlignMode
        {
            Left,
            Center,
            Right
        }

        /// <summary>The part of the glyph height below the baseline, relative to TextSize.</summary>
        private const double DescentFactor = 0.2;

        private GeoPoint location;
        private GeoVector lineDirection = GeoVector.XAxis;
        private GeoVector glyphDirection = GeoVector.YAxis;
        private string textString = string.Empty;
        private string font = "Arial";
        private bool bold;
        private bool italic;
        private bool underline;
        private bool strikeout;
        private AlignMode alignment = AlignMode.Baseline;
        private LineAlignMode lineAlignment = LineAlignMode.Left;
        private ColorDef colorDef;
        private BlockAttributeDefinition blockAttributeDefinition;

        protected Text()
        {
        }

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

        /// <summary>Sets both directions, each scaled to the current TextSize.</summary>
        public void SetDirections(GeoVector lineDirection, GeoVector glyphDirection)
        {
            double size = TextSize > 0.0 ? TextSize : 1.0;
            using (new Changing(this, "SetDirections"))
            {
                this.lineDirection = size * lineDirection.Normalized;
                this.glyphDirection = size * glyphDirection.Normalized;
                InvalidateSecondaryData();
            }
        }

        /// <summary>The height of the glyphs (the length of GlyphDirection).</summary>
        public double TextSize
        {
            get => glyphDirection.Length;
            set
            {
                if (value <= 0.0) return;
                using (new Changing(this, "TextSize"))
                {
                    glyphDirection = value * glyphDirection.Normalized;
                    lineDirection = value * lineDirection.Normalized;
                    InvalidateSecondaryData();
                }
            }
        }

        public string TextString
        {
            get => textString;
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
            set { using (new ChangingAttribute(this, "ColorDef", colorDef)) { colorDef = value; } }
        }

        public void SetTopLevel(ColorDef newValue, bool overwriteChildNullColor = false) => ColorDef = newValue;

        /// <summary>The font style flags as used by the font cache: 1 bold, 2 italic, 4 underline, 8 strikeout.</summary>
        private int FontAttributes => (bold ? 1 : 0) | (italic ? 2 : 0) | (underline ? 4 : 0) | (strikeout ? 8 : 0);

        /// <summary>The advance width of the text along the baseline in world units.</summary>
        public double Length
        {
            get
            {
                double width = 0.0;
                char previous = '\0';
                foreach (char c in textString)
                {
                    FontCache.GlobalFontCache.Get(font, FontAttributes, c, out double advance);
                    width += advance;
                    if (previous != '\0') width += FontCache.GlobalFontCache.GetKerning(font, FontAttributes, previous, c);
                    previous = c;
                }
                return width * TextSize;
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
                double size = TextSize;
                GeoVector along = lineDirection.IsNullVector() ? GeoVector.XAxis : lineDirection.Normalized;
                GeoVector up = glyphDirection.IsNullVector() ? GeoVector.YAxis : glyphDirection.Normalized;
                double width = Length;
                double dx = lineAlignment == LineAlignMode.Left ? 0.0 : (lineAlignment == LineAlignMode.Center ? width / 2.0 : width);
                double dy;
                switch (alignment)
                {
                    case AlignMode.Bottom: dy = -DescentFactor * size; break;
                    case AlignMode.Center: dy = size / 2.0; break;
                    case AlignMode.Top: dy = size; break;
                    default: dy = 0.0; break;
                }
                GeoPoint baseStart = location - dx * along - dy * up;
                GeoPoint lowerLeft = baseStart - DescentFactor * size * up;
                GeoPoint upperLeft = baseStart + size * up;
                return new GeoPoint[] { lowerLeft, lowerLeft + width * along, upperLeft + width * along, upperLeft };
            }
        }

        /// <summary>Called when the geometry changed: cached data must be recomputed.</summary>
        protected virtual void InvalidateSecondaryData()
        {
        }

        public bool IsBlockAttributeDefinition => blockAttributeDefinition != null;

        /// <summary>Makes this text the definition of a block attribute: TextString shows the tag.</summary>
        public void SetBlockAttributeDefinition(string tag, string prompt, string defaultValue, BlockAttributeFlags flags)
        {
            using (new Changing(this, "SetBlockAttributeDefinition"))
            {
                blockAttributeDefinition = new BlockAttributeDefinition { Tag = tag ?? string.Empty, Prompt = prompt ?? string.Empty, DefaultValue = defaultValue ?? string.Empty, Flags = flags };
                textString = tag ?? string.Empty;
            }
        }

        /// <summary>The block attribute definition of this text, with a clone of the text as template.</summary>
        public BlockAttributeDefinition CreateBlockAttributeDefinition()
        {
            if (blockAttributeDefinition == null) return null;
            BlockAttributeDefinition result = blockAttributeDefinition.Clone();
            Text template = (Text)Clone();
            template.blockAttributeDefinition = null;
            result.TextTemplate = template;
            return result;
        }

        /// <summary>The glyph outlines as shapes in the text's plane.</summary>
        public CompoundShape[] GetShapes()
        {
            throw new NotImplementedException();
        }

        /// <summary>The glyph outlines as curves (with <paramref name="curvesOnly"/> as plain curves, not filled shapes).</summary>
        public GeoObjectList GetOutline(bool curvesOnly = false)
        {
            throw new NotImplementedException();
        }

        protected void CopyTextGeometryFrom(Text other)
        {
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
            blockAttributeDefinition = other.blockAttributeDefinition?.Clone();
            InvalidateSecondaryData();
        }

        public override IGeoObject Clone()
        {
            Text result = Construct();
            result.CopyTextGeometryFrom(this);
            result.CopyAttributes(this);
            return result;
        }

        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            using (new Changing(this)) { CopyTextGeometryFrom((Text)toCopyFrom); }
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
                location = m * location;
                lineDirection = m * lineDirection;
                glyphDirection = m * glyphDirection;
                InvalidateSecondaryData();
            }
        }

        public override BoundingCube GetBoundingCube()
        {
            BoundingCube result = BoundingCube.EmptyBoundingCube;
            foreach (GeoPoint p in FourPoints) result.MinMax(p);
            return result;
        }

        public override BoundingRect GetExtent(Projection projection, ExtentPrecision extentPrecision)
        {
            BoundingRect result = BoundingRect.EmptyBoundingRect;
            foreach (GeoPoint p in FourPoints) result.MinMax(projection.ProjectUnscaled(p));
            return result;
        }

        public override bool HitTest(ref BoundingCube cube, double precision)
        {
            BoundingCube box = GetBoundingCube();
            box.Expand(precision);
            return box.Interferes(cube);
        }

        public override bool HitTest(Projection projection, BoundingRect rect, bool onlyInside)
        {
            BoundingRect extent = GetExtent(projection, ExtentPrecision.Raw);
            return onlyInside ? rect.Contains(extent) : rect.Interferes(extent);
        }

        public override bool HitTest(Projection.PickArea area, bool onlyInside) => HitTest(area.Projection, area.Area, onlyInside);

        public override double Position(GeoPoint fromHere, GeoVector direction, double precision)
        {
            GeoPoint[] p = FourPoints;
            Plane plane = new Plane(p[0], p[1] - p[0], p[3] - p[0]);
            if (!plane.Intersect(fromHere, direction, out GeoPoint hit)) return double.MaxValue;
            GeoPoint2D q = plane.Project(hit);
            GeoPoint2D far = plane.Project(p[2]);
            if (q.x < -precision || q.y < -precision || q.x > far.x + precision || q.y > far.y + precision) return double.MaxValue;
            return (hit - fromHere) * direction.Normalized;
        }

        public override void PaintTo3D(IPaintTo3D paintTo3D)
        {
            throw new NotImplementedException();
        }

        public override void PaintTo3DList(IPaintTo3D paintTo3D, ICategorizedDislayLists lists)
        {
            lists.AddAnnotation(Layer, this);
        }

        public virtual void GetObjectData(SerializationInfo info, StreamingContext context)
        {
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
            if (colorDef != null) data.AddProperty("ColorDef", colorDef);
            if (blockAttributeDefinition != null) data.AddProperty("BlockAttributeDefinition", blockAttributeDefinition);
        }

        public override void SetObjectData(IJsonReadData data)
        {
            base.SetObjectData(data);
            location = data.GetProperty<GeoPoint>("Location");
            lineDirection = data.GetProperty<GeoVector>("LineDirection");
            glyphDirection = data.GetProperty<GeoVector>("GlyphDirection");
            textString = data.GetPropertyOrDefault<string>("TextString") ?? string.Empty;
            font = data.GetPropertyOrDefault<string>("Font");
            bold = data.GetPropertyOrDefault<bool>("Bold");
            italic = data.GetPropertyOrDefault<bool>("Italic");
            underline = data.GetPropertyOrDefault<bool>("Underline");
            strikeout = data.GetPropertyOrDefault<bool>("Strikeout");
            alignment = data.GetPropertyOrDefault<AlignMode>("Alignment");
            lineAlignment = data.GetPropertyOrDefault<LineAlignMode>("LineAlignment");
            colorDef = data.GetPropertyOrDefault<ColorDef>("ColorDef");
            blockAttributeDefinition = data.GetPropertyOrDefault<BlockAttributeDefinition>("BlockAttributeDefinition");
        }
    }
}
