/*
 * Two stateless computations over CyneVia API data. Duplicates walks entity details in order and
 * keeps the first of each group as a representative. It returns the ids of later lines or circles
 * matching a representative on layer, attributes and geometry within a tolerance. MeasureReport
 * turns a JSON array of per-entity measurements into a tab-separated table with length and area
 * totals in mm, m, mm² and m².
 */
using System.Text;
using System.Text.Json;
using CyneVia.Api;

namespace Customization.Sample;

/// <summary>
/// Pure, host-agnostic geometry calculations used by the automation library.
/// </summary>
public static class ToolGeometry
{
    /// <summary>Finds later attribute-identical duplicate curve entities.</summary>
    public static string[] Duplicates(IReadOnlyList<EntityDetail> details,
        IReadOnlyList<AttributeInfo> attributes, double tolerance)
    {
        // Tolerance must be finite and in (0, 1]; NaN, zero and negatives are rejected.
        if (!double.IsFinite(tolerance) || tolerance <= 0 || tolerance > 1)
            throw new ArgumentOutOfRangeException(nameof(tolerance));
        // Throws on repeated ids. Every detail's id also needs an entry here, or later lookups
        // throw KeyNotFoundException.
        var byId = attributes.ToDictionary(a => a.Entity.Id);
        // Squared distances avoid a square root. With tolerance 0.01 and offsets of 0.006 and
        // 0.008, 0.000036 + 0.000064 = 0.0001 ≤ 0.0001, so the points count as the same.
        bool Same(Point3 a, Point3 b) =>
            Math.Pow(a.X - b.X, 2) + Math.Pow(a.Y - b.Y, 2) + Math.Pow(a.Z - b.Z, 2) <= tolerance * tolerance;
        bool Equivalent(EntityDetail a, EntityDetail b)
        {
            var aa = byId[a.Entity.Id]; var ab = byId[b.Entity.Id];
            if (a.Entity.Layer != b.Entity.Layer || aa.Color != ab.Color || aa.LinePattern != ab.LinePattern || aa.LineWidth != ab.LineWidth) return false;
            // Lines match in either direction.
            if (a.Line is {} la && b.Line is {} lb)
                return Same(la.Start, lb.Start) && Same(la.End, lb.End) || Same(la.Start, lb.End) && Same(la.End, lb.Start);
            if (a.Circle is {} ca && b.Circle is {} cb)
            {
                // Squared normal lengths; a zero-length normal makes the comparison fail.
                var n2 = ca.Normal.X * ca.Normal.X + ca.Normal.Y * ca.Normal.Y + ca.Normal.Z * ca.Normal.Z;
                var m2 = cb.Normal.X * cb.Normal.X + cb.Normal.Y * cb.Normal.Y + cb.Normal.Z * cb.Normal.Z;
                // Exact cross-product form: |n1 x n2/(|n1||n2|)| <= tolerance / R.
                var crossX = ca.Normal.Y * cb.Normal.Z - ca.Normal.Z * cb.Normal.Y;
                var crossY = ca.Normal.Z * cb.Normal.X - ca.Normal.X * cb.Normal.Z;
                var crossZ = ca.Normal.X * cb.Normal.Y - ca.Normal.Y * cb.Normal.X;
                var radius = Math.Max(ca.Radius, cb.Radius);
                // The normal test is sinθ·R ≤ tolerance, which bounds how far the rim moves from
                // tilt. For unit normals with sinθ = 0.001 and R = 5, 0.005 passes a 0.01
                // tolerance.
                return Same(ca.Center, cb.Center) && Math.Abs(ca.Radius - cb.Radius) <= tolerance &&
                    n2 > 0 && m2 > 0 &&
                    (crossX * crossX + crossY * crossY + crossZ * crossZ) * radius * radius <= tolerance * tolerance * n2 * m2;
            }
            // Mixed kinds, or shapes other than line and circle, never match.
            return false;
        }
        var reps = new List<EntityDetail>();
        var duplicates = new List<string>();
        foreach (var detail in details)
        {
            // Locked-layer entities and non-curves are neither representatives nor duplicates.
            if (detail.LayerLocked || byId[detail.Entity.Id].LayerLocked || (detail.Line is null && detail.Circle is null)) continue;
            // Each detail is compared only with representatives, so the first occurrence stays and
            // later ones are reported.
            if (reps.Any(r => Equivalent(r, detail))) duplicates.Add(detail.Entity.Id);
            else reps.Add(detail);
        }
        return duplicates.ToArray();
    }

    /// <summary>Formats a JSON measurement payload as a length and area report.</summary>
    public static string MeasureReport(JsonElement data)
    {
        double totalLength = 0, totalArea = 0;
        int measured = 0, areas = 0, unsupported = 0, number = 0;
        var plan = new StringBuilder("計測時点の選択曲線の集計（WCS / mm）\r\n面積は閉じた平面曲線の個別面積の合計です。\r\n重なり・穴の差引きや和集合面積は計算しません。\r\n\r\n番号\t長さ(mm)\t面積(mm²)\r\n");
        foreach (var e in data.EnumerateArray())
        {
            number++;
            var closedPlanar = "対象外";
            var area = "対象外";
            // A length counts only as a finite JSON number; anything else adds to unsupported.
            if (e.TryGetProperty("length", out var len) && len.ValueKind == JsonValueKind.Number &&
                len.TryGetDouble(out var l) && double.IsFinite(l))
            {
                totalLength += l; measured++; closedPlanar = l.ToString("G12");
            }
            else unsupported++;
            if (e.TryGetProperty("sectionArea", out var ar) && ar.ValueKind == JsonValueKind.Number &&
                ar.TryGetDouble(out var a) && double.IsFinite(a))
            {
                // Absolute value so orientation sign doesn't reduce totals. A missing area is not
                // counted as unsupported.
                totalArea += Math.Abs(a); areas++; area = Math.Abs(a).ToString("G12");
            }
            plan.AppendLine($"{number}\t{closedPlanar}\t{area}");
        }
        // 2500 mm prints as 2.5 m; areas divide by 1,000,000 for m².
        plan.AppendLine($"\r\n長さ: {totalLength:G12} mm  ({totalLength / 1000:G12} m) / {measured}図形");
        plan.AppendLine($"面積: {totalArea:G12} mm²  ({totalArea / 1000000:G12} m²) / {areas}図形");
        plan.AppendLine($"長さの対象外: {unsupported}図形（文字・ブロック・ソリッドなど）");
        return plan.ToString();
    }
}
