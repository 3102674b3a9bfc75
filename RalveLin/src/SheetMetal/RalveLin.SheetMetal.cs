/*
 * Computes flange setbacks, builds the tool and footprint solids for a rounded rectangular draw,
 * and turns a sheet metal solid into a flat pattern of tagged curves and text. Create hashes the
 * source into a revision, refolds a partial part, unfolds a folded one, and maps the base face
 * onto the XY frame at the placement point. It then emits cut edges, loft guides, bend lines, form
 * outlines, notes and a bend table, and shifts everything so the cut outline's lower left corner
 * lands on the placement. IsCurrent compares the stored revision with a fresh hash. AddToModel
 * sorts objects onto SM_ layers by kind, and Export writes scaled clones to DXF or DWG.
 */
using RalveLin.GeoObject;
using System.Text.Json;
using Path = RalveLin.GeoObject.Path;

namespace RalveLin.SheetMetal
{
    public static class SheetMetalDimensions
    {
        /// <summary>
        /// Reference 0 gives no setback, 1 gives radius·tan(angle/2), 2 gives
        /// (radius+thickness)·tan(angle/2), and 3 gives half the arc length at the k-factor line.
        /// Example with angle 90, radius 2, thickness 1: tan 45° = 1, so 1 → 2, 2 → 3, and 3 →
        /// π/4·(2+0.4) ≈ 1.885.
        /// </summary>
        public static double Setback(int reference, double angle, double radius, double thickness, double kFactor = 0.4)
        {
            // Every bad input throws the same PositiveBendOnly error. References 1 and 2 also
            // reject exactly 180°, where tan(90°) has no finite value. An unknown reference passes
            // this check and throws InvalidData in the switch below.
            if (!double.IsFinite(angle) || angle <= 0 || angle > 180 ||
                ((reference == 1 || reference == 2) && angle >= 180) ||
                !double.IsFinite(radius) || radius <= 0 || !double.IsFinite(thickness) || thickness <= 0 ||
                !double.IsFinite(kFactor) || kFactor < 0 || kFactor > 1)
            {
                throw SheetMetalOperations.Error("PositiveBendOnly");
            }
            // angle·π/360 is half the bend angle in radians.
            double t = Math.Tan(angle * Math.PI / 360);
            return reference switch
            {
                0 => 0,
                1 => radius * t,
                2 => (radius + thickness) * t,
                3 => angle * Math.PI / 360 * (radius + kFactor * thickness),
                _ => throw SheetMetalOperations.Error("InvalidData")
            };
        }

        /// <summary>
        /// Reference 3 is rejected, so only the tangent-based setbacks are subtracted and the
        /// default k-factor never matters. Example: dimension 10, reference 2, angle 90, radius 2,
        /// thickness 1 gives 10 − 3 = 7.
        /// </summary>
        public static double StraightLength(double dimension, int reference, double angle, double radius, double thickness)
        {
            if (reference < 0 || reference > 2)
            {
                throw SheetMetalOperations.Error("InvalidData");
            }
            double length = dimension - Setback(reference, angle, radius, thickness);
            // A flange of 1e-6 or less, or a non-finite result, means the setback consumes the
            // whole dimension.
            if (!double.IsFinite(length) || length <= 1e-6)
            {
                throw SheetMetalOperations.Error("FlangeDimension");
            }
            return length;
        }
    }

    internal static class SheetMetalDraw
    {
        /// <summary>
        /// Reuses the draw's height, radii, pilot and wall angle for a round dimple whose diameter
        /// is twice the corner radius, so its section serves as the profile for the rounded corners
        /// and sides.
        /// </summary>
        static SheetMetalForm Corner(SheetMetalForm f) => new() { Kind = SheetMetalFormKind.Dimple, Diameter = 2 * f.CornerRadius, Height = f.Height, RootRadius = f.RootRadius, CrownRadius = f.CrownRadius, PilotDiameter = f.PilotDiameter, WallAngleDegrees = f.WallAngleDegrees };

