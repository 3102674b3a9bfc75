/*
 * Describes a formed sheet-metal feature by its dimensions and a local frame, and builds it into a
 * solid. SheetMetalForm holds the values, derives the root footprint size and area, and checks
 * them. Create projects a picked planar face and point into each panel's frame, stores the
 * resulting placement in part.Forms, then rebuilds and stores the part; Edit replaces or deletes a
 * form by Id the same way. Apply cuts each unsuppressed form's root footprint out of the sheet and
 * unites the revolved or delegated tool, or only pierces holes in the flat state; RestoreMaterial
 * fills the sheet back in.
 */
using RalveLin.GeoObject;
using RalveLin.UserInterface;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;

namespace RalveLin.SheetMetal
{
    /// <summary>
    /// One form's parameters; lengths are in its local frame, where Z runs along Normal and X along
    /// DirectionX.
    /// </summary>
    public sealed class SheetMetalForm
    {
        /// <summary>
        /// Create and Edit find forms by this 32-digit hex value; Create always assigns a fresh one
        /// to the copy it stores.
        /// </summary>
        public string Id { get; set; } = System.Guid.NewGuid().ToString("N");
        /// <summary>
        /// Index passed to SheetMetalBending.PanelTransform; Create sets it to the first panel,
        /// searched from -1 up to Bends.Count-1, whose face holds the picked point.
        /// </summary>
        public int Panel { get; set; } = -1;
        public SheetMetalFormKind Kind { get; set; }
        /// <summary>
        /// Center, DirectionX and Normal are three-element arrays in the panel's frame; Validate
        /// with placement requires them finite, with unit axes at right angles.
        /// </summary>
        public double[] Center { get; set; }
        /// <summary>
        /// Louver uses the full value as its root half-size; other kinds use half of it.
        /// RectangularDraw uses it as the width.
        /// </summary>
        public double Diameter { get; set; } = 6;
        /// <summary>根元平面から上端外皮までの高さ</summary>
        public double Height { get; set; } = 4;
        /// <summary>根元を成形平面へつなぐR。理論上の中立面半径ではなく根元ブレンド外皮の半径</summary>
        public double RootRadius { get; set; } = 1;
        /// <summary>
        /// Must exceed the thickness for every kind but BeadHemispherical, because Section draws
        /// the inner crown arc with radius CrownRadius - t.
        /// </summary>
        public double CrownRadius { get; set; } = 2;
        public double[] DirectionX { get; set; }
        public double[] Normal { get; set; }
        /// <summary>
        /// Counts only through Extension, and must not be negative; Bridge also requires it to be
        /// positive.
        /// </summary>
        public double Span { get; set; } = 10;
        /// <summary>円筒ボスの下穴径</summary>
        public double PilotDiameter { get; set; } = 4;
        /// <summary>ブリッジの中央穴径</summary>
        public double BridgeHoleDiameter { get; set; }
        /// <summary>角形絞りの外面コーナーR</summary>
        public double CornerRadius { get; set; } = 1;
        /// <summary>立ち上がり壁の角度[deg]。既定値は垂直壁</summary>
        public double WallAngleDegrees { get; set; } = 90;
        /// <summary>
        /// Apply passes a form to SheetMetalFormPiercings in the flat state only when this holds
        /// entries. Edit keeps the old form's list.
        /// </summary>
        public List<string> CrownCuts { get; set; } = [];
        /// <summary>
        /// Apply and RestoreMaterial skip suppressed forms, but Edit still finds them by Id.
        /// </summary>
        public bool Suppressed { get; set; }

