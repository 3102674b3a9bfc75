using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Checks solids pairwise for interference: the common volume of two solids (their intersection) and the faces
    /// where they only touch (planar faces lying on each other with opposite sides).
    /// </summary>
    public static class SolidInterferenceChecker
    {
        /// <summary>The result of <see cref="Check"/> over all pairs of the solids.</summary>
        public class Result
        {
            /// <summary>The common volumes of the pairs that overlap.</summary>
            public Solid[] InterferenceSolids { get; internal set; } = new Solid[0];
            /// <summary>The faces (of the first solid of a pair) that touch a face of the other solid.</summary>
            public Face[] ContactFaces { get; internal set; } = new Face[0];
            /// <summary>The number of pairs whose intersection could not be computed.</summary>
            public int FailedPairCount { get; internal set; }
            /// <summary>What went wrong or was left out, one line per finding.</summary>
            public string[] Diagnostics { get; internal set; } = new string[0];
        }

        /// <summary>
        /// Checks every pair of <paramref name="solids"/>. Common volumes not larger than <paramref name="tolerance"/>³ are
        /// not counted as interference; faces closer than <paramref name="tolerance"/> count as touching.
        /// </summary>
        public static Result Check(IList<Solid> solids, double tolerance)
        {
            if (solids == null) throw new ArgumentNullException(nameof(solids));
            if (!(tolerance > 0.0)) tolerance = Precision.eps;
            List<Solid> interference = new List<Solid>();
            List<Face> contacts = new List<Face>();
            List<string> diagnostics = new List<string>();
            int failed = 0;
            for (int i = 0; i < solids.Count - 1; i++)
            {
                for (int j = i + 1; j < solids.Count; j++)
                {
                    Solid a = solids[i], b = solids[j];
                    BoundingCube ea = a.GetExtent(), eb = b.GetExtent();
                    ea.Expand(tolerance);
                    if (BoundingCube.Disjoint(ea, eb)) continue;
                    string failure = null;
                    Solid[] common = Solid.Intersect(a, b, ref failure);
                    if (common == null)
                    {
                        failed++;
                        diagnostics.Add($"solids {i + 1} and {j + 1}: {failure ?? "intersection failed"}");
                        continue;
                    }
                    Solid[] volumes = common.Where(s => Math.Abs(s.Volume(tolerance)) > tolerance * tolerance * tolerance).ToArray();
                    interference.AddRange(volumes);
                    if (volumes.Length == 0) contacts.AddRange(TouchingFaces(a, b, tolerance));
                }
            }
            return new Result { InterferenceSolids = interference.ToArray(), ContactFaces = contacts.ToArray(), FailedPairCount = failed, Diagnostics = diagnostics.ToArray() };
        }

        /// <summary>The planar faces of <paramref name="a"/> that lie on a planar face of <paramref name="b"/> (opposite normals, extents overlapping in an area).</summary>
        private static IEnumerable<Face> TouchingFaces(Solid a, Solid b, double tolerance)
        {
            foreach (Face fa in a.Faces)
            {
                if (!(fa.Surface is PlaneSurface pa)) continue;
                BoundingCube ca = fa.GetBoundingCube();
                ca.Expand(tolerance);
                foreach (Face fb in b.Faces)
                {
                    if (!(fb.Surface is PlaneSurface pb)) continue;
                    GeoVector na = pa.Normal.Normalized, nb = pb.Normal.Normalized;
                    if (na * nb > -1.0 + 1e-6) continue; // the outsides must face each other
                    if (Math.Abs((pb.Location - pa.Location) * na) > tolerance) continue;
                    BoundingCube cb = fb.GetBoundingCube();
                    if (BoundingCube.Disjoint(ca, cb)) continue;
                    // the common part of the extents must be an area, not only an edge or a corner
                    double dx = Math.Min(ca.Xmax, cb.Xmax) - Math.Max(ca.Xmin, cb.Xmin), dy = Math.Min(ca.Ymax, cb.Ymax) - Math.Max(ca.Ymin, cb.Ymin), dz = Math.Min(ca.Zmax, cb.Zmax) - Math.Max(ca.Zmin, cb.Zmin);
                    if (new[] { dx, dy, dz }.Count(d => d > 3.0 * tolerance) < 2) continue;
                    yield return fa;
                    break;
                }
            }
        }
    }
}