        /// <summary>
        /// Starts from a flat box covering the inner rectangle at the top of the draw, from Height
        /// − t to Height. It adds four straight side prisms and four quarter revolutions at the
        /// corners, and validates after every union. Example: Diameter 20, Span 10, CornerRadius 2
        /// gives x = 8, y = 3 and a 16 × 6 box.
        /// </summary>
        internal static Solid CreateTool(SheetMetalForm f, double t)
        {
            f.Validate(t);
            double x = f.Diameter / 2 - f.CornerRadius, y = f.Span / 2 - f.CornerRadius;
            SheetMetalForm c = Corner(f);
            Solid tool = Make3D.MakeBox(new GeoPoint(-x, -y, f.Height - t), 2 * x * GeoVector.XAxis, 2 * y * GeoVector.YAxis, t * GeoVector.ZAxis);
            for (int i = 0; i < 4; i++)
            {
                // Each side uses the same corner section turned a further quarter turn about Z. It
                // is moved to a corner of the inner rectangle and extruded counterclockwise along
                // one side: i = 0 runs from (x,−y) up by 2y, and i = 1 from (x,y) left by 2x.
                double a = i * Math.PI / 2;
                Path straight = Path.Construct(); straight.Set(SheetMetalForming.Section(c, t));
                straight.Modify(ModOp.Rotate(GeoPoint.Origin, GeoVector.ZAxis, new SweepAngle(a)));
                GeoPoint start = i switch { 0 => new GeoPoint(x, -y, 0), 1 => new GeoPoint(x, y, 0), 2 => new GeoPoint(-x, y, 0), _ => new GeoPoint(-x, -y, 0) };
                GeoVector extrusion = i switch { 0 => 2 * y * GeoVector.YAxis, 1 => -2 * x * GeoVector.XAxis, 2 => -2 * y * GeoVector.YAxis, _ => 2 * x * GeoVector.XAxis };
                straight.Modify(ModOp.Translate(start - GeoPoint.Origin));
                Solid part = Make3D.MakePrism(straight, extrusion) as Solid; SheetMetalOperations.ValidateSolid(part);
                tool = Solid.Unite(tool, part); SheetMetalOperations.ValidateSolid(tool);
            }
            for (int i = 0; i < 4; i++)
            {
                Path arc = Path.Construct(); arc.Set(SheetMetalForming.Section(c, t));
                // A 90° revolution of the section, turned by i quarter turns and moved to corner
                // centers (x,y), (−x,y), (−x,−y), (x,−y) in turn, the same order Outline uses.
                Solid part = Make3D.MakeRevolution(arc, GeoPoint.Origin, GeoVector.ZAxis, Math.PI / 2) as Solid;
                part.Modify(ModOp.Rotate(GeoPoint.Origin, GeoVector.ZAxis, new SweepAngle(i * Math.PI / 2)));
                part.Modify(ModOp.Translate(i is 0 or 3 ? x : -x, i < 2 ? y : -y, 0));
                SheetMetalOperations.ValidateSolid(part); tool = Solid.Unite(tool, part); SheetMetalOperations.ValidateSolid(tool);
            }
            return tool;
        }

        // Rounded footprint of the draw at its wall offset. Joining the four
        // quarter arcs and four tangent lines yields one connected curve.
        internal static ICurve[] Outline(SheetMetalForm f)
        {
            // The radius grows by WallOffset while the corner centers stay fixed, so the straight
            // edges move outward by the same amount.
            double x = f.Diameter / 2 - f.CornerRadius, y = f.Span / 2 - f.CornerRadius, r = f.CornerRadius + f.WallOffset;
            var curves = new List<ICurve>();
            GeoPoint[] centers = [new(x,y,0), new(-x,y,0), new(-x,-y,0), new(x,-y,0)];
            for (int i=0;i<4;i++)
            {
                Ellipse arc=Ellipse.Construct();
                arc.SetArcPlaneCenterRadiusAngles(Plane.XYPlane,centers[i],r,i*
                    Math.PI/2,Math.PI/2);
                curves.Add(arc);
                // Arc i ends at angle (i+1)·90°, and the next arc starts at that angle around the
                // next center. Example i = 0: the arc ends at (x, y+r) and the line runs to (−x,
                // y+r).
                double end=(i+1)*Math.PI/2;
                curves.Add(Line.TwoPoints(arc.EndPoint,centers[(i+1)%4]+r*
                    new GeoVector(Math.Cos(end),Math.Sin(end),0)));
            }
            return curves.ToArray();
        }