        /// <summary>
        /// These index the placement arrays directly, so they fail if the arrays are null or too
        /// short; Validate with placement checks them first.
        /// </summary>
        internal GeoPoint Origin => new(Center[0], Center[1], Center[2]);
        internal GeoVector X => new(DirectionX[0], DirectionX[1], DirectionX[2]);
        internal GeoVector N => new(Normal[0], Normal[1], Normal[2]);
        /// <summary>
        /// Length of the straight middle section that the stadium-shaped root of Louver, Bridge and
        /// RectangularDraw gains; zero for other kinds.
        /// </summary>
        internal double Extension => Kind is SheetMetalFormKind.Louver or SheetMetalFormKind.Bridge or SheetMetalFormKind.RectangularDraw ? Span : 0;
        /// <summary>
        /// Horizontal distance from the crown edge radius to the root arc centre: R sin a plus the
        /// wall's drop over tan a, where R = RootRadius + CrownRadius. Vertical walls take the
        /// exact value R. Example: rr=1, rc=2, H=4, a=60° gives 2.598 + 2.5/1.732 ≈ 4.04.
        /// </summary>
        internal double WallOffset => WallAngleDegrees == 90 ? RootRadius + CrownRadius :
            (RootRadius + CrownRadius) * System.Math.Sin(WallAngleDegrees * System.Math.PI / 180) +
            (Height - (RootRadius + CrownRadius) * (1 - System.Math.Cos(WallAngleDegrees * System.Math.PI / 180))) /
            System.Math.Tan(WallAngleDegrees * System.Math.PI / 180);
        /// <summary>
        /// Outer radius where the form meets the flat sheet. With the defaults (Diameter 6, rr 1,
        /// rc 2, vertical wall) a non-bead form gives 3 + 3 = 6. BeadHemispherical adds RootRadius
        /// + t instead of the wall offset.
        /// </summary>
        internal double FootRadius(double t) => (Kind == SheetMetalFormKind.Louver ? Diameter : Diameter / 2) +
            (Kind == SheetMetalFormKind.BeadHemispherical ? RootRadius + t : WallOffset);
        /// <summary>
        /// Plan area of the root, used by Apply to predict the volume the footprint removes from a
        /// sheet of thickness t.
        /// </summary>
        internal double FootArea(double t)
        {
            // Rectangle 2(FootRadius + t) wide and Span + 2t long.
            if (Kind == SheetMetalFormKind.Bridge) return 2 * (FootRadius(t) + t) * (Span + 2 * t);
            if (Kind == SheetMetalFormKind.RectangularDraw)
            {
                // Rectangle grown by the wall offset on every side, less the four corners rounded
                // with radius CornerRadius + z: each corner loses ad² - πad²/4, four together (4 -
                // π)ad².
                double z = WallOffset, ad = CornerRadius + z;
                return (Diameter + 2 * z) * (Span + 2 * z) - (4 - System.Math.PI) * ad * ad;
            }
            // Circle plus a 2r by Extension strip, the stadium area; Louver widens r by t.
            double r = FootRadius(t) + (Kind == SheetMetalFormKind.Louver ? t : 0);
            return System.Math.PI * r * r + 2 * r * Extension;
        }

        /// <summary>
        /// Throws a dialog error for bad dimensions. With placement false it skips the frame
        /// checks, so dimensions can be checked before Create has set the placement.
        /// </summary>
        public void Validate(double thickness, bool placement = true)
        {
            // Only RectangularDraw may have a slanted wall. Height must cover the drop of the
            // arcs, R(1 - cos a), or the wall line in Section would run upward. BeadHemispherical
            // needs its pilot hole narrower than its root.
            if (!System.Enum.IsDefined(typeof(SheetMetalFormKind), Kind) ||
                new[] { Diameter, Height, RootRadius, CrownRadius, PilotDiameter, thickness }.Any(v => !double.IsFinite(v) || v <= 0) ||
                !double.IsFinite(Span) || Span < 0 ||
                !double.IsFinite(WallAngleDegrees) || WallAngleDegrees <= 0 || WallAngleDegrees > 90 ||
                ((Kind != SheetMetalFormKind.RectangularDraw && WallAngleDegrees != 90) ||
                Height < (RootRadius + (Kind == SheetMetalFormKind.BeadHemispherical ? 0 : CrownRadius)) * (1 - System.Math.Cos(WallAngleDegrees * System.Math.PI / 180)) - 1e-10 ||
                Kind != SheetMetalFormKind.BeadHemispherical && CrownRadius <= thickness + 1e-6 ||
                Kind == SheetMetalFormKind.BeadHemispherical && PilotDiameter >= 2 * FootRadius(thickness)))
                throw SheetMetalForming.Error("成形寸法を確認してください。高さは立上り角度と上下Rに必要な値以上、肩Rは板厚より大きくしてください。");
            // Keeps the corner arcs inside the rectangle in both directions.
            if (Kind == SheetMetalFormKind.RectangularDraw &&
                (!double.IsFinite(CornerRadius) || CornerRadius <= 0 || Diameter <= 2 * CornerRadius || Span <= 2 * CornerRadius))
                throw SheetMetalForming.Error("角形絞りの幅と長さは平面の角Rの2倍より大きくしてください。");
            // The centre hole must fit inside the crown in both directions; zero means no hole.
            if (Kind == SheetMetalFormKind.Bridge && (Span <= 0 || !double.IsFinite(BridgeHoleDiameter) ||
                BridgeHoleDiameter < 0 || BridgeHoleDiameter >= System.Math.Min(Diameter, Span)))
                throw SheetMetalForming.Error("ブリッジの幅は正の値、中央穴径は0以上で頂部の長さと幅より小さくしてください。");
            // Requires three finite numbers per array, X and N unit length within 1e-7, and X and
            // N at right angles within 1e-7.
            if (placement && (new[] { Center, DirectionX, Normal }.Any(a => a is not [_, _, _]
                || a.Any(v => !double.IsFinite(v))) || System.Math.Abs(X.Length - 1) > 1e-7 ||
                System.Math.Abs(N.Length - 1) > 1e-7 || System.Math.Abs(X * N) > 1e-7))
                throw SheetMetalOperations.Error("InvalidData");
        }
    }

