/*
 * Sets automatic miter insets and slopes on pairs of bends of a folded part, so that two flanges
 * meeting at a corner leave a chosen gap. Create maps each selected planar face to the bend whose
 * panel contains it and passes the distinct bend indices to Adjust. It then rebuilds the part and
 * stores the result. Adjust writes the miter values into both bend records in place.
 */
using System;
using System.Linq;
using RalveLin;
using RalveLin.GeoObject;

namespace RalveLin.SheetMetal
{
    public static class SheetMetalCorners
    {
        // ── Straight flanges meeting at one open corner ─────────────────────
        // The bend axes must be at a right angle.  Each flange end is set back
        // from the shared corner point so that half the gap remains on each side.
        public static Solid Create(Solid source, Face[] faces, double gap)
        {
            SheetMetalPart part = SheetMetalPart.Prepared(source) ?? throw SheetMetalOperations.Error("NotRecognized");
            if (part.State != "Folded") throw SheetMetalOperations.Error("RefoldFirst");
            if (!SheetMetalBending.Same(source, SheetMetalBending.Read(part.LastGeometry))) throw SheetMetalOperations.Error("FoldedChanged");
            if (faces == null || faces.Length < 2) throw SheetMetalOperations.Error("TwoFlanges");
            int[] bends = faces.Select(face =>
            {
                if (!(face.Surface is PlaneSurface) || !source.Shells[0].Faces.Contains(face)) throw SheetMetalOperations.Error("MiterPair");
                // The probe point is moved into each panel's local frame so it can be tested
                // against that panel's untransformed geometry.
                GeoPoint probe = face.Surface.PointAt(face.Area.GetSomeInnerPoint());
                for (int i = 0; i < part.Bends.Count; i++)
                {
                    ModOp inv = SheetMetalBending.PanelTransform(part, i).GetInverse();
                    GeoPoint p = inv * probe;
                    Solid panel = SheetMetalBending.PanelGeometry(part, i);
                    // A face matches when the probe lies on its plane and inside its area, and its
                    // normal is parallel, with either sign, to the bend normal.
                    if (panel.Shells[0].Faces.Any(f => f.Surface is PlaneSurface plane && Math.Abs(plane.Plane.Distance(p)) < 1e-6
                        && Math.Abs(plane.Normal.Normalized * part.Bends[i].N) > .999 && f.Area.Contains(plane.PositionOf(p), false))) return i;
                }
                throw SheetMetalOperations.Error("MiterPair");
            }).Distinct().ToArray();

            Adjust(part, bends, gap, true);
            SheetMetalBending.Build(part, true);
            Solid result = SheetMetalBending.Build(part, false);
            SheetMetalBending.Store(result, source, part, false); return result;
        }

        internal static void Adjust(SheetMetalPart part, int[] indices, double gap, bool requirePair)
        {
            if (!double.IsFinite(gap) || gap <= 0) throw SheetMetalOperations.Error("ReliefSize");
            if (part.DevelopedRegions != null) throw SheetMetalOperations.Error("MiterMachined");
            int applied = 0;
            // Each unordered pair is visited once, because b only runs below a.
            for (int a = 0; a < indices.Length; a++) for (int b = 0; b < a; b++)
            {
                int i = indices[a], j = indices[b]; SheetMetalBend bi = part.Bends[i], bj = part.Bends[j];
                if (bi.ParentBend == j || bj.ParentBend == i) continue;
                ModOp bt = SheetMetalBending.PanelTransform(part, i), jt = SheetMetalBending.PanelTransform(part, j);
                GeoPoint ai = bt * (bi.Origin + bi.Allowance * bi.U), aj = jt * (bj.Origin + bj.Allowance * bj.U);
                GeoVector u1 = (bt * bi.Axis).Normalized, u2 = (jt * bj.Axis).Normalized;
                GeoVector n1 = (bt * bi.N).Normalized, n2 = (jt * bj.N).Normalized;
                // A pair is skipped unless the axes are perpendicular, the normals point the same
                // way and both roots lie in one plane.
                if (Math.Abs(u1 * u2) > 1e-6 || n1 * n2 < .999999 || Math.Abs((aj - ai) * n1) > 1e-6) continue;
                double t1 = (aj - ai) * u1, t2 = (ai - aj) * u2;
                // These flags record whether the other root lies nearer the start or the end of
                // each axis, which picks the end that gets the miter.
                bool min1 = Math.Abs(t1) < Math.Abs(t1 - bi.Axis.Length), min2 = Math.Abs(t2) < Math.Abs(t2 - bj.Axis.Length);
                double reach = 2 * (bi.Radius + bj.Radius + bi.Thickness + bj.Thickness) + gap;
                if (Math.Abs(t1 - (min1 ? 0 : bi.Axis.Length)) > reach || Math.Abs(t2 - (min2 ? 0 : bj.Axis.Length)) > reach) continue;
                // Pairs that pass the geometric tests but have machined features abort the whole
                // call instead of being skipped.
                if (bi.MovingFlatGeometry != null || bj.MovingFlatGeometry != null || bi.Reliefs.Any(r => !r.ClearAdjacentSheet) || bj.Reliefs.Any(r => !r.ClearAdjacentSheet)) throw SheetMetalOperations.Error("MiterMachined");
                GeoPoint corner = ai + t1 * u1;
                void Set(SheetMetalBend b, ModOp t, GeoPoint root, GeoVector axis, bool min, GeoVector keep)
                {
                    // Solves ((root + s·axis) − corner)·keep = gap/2 for s. With roots at the
                    // corner and axes X and Y used at their start ends, keep=(X−Y)/√2 and
                    // s=gap/√2, so a gap of 2 gives an inset of about 1.414.
                    double targetInset = (gap / 2 - (root - corner) * keep) / (axis * keep);
                    // The slope is the change in inset per unit along U that keeps the cut on the
                    // same plane normal to keep.
                    double targetSlope = -(t * b.U * keep) / (axis * keep);
                    // Preserve the designer's manual taper.
                    if (!b.AutoMiter) { b.MiterStartSlope = Math.Tan(b.StartTaper * Math.PI / 180); b.MiterEndSlope = Math.Tan(b.EndTaper * Math.PI / 180); }
                    b.AutoMiter = true;
                    if (min) { b.MiterStartInset = targetInset; b.MiterStartSlope = targetSlope; }
                    else { b.MiterEndInset = b.Axis.Length - targetInset; b.MiterEndSlope = -targetSlope; }
                }
                // keep bisects the two end directions; bend j uses -keep, so each flange backs off
                // the shared plane from its own side.
                GeoVector k1 = min1 ? u1 : -u1, k2 = min2 ? u2 : -u2; GeoVector keep = (k1 - k2).Normalized;
                Set(bi, bt, ai, u1, min1, keep); Set(bj, jt, aj, u2, min2, -keep); ++applied;
            }
            // When requirePair is set, finding no qualifying pair raises an error rather than
            // leaving the part unchanged.
            if (requirePair && applied == 0) throw SheetMetalOperations.Error("MiterPair");
        }
    }
}