        /// <summary>
        /// Extrudes the outline from z = −t − margin over a height of t + 2·margin. The prism spans
        /// a sheet lying between z = −t and z = 0 with margin on both faces.
        /// </summary>
        internal static Solid CreateFootprint(SheetMetalForm f, double t, double margin)
        {
            f.Validate(t);
            Path p=Path.Construct(); p.Set(Outline(f));
            p.Modify(ModOp.Translate(0,0,-t-margin));
            Solid s=Make3D.MakePrism(p,(t+2*margin)*GeoVector.ZAxis) as Solid;
            SheetMetalOperations.ValidateSolid(s); return s;
        }
    }

    public static class SheetMetalFlatPattern
    {
        /// <summary>
        /// These three keys tag every object Create emits, with its role, its source object and the
        /// revision it was built from.
        /// </summary>
        public const string KindKey = "CyneVia.SheetMetal.PatternKind";
        public const string SourceKey = "CyneVia.SheetMetal.PatternSource";
        public const string RevisionKey = "CyneVia.SheetMetal.PatternRevision";

        public static string Revision(Solid source)
        {
            // Works on a clone, so removing the source link does not alter the caller's solid.
            Solid copy = (Solid)source.Clone();
            // This key stores the link to the source. It is edit metadata,
            // not sheet data.
            copy.UserData.RemoveUserData(SourceKey);
            // If the solid is not a prepared part, the ?. yields null, and string concatenation
            // then uses only the bending snapshot. The result is an uppercase hex SHA-256 digest.
            string json = SheetMetalPart.Prepared(copy)?.ToJson() + SheetMetalBending.Snapshot(copy);
            return Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(
                System.Text.Encoding.UTF8.GetBytes(json)));
        }

        /// <summary>
        /// True only when the pattern is non-empty and every object carries the revision string of
        /// the source as it is now. Any object without the key counts as stale.
        /// </summary>
        public static bool IsCurrent(Solid source, IEnumerable<IGeoObject> pattern)
        {
            IGeoObject[] objects = pattern.ToArray();
            if (objects.Length == 0)
            {
                return false;
            }
            string revision = Revision(source);
            return objects.All(o => o.UserData.GetData(RevisionKey) as string == revision);
        }