    public static class SheetMetalForming
    {
        /// <summary>
        /// Runs the message through DialogText.Get before wrapping it.
        /// </summary>
        internal static System.InvalidOperationException Error(string message)
        { return new(DialogText.Get(message)); }
        /// <summary>
        /// Maps world X, Y, Z onto the form's X, N ^ X and N, moved to Center. The result is in
        /// panel coordinates until the caller applies the panel transform.
        /// </summary>
        internal static ModOp Placement(SheetMetalForm form)
            => ModOp.Fit(GeoPoint.Origin, [GeoVector.XAxis, GeoVector.YAxis, GeoVector.ZAxis], form.Origin,
            [form.X, form.N ^ form.X, form.N]);

        /// <summary>
        /// Works on a clone and fills each form's region back to plain sheet. In the folded state
        /// it first removes everything within Height + t of the sheet, which takes out the raised
        /// shape, then unites a sheet-thick footprint.
        /// </summary>
        internal static Solid RestoreMaterial(Solid source, SheetMetalPart part, bool flat)
        {
            Solid result = (Solid)source.Clone();
            double t = part.Rules.Thickness;
            foreach (var f in part.Forms.Where(f => !f.Suppressed))
            {
                var place = Placement(f);
                if (!flat) place = SheetMetalBending.PanelTransform(part, f.Panel) * place;
                if (!flat)
                {
                    // Margin Height + t gives a footprint from z = -Height - 2t to Height + t,
                    // enough to clear the whole form.
                    var pocket = CreateFootprint(f, t, f.Height + t);
                    pocket.Modify(place);
                    var removed = Solid.Subtract(result, pocket);
                    // Any result other than one piece, including null, is treated as cutting the
                    // part apart.
                    if (removed?.Length != 1) throw SheetMetalOperations.Error("Disconnected");
                    result = removed[0];
                }
                // Margin 0 spans z from -t to 0, the sheet material under the form.
                var boss = CreateFootprint(f, t);
                boss.Modify(place);
                result = Solid.Unite(result, boss);
                SheetMetalOperations.ValidateSolid(result);
            }
            return result;
        }

