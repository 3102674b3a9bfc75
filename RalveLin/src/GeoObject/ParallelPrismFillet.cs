/*
 * Rounds a group of straight edges of a shell by filleting them one at a time on a copy, returning
 * false whenever a condition fails. TryCreate first checks the inputs and face types. It then
 * tests whether the shell is a planar prism along the first edge; if it is not, each edge needs
 * perpendicular faces and enough spacing from the others. Each edge is then found on the current
 * copy by position, filleted and validated before the next.
 */
using System;
using System.Linq;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// 平行な直線エッジ群を、各エッジを順にフィレットすることで丸める。条件を満たさない場合はfalseを返す。
    /// </summary>
    internal static class ParallelPrismFillet
    {
        /// <summary>
        /// On every false return, result stays null.
        /// </summary>
        internal static bool TryCreate(Shell source, Edge[] selected, double radius, out Shell result)
        {
            result = null;
            if (source == null || selected == null || selected.Length < 2 || selected.Length > 100 || !double.IsFinite(radius) || radius <= 1e-6
                || selected.Any(e => ((e?.Curve3D as Line) == null) || (e.PrimaryFace?.Owner != source) || (e.SecondaryFace?.Owner != source))
                || selected.Distinct().Count() != selected.Length)
                return false;
            // 平面同士、または平面とエッジに平行な軸を持つ半径2R以上の円柱面との間のエッジのみを対象とする。
            bool FilletableReflex(Edge edge)
            {
                ISurface a = edge.PrimaryFace.Surface, b = edge.SecondaryFace.Surface;
                if (a is PlaneSurface && b is PlaneSurface) return true;
                // Moves the plane into a when only one face is planar; if neither face is planar,
                // the next line rejects the edge.
                if (a is not PlaneSurface) (a, b) = (b, a);
                // Example: radius 1 needs a cylinder radius of at least 2, and the axis must be
                // parallel to the edge.
                return a is PlaneSurface && b is CylindricalSurface cy && cy.IsRealCylinder && cy.RadiusX >= 2 * radius
                    && (cy.Axis.Normalized ^ edge.Curve3D.StartDirection.Normalized).Length <= 1e-10;
            }
            if (selected.Any(e => !FilletableReflex(e))) return false;
            var steps = selected.Select(e => (s: e.Vertex1.Position, e: e.Vertex2.Position)).ToArray();
            // The first edge sets the prism direction and height used by every later check.
            GeoVector axis = steps[0].e - steps[0].s; double length = axis.Length;
            if (length <= 1e-6) return false;
            axis /= length;
            // The vertex loop below can still clear this flag.
            bool parallelShapes = source.Faces.All(f => f.Surface is PlaneSurface) && !steps.Any(e => Math.Abs((e.e - e.s).Length - length) > 1e-6 || (e.e - e.s ^ axis).Length > 1e-6);
            for (int i = 0; i < selected.Length; i++) for (int j = i + 1; j < selected.Length; j++) if (selected[i].Vertex1 == selected[j].Vertex1 || selected[i].Vertex1 == selected[j].Vertex2 || selected[i].Vertex2 == selected[j].Vertex1 || selected[i].Vertex2 == selected[j].Vertex2) return false;
            var sourceVerts = source.Edges.SelectMany(e => new[] { e.Vertex1.Position, e.Vertex2.Position }).ToArray();
            static double PointSegmentDistance(GeoPoint p, GeoPoint b, GeoPoint c)
            {
                // Projects p onto segment bc with t clamped to it. Example: p=(2,1,0), b=(0,0,0),
                // c=(1,0,0) gives t=1 and distance √2.
                GeoVector bc = c - b; double t = Math.Clamp((p - b) * bc / (bc * bc), 0, 1); return p.Distance(b + t * bc);
            }
            var origin = steps[0].s;
            foreach (var p in sourceVerts)
            {
                // A prism needs every vertex at height 0 or at length along axis.
                double h = (p - origin) * axis;
                if (Math.Abs(h) > 1e-6 && Math.Abs(h - length) > 1e-6) { parallelShapes = false; break; }
                // Example: with length 10, a vertex at height 0 must have a partner 10 ahead along
                // axis, and one at height 10 a partner 10 back.
                var opposite = p + (Math.Abs(h) < 1e-6 ? length : -length) * axis;
                if (!sourceVerts.Any(q => q.Distance(opposite) <= 1e-6)) { parallelShapes = false; break; }
            }
            // 平行な形状でない場合は、各エッジの両面の法線が直交し、エッジ同士の距離が4Rを超えることを確認する。
            if (!parallelShapes)
            {
                for (int i = 0; i < selected.Length; i++)
                {
                    var edge = selected[i]; var edgeMid = edge.Curve3D.PointAt(.5);
                    GeoVector na = edge.PrimaryFace.Surface.GetNormal(edge.PrimaryFace.Surface.PositionOf(edgeMid)).Normalized;
                    GeoVector nb = edge.SecondaryFace.Surface.GetNormal(edge.SecondaryFace.Surface.PositionOf(edgeMid)).Normalized;
                    if (Math.Abs(na * nb) > 1e-10) return false;
                    for (int j = 0; j < i; j++)
                    {
                        var (ap, aq) = steps[i]; var (bp, bq) = steps[j];
                        // Takes the smallest endpoint-to-segment distance, then lowers it to the
                        // line-line distance when both closest points fall inside the segments.
                        double d = Math.Min(Math.Min(PointSegmentDistance(ap, bp, bq), PointSegmentDistance(aq, bp, bq)), Math.Min(PointSegmentDistance(bp, ap, aq), PointSegmentDistance(bq, ap, aq)));
                        double t, s;
                        double ds = Geometry.DistLL(ap, aq - ap, bp, bq - bp, out t, out s);
                        if (t >= 0 && t <= 1 && s >= 0 && s <= 1 && double.IsFinite(ds)) d = Math.Min(d, ds);
                        // Example: radius 1 requires the edges to be more than 4.000001 apart.
                        if (d <= 4 * radius + 1e-6) return false;
                    }
                }
            }
            // An ApplicationException or any subclass thrown here gives false.
            try
            {
                Shell current = source.Clone() as Shell;
                foreach (var (start, end) in steps)
                {
                    // The selected edges belong to source, so each one is found again on the
                    // current shell by its endpoints, in either direction.
                    var edges = current.Edges.Where(e => e.Curve3D is Line && (
                        (e.Vertex1.Position.Distance(start) <= 1e-6 && e.Vertex2.Position.Distance(end) <= 1e-6) ||
                        (e.Vertex2.Position.Distance(start) <= 1e-6 && e.Vertex1.Position.Distance(end) <= 1e-6))).ToArray();
                    if (edges.Length != 1) return false;
                    Shell modified = Make3D.MakeFillet(edges, radius, out _);
                    if (modified == null || !BRepDiagnostics.ValidateShellStrict(modified, 1e-6, out _)) return false;
                    current = modified;
                }
                current.CopyAttributes(source); result = current; return true;
            }
            catch (ApplicationException) { return false; }
        }
    }
}
