using System;
using RalveLin.Attribute;
using RalveLin.Shapes;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A hatched area: a shape in a plane filled by a hatch style. The children (as a Block) are
    /// the generated content; Recalc builds them from the shape and the style.
    /// </summary>
    [Serializable]
    public class Hatch : Block, ITransparency
    {
        private CompoundShape compoundShape;
        private Plane plane = Plane.XYPlane;
        private HatchStyle hatchStyle;
        private int transparency;
        private double gradientAngle;
        private ColorDef gradientColor2;
        private HatchGradientPattern gradientPattern;
        private bool needsRecalc = true;

        protected Hatch()
        {
        }

        public static new Hatch Construct() => new Hatch();

        public CompoundShape CompoundShape
        {
            get => compoundShape;
            set
            {
                using (new Changing(this, "CompoundShape")) { compoundShape = value; needsRecalc = true; }
            }
        }

        /// <summary>The plane of the shape.</summary>
        public Plane Plane
        {
            get => plane;
            set
            {
                using (new Changing(this, "Plane")) { plane = value; needsRecalc = true; }
            }
        }

        public HatchStyle HatchStyle
        {
            get => hatchStyle;
            set
            {
                using (new ChangingAttribute(this, "HatchStyle", hatchStyle)) { hatchStyle = value; needsRecalc = true; }
            }
        }

        /// <summary>The colour of the content that has none of its own (from the hatch style): made again with it.</summary>
        public override ColorDef ColorDef
        {
            get => base.ColorDef;
            set
            {
                needsRecalc = true;
                base.ColorDef = value;
            }
        }

        /// <summary>0 (opaque) to 255 (invisible).</summary>
        public int Transparency
        {
            get => transparency;
            set
            {
                using (new ChangingAttribute(this, "Transparency", transparency)) { transparency = Math.Max(0, Math.Min(255, value)); needsRecalc = true; }
            }
        }

        /// <summary>The direction of a linear gradient, in radians in the hatch plane.</summary>
        public Angle GradientAngle
        {
            get => gradientAngle;
            set
            {
                using (new ChangingAttribute(this, "GradientAngle", (Angle)gradientAngle)) { gradientAngle = value; }
            }
        }

        /// <summary>The second colour of a gradient (the first is the hatch's colour).</summary>
        public ColorDef GradientColor2
        {
            get => gradientColor2;
            set
            {
                using (new ChangingAttribute(this, "GradientColor2", gradientColor2)) { gradientColor2 = value; }
            }
        }

        public HatchGradientPattern GradientPattern
        {
            get => gradientPattern;
            set
            {
                using (new ChangingAttribute(this, "GradientPattern", gradientPattern)) { gradientPattern = value; }
            }
        }

        /// <summary>Builds the content from the shape and the hatch style.</summary>
        public void Recalc()
        {
            GeoObjectList content = compoundShape != null && hatchStyle != null ? hatchStyle.GenerateContent(compoundShape, plane) : new GeoObjectList();
            foreach (IGeoObject geoObject in content)
            {
                if (geoObject.Layer == null) geoObject.Layer = Layer;
                if (geoObject is IColorDef colored && colored.ColorDef == null) colored.ColorDef = ColorDef;
                if (geoObject is ITransparency transparent) transparent.Transparency = transparency;
            }
            Set(content);
            needsRecalc = false;
        }

        /// <summary>Recalc when shape, plane or style changed since the last one: derived data, no undo step of its own.</summary>
        public void ConditionalRecalc()
        {
            if (!needsRecalc) return;
            if (Owner is Model model) model.Undo.UpdateDerivedData(Recalc);
            else Recalc();
        }

        /// <summary>A hatch with this hatch's data whose content is the given (clipped) objects.</summary>
        public Hatch CreateOverlapSnapshot(GeoObjectList content)
        {
            Hatch result = Construct();
            result.CopyHatchData(this);
            result.CopyAttributes(this);
            result.Set(content);
            result.needsRecalc = false;
            return result;
        }

        private void CopyHatchData(Hatch other)
        {
            compoundShape = other.compoundShape?.Clone();
            plane = other.plane;
            hatchStyle = other.hatchStyle;
            transparency = other.transparency;
            gradientAngle = other.gradientAngle;
            gradientColor2 = other.gradientColor2;
            gradientPattern = other.gradientPattern;
        }

        public override IGeoObject Clone()
        {
            Hatch result = Construct();
            result.CopyHatchData(this);
            result.CopyAttributes(this);
            result.Set(Children.CloneObjects());
            result.needsRecalc = needsRecalc;
            return result;
        }

        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            Hatch other = (Hatch)toCopyFrom;
            using (new Changing(this))
            {
                CopyHatchData(other);
                Set(other.Children.CloneObjects());
            }
        }

        public override void CopyAttributes(IGeoObject toCopyFrom)
        {
            base.CopyAttributes(toCopyFrom);
            if (toCopyFrom is ITransparency other) transparency = other.Transparency;
        }

        public override void Modify(ModOp m)
        {
            using (new Changing(this, "Modify"))
            {
                plane = m * plane;
                foreach (IGeoObject child in Children) child.Modify(m);
            }
        }

        public override BoundingCube GetBoundingCube()
        {
            BoundingCube result = BoundingCube.EmptyBoundingCube;
            if (compoundShape == null) return base.GetBoundingCube();
            BoundingRect extent = compoundShape.GetExtent();
            if (extent.IsEmpty()) return result;
            result.MinMax(plane.ToGlobal(extent.GetLowerLeft()));
            result.MinMax(plane.ToGlobal(extent.GetLowerRight()));
            result.MinMax(plane.ToGlobal(extent.GetUpperLeft()));
            result.MinMax(plane.ToGlobal(extent.GetUpperRight()));
            return result;
        }

        /// <summary>The extent and the hit tests are those of the generated content (made first when it is due).</summary>
        public override BoundingRect GetExtent(Projection projection, ExtentPrecision extentPrecision)
        {
            ConditionalRecalc();
            return base.GetExtent(projection, extentPrecision);
        }

        public override bool HitTest(ref BoundingCube cube, double precision)
        {
            ConditionalRecalc();
            return base.HitTest(ref cube, precision);
        }

        public override bool HitTest(Projection projection, BoundingRect rect, bool onlyInside)
        {
            ConditionalRecalc();
            return base.HitTest(projection, rect, onlyInside);
        }

        public override bool HitTest(Projection.PickArea area, bool onlyInside)
        {
            ConditionalRecalc();
            return base.HitTest(area, onlyInside);
        }

        public override double Position(GeoPoint fromHere, GeoVector direction, double precision)
        {
            ConditionalRecalc();
            return base.Position(fromHere, direction, precision);
        }

        /// <summary>The generated content.</summary>
        public override GeoObjectList Decompose()
        {
            ConditionalRecalc();
            return Children.CloneObjects();
        }

        public override void PaintTo3D(IPaintTo3D paintTo3D)
        {
            ConditionalRecalc();
            // a solid fill is filled also where only curves are painted (a wireframe print), as texts are
            paintTo3D.PushState();
            paintTo3D.PaintFaces(RalveLin.PaintTo3D.PaintMode.All);
            base.PaintTo3D(paintTo3D);
            paintTo3D.PopState();
        }

        public override void PaintTo3DList(IPaintTo3D paintTo3D, ICategorizedDislayLists lists)
        {
            ConditionalRecalc();
            base.PaintTo3DList(paintTo3D, lists);
        }
    }
}