        /// <summary>
        /// Builds forms into the solid one after another, so each later form is checked against
        /// earlier ones. The flat state only makes holes; the folded state swaps root material for
        /// the tool.
        /// </summary>
        internal static Solid Apply(Solid source, SheetMetalPart part, bool flat)
        {
            Solid result = source;
            double t = part.Rules.Thickness;
            foreach (var form in part.Forms.Where(f => !f.Suppressed))
            {
                // Full validation here, including the placement frame read from stored data.
                form.Validate(t);
                var place = Placement(form);
                // The panel transform is applied after the local placement, taking panel
                // coordinates to the folded pose.
                if (!flat) place = SheetMetalBending.PanelTransform(part, form.Panel) * place;
                if (flat)
                {
                    // Crown cuts are pierced into the flat sheet before the pilot or bridge hole.
                    if (form.CrownCuts?.Count > 0) result = SheetMetalFormPiercings.Apply(result, form, place, t);
                    // 下穴・ブリッジ中央穴は平板を曲げる前に抜いておく。
                    double pierceDiameter = form.Kind == SheetMetalFormKind.BeadHemispherical ? form.PilotDiameter :
                        form.Kind == SheetMetalFormKind.Bridge ? form.BridgeHoleDiameter : 0;
                    if (pierceDiameter > 0)
                    {
                        // Runs from z = -2t to t, so it passes through the sheet (-t to 0) with a
                        // clearance of t on each side.
                        var punch = Make3D.MakeCylinder(new GeoPoint(0, 0, -2 * t), pierceDiameter / 2 * GeoVector.XAxis, 3 * t * GeoVector.ZAxis);
                        punch.Modify(place);
                        var removed = Solid.Subtract(result, punch);
                        if (removed?.Length != 1) throw SheetMetalOperations.Error("Disconnected");
                        result = removed[0];
                        SheetMetalOperations.ValidateSolid(result);
                    }
                    // In the flat state the raised shape is never added.
                    continue;
                }
                // The footprint spans from -2t to t, covering the sheet fully, so the volume it
                // removes should be exactly the root area times t.
                var footprint = CreateFootprint(form, t, t);
                footprint.Modify(place);
                // A volume, despite the name: FootArea times thickness.
                double expectedArea = form.FootArea(t) * t;
                double before = result.Volume(0);
                var cut = Solid.Subtract(result, footprint);
                // A shortfall means the root crosses a hole, edge or bend. Example: the default
                // round root with t = 1 expects π·36 ≈ 113.1, allowing max(1e-5, 1.13e-4).
                if (cut?.Length != 1 || System.Math.Abs(before - cut[0].Volume(0) - expectedArea) > System.Math.Max(1e-5, expectedArea * 1e-6))
                    throw Error("成形の根元全体を、穴や曲げから離れた一つの平面内に配置してください。");
                // Piercings are cut into the tool in its local frame, before it is moved into
                // place.
                var tool = SheetMetalFormPiercings.Apply(CreateTool(form, t), form, ModOp.Identity, t);
                tool.Modify(place);
                // If the union absorbs any overlap, its volume falls below this sum, which exposes
                // a clash with other material.
                double added = cut[0].Volume(0) + tool.Volume(0);
                result = Solid.Unite(cut[0], tool);
                SheetMetalOperations.ValidateSolid(result);
                if (System.Math.Abs(result.Volume(0) - added) > System.Math.Max(1e-5, added * 1e-7))
                    throw Error("成形が他の板や成形と干渉しています。位置または寸法を変更してください。");
            }
            return result;
        }

