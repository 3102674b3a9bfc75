/*
 * Changes the bend setup of a recognized sheet-metal solid and returns the rebuilt solid to
 * display. Both public Apply methods follow the same path: get the prepared part from the solid,
 * refuse a partially unfolded part, and fold any direct edits back into the part when the solid no
 * longer matches the last stored geometry. They then change the part's bend data and rebuild and
 * store the folded or unfolded shape, whichever matches the part's state. SheetMetalBendTable
 * holds measured bend allowances for one material and tool, read from CSV, and turns them into a K
 * factor by interpolating between table points.
 */
using RalveLin.GeoObject;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin.SheetMetal
{
    public static class SheetMetalBendManagement
    {
        public static Solid Apply(Solid source, int index, SheetMetalBendOperation operation, int parent = -1)
        {
            var part = SheetMetalPart.Prepared(source) ?? throw SheetMetalOperations.Error("NotRecognized");
            if (part.State == "Partial") throw SheetMetalForming.Error("部分展開を再曲げしてから曲げ構成を変更してください。");
            if (index < 0 || index >= part.Bends.Count || !Enum.IsDefined(typeof(SheetMetalBendOperation), operation))
                throw SheetMetalForming.Error("曲げ番号を確認してください。");
            bool unfolded = part.State == "Unfolded";
            // Edits made directly to the solid are taken into the part first, so the bend change
            // works on current geometry rather than on a stale copy.
            if (!SheetMetalBending.Same(source, SheetMetalBending.Read(part.LastGeometry)))
            {
                if (unfolded) SheetMetalDevelopedEditing.AcceptFlat(part, source);
                else SheetMetalDevelopedEditing.AcceptFolded(part, source);
            }
            part.DevelopedRegions = SheetMetalDevelopedEditing.Regions(part, null);
            if (operation == SheetMetalBendOperation.Suppress)
            {
                // The check keeps SuppressedBends free of duplicates, so suppressing twice is
                // harmless.
                if (!part.SuppressedBends.Contains(index)) part.SuppressedBends.Add(index);
            }
            else if (operation == SheetMetalBendOperation.Resume) part.SuppressedBends.Remove(index);
            else if (operation == SheetMetalBendOperation.ChangeParent)
            {
                if (parent < -1 || parent >= part.Bends.Count) throw SheetMetalOperations.Error("InvalidData");
                var seen = new HashSet<int> { index };
                // The walk starts at the proposed parent and follows ParentBend links upward;
                // meeting index again means the new parent is the bend itself or one of its
                // descendants, which would form a loop.
                int? link = parent >= 0 ? parent : null;
                while (link != null)
                {
                    if (!seen.Add(link.Value)) throw SheetMetalForming.Error("自身または子の曲げを親に指定できません。");
                    link = part.Bends[link.Value].ParentBend;
                }
                part.Bends[index].ParentBend = parent >= 0 ? parent : null;
            }
            else
            {
                // A bend is added only when its parent is already in the set at the moment the
                // loop reaches it, so descendants are gathered as far as BendOrder visits parents
                // before their children.
                var removed = new HashSet<int> { index };
                foreach (int candidate in SheetMetalBending.BendOrder(part))
                {
                    if (part.Bends[candidate].ParentBend is int marked && removed.Contains(marked)) removed.Add(candidate);
                }
                var keep = Enumerable.Range(0, part.Bends.Count).Where(i => !removed.Contains(i)).ToArray();
                // The map renumbers surviving bends densely. For example, with four bends where
                // bend 1 and its child 3 are removed, keep is [0, 2] and map is {0→0, 2→1}.
                var map = keep.Select((old, i) => (old, i)).ToDictionary(p => p.old, p => p.i);
                part.DevelopedRegions.RemoveAll(r => removed.Contains(r.Bend));
                // Negative Bend values are left as they are; only real bend indices are
                // renumbered.
                foreach (var region in part.DevelopedRegions) if (region.Bend >= 0) region.Bend = map[region.Bend];
                part.Forms.RemoveAll(f => removed.Contains(f.Panel));
                foreach (var form in part.Forms) if (form.Panel >= 0) form.Panel = map[form.Panel];
                // Every list holding bend indices (regions, forms, suppressed bends, parent links)
                // must be filtered and remapped the same way, or it would point at the wrong bend
                // after the shift.
                part.SuppressedBends = part.SuppressedBends.Where(i => !removed.Contains(i)).Select(i => map[i]).ToList();
                part.Bends = keep.Select(i => part.Bends[i]).ToList();
                foreach (var bend in part.Bends) if (bend.ParentBend is int old) bend.ParentBend = map[old];
                part.PartialFixedPanel = -1;
                part.FlatCuts.Clear();
                // With no bends left, the flat developed shape becomes the new base geometry and
                // the region list is dropped.
                if (part.Bends.Count == 0)
                {
                    var flat = SheetMetalDevelopedEditing.Build(part, true);
                    part.BaseGeometry = SheetMetalBending.Snapshot(flat);
                    part.DevelopedRegions = null;
                }
            }
            // Both the folded and unfolded shapes are built, and display takes whichever matches
            // the state read before the change.
            var folded = SheetMetalBending.Build(part, false);
            var unfold = SheetMetalBending.Build(part, true);
            var display = unfolded ? unfold : folded;
            if (unfolded && part.Bends.Count > 0) display = SheetMetalDevelopedEditing.WithRegionEdges(display, part);
            SheetMetalBending.Store(display, source, part, unfolded);
            return display;
        }
    }

    public sealed class SheetMetalBendTableRow
    {
        public double Thickness { get; set; }
        public double Radius { get; set; }
        public double Angle { get; set; }
        public double Allowance { get; set; }
    }

    public sealed class SheetMetalBendTable
    {
        public string Material { get; set; } = "";
        public string Tool { get; set; } = "";
        public List<SheetMetalBendTableRow> Rows { get; set; } = new();
        /// <summary>
        /// Every table fault raises this one error, whether it comes from reading the CSV,
        /// validating rows or failing a grid lookup.
        /// </summary>
        private static Exception Invalid() => SheetMetalForming.Error("展開補正表を確認してください。材質・金型ごとに、板厚・内R・角度・曲げ代をmm／度で指定します。");

        /// <summary>
        /// Each row's allowance must lie between the inner arc length (angle in radians × radius)
        /// and the outer arc length (× (radius + thickness)). Example: thickness 2, radius 1, angle
        /// 90 gives a range of about 1.5708 to 4.7124. This keeps the derived K within 0..1. Each
        /// (thickness, radius, angle) may appear only once.
        /// </summary>
        public void Validate()
        {
            if (string.IsNullOrWhiteSpace(Material) || string.IsNullOrWhiteSpace(Tool) || Rows == null || Rows.Count == 0
                || Rows.Any(r => r == null
                    || new[] { r.Thickness, r.Radius, r.Angle, r.Allowance }.Any(v => !double.IsFinite(v) || v <= 0)
                    || r.Angle > 180 || r.Allowance < r.Angle * Math.PI / 180 * r.Radius - 1e-8
                    || r.Allowance > r.Angle * Math.PI / 180 * (r.Radius + r.Thickness) + 1e-8)
                || Rows.GroupBy(r => (r.Thickness, r.Radius, r.Angle)).Any(g => g.Count() != 1))
                throw Invalid();
        }

        public double EffectiveK(double thickness, double radius, double angle)
        {
            Validate();
            angle = Math.Abs(angle);
            // Only rows with this exact thickness are used, within 1e-7; if there are none, Bounds
            // below throws the out-of-range error.
            var rows = Rows.Where(r => Math.Abs(r.Thickness - thickness) < 1e-7).ToArray();
            // Returns the nearest table values at or below and at or above the value. They are
            // equal when the value hits a table point.
            double[] Bounds(IEnumerable<double> sequence, double value)
            {
                var sorted = sequence.Distinct().OrderBy(x => x).ToArray();
                if (sorted.Length == 0 || value < sorted[0] - 1e-7 || value > sorted[^1] + 1e-7)
                    throw SheetMetalForming.Error("指定した板厚・内R・角度は展開補正表の範囲外です。対応する実測データを追加してください。");
                return new[] { sorted.Last(x => x <= value + 1e-7), sorted.First(x => x >= value - 1e-7) };
            }

            var radii = Bounds(rows.Select(r => r.Radius), radius);
            var angles = Bounds(rows.Select(r => r.Angle), angle);
            // Linear interpolation that falls back to low when both bounds are the same point,
            // which avoids dividing by zero.
            double Mix(double lo, double hi, double x, double low, double high) => Math.Abs(hi - lo) < 1e-9 ? low : low + (high - low) * (x - lo) / (hi - lo);
            // Each corner of the radius × angle cell must exist as a row; a sparse grid throws
            // Invalid instead of being filled in.
            double allowance(double r, double a) => (rows.SingleOrDefault(v => v.Radius == r && v.Angle == a) ?? throw Invalid()).Allowance;
            double lower = Mix(radii[0], radii[1], radius, allowance(radii[0], angles[0]), allowance(radii[1], angles[0]));
            double upper = Mix(radii[0], radii[1], radius, allowance(radii[0], angles[1]), allowance(radii[1], angles[1]));
            double bend = Mix(angles[0], angles[1], angle, lower, upper);
            // The allowance is inverted to K. Example: allowance 3.1416 at 90° (1.5708 rad),
            // radius 1, thickness 2 gives (2 − 1) / 2 = 0.5.
            double k = (bend / (angle * Math.PI / 180) - radius) / thickness;
            if (!double.IsFinite(k) || k < -1e-8 || k > 1 + 1e-8) throw Invalid();
            return Math.Clamp(k, 0, 1);
        }

        public static SheetMetalBendTable FromCsv(string csv)
        {
            // Splits one line on commas outside double quotes. A doubled quote inside a quoted
            // field becomes a literal quote, and every field is trimmed. Lines are split before
            // this runs, so a quoted field cannot hold a line break.
            string[] Fields(string line)
            {
                var list = new List<string>();
                var text = new System.Text.StringBuilder();
                bool quoted = false;
                for (int i = 0; i < line.Length; i++)
                {
                    char c = line[i];
                    if (c == '"')
                    {
                        if (quoted && i + 1 < line.Length && line[i + 1] == '"') { text.Append('"'); i++; }
                        else quoted = !quoted;
                    }
                    else if (c == ',' && !quoted) { list.Add(text.ToString().Trim()); text.Clear(); }
                    else text.Append(c);
                }
                if (quoted) throw Invalid();
                list.Add(text.ToString().Trim());
                return list.ToArray();
            }
            var lines = csv.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries)
                .Where(s => !string.IsNullOrWhiteSpace(s) && !s.TrimStart().StartsWith("#")).ToArray();
            // The header must be exactly these six names in order, ignoring case, after any
            // byte-order mark is removed; at least one data row must follow.
            if (lines.Length < 2 || !Fields(lines[0].TrimStart('\uFEFF')).Select(s => s.ToLowerInvariant()).SequenceEqual(new[] { "material", "tool", "thickness", "radius", "angle", "allowance" }))
                throw Invalid();
            var table = new SheetMetalBendTable();
            foreach (var line in lines.Skip(1))
            {
                var f = Fields(line);
                // Numbers are read with the invariant culture, so the decimal separator is always
                // a dot whatever the machine's locale.
                double Read(int i) => double.TryParse(f[i], System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out double value) ? value : throw Invalid();
                if (f.Length != 6) throw Invalid();
                // The first data row fixes the material and tool; every later row must repeat them
                // exactly.
                if (table.Rows.Count == 0) { table.Material = f[0]; table.Tool = f[1]; }
                if (table.Material != f[0] || table.Tool != f[1]) throw Invalid();
                table.Rows.Add(new SheetMetalBendTableRow { Thickness = Read(2), Radius = Read(3), Angle = Read(4), Allowance = Read(5) });
            }
            table.Validate();
            return table;
        }

        public static Solid Apply(Solid source, SheetMetalBendTable table)
        {
            // A null table is allowed and clears the bend table; only a non-null table is
            // validated.
            table?.Validate();
            var part = SheetMetalPart.Prepared(source) ?? throw SheetMetalOperations.Error("NotRecognized");
            if (part.Roll != null && table != null) throw SheetMetalForming.Error("ロール成形にはK係数を使用します。プレス曲げの補正表を解除してください。");
            if (part.State == "Partial") throw SheetMetalForming.Error("部分展開を再曲げしてから展開補正表を変更してください。");
            if (part.LastGeometry != null && !SheetMetalBending.Same(source, SheetMetalBending.Read(part.LastGeometry)))
            {
                if (part.State == "Unfolded") SheetMetalDevelopedEditing.AcceptFlat(part, source);
                else SheetMetalDevelopedEditing.AcceptFolded(part, source);
            }
            // A part with no base geometry yet takes a snapshot of the incoming solid as its base.
            part.BaseGeometry ??= SheetMetalBending.Snapshot(source);
            if (part.Bends.Count > 0) part.DevelopedRegions = SheetMetalDevelopedEditing.Regions(part, null);
            part.Rules.BendTable = table;
            for (int i = 0; i < part.Bends.Count; i++)
            {
                var bend = part.Bends[i];
                // Each bend's K factor is recomputed from the part's rules after the new table is
                // set, then EditParameters is run with the bend's unchanged angle and radius.
                bend.KFactor = part.Rules.EffectiveK(bend.Thickness, bend.Radius, bend.Angle);
                SheetMetalDevelopedEditing.EditParameters(part, i, bend.Angle, bend.Radius);
            }
            bool unfolded = part.State == "Unfolded";
            var display = SheetMetalBending.Build(part, unfolded);
            // The other state is built as well, while only the state the part is in is returned.
            SheetMetalBending.Build(part, !unfolded);
            if (unfolded && part.Bends.Count > 0) display = SheetMetalDevelopedEditing.WithRegionEdges(display, part);
            SheetMetalBending.Store(display, source, part, unfolded);
            return display;
        }
    }
}
