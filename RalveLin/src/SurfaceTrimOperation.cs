/*
 * Splits one face along its intersection with another and picks which resulting piece lies nearest
 * a point. TrySplitFace works on clones. It gets section edges from BRepSectionPaveBuilder, joins
 * their parameter curves on the target into section curves, and cuts the target's parameter area
 * by each curve in turn. BuildFaces then turns the surviving regions into faces oriented and
 * attributed like the target. OperationPrecision sizes the single tolerance used throughout, and
 * FindPiece maps a 3D point back to one of the returned pieces.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    /// <summary>
    /// Local surface topology operations. The intersection path uses the
    /// BRep section builder.
    /// </summary>
    public static class SurfaceTrimOperation
    {
        public static bool TrySplitFace(Face target, Face cutter, out Face[] pieces)
        {
            // Discards the failure reason of the full overload.
            return TrySplitFace(target, cutter, out pieces, out _);
        }

        public static bool TrySplitFace(Face target, Face cutter, out Face[] pieces, out string reason)
        {
            pieces = Array.Empty<Face>();
            reason = null;
            // Both faces need a surface, and a face cannot cut itself.
            if (target?.Surface == null || cutter?.Surface == null || ReferenceEquals(target, cutter))
            {
                reason = "invalid target or cutter";
                return false;
            }

            try
            {
                // Only clones reach the section builder; afterwards the original target serves
                // only as the orientation and attribute source in BuildFaces.
                Face targetClone = target.Clone() as Face;
                Face cutterClone = cutter.Clone() as Face;
                if (targetClone == null || cutterClone == null) { reason = "could not clone target or cutter"; return false; }
                // One tolerance drives the section build, the curve joining and the area
                // filtering.
                double precision = OperationPrecision(targetClone, cutterClone);

                if (!BRepSectionPaveBuilder.TryCreateSectionEdges(targetClone, cutterClone, precision, null, out var candidates, out string sectionReason) ||
                    candidates == null || candidates.Count == 0)
                {
                    reason = "surface intersection failed: " + (sectionReason ?? "no bounded section curve");
                    return false;
                }

                // Section edges without a parameter curve on the target are skipped and do not
                // count as splits. An edge continuing the previous one (the halves of a closed
                // section) makes one section curve with it.
                List<List<ICurve2D>> sections = new List<List<ICurve2D>>();
                foreach (var candidate in candidates)
                {
                    var uv = candidate?.Edge?.Curve2D(targetClone);
                    if (uv == null) continue;
                    // The | operator gives the gap between the last curve's end and this one's
                    // start, and a gap within precision joins them. Only neighbouring candidates
                    // are compared, so a continuation that arrives out of order starts a new
                    // section.
                    if (sections.Count > 0 && (sections[sections.Count - 1].Last().EndPoint | uv.StartPoint) <= precision) sections[sections.Count - 1].Add(uv.Clone());
                    else sections.Add(new List<ICurve2D> { uv.Clone() });
                }
                // Regions start as the whole target area, and each section is applied to every
                // region produced so far.
                List<SimpleShape> regions = new List<SimpleShape> { targetClone.Area };
                int splits = 0;
                foreach (var section in sections)
                {
                    Border border = new Border(section.ToArray());
                    List<SimpleShape> nextRegions = new List<SimpleShape>();
                    foreach (var region in regions)
                    {
                        CompoundShape split = region.Split(border);
                        // A region the border does not split (null or empty result) is carried
                        // over unchanged.
                        if (split?.SimpleShapes == null || split.SimpleShapes.Length == 0) nextRegions.Add(region);
                        else nextRegions.AddRange(split.SimpleShapes);
                    }
                    regions = nextRegions;
                    // This counts sections applied, not regions actually divided, so it is zero
                    // only when no candidate had a target parameter curve.
                    splits++;
                }
                if (splits == 0)
                {
                    reason = "intersection curves have no target-face parameter curves";
                    return false;
                }

                List<Face> separated = BuildFaces(target, targetClone, regions, precision);
                // Fewer than two faces after filtering and removing duplicates means the cut did
                // not separate the target.
                if (separated.Count < 2)
                {
                    reason = "intersection does not divide the bounded target into two regions";
                    return false;
                }
                pieces = separated.ToArray();
                return true;
            }
            catch (Exception ex)
            {
                pieces = Array.Empty<Face>();
                // The reason carries the exception type's name ahead of its message.
                reason = ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Builds faces on copies of the split face's surface from the regions, dropping regions
        /// that are null, empty or tiny and pieces that duplicate an earlier one.
        /// </summary>
        private static List<Face> BuildFaces(Face source, Face splitFace, IEnumerable<SimpleShape> regions, double precision)
        {
            List<Face> result = new List<Face>();
            // For example, precision 1e-8 gives an area tolerance of 1e-15.
            double areaTolerance = precision * precision * 10.0;
            // Going largest first leaves the result ordered by size and keeps the larger of
            // near-equal duplicates.
            foreach (SimpleShape region in regions.OrderByDescending(item => Math.Abs(item.Area)))
            {
                if (region == null || region.Empty || Math.Abs(region.Area) <= areaTolerance)
                {
                    continue;
                }
                Face piece;
                try
                {
                    piece = Face.MakeFace(splitFace.Surface.Clone(), region.Clone());
                    if (piece == null) continue;
                    // MakeFace may orient the piece differently, so it is flipped to match the
                    // source's orientation.
                    if (piece.OrientedOutward != source.OrientedOutward) piece.ReverseOrientation();
                    piece.CopyAttributes(source);
                }
                catch { continue; }

                // A piece is a duplicate when a kept face contains its inner point and their areas
                // differ by no more than the tolerance.
                GeoPoint center = piece.Surface.PointAt(piece.Area.Outline.SomeInnerPoint);
                bool duplicate = result.Any(existing =>
                {
                    GeoPoint2D p = existing.Surface.PositionOf(center);
                    return existing.Contains(ref p, true) &&
                        Math.Abs(Math.Abs(existing.Area.Area) - Math.Abs(piece.Area.Area)) <= areaTolerance;
                });
                if (!duplicate) result.Add(piece);
            }
            return result;
        }

        private static double OperationPrecision(Face first, Face second)
        {
            double scale = 1.0;
            try { scale = Math.Max(first.GetExtent(0).DiagonalLength, second.GetExtent(0).DiagonalLength); }
            catch { }
            if (!double.IsFinite(scale) || scale <= Precision.eps) scale = 1.0;
            // Failed, non-finite or near-zero extents fall back to unit scale. For example,
            // diagonals 50 and 200 give 2e-6 unless 100·eps is larger.
            return Math.Max(Precision.eps * 100.0, scale * 1e-8);
        }

        /// <summary>
        /// Returns the index of the best-matching piece, or -1 when there are no pieces or every
        /// piece is null, has no surface or throws.
        /// </summary>
        public static int FindPiece(Face[] pieces, GeoPoint point)
        {
            if (pieces == null || pieces.Length == 0) return -1;
            int best = -1;
            double bestDistance = double.MaxValue;
            bool bestInside = false;
            for (int i = 0; i < pieces.Length; i++)
            {
                Face face = pieces[i];
                if (face?.Surface == null) continue;
                try
                {
                    // The point is projected onto each piece's surface, and the distance to that
                    // foot point is what is compared.
                    GeoPoint2D p2 = face.Surface.PositionOf(point);
                    GeoPoint surfacePoint = face.Surface.PointAt(p2);
                    bool inside = face.Contains(ref p2, true);
                    double candidate = surfacePoint | point;
                    // A projection inside the piece shrinks its distance a millionfold so
                    // containing pieces nearly always win over ones whose surface only passes
                    // close by; at the same distance (a point on the common surface) the containing piece wins.
                    if (inside) candidate *= 1e-6;
                    // For example, a containing piece at distance 0.5 scores 5e-7 and so beats a
                    // non-containing piece at 0.001.
                    if (candidate < bestDistance || (candidate == bestDistance && inside && !bestInside))
                    {
                        bestDistance = candidate;
                        best = i;
                        bestInside = inside;
                    }
                }
                catch { }
            }
            return best;
        }
    }
}