        /// <summary>
        /// Adds a new form at a point on a planar face of a folded part or base sheet, rotated by
        /// rotation degrees about its normal. With reverse set it is placed on the opposite sheet
        /// side.
        /// </summary>
        public static Solid Create(Solid source, Face face, GeoPoint point,
            SheetMetalForm dimensions, double rotation = 0, bool reverse = false)
        {
            SheetMetalOperations.ValidateSolid(source);
            // Roll parts and the unfolded state are refused before the face is checked.
            var part = SheetMetalPart.Prepared(source) ?? throw SheetMetalOperations.Error("NotRecognized");
            if (part.Roll != null) throw Error("成形は平面部に配置してください。ロール板上の成形は未対応です。");
            if (part.State == "Unfolded") throw Error("成形は曲げた状態または基本板に作成してください。展開状態では成形位置を確認できます。");
            if (face?.Surface is not PlaneSurface || !source.Shells[0].Faces.Contains(face)) throw SheetMetalOperations.Error("SelectFace");
            // When the solid no longer matches the last stored build, the part data is first
            // updated from the current solid.
            if (part.LastGeometry != null && !SheetMetalBending.Same(source, SheetMetalBending.Read(part.LastGeometry)))
                SheetMetalDevelopedEditing.AcceptFolded(part, source);
            part.BaseGeometry ??= SheetMetalBending.Snapshot(source);
            // JSON round trip yields a separate copy, so later changes to part.Forms never touch
            // the caller's object.
            var form = JsonSerializer.Deserialize<SheetMetalForm>(JsonSerializer.Serialize(dimensions));
            form.Id = System.Guid.NewGuid().ToString("N");
            // Placement is not assigned yet, so only dimensions are checked here.
            form.Validate(part.Rules.Thickness, false);
            bool found = false;
            // Enumerable.Range(-1, Count + 1) yields -1 through Count - 1.
            foreach (int panel in Enumerable.Range(-1, part.Bends.Count + 1))
            {
                // Brings the picked face and point back into the panel's own frame, where its
                // geometry and the stored placement live.
                var inverse = SheetMetalBending.PanelTransform(part, panel).GetInverse();
                var panelGeometry = SheetMetalBending.PanelGeometry(part, panel);
                var localFace = (Face)face.Clone();
                localFace.Modify(inverse);
                var localPoint = inverse * point;
                // A match must lie on the same plane (tolerance 1e-6) and contain the point's
                // projection.
                foreach (var candidate in panelGeometry.Shells[0].Faces.Where(f =>
                    f.Surface is PlaneSurface && f.Surface.SameGeometry(f.Domain, localFace.Surface, localFace.Domain, 1e-6, out _)
                    && f.Area.Contains(f.Surface.PositionOf(localPoint), true)))
                {
                    var sheet = SheetMetalOperations.RecognizeFlat(panelGeometry, candidate);
                    // The form's normal points against the sheet's extrusion direction.
                    var extrusion = -sheet.Extrusion.Normalized;
                    localPoint = candidate.Surface.PointAt(candidate.Surface.PositionOf(localPoint));
                    // Moving by the full extrusion places the point on the other face, and the
                    // normal flips with it.
                    if (reverse) { localPoint += sheet.Extrusion; extrusion = -extrusion; }
                    var xAxis = ((PlaneSurface)candidate.Surface).DirectionX.Normalized;
                    // Starts from the plane's own X direction and turns it about the normal by the
                    // given angle.
                    xAxis = ModOp.Rotate(GeoPoint.Origin, extrusion, new SweepAngle(rotation * System.Math.PI / 180)) * xAxis;
                    form.Panel = panel;
                    form.Center = SheetMetalBend.Pack(localPoint);
                    form.Normal = SheetMetalBend.Pack(extrusion);
                    form.DirectionX = SheetMetalBend.Pack(xAxis);
                    found = true;
                    break;
                }
                if (found) break;
            }
            if (!found) throw Error("成形の根元全体を、穴や曲げから離れた一つの平面内に配置してください。");
            part.Forms.Add(form);
            // Rebuilt in the folded state, since Create refuses the unfolded one.
            var result = SheetMetalBending.Build(part, false);
            SheetMetalBending.Store(result, source, part, false);
            return result;
        }

        /// <summary>
        /// Replaces a form's dimensions, or removes it, then rebuilds in the part's current state.
        /// Unlike Create, it also works while unfolded.
        /// </summary>
        public static Solid Edit(Solid source, string id, SheetMetalForm dimensions, bool delete = false)
        {
            var part = SheetMetalPart.Prepared(source) ?? throw SheetMetalOperations.Error("NotRecognized");
            // Editing needs the solid to equal the last stored build exactly.
            if (part.LastGeometry == null || !SheetMetalBending.Same(source, SheetMetalBending.Read(part.LastGeometry))) throw SheetMetalOperations.Error("FoldedChanged");
            int index = part.Forms.FindIndex(f => f.Id == id); if (index < 0) throw SheetMetalOperations.Error("InvalidData");
            if (delete) part.Forms.RemoveAt(index);
            else
            {
                var old = part.Forms[index];
                var next = JsonSerializer.Deserialize<SheetMetalForm>(JsonSerializer.Serialize(dimensions));
                // Only dimensions change; identity, panel, placement and crown cuts come from the
                // old form.
                next.Id = old.Id; next.Panel = old.Panel; next.Center = old.Center; next.Normal = old.Normal; next.DirectionX = old.DirectionX;
                next.CrownCuts = old.CrownCuts;
                // Full validation, because the copied placement is already set.
                next.Validate(part.Rules.Thickness);
                part.Forms[index] = next;
            }
            // Rebuilds flat when the part is unfolded, so holes are pierced without forming.
            bool flat = part.State == "Unfolded";
            var result = SheetMetalBending.Build(part, flat);
            SheetMetalBending.Store(result, source, part, flat);
            return result;
        }