        public static IGeoObject[] Create(Solid source, GeoPoint placement,
            bool bendLines, bool annotations, Model.Units unit, bool bendTable = false)
        {
            // The hash is taken before refolding, so it matches what IsCurrent later computes from
            // the same unmodified source.
            string revision = Revision(source);
            if (SheetMetalPart.Read(source)?.State=="Partial")
            {
                source=SheetMetalBending.Refold(source);
            }
            var part = SheetMetalPart.Prepared(source) ?? throw SheetMetalOperations.Error("NotRecognized");
            // A part that is not Folded is treated as already flat and only cloned.
            Solid flat = part.State == "Folded" ? SheetMetalBending.Unfold(source) : (Solid)source.Clone();
            FlatSheetInfo info = SheetMetalOperations.RecognizeFlat(flat);
            if (Math.Abs(info.Thickness - part.Rules.Thickness) > 1e-6)
            {
                throw SheetMetalOperations.Error("ThicknessMismatch");
            }

            // With bends, the frame comes from the first bend's normal N and direction U. Without
            // bends, it uses the sheet's reversed extrusion direction, flipped so its z is not
            // negative.
            GeoVector normal = part.Bends.Count > 0 ? part.Bends[0].N : -info.Extrusion.Normalized;
            if (part.Bends.Count == 0 && normal.z < 0)
            {
                normal = -normal;
            }
            // Projects the X axis onto the sheet plane as X − (X·n)n. If the normal is parallel to
            // X, the projection vanishes and the Y axis is projected instead; example n = (1,0,0)
            // gives 0, so Y is used.
            GeoVector requested = part.Bends.Count > 0 ? part.Bends[0].U :
                GeoVector.XAxis - GeoVector.XAxis * normal * normal;
            if (requested.Length < 1e-7)
            {
                requested = GeoVector.YAxis - GeoVector.YAxis * normal * normal;
            }
            requested = requested.Normalized;
            // Builds a right-handed frame on the base face: X is the requested direction and Y is
            // normal × requested. Fit maps that frame onto the world axes at placement, so the
            // base face ends up parallel to XY.
            var source3D = new Plane(((PlaneSurface)info.BaseFace.Surface).Location, requested, normal ^ requested);
            ModOp transform = ModOp.Fit(source3D.Location,
                new[] { source3D.DirectionX, source3D.DirectionY, source3D.Normal }, placement,
                new[] { GeoVector.XAxis, GeoVector.YAxis, GeoVector.ZAxis });

            var output = new List<IGeoObject>();
            // Only edges with a 3D curve become cut geometry. The clones keep the solid's own
            // edges untouched.
            foreach (Edge edge in info.BaseFace.AllEdges)
            {
                if (edge.Curve3D != null)
                {
                    IGeoObject curve = edge.Curve3D.Clone() as IGeoObject;
                    curve.Modify(transform);
                    curve.UserData[KindKey] = "CUT";
                    output.Add(curve);
                }
            }

            // Loft guides and the loft note are emitted only for a roll with LoftKind above 0 and
            // FormingMode 0.
            if (part.Roll?.LoftKind > 0 && part.Roll.FormingMode == 0)
            {
                if (bendLines)
                {
                foreach (Line flatCenter in SheetMetalLoft.FlatGuides(part.Roll))
                {
                    Curve2D.Line2D flat2D = new(info.BaseFace.Surface.PositionOf(flatCenter.StartPoint),
                        info.BaseFace.Surface.PositionOf(flatCenter.EndPoint));
                    // With SeamMode 1, the guide is clipped against the base face area. The
                    // returned parameters come in start/end pairs of inside segments, and the loop
                    // walks them two at a time. Otherwise the whole guide from 0 to 1 is kept.
                    double[] paramsOnFlat = part.Roll.SeamMode == 1
                        ? info.BaseFace.Area.Clip(flat2D, true) : new[] { 0.0, 1.0 };
                    for (int i = 0; i + 1 < paramsOnFlat.Length; i += 2)
                    {
                        if (paramsOnFlat[i + 1] - paramsOnFlat[i] < 1e-10)
                        {
                            continue;
                        }
                        GeoPoint start = transform * flatCenter.PointAt(paramsOnFlat[i]);
                        GeoPoint end = transform * flatCenter.PointAt(paramsOnFlat[i + 1]);
                        // Z is forced to the placement height so guides lie in the output plane.
                        start.z = placement.z;
                        end.z = placement.z;
                        Line item = Line.TwoPoints(start, end);
                        item.UserData[KindKey] = "LOFT_GUIDE";
                        output.Add(item);
                    }
                }
                }
                if (annotations)
                {
                    Text caution = Text.Construct();
                    caution.Font="Arial";
                    // The note is placed 5 units to the right of everything emitted so far, which
                    // at this point means only cuts and guides, level with their top edge.
                    caution.Location=new GeoPoint(output.Max(o=>o.GetBoundingCube().Xmax)+5,
                        output.Max(o=>o.GetBoundingCube().Ymax),placement.z);
                    caution.TextString=$"TRIANGULATED LOFT | N={part.Roll.Segments} | CHORD <= {DrawingUnits.ToDisplay(SheetMetalLoft.ChordError(part.Roll),unit):0.####} {DrawingUnits.Symbol(unit)} | NO BRAKE ALLOWANCE";
                    caution.SetDirections(GeoVector.XAxis,GeoVector.YAxis);
                    caution.TextSize=2.5;
                    caution.UserData[KindKey]="LOFT_NOTE";
                    output.Add(caution);
                }
            }

            for (int i = 0; i < part.Bends.Count; ++i)
            {
                SheetMetalBend bend=part.Bends[i]; if (part.SuppressedBends.Contains(i)) { continue; }
                // Each end is trimmed by the larger of its trim and its widest relief;
                // DefaultIfEmpty(0) keeps Max from throwing when there are no reliefs. Example:
                // TrimStart 2 with a 3-wide start relief trims 3.
                double startTrim=Math.Max(bend.TrimStart, bend.Reliefs.Where(r=>!r.AtEnd).Select(r=>r.Width).DefaultIfEmpty(0).Max());
                double endTrim=Math.Max(bend.TrimEnd, bend.Reliefs.Where(r=>r.AtEnd).Select(r=>r.Width).DefaultIfEmpty(0).Max());
                // Offsetting by half the allowance along U places the line in the middle of the
                // bend zone on the flat.
                GeoPoint a = transform * (bend.Origin + startTrim*bend.Axis.Normalized+ .5 * bend.Allowance * bend.U);
                GeoPoint b = transform * (bend.Origin + bend.Axis-endTrim*bend.Axis.Normalized + .5 * bend.Allowance * bend.U);
                a.z = placement.z; b.z = placement.z;
                if (bendLines) { Line bendLine = Line.TwoPoints(a, b); bendLine.UserData[KindKey] = "BEND"; output.Add(bendLine); }
                if (annotations)
                {
                    Text text = Text.Construct(); text.Font="Arial";
                    // The arguments are reordered by index, so the label reads "B<n> UP|DOWN
                    // angle° R<radius> <unit>". UP means the bend normal points to the same side
                    // as the sheet normal.
                    text.Location = a; text.TextString = string.Format(System.Globalization.CultureInfo.CurrentCulture, "B{3} {4} {0:0.##}°  R{1:0.###} {2}",
                        bend.Angle, DrawingUnits.ToDisplay(bend.Radius, unit), DrawingUnits.Symbol(unit), i + 1,
                        bend.N * normal >= 0 ? "UP" : "DOWN");
                    text.SetDirections(GeoVector.XAxis, GeoVector.YAxis); text.TextSize = 2.5; text.UserData[KindKey] = "NOTE"; output.Add(text);
                }
            }

            for (int i = 0; i < part.Forms.Count; ++i)
            {
                SheetMetalForm form = part.Forms[i]; if (form.Suppressed) { continue; }
                // Form curves are drawn in local coordinates around the form center, then carried
                // through the form's placement and the flat transform.
                ModOp formTransform = transform * SheetMetalForming.Placement(form);
                void AddFormCurve(IGeoObject curve,string kind)
                {
                    // Formed toolpaths are displayed at receiving-plane
                    // height, so accidental Z does not hide a toolpath.
                    curve.Modify(formTransform);
                    // Each curve is shifted so its lowest Z equals placement.z, instead of being
                    // flattened point by point.
                    curve.Modify(ModOp.Translate(0,0,placement.z-
                        curve.GetBoundingCube().Zmin));
                    curve.UserData[KindKey]=kind; output.Add(curve);
                }
                double radius=form.FootRadius(part.Rules.Thickness), extension=form.Extension;
                if (form.Kind == SheetMetalFormKind.Bridge)
                {
                    // A bridge gives two cut lines across X at y = ±Span/2 and two form lines
                    // along Y at x = ±radius, closing a rectangle 2·radius wide.
                    foreach (double side in new[] { -1.0, 1.0 })
                    {
                        AddFormCurve(Line.TwoPoints(
                            new GeoPoint(-radius,side*form.Span/2,0),
                            new GeoPoint(radius,side*form.Span/2,0)),"CUT");
                        AddFormCurve(Line.TwoPoints(
                            new GeoPoint(side*radius,-form.Span/2,0),
                            new GeoPoint(side*radius,form.Span/2,0)),"FORM");
                    }
                }
                else if (form.Kind == SheetMetalFormKind.RectangularDraw)
                {
                    foreach (ICurve curve in SheetMetalDraw.Outline(form)) { AddFormCurve(curve,"FORM"); }
                }
                else if (form.Kind == SheetMetalFormKind.Louver)
                {
                    // The louver slit runs along Y for the extension plus one radius at each end.
                    // The two quarter caps and the optional straight edge all lie on the +X side,
                    // outlining a half slot.
                    AddFormCurve(Line.TwoPoints(new GeoPoint(0,-extension/2-radius,0), new GeoPoint(0,extension/2+radius,0)),"CUT");
                    foreach (double side in new[] { -1.0, 1.0 })
                    {
                        Ellipse cap = Ellipse.Construct();
                        cap.SetArcPlaneCenterRadiusAngles(Plane.XYPlane,new GeoPoint(0,side*extension/2,0),radius,side>0?0:-Math.PI/2,Math.PI/2);
                        AddFormCurve(cap,"FORM");
                    }
                    if (extension > 1e-7) { AddFormCurve(Line.TwoPoints(new GeoPoint(radius,-extension/2,0), new GeoPoint(radius,extension/2,0)),"FORM"); }
                }
                else if (extension < 1e-7)
                {
                    // Remaining kinds with no extension are drawn as a full circle at the foot
                    // radius.
                    Ellipse dimple=Ellipse.Construct(); dimple.SetCirclePlaneCenterRadius(Plane.XYPlane,GeoPoint.Origin,radius);
                    AddFormCurve(dimple,"FORM");
                }
                else
                {
                    foreach (double side in new[] { -1.0, 1.0 })
                    {
                        // With an extension, the outline is a slot: the top half circle at
                        // +extension/2 sweeps from 0 and the bottom one at −extension/2 sweeps
                        // from π. Two side lines at x = ±radius join them.
                        Ellipse end=Ellipse.Construct(); end.SetArcPlaneCenterRadiusAngles(Plane.XYPlane,new GeoPoint(0,side*extension/2,0),radius,side>0?0:Math.PI,Math.PI);
                        AddFormCurve(end,"FORM");
                        AddFormCurve(Line.TwoPoints(new GeoPoint(side*radius,-extension/2,0),new GeoPoint(side*radius,extension/2,0)),"FORM");
                    }
                }
                // A 2-unit cross marks each form center.
                AddFormCurve(Line.TwoPoints(new GeoPoint(-1,0,0), new GeoPoint(1,0,0)),"FORM_CENTER");
                AddFormCurve(Line.TwoPoints(new GeoPoint(0,-1,0), new GeoPoint(0,1,0)),"FORM_CENTER");
                if (annotations)
                {
                    Text label=Text.Construct(); label.Font="Arial";
                    // The label sits 1 unit beyond the foot radius along the form's local X axis.
                    GeoPoint p = formTransform*new GeoPoint(radius+1,0,0); p.z=placement.z; label.Location=p;
                    label.TextString = string.Format(System.Globalization.CultureInfo.CurrentCulture,
                        "F{0} {1} D{2:0.###} H{3:0.###} {4}", i+1, form.Kind,
                        DrawingUnits.ToDisplay(form.Diameter,unit), DrawingUnits.ToDisplay(form.Height,unit),
                        DrawingUnits.Symbol(unit));
                    label.SetDirections(GeoVector.XAxis,GeoVector.YAxis);
                    label.TextSize=2.5;
                    label.UserData[KindKey]="FORM_NOTE";
                    output.Add(label);
                }
            }

            // Bend-table columns follow DrawingUnits like every other sheet
            // label.
            if (bendTable && part.Bends.Count > 0)
            {
                // The table starts 10 units to the right of all output so far, and each row steps
                // 4 units down.
                double tableX=output.Max(o=>o.GetBoundingCube().Xmax)+10;
                double tableY=output.Max(o=>o.GetBoundingCube().Ymax);
                void Row(string text)
                {
                    Text t=Text.Construct(); t.Font="Arial";
                    t.Location=new GeoPoint(tableX,tableY,placement.z);
                    tableY-=4;
                    t.TextString=text;
                    t.SetDirections(GeoVector.XAxis,GeoVector.YAxis);
                    t.TextSize=2.5; t.UserData[KindKey]="BEND_TABLE";
                    output.Add(t);
                }
                string symbol=DrawingUnits.Symbol(unit);
                Row("BEND | DIR | ANGLE | R | BA | WIDTH ("+symbol+")");
                for (int i=0;i<part.Bends.Count;++i)
                {
                    SheetMetalBend bend=part.Bends[i];
                    // Suppressed bends are still listed, but their direction column reads
                    // SUPPRESSED.
                    string direction=part.SuppressedBends.Contains(i)?
                        "SUPPRESSED":bend.N*normal>=0?"UP":"DOWN";
                    // Invariant culture keeps the decimal separator fixed in table rows, unlike
                    // the bend labels. WIDTH subtracts only the trims, not the reliefs.
                    Row(string.Format(System.Globalization.CultureInfo.InvariantCulture,
                        "B{0} | {1} | {2:0.###} | {3:0.###} | {4:0.###} | {5:0.###}",
                        i+1,direction,bend.Angle,
                        DrawingUnits.ToDisplay(bend.Radius,unit),
                        DrawingUnits.ToDisplay(bend.Allowance,unit),
                        DrawingUnits.ToDisplay(bend.Axis.Length-bend.TrimStart-bend.TrimEnd,unit)));
                }
            }

            // Move the lower left corner of the cut outline to placement.x/placement.y.
            IGeoObject[] cuts = output.Where(o => o.UserData.GetData(KindKey) as string == "CUT").ToArray();
            // At least one CUT object is needed here, because Min throws InvalidOperationException
            // on an empty sequence.
            double minX = cuts.Min(o => o.GetBoundingCube().Xmin);
            double minY = cuts.Min(o => o.GetBoundingCube().Ymin);
            foreach (IGeoObject o in output)
            {
                o.Modify(ModOp.Translate(placement.x - minX, placement.y - minY, 0));
                // Every object, including text, gets the revision that IsCurrent checks later.
                o.UserData[RalveLin.SheetMetal.SheetMetalFlatPattern.RevisionKey] = revision;
                if (o is Attribute.IColorDef draw)
                {
                    draw.ColorDef = Attribute.ColorDef.CDfromLayer;
                }
            }
            return output.ToArray();
        }