        /// <summary>
        /// Closed profile in the XZ plane (x = radius, z = height) for revolving about Z. The sheet
        /// lies between z = -t and 0, and the outer skin ends at radius FootRadius on the sheet's
        /// top face.
        /// </summary>
        internal static ICurve[] Section(SheetMetalForm form, double t)
        {
            static GeoPoint At(double r, double z) => new(r, 0, z);
            var lines = new List<ICurve>();
            var plane = new Plane(GeoPoint.Origin, GeoVector.XAxis, GeoVector.ZAxis);
            // Skips segments under 1e-9 long, so equal end points add no zero-length curve.
            void Line(double x1, double z1, double x2, double z2)
            {
                if (At(x1, z1).Distance(At(x2, z2)) > 1e-9)
                    lines.Add(RalveLin.GeoObject.Line.TwoPoints(At(x1, z1), At(x2, z2)));
            }

            // Circular arc about (x, z); angle 0 points along +X, π/2 along +Z, and a negative
            // sweep runs clockwise.
            void Arc(double x, double z, double r, double from, double sweep)
            { var e = Ellipse.Construct(); e.SetArcPlaneCenterRadiusAngles(plane, At(x, z), r, from, sweep); lines.Add(e); }

            double rs = form.Diameter / 2, topZ = form.Height, rr = form.RootRadius, rc = form.CrownRadius;
            double rf = form.FootRadius(t), uf = rf - rr;
            // Traces a hollow wall of thickness t with a root fillet, from radius Diameter/2 to
            // Diameter/2 + t, ending flat at Height. Example: D = 6, rr = 1, t = 1 gives rf = 5
            // and a wall from x = 3 to 4.
            if (form.Kind == SheetMetalFormKind.BeadHemispherical)
            {
                Arc(rf, rr, rr, -System.Math.PI / 2, -System.Math.PI / 2);
                Line(uf, rr, uf, topZ);
                Line(uf, topZ, rs, topZ);
                Line(rs, topZ, rs, rr);
                Arc(rf, rr, rr + t, -System.Math.PI, System.Math.PI / 2);
                Line(rf, -t, rf, 0);
            }
            else
            {
                // Outer skin runs from the axis across the crown, down the wall and round the root
                // to (rf, 0). The inner skin returns t lower, on arcs rr + t and rc - t. With the
                // defaults: crown arc centre (3, 2) ends at (5, 2), wall to (5, 1), root arc
                // centre (6, 1) to (6, 0).
                Line(0, topZ, rs, topZ);
                Arc(rs, topZ - rc, rc, System.Math.PI / 2, -form.WallAngleDegrees * System.Math.PI / 180);
                Line(rs + rc * System.Math.Sin(form.WallAngleDegrees * System.Math.PI / 180), topZ - rc + rc * System.Math.Cos(form.WallAngleDegrees * System.Math.PI / 180),
                    rf - rr * System.Math.Sin(form.WallAngleDegrees * System.Math.PI / 180), rr - rr * System.Math.Cos(form.WallAngleDegrees * System.Math.PI / 180));
                Arc(rf, rr, rr, -System.Math.PI / 2 - form.WallAngleDegrees * System.Math.PI / 180, form.WallAngleDegrees * System.Math.PI / 180);
                Line(rf, 0, rf, -t);
                Arc(rf, rr, rr + t, -System.Math.PI / 2, -form.WallAngleDegrees * System.Math.PI / 180);
                Line(rf - (rr + t) * System.Math.Sin(form.WallAngleDegrees * System.Math.PI / 180), rr - (rr + t) * System.Math.Cos(form.WallAngleDegrees * System.Math.PI / 180),
                    rs + (rc - t) * System.Math.Sin(form.WallAngleDegrees * System.Math.PI / 180), topZ - rc + (rc - t) * System.Math.Cos(form.WallAngleDegrees * System.Math.PI / 180));
                Arc(rs, topZ - rc, rc - t, System.Math.PI / 2 - form.WallAngleDegrees * System.Math.PI / 180, form.WallAngleDegrees * System.Math.PI / 180);
                Line(rs, topZ - t, 0, topZ - t);
                // Closes the loop on the axis, so revolving gives a solid cap with no centre hole.
                Line(0, topZ - t, 0, topZ);
            }
            return [.. lines];
        }

        /// <summary>
        /// Builds the formed shape in the local frame, with the root on z = 0. Louver,
        /// RectangularDraw and Bridge come from their own classes; other kinds are revolved from
        /// Section.
        /// </summary>
        public static Solid CreateTool(SheetMetalForm form, double thickness)
        {
            form.Validate(thickness, false);
            if (form.Kind == SheetMetalFormKind.Louver) return SheetMetalLouver.CreateTool(form, thickness);
            if (form.Kind == SheetMetalFormKind.RectangularDraw) return SheetMetalDraw.CreateTool(form, thickness);
            if (form.Kind == SheetMetalFormKind.Bridge) return SheetMetalBridge.CreateTool(form, thickness);
            // A full 2π revolution of the closed profile.
            var profile = Section(form, thickness);
            var path = Path.Construct(); path.Set(profile);
            var result = Make3D.MakeRevolution(path, GeoPoint.Origin, GeoVector.ZAxis, 2 * System.Math.PI) as Solid;
            SheetMetalOperations.ValidateSolid(result);
            double extension = form.Extension;
            if (extension > 1e-7)
            {
                path = Path.Construct(); path.Set(Section(form, thickness));
                var sector = Make3D.MakeRevolution(path, GeoPoint.Origin, GeoVector.ZAxis, System.Math.PI) as Solid;
                SheetMetalOperations.ValidateSolid(sector);
                var mirrored = (Solid)sector.Clone();
                mirrored.Modify(ModOp.Rotate(GeoPoint.Origin, GeoVector.ZAxis, new SweepAngle(System.Math.PI)));
                sector.Modify(ModOp.Translate(0, extension / 2, 0));
                mirrored.Modify(ModOp.Translate(0, -extension / 2, 0));
                var curves = profile.Where(c => System.Math.Abs(c.StartPoint.x) + System.Math.Abs(c.EndPoint.x) > 1e-8)
                    .Select(c => c.Clone()).ToList();
                var reverse = curves.Select(c => c.Clone()).Reverse().ToArray();
                foreach (var c in reverse) { ((IGeoObject)c).Modify(ModOp.Scale(-1, 1, 1)); c.Reverse(); }
                curves.AddRange(reverse);
                path = Path.Construct(); path.Set(curves.ToArray()); path.Modify(ModOp.Translate(0, -extension / 2, 0));
                var cut = Make3D.MakePrism(path, extension * GeoVector.YAxis) as Solid;
                SheetMetalOperations.ValidateSolid(cut);
                result = Solid.Unite(Solid.Unite(cut, sector), mirrored);
                SheetMetalOperations.ValidateSolid(result);
            }
            return result;
        }

        /// <summary>
        /// Solid covering the form's root region through the sheet, optionally grown by margin
        /// above and below. Apply and RestoreMaterial subtract it or unite it.
        /// </summary>
        public static Solid CreateFootprint(SheetMetalForm form, double thickness, double margin = 0)
        {
            if (form.Kind == SheetMetalFormKind.Louver) return SheetMetalLouver.CreateFootprint(form, thickness, margin);
            if (form.Kind == SheetMetalFormKind.RectangularDraw) return SheetMetalDraw.CreateFootprint(form, thickness, margin);
            if (form.Kind == SheetMetalFormKind.Bridge) return SheetMetalBridge.CreateFootprint(form, thickness, margin);
            form.Validate(thickness, false);
            double rs = form.FootRadius(thickness), extension = form.Extension;
            // Cylinder of radius FootRadius from z = -t - margin to margin.
            var bottom = Make3D.MakeCylinder(new GeoPoint(0, -extension / 2, -thickness - margin), rs * GeoVector.XAxis,
                (thickness + 2 * margin) * GeoVector.ZAxis);
            if (extension <= 1e-7) return bottom;
            var top = Make3D.MakeCylinder(new GeoPoint(0, extension / 2, -thickness - margin), rs * GeoVector.XAxis,
                (thickness + 2 * margin) * GeoVector.ZAxis);
            var strip = Make3D.MakeBox(new GeoPoint(-rs, -extension / 2, -thickness - margin), 2 * rs * GeoVector.XAxis,
                extension * GeoVector.YAxis, (thickness + 2 * margin) * GeoVector.ZAxis);
            var result = Solid.Unite(Solid.Unite(bottom, strip), top);
            SheetMetalOperations.ValidateSolid(result);
            return result;
        }

    }
}