        /// <summary>
        /// Objects of the same kind share one layer named SM_ plus their tag, created with the
        /// foreground color on first use. Untagged objects go to SM_CUT.
        /// </summary>
        public static void AddToModel(Project project, IEnumerable<IGeoObject> objects, string sourceId = null)
        {
            Model model = project.GetActiveModel();
            foreach (IGeoObject source in objects)
            {
                project.SetDefaults(source);
                string name = "SM_" + (source.UserData.GetData(KindKey) as string ?? "CUT");
                var layer = project.LayerList.Find(name);
                if (layer == null)
                {
                    layer = new Attribute.Layer(name) { ColorDef = project.ColorList.GetCadForegroundColor() };
                    project.LayerList.Add(layer);
                }
                source.Layer = layer;
                if (source is Attribute.IColorDef draw)
                {
                    draw.ColorDef = Attribute.ColorDef.CDfromLayer;
                }
                // The source link is set only when an id is given, and Revision strips it again
                // before hashing.
                if (sourceId!=null){source.UserData[SourceKey]=sourceId;}
                model.Add(source);
            }
        }

        public static bool Export(IGeoObject[] objects, string path, string format, Model.Units unit)
        {
            // The format must be exactly lowercase dxf or dwg, while the file extension is
            // compared without regard to case.
            if (format != "dxf" && format != "dwg")
            {
                throw new ArgumentException("format");
            }
            if (!string.Equals(System.IO.Path.GetExtension(path), "." + format, StringComparison.OrdinalIgnoreCase))
            {
                throw new ArgumentException("path");
            }
            // Without export permission, nothing is written and false is returned.
            if (!Project.CheckExportFormatPermission(format))
            {
                return false;
            }

            Project export = Project.CreateSimpleProject();
            export.GetActiveModel().DisplayLengthUnit = unit;
            double factor = DrawingUnits.MillimetersPerUnit(unit);
            // Clones are scaled by 1 / millimeters-per-unit, so the originals stay unchanged.
            // Example: with inches (25.4), a 254 mm edge is written as 10.
            AddToModel(export, objects.Select(o =>
            {
                IGeoObject item = o.Clone() as IGeoObject;
                item.Modify(ModOp.Scale(1 / factor));
                return item;
            }));
            new DXF.Export().WriteFlatPatternFile(export, path, unit);
            return true;
        }
    }
}
