/*
 * Handles the face-level work around overlapping faces in a boolean shell operation: it decides
 * when overlapping face pairs contribute whole-face remainders, drops sliver-sized fragments, and
 * detects and removes duplicate or contained faces that share one surface. Most checks combine the
 * same cheap filters in order: surface type, absolute parameter-space area, 3D bounding cube and
 * SameGeometry, then mutual vertex containment. They read the shared per-operation dictionaries
 * faceToIntersectionEdges, faceToOverlappingFaces and overlappingFaces, plus shell1, shell2,
 * precision and operation, so they must run after those are filled. Geometry exceptions are caught
 * almost everywhere and turn into "no", zero or skip. Other helpers format trace text, rank faces
 * by their volume share, and test whether a result face's edges point back to it.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using Wintellect.PowerCollections;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin {
    #region BRepOperation
    /// <summary>
    /// A Boundary representation operation for two shells. The used operations (intersection, union and difference)
    /// save all input as well as intermediate and result data within this object. Therefore, it might be better to
    /// not generate a new object for each operation, but build different shells on an existing BRepOperation.
    /// </summary>
    public partial class BRepOperation : OctTree<BRepItem> {
        /// <summary>
        /// Adds the parts of face1 not covered by face2, and of face2 not covered by face1, to
        /// differenceFaces. It returns early, adding nothing, when the section split is expected to
        /// supply the material. Otherwise it computes both differences, strips slivers and adds
        /// what is left. The parameter maps go with each direction: face2ToFace1 when subtracting
        /// face2 from face1, face1ToFace2 for the reverse. An exception before the AddMany calls
        /// adds nothing for this pair.
        /// </summary>
        private void AddUnionOverlapDifferenceFaces(Set<Face> differenceFaces, Face face1, Face face2,
            IEnumerable<Face> commonFaces, ModOp2D face2ToFace1, ModOp2D face1ToFace2, bool secondIsOpposite) {
            // For same-side or preserve-opposite coaxial cylinders, body2-body1
            // is not a section-split operation: it just removes body1 material
            // from body2. Keep the original cylindrical faces on both sides and
            // avoid the generic overlap remainder path, which can introduce
            // extra cylindrical surfaces and coincident shell-boundary edges.
            bool coaxialCylinderUnion = !secondIsOpposite &&
                face1.Surface is CylindricalSurface && face2.Surface is CylindricalSurface;
            // Either face counts only when its set of intersection edges is present and non-empty.
            // An empty set is treated the same as a missing entry.
            bool facesHaveIntersectionEdges =
                faceToIntersectionEdges.TryGetValue(face1, out Set<Edge> edgesInFace1) &&
                edgesInFace1.Count > 0;
            bool partnerHasIntersectionEdges =
                faceToIntersectionEdges.TryGetValue(face2, out Set<Edge> edgesInFace2) &&
                edgesInFace2.Count > 0;

            // Opposite-oriented pairs of plane, cylinder, torus or sphere surfaces, where at least
            // one face is crossed by intersection edges, leave the pair entirely to the section
            // split. Opposite pairs of other surface types, or pairs with no intersection edges,
            // fall through to the generic difference below.
            if (secondIsOpposite &&
                ((face1.Surface is PlaneSurface && face2.Surface is PlaneSurface) ||
                 (face1.Surface is CylindricalSurface && face2.Surface is CylindricalSurface) ||
                 (face1.Surface is ToroidalSurface && face2.Surface is ToroidalSurface) ||
                 (face1.Surface is SphericalSurface && face2.Surface is SphericalSurface)) &&
                (facesHaveIntersectionEdges || partnerHasIntersectionEdges)) {
                // The contained wall material is represented by the intersection
                // edges themselves. Planar/coaxial/same-center boolean section
                // cuts are partitioned in SurfaceParametersWithCuts; adding the
                // generic unclipped remainders here wraps/extends remainder
                // fragments beyond the intended wall and leaves fake OpenEdges.
                IxviToTraceUnion("opposite planar union defer remainders to section split " +
                    IxviToFaceBrief(face1) + " + " + IxviToFaceBrief(face2));
                return;
            }

            // Because && binds tighter than ||, this accepts three cases for the non-opposite
            // cylinder pair. Either both faces have intersection edges, or one face has them and
            // the other face is fully covered by its own overlap partners.
            if (coaxialCylinderUnion &&
                (facesHaveIntersectionEdges && partnerHasIntersectionEdges ||
                 facesHaveIntersectionEdges && IxviToCylinderCoveredBySameDomainPartners(face2) ||
                 partnerHasIntersectionEdges && IxviToCylinderCoveredBySameDomainPartners(face1))) {
                // Non-opposite coaxial cylinders are the same-domain representation
                // case: the properly clipped split shells/remainders supply the
                // body material. Do not also union the whole old cylinder area,
                // and do not run the expensive cylinder-minus-cylinder remainder
                // path which can fail after the split pass has already clipped
                // all material visible inside/outside the other cylinder.
                IxviToTraceUnion("same-domain cylinder union defer remainders to section split " +
                    IxviToFaceBrief(face1) + " + " + IxviToFaceBrief(face2));
                return;
            }

            // The whole remainder computation is guarded, because Difference and area evaluation
            // can throw on hard geometry.
            try {
                double commonArea = IxviToFacesArea(commonFaces);
                // When the common area covers a face within tolerance, that face has no remainder,
                // so its Difference call is replaced by an empty list.
                bool skipDifference12 = IxviToCommonCoversFace(commonArea, face1);
                bool skipDifference21 = IxviToCommonCoversFace(commonArea, face2);
                // The stopwatch exists only for union runs with tracing enabled. Otherwise the
                // timings t1 and t2 stay 0 in the trace line.
                Stopwatch sw = null;
                if (operation == Operation.union && IxviToTraceUnionEnabled) {
                    sw = Stopwatch.StartNew();
                }

                List<Face> diff12 = skipDifference12 ?
                    new List<Face>() :
                    Difference(face1, face2, face2ToFace1, secondIsOpposite);
                long t1 = sw == null ? 0 : sw.ElapsedMilliseconds;
                List<Face> diff21 = skipDifference21 ?
                    new List<Face>() :
                    Difference(face2, face1, face1ToFace2, secondIsOpposite);
                long t2 = sw == null ? 0 : sw.ElapsedMilliseconds;
                // Both lists are filtered against the larger extent of the two input faces, so one
                // threshold applies to every fragment of the pair.
                IxviToRemoveSliverFaces(diff12, face1, face2);
                IxviToRemoveSliverFaces(diff21, face1, face2);
                IxviToTraceUnion("union overlap difference " + IxviToFaceBrief(face1) + " - " +
                    IxviToFaceBrief(face2) + $" skip={skipDifference12} => {IxviToFaceSetInfo(diff12)}; " +
                    IxviToFaceBrief(face2) + " - " + IxviToFaceBrief(face1) +
                    $" skip={skipDifference21} => {IxviToFaceSetInfo(diff21)} " +
                    $"commonArea={commonArea:G9} diff12Ms={t1} diff21Ms={t2 - t1} totalMs={t2}");

                differenceFaces.AddMany(diff12);
                differenceFaces.AddMany(diff21);
            } catch {
                // The old whole-face remainder is an optimization/geometry
                // plug, not a required source face. If this difference fails,
                // the split pass still adds the material outside the overlap.
            }
        }

        /// <summary>
        /// Returns true only when the source cylinder's parameter area is used up entirely by
        /// subtracting its overlap partners' areas, each shifted by whole u periods. A false answer
        /// means not covered, not applicable, too costly to check, or a geometry failure.
        /// </summary>
        private bool IxviToCylinderCoveredBySameDomainPartners(Face source) {
            if (!(source?.Surface is CylindricalSurface) ||
                !faceToOverlappingFaces.TryGetValue(source, out Set<Face> partners)) {
                return false;
            }

            try {
                // remainingSource holds the still-uncovered parts of the source, and it shrinks
                // with each subtraction. It starts as a clone, so the face's own Area is not
                // changed.
                List<SimpleShape> remainingSource =
                    new List<SimpleShape>() {source.Area.Clone()};
                BoundingRect sourceExtent = source.Area.GetExtent();
                double period = source.Surface.UPeriod;
                foreach (Face partner in partners) {
                    // Partners must be cylindrical and must have a stored 2D map under the
                    // (source, partner) key. Others are skipped without ending the search.
                    if (!(partner.Surface is CylindricalSurface) ||
                        !overlappingFaces.TryGetValue(new DoubleFaceKey(source, partner), out ModOp2D partnerToSourceOp)) {
                        continue;
                    }
                    ModOp2D sourceToPartnerOp;
                    // The stored map is used as is when the source belongs to shell2, and inverted
                    // when it belongs to shell1. A face that IxviToFaceIsPartOfShell places in
                    // neither shell ends the test with false.
                    if (IxviToFaceIsPartOfShell(source, shell1)) {
                        sourceToPartnerOp = partnerToSourceOp.GetInverse();
                    } else if (IxviToFaceIsPartOfShell(source, shell2)) {
                        sourceToPartnerOp = partnerToSourceOp;
                    } else {
                        return false;
                    }

                    SimpleShape partnerArea = partner.Area.GetModified(sourceToPartnerOp);
                    BoundingRect partnerExtent = partnerArea.GetExtent();
                    // kMin..kMax are the whole-period shifts that make the shifted partner's u
                    // range overlap the source's u range. For example, with a source u in [0,
                    // 6.28], a partner u in [3, 9] and a period of 6.283: kMin = ceil(-9/6.283) =
                    // -1 and kMax = floor(3.28/6.283) = 0, so shifts -1 and 0 are tried.
                    int kMin = (int)Math.Ceiling((sourceExtent.Left - partnerExtent.Right) / period);
                    int kMax = (int)Math.Floor((sourceExtent.Right - partnerExtent.Left) / period);
                    // Same-side/same-surface cylinders should normally differ
                    // by at most one seam period after the exact topology fit.
                    // Do not iterate a huge period range for downstream CAD
                    // cylinders; that turns an optional cut optimization into a
                    // multi-minute hang. Small ranges are still checked in full.
                    if (kMax - kMin > 3) {
                        return false;
                    }
                    // Each shifted copy is subtracted from every remaining piece. A null result
                    // from Subtract stops the test with false, and coverage is reported as soon as
                    // no piece is left.
                    for (int k = kMin; k <= kMax; ++k) {
                        SimpleShape translated = partnerArea.GetModified(ModOp2D.Translate(k * period, 0));
                        List<SimpleShape> nextRemaining = new List<SimpleShape>();
                        foreach (SimpleShape part in remainingSource) {
                            CompoundShape diff = SimpleShape.Subtract(part, translated, precision);
                            if (diff == null) {
                                return false;
                            }
                            nextRemaining.AddRange(diff.SimpleShapes);
                        }
                        remainingSource = nextRemaining;
                        if (remainingSource.Count == 0) {
                            return true;
                        }
                    }
                }
            } catch {
                return false;
            }
            return false;
        }

        /// <summary>
        /// Decides whether the summed common area covers this face's full area. Null faces, common
        /// areas at or below Precision.eps, faces whose area throws and faces with near-zero area
        /// all give false.
        /// </summary>
        private bool IxviToCommonCoversFace(double commonArea, Face face) {
            if (face == null || commonArea <= Precision.eps) {
                return false;
            }
            double area = 0;
            try { area = Math.Abs(face.Area.Area); } catch { return false; }
            if (area <= Precision.eps) {
                return false;
            }
            // The tolerance is the larger of a relative term and a precision-scaled term. For
            // example, area 100 and precision 1e-6 give max(1e-4, 1e-6·10·8 = 8e-5) = 1e-4, so a
            // common area of at least 99.9999 counts as covering.
            double tolerance = Math.Max(area * 1e-6, precision * Math.Sqrt(Math.Max(area, 1.0)) * 8.0);
            return commonArea >= area - tolerance;
        }

        /// <summary>
        /// Builds a short trace label of the surface type name and the hash code. The hash only
        /// tells faces apart within one trace and is not a guaranteed unique id.
        /// </summary>
        private static string IxviToFaceBrief(Face face) {
            if (face == null) {
                return "face=null";
            }
            string surface = face.Surface == null ? "surface=null" : face.Surface.GetType().Name;
            return $"{surface}#{face.GetHashCode()}";
        }

        /// <summary>
        /// Treats a common region as a sliver when its total area is no larger than a length-scaled
        /// threshold. An empty or null collection sums to 0 and so counts as a sliver.
        /// </summary>
        private bool IxviToIsSliverCommon(IEnumerable<Face> commonFaces, Face face1, Face face2) {
            double commonArea = IxviToFacesArea(commonFaces);
            if (commonArea <= Precision.eps) {
                return true;
            }
            double ext = Math.Max(IxviToFaceExtentSize(face1), IxviToFaceExtentSize(face2));
            // Threshold example: precision 1e-6 and a larger extent of 50 give max(1e-6·50·4 =
            // 2e-4, 1.6e-11) = 2e-4. The squared term only matters when precision is very large.
            double difference = Math.Max(precision * Math.Max(ext, 1.0) * 4.0,
                precision * precision * 16.0);
            return commonArea <= difference;
        }

        /// <summary>
        /// Removes, in place, fragments whose absolute area is at or below the same threshold that
        /// IxviToIsSliverCommon uses, computed from the two reference faces.
        /// </summary>
        private void IxviToRemoveSliverFaces(List<Face> faces, Face reference1, Face reference2) {
            if (faces == null || faces.Count == 0) {
                return;
            }
            double ext = Math.Max(IxviToFaceExtentSize(reference1), IxviToFaceExtentSize(reference2));
            double threshold = Math.Max(precision * Math.Max(ext, 1.0) * 4.0,
                precision * precision * 16.0);
            // Walking backwards keeps RemoveAt from shifting the entries that have not been
            // checked yet.
            for (int i = faces.Count - 1; i >= 0; --i) {
                double area = 0;
                // A fragment whose area cannot be computed is given area 0 and is therefore
                // removed.
                try { area = Math.Abs(faces[i].Area.Area); } catch { area = 0; }
                if (area <= threshold) {
                    // Edges are disconnected before the face leaves the list, so neighbouring
                    // faces are not left pointing at a dropped fragment. A failure here is ignored
                    // and the face is still removed.
                    try { faces[i].DisconnectAllEdges(); } catch { }
                    faces.RemoveAt(i);
                }
            }
        }

        /// <summary>
        /// Sums absolute parameter-space areas. Faces whose area throws add nothing, and a null or
        /// empty collection gives 0.
        /// </summary>
        private static double IxviToFacesArea(IEnumerable<Face> faces) {
            double result = 0;
            if (faces == null) {
                return result;
            }
            foreach (Face face in faces) {
                try { result += Math.Abs(face.Area.Area); } catch { }
            }
            return result;
        }

        /// <summary>
        /// Returns the largest absolute area among the faces, or 0 for a null or empty collection
        /// or when every area throws.
        /// </summary>
        private static double IxviToMaxFaceArea(IEnumerable<Face> faces) {
            double result = 0;
            if (faces == null) {
                return result;
            }
            foreach (Face face in faces) {
                try {
                    double area = Math.Abs(face.Area.Area);
                    if (area > result) {
                        result = area;
                    }
                } catch { }
            }
            return result;
        }

        /// <summary>
        /// Returns true at the first pair of faces in the array that are duplicates: same surface
        /// type, nearly equal area, nearly equal 3D extent, the same geometry, and each containing
        /// the other's vertices. It compares every pair i&lt;j, so the cost grows with the square
        /// of the face count.
        /// </summary>
        private static bool IxviToHasDuplicateCoplanarFaces(Face[] faces, double precision) {
            if (faces == null || faces.Length < 2) {
                return false;
            }
            // high is the geometric tolerance passed to SameGeometry. Its square serves as the
            // absolute slack for area comparisons.
            double high = Math.Max(precision * 10.0, Precision.eps * 1e3);
            for (int i = 0; i < faces.Length; ++i) {
                Face first = faces[i];
                if (first == null || first.Surface == null) {
                    continue;
                }
                double firstArea = 0;
                try { firstArea = Math.Abs(first.Area.Area); } catch { continue; }
                if (firstArea <= Precision.eps) {
                    continue;
                }
                BoundingCube firstExtent;
                try { firstExtent = first.GetExtent(0); } catch { continue; }
                // The bounding-cube tolerance grows with the first face's size, at 1e-8 of the
                // extent size, but never drops below high.
                double firstTolerance = Math.Max(high, firstExtent.Size * 1e-8);
                for (int j = i + 1; j < faces.Length; ++j) {
                    Face second = faces[j];
                    if (second == null || second.Surface == null) {
                        continue;
                    }
                    if (first.Surface.GetType() != second.Surface.GetType()) {
                        continue;
                    }
                    double secondArea = 0;
                    try { secondArea = Math.Abs(second.Area.Area); } catch { continue; }
                    if (secondArea <= Precision.eps) {
                        continue;
                    }
                    // Areas must agree to a relative 1e-7 plus high². For example, with areas near
                    // 10 and high = 1e-5, the allowed difference is about 1e-6 + 1e-10.
                    if (Math.Abs(firstArea - secondArea) > Math.Max(firstArea, secondArea) * 1e-7 + high * high) {
                        continue;
                    }
                    BoundingCube secondExtent;
                    try { secondExtent = second.GetExtent(0); } catch { continue; }
                    if (!IxviToBoundingCubesAlmostSame(firstExtent, secondExtent, firstTolerance)) {
                        continue;
                    }
                    // SameGeometry also yields a parameter map, which is not needed here. Only the
                    // yes/no answer is used, and an exception counts as no.
                    bool sameSurface = false;
                    try {
                        ModOp2D dummy;
                        sameSurface = first.Surface.SameGeometry(first.Area.GetExtent(), second.Surface,
                            second.Area.GetExtent(), high, out dummy);
                    } catch {
                        sameSurface = false;
                    }
                    if (!sameSurface) {
                        continue;
                    }
                    // Mutual containment is important: two opposite normals on
                    // the same coplanar patch can have identical extents but are
                    // a real cavity floor/ceiling, not duplicates.
                    if (IxviToFaceContainsVertices(first, second) &&
                        IxviToFaceContainsVertices(second, first)) {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Same test as IxviToHasDuplicateCoplanarFaces, but between one candidate and a
        /// collection. The tolerance comes from the candidate's extent.
        /// </summary>
        private static bool IxviToFaceDuplicatesAny(IEnumerable<Face> faces, Face candidate, double precision) {
            // Null inputs, a candidate without a surface, a candidate whose area or extent throws,
            // and a candidate with near-zero area all give false before any comparison.
            if (faces == null || candidate == null || candidate.Surface == null) {
                return false;
            }
            double candidateArea = 0;
            try { candidateArea = Math.Abs(candidate.Area.Area); } catch { return false; }
            if (candidateArea <= Precision.eps) {
                return false;
            }
            BoundingCube candidateExtent;
            try { candidateExtent = candidate.GetExtent(0); } catch { return false; }
            double high = Math.Max(precision * 10.0, Precision.eps * 1e3);
            double tolerance = Math.Max(high, candidateExtent.Size * 1e-8);
            foreach (Face other in faces) {
                if (other == null || other.Surface == null || other.Surface.GetType() != candidate.Surface.GetType()) {
                    continue;
                }
                double otherArea = 0;
                try { otherArea = Math.Abs(other.Area.Area); } catch { continue; }
                if (otherArea <= Precision.eps) {
                    continue;
                }
                // This uses the same area rule as the pairwise test: relative 1e-7 plus high²
                // absolute slack.
                if (Math.Abs(otherArea - candidateArea) > Math.Max(otherArea, candidateArea) * 1e-7 + high * high) {
                    continue;
                }
                BoundingCube otherExtent;
                try { otherExtent = other.GetExtent(0); } catch { continue; }
                if (!IxviToBoundingCubesAlmostSame(otherExtent, candidateExtent, tolerance)) {
                    continue;
                }
                bool sameSurface = false;
                try {
                    ModOp2D dummy;
                    sameSurface = other.Surface.SameGeometry(other.Area.GetExtent(), candidate.Surface,
                        candidate.Area.GetExtent(), high, out dummy);
                } catch {
                    sameSurface = false;
                }
                // See IxviToHasDuplicateCoplanarFaces: preserve opposite-normal
                // cavity floors/ceilings when the coplanar patch overlays exactly.
                if (sameSurface && IxviToFaceContainsVertices(other, candidate) &&
                    IxviToFaceContainsVertices(candidate, other)) {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Finds every duplicate pair of faces in the shell and asks
        /// IxviToTryBuildDuplicateCoplanarShell for a replacement shell. cleaned is set only on
        /// success, and null shells, shells whose Faces throws and shells with fewer than two faces
        /// give false.
        /// </summary>
        private static bool IxviToTryRemoveDuplicateCoplanarFaces(Shell shell, double precision,
            out Shell cleaned) {
            cleaned = null;
            if (shell == null) {
                return false;
            }
            Face[] faces;
            try { faces = shell.Faces; } catch { return false; }
            if (faces == null || faces.Length < 2) {
                return false;
            }
            // Each entry records the two face indices (i<j) and the shared area reported by
            // IxviToAreDuplicateCoplanarFaces.
            List<Tuple<int, int, double>> duplicatePairs = new List<Tuple<int, int, double>>();
            double high = Math.Max(precision * 10.0, Precision.eps * 1e3);
            for (int i = 0; i < faces.Length; ++i) {
                for (int j = i + 1; j < faces.Length; ++j) {
                    double area;
                    if (!IxviToAreDuplicateCoplanarFaces(faces[i], faces[j], high, out area)) {
                        continue;
                    }
                    duplicatePairs.Add(Tuple.Create(i, j, area));
                }
            }
            if (duplicatePairs.Count == 0) {
                return false;
            }
            // The builder is tried first with its flag set and then with it cleared. The first
            // success is returned.
            if (IxviToTryBuildDuplicateCoplanarShell(faces, duplicatePairs, true, out cleaned)) {
                return true;
            }
            if (IxviToTryBuildDuplicateCoplanarShell(faces, duplicatePairs, false, out cleaned)) {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Drops each face whose vertices all lie inside a strictly larger face of the same surface
        /// type and geometry. The result is accepted only if the remaining faces rebuild a closed
        /// shell with no open edges.
        /// </summary>
        private static bool IxviToTryRemoveContainedCoplanarFaces(Shell shell, double precision,
            out Shell cleaned) {
            cleaned = null;
            if (shell == null) {
                return false;
            }
            Face[] faces;
            try { faces = shell.Faces; } catch { return false; }
            if (faces == null || faces.Length < 2) {
                return false;
            }
            double high = Math.Max(precision * 10.0, Precision.eps * 1e3);
            // remove[i] marks faces to drop. removed counts them, and each face is counted at most
            // once because of the break below.
            bool[] remove = new bool[faces.Length];
            int removed = 0;
            for (int i = 0; i < faces.Length; ++i) {
                Face first = faces[i];
                if (first == null || first.Surface == null) {
                    continue;
                }
                double firstArea = 0;
                try { firstArea = Math.Abs(first.Area.Area); } catch { continue; }
                if (firstArea <= Precision.eps) {
                    continue;
                }
                // All other faces j are checked as possible containers, not only later ones, so
                // containment in either direction is found.
                for (int j = 0; j < faces.Length; ++j) {
                    if (i == j) {
                        continue;
                    }
                    Face second = faces[j];
                    if (second == null || second.Surface == null || second.Surface.GetType() != first.Surface.GetType()) {
                        continue;
                    }
                    double secondArea = 0;
                    try { secondArea = Math.Abs(second.Area.Area); } catch { continue; }
                    // The container must be strictly larger, by more than a factor of 1.0000001
                    // plus high². Two equal faces that contain each other therefore do not remove
                    // each other.
                    if (secondArea <= firstArea * 1.0000001 + high * high) {
                        continue;
                    }
                    bool sameSurface = false;
                    try {
                        ModOp2D dummy;
                        sameSurface = second.Surface.SameGeometry(second.Area.GetExtent(), first.Surface,
                            first.Area.GetExtent(), high, out dummy);
                    } catch {
                        sameSurface = false;
                    }
                    if (sameSurface && IxviToFaceContainsVertices(second, first)) {
                        remove[i] = true;
                        ++removed;
                        break;
                    }
                }
            }
            // Nothing is done if no face was marked, or if fewer than four faces would remain.
            if (removed == 0 || faces.Length - removed < 4) {
                return false;
            }
            List<Face> result = new List<Face>();
            for (int i = 0; i < faces.Length; ++i) {
                if (remove[i]) {
                    continue;
                }
                // The new shell is built from Clone results of the kept faces. If any clone is not
                // a Face, the whole attempt gives false.
                Face clone = faces[i].Clone() as Face;
                if (clone == null) {
                    return false;
                }
                result.Add(clone);
            }
            try {
                // Order matters: the faces are sewn, open edges are joined, vertices are
                // recalculated and orientation is checked before the open-edge count is read.
                // Failures in the last two steps are ignored.
                Shell candidate = Shell.MakeShell(result.ToArray(), true);
                candidate.TryConnectOpenEdges();
                try { candidate.RecalcVertices(); } catch { }
                try { candidate.AssertOutwardOrientation(); } catch { }
                // open starts at int.MaxValue, so a shell whose OpenEdges throws is rejected.
                int open = int.MaxValue;
                try { open = candidate.OpenEdges.Length; } catch { }
                if (open == 0 && candidate.IsClosed) {
                    cleaned = candidate;
                    return true;
                }
            } catch (Exception) {
            }
            return false;
        }

        /// <summary>
        /// Pairwise duplicate test used by the shell cleaner. It applies the same filter chain as
        /// IxviToHasDuplicateCoplanarFaces, with the caller's tolerance in place of the locally
        /// computed high. On success, area is set to the first face's absolute area; otherwise it
        /// stays 0.
        /// </summary>
        private static bool IxviToAreDuplicateCoplanarFaces(Face first, Face second, double tolerance, out double area) {
            area = 0;
            if (first == null || second == null || first.Surface == null || second.Surface == null ||
                first.Area == null || second.Area == null) {
                return false;
            }
            if (first.Surface.GetType() != second.Surface.GetType()) {
                return false;
            }
            double firstArea;
            double secondArea;
            try {
                firstArea = Math.Abs(first.Area.Area);
                secondArea = Math.Abs(second.Area.Area);
            } catch {
                return false;
            }
            if (firstArea <= Precision.eps || secondArea <= Precision.eps) {
                return false;
            }
            if (Math.Abs(firstArea - secondArea) > Math.Max(firstArea, secondArea) * 1e-7 +
                tolerance * tolerance) {
                return false;
            }
            BoundingCube firstExtent;
            BoundingCube secondExtent;
            try {
                firstExtent = first.GetExtent(0);
                secondExtent = second.GetExtent(0);
            } catch {
                return false;
            }
            // The extent tolerance is scaled only from the first face's bounding cube, so swapping
            // the arguments can change the result when the two faces differ in size.
            double boundsTolerance = Math.Max(tolerance, firstExtent.Size * 1e-8);
            if (!IxviToBoundingCubesAlmostSame(firstExtent, secondExtent, boundsTolerance)) {
                return false;
            }
            bool sameSurface = false;
            try {
                ModOp2D dummy;
                sameSurface = first.Surface.SameGeometry(first.Area.GetExtent(), second.Surface,
                    second.Area.GetExtent(), tolerance, out dummy);
            } catch {
                sameSurface = false;
            }
            if (!sameSurface) {
                return false;
            }
            // Both directions must hold. Each face has to contain every vertex of the other.
            if (!IxviToFaceContainsVertices(first, second) || !IxviToFaceContainsVertices(second, first)) {
                return false;
            }
            area = firstArea;
            return true;
        }

        /// <summary>
        /// Compares all six bounds of the two cubes separately against one absolute tolerance. It
        /// does not compare volume or center.
        /// </summary>
        private static bool IxviToBoundingCubesAlmostSame(BoundingCube first, BoundingCube second,
            double tolerance) {
            return Math.Abs(first.Xmin - second.Xmin) <= tolerance &&
                Math.Abs(first.Xmax - second.Xmax) <= tolerance &&
                Math.Abs(first.Ymin - second.Ymin) <= tolerance &&
                Math.Abs(first.Ymax - second.Ymax) <= tolerance &&
                Math.Abs(first.Zmin - second.Zmin) <= tolerance &&
                Math.Abs(first.Zmax - second.Zmax) <= tolerance;
        }

        /// <summary>
        /// Checks that every vertex of sample, projected into container's parameter space, lies
        /// inside container. An empty vertex list, a null vertex, or any exception in projection or
        /// containment gives false.
        /// </summary>
        private static bool IxviToFaceContainsVertices(Face container, Face sample) {
            if (container == null || sample == null || container.Surface == null) {
                return false;
            }
            Vertex[] vertices;
            try { vertices = sample.Vertices; } catch { return false; }
            if (vertices == null || vertices.Length == 0) {
                return false;
            }
            for (int i = 0; i < vertices.Length; ++i) {
                Vertex vertex = vertices[i];
                if (vertex == null) {
                    return false;
                }
                GeoPoint2D pos;
                try {
                    pos = container.Surface.PositionOf(vertex.Position);
                } catch {
                    return false;
                }
                try {
                    // The second argument is passed as true. Its effect on points on the boundary
                    // is decided inside Face.Contains.
                    if (!container.Contains(ref pos, true)) {
                        return false;
                    }
                } catch {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Estimates the face's share of an enclosed volume from its triangulation. The triangle
        /// terms come from the origin-based determinant formula, and a correction term measures how
        /// far the surface bulges off each triangle's plane. Any exception other than
        /// PlaneException makes the whole result 0.
        /// </summary>
        private static double IxviToFaceVolumeContribution(Face face, double precision) {
            if (face == null) {
                return 0;
            }
            double exactPart = 0;
            double planarPart = 0;
            try {
                face.GetTriangulation(precision, out GeoPoint[] verts, out GeoPoint2D[] uvs, out int[] triangles, out BoundingCube _);
                if (verts == null || uvs == null || triangles == null) {
                    return 0;
                }
                for (int tri = 0; tri < triangles.Length; tri += 3) {
                    // This is the determinant of the three corner positions, v0·(v1×v2). The sum
                    // is divided by 6 at the end, giving the signed volume of the tetrahedron
                    // spanned with the origin.
                    exactPart += verts[triangles[tri]].x * verts[triangles[tri + 1]].y * verts[triangles[tri + 2]].z -
                                 verts[triangles[tri]].x * verts[triangles[tri + 1]].z * verts[triangles[tri + 2]].y -
                                 verts[triangles[tri]].y * verts[triangles[tri + 1]].x * verts[triangles[tri + 2]].z +
                                 verts[triangles[tri]].y * verts[triangles[tri + 1]].z * verts[triangles[tri + 2]].x +
                                 verts[triangles[tri]].z * verts[triangles[tri + 1]].x * verts[triangles[tri + 2]].y -
                                 verts[triangles[tri]].z * verts[triangles[tri + 1]].y * verts[triangles[tri + 2]].x;
                    // A degenerate triangle makes the Plane constructor throw PlaneException. That
                    // triangle then adds only its determinant term and no correction.
                    try {
                        Plane p = new Plane(verts[triangles[tri]], verts[triangles[tri + 1]] - verts[triangles[tri]],
                            verts[triangles[tri + 2]] - verts[triangles[tri]]);
                        // dist is the distance from the triangle's plane to the surface point at a
                        // 2D point built from the triangle's three uv corners.
                        double dist = p.Distance(face.Surface.PointAt(new GeoPoint2D(new GeoPoint2D[] {uvs[triangles[tri]],
                            uvs[triangles[tri + 1]], uvs[triangles[tri + 2]]})));
                        GeoVector n = (verts[triangles[tri + 1]] - verts[triangles[tri]]) ^
                            (verts[triangles[tri + 2]] - verts[triangles[tri]]);
                        double area = n.Length / 2.0;
                        // The correction per triangle is its area (half the cross-product length),
                        // times dist, times 3/4.
                        planarPart += area * dist * 3.0 / 4.0;
                    } catch (PlaneException) { }
                }
            } catch {
                return 0;
            }
            return exactPart / 6.0 + planarPart;
        }

        /// <summary>
        /// Traces up to 12 faces, ordered by the absolute value of their volume contribution,
        /// largest first. Each row shows the face's index in the input array, its type, hash,
        /// signed and absolute volume, area and 3D extent. Null faces are skipped, but the indices
        /// of the other faces are kept.
        /// </summary>
        private static void IxviToLogDominantFaceVolumes(string prefix, Face[] faces, double precision) {
            if (faces == null) {
                return;
            }
            List<KeyValuePair<double, string>> rows = new List<KeyValuePair<double, string>>();
            for (int i = 0; i < faces.Length; ++i) {
                Face face = faces[i];
                if (face == null) {
                    continue;
                }
                double volume = IxviToFaceVolumeContribution(face, precision);
                double area = 0;
                try { area = Math.Abs(face.Area.Area); } catch { }
                string type = face.Surface == null ? "null" : face.Surface.GetType().Name;
                BoundingCube ext = BoundingCube.EmptyBoundingCube;
                // If GetExtent throws, the empty bounding cube is printed instead.
                try { ext = face.GetExtent(0); } catch { }
                string item = " face[" + i.ToString() + "] " + type + "#" + face.GetHashCode().ToString() +
                    " volume=" + volume.ToString("G17") + " absVolume=" + Math.Abs(volume).ToString("G17") +
                    " area=" + area.ToString("G17") +
                    " extent=(" + ext.Xmin.ToString("G6") + "," + ext.Ymin.ToString("G6") + "," + ext.Zmin.ToString("G6") +
                    ")-(" + ext.Xmax.ToString("G6") + "," + ext.Ymax.ToString("G6") + "," + ext.Zmax.ToString("G6") + ")";
                rows.Add(new KeyValuePair<double, string>(Math.Abs(volume), item));
            }
            // The comparison is reversed (right against left) to sort in descending order.
            rows.Sort(delegate(KeyValuePair<double, string> left, KeyValuePair<double, string> right) {
                return right.Key.CompareTo(left.Key);
            });
            int count = Math.Min(rows.Count, 12);
            for (int i = 0; i < count; ++i) {
                IxviToTraceBRepOperation(prefix + rows[i].Value);
            }
        }

        /// <summary>
        /// Gives a characteristic size for sliver thresholds. The parameter-space extent is
        /// preferred, the 3D extent is the fallback, and a null face or two failures give 1.0.
        /// </summary>
        private static double IxviToFaceExtentSize(Face face) {
            if (face == null) {
                return 1.0;
            }
            try {
                BoundingRect ext = face.Area.GetExtent();
                return ext.Size;
            } catch {
            }
            try {
                return face.GetExtent(0).Size;
            } catch {
            }
            return 1.0;
        }

        /// <summary>
        /// A face belongs to a shell when the shell is its Owner. Otherwise its UserData entry
        /// under IxviToBRepPartKey must match the shell's hash code, whether stored as an int or as
        /// text that parses to one.
        /// </summary>
        private static bool IxviToFaceIsPartOfShell(Face face, Shell shell) {
            if (face == null || shell == null) {
                return false;
            }
            if (ReferenceEquals(face.Owner, shell)) {
                return true;
            }
            try {
                object id = face.UserData.GetData(IxviToBRepPartKey);
                if (id is int) {
                    return (int)id == shell.GetHashCode();
                }
                int parsed;
                if (id != null && int.TryParse(id.ToString(), out parsed)) {
                    return parsed == shell.GetHashCode();
                }
            } catch { }
            return false;
        }

        /// <summary>
        /// True as soon as any face in the collection belongs to the shell by the rule above.
        /// </summary>
        private static bool IxviToFaceSetContainsShellPart(IEnumerable<Face> faces, Shell shell) {
            if (faces == null || shell == null) {
                return false;
            }
            foreach (Face face in faces) {
                if (IxviToFaceIsPartOfShell(face, shell)) {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Removes every UserData entry whose key starts with "BRep" from every face of the given
        /// shells. Null shells, shells with null Faces, and faces without UserData are skipped.
        /// </summary>
        private static void IxviToClearBRepUserData(IEnumerable<Shell> shells) {
            if (shells == null) {
                return;
            }
            foreach (Shell shell in shells) {
                if (shell == null || shell.Faces == null) {
                    continue;
                }
                foreach (Face face in shell.Faces) {
                    if (face == null || face.UserData == null) {
                        continue;
                    }
                    string[] keys = face.UserData.AllItems;
                    for (int i = 0; i < keys.Length; ++i) {
                        if (keys[i].StartsWith("BRep")) {
                            face.UserData.RemoveUserData(keys[i]);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// A face qualifies as a result candidate only if three checks pass in order. Its topology
        /// must be consistent, CheckConsistency must succeed, and its Edges must contain at least
        /// one entry with no null among them.
        /// </summary>
        private static bool IsResultCandidateFace(Face face) {
            if (!HasResultFaceTopology(face)) {
                return false;
            }
            try {
                if (!face.CheckConsistency()) {
                    return false;
                }
            } catch {
                return false;
            }
            bool foundEdge = false;
            foreach (Edge edge in face.Edges) {
                if (edge == null) {
                    return false;
                }
                foundEdge = true;
            }
            return foundEdge;
        }

        /// <summary>
        /// Repeats the checks of IsResultCandidateFace in the same order and names the first one
        /// that fails. It returns "unknown" when every check passes.
        /// </summary>
        private static string IxviToResultCandidateFailure(Face face) {
            if (face == null) {
                return "face=null";
            }
            if (face.Surface == null) {
                return "surface=null";
            }
            try {
                bool foundEdge = false;
                foreach (Edge edge in face.AllEdges) {
                    if (edge == null) {
                        return "edge=null";
                    }
                    // An edge is attached when the face is its PrimaryFace or its SecondaryFace.
                    // The detail text describes the edge and both of its faces.
                    if (!ReferenceEquals(edge.PrimaryFace, face) && !ReferenceEquals(edge.SecondaryFace, face)) {
                        return "edge-not-attached edge=" + IxviToDescribeBRepEdge(edge, null) +
                            " primary=" + IxviToDescribeBRepFace(edge.PrimaryFace) +
                            " secondary=" + IxviToDescribeBRepFace(edge.SecondaryFace);
                    }
                    foundEdge = true;
                }
                if (!foundEdge) {
                    return "edges=0";
                }
            } catch (Exception ex) {
                return "topology-exception=" + ex.GetType().Name;
            }
            try {
                if (!face.CheckConsistency()) {
                    return "check-consistency=false";
                }
            } catch (Exception ex) {
                return "check-consistency-exception=" + ex.GetType().Name;
            }
            try {
                bool faceEdge = false;
                foreach (Edge edge in face.Edges) {
                    if (edge == null) {
                        return "face-edge=null";
                    }
                    faceEdge = true;
                }
                if (!faceEdge) {
                    return "face-edges=0";
                }
            } catch (Exception ex) {
                return "face-edges-exception=" + ex.GetType().Name;
            }
            return "unknown";
        }

        /// <summary>
        /// Removes from the set every face that fails HasResultFaceTopology, disconnecting its
        /// edges first. It does not run CheckConsistency.
        /// </summary>
        private static void RemoveInvalidResultFaces(Set<Face> faces) {
            if (faces == null) {
                return;
            }
            // The loop runs over a clone of the set, so removing from the original set during the
            // loop does not disturb the enumeration.
            foreach (Face face in faces.Clone()) {
                if (HasResultFaceTopology(face)) {
                    continue;
                }
                try { face?.DisconnectAllEdges(); } catch { }
                faces.Remove(face);
            }
        }

        /// <summary>
        /// True only when the face has a surface and at least one edge in AllEdges, none of them
        /// null, and each of them names this face as its primary or secondary face. Any exception
        /// gives false.
        /// </summary>
        private static bool HasResultFaceTopology(Face face) {
            if (face == null || face.Surface == null) {
                return false;
            }
            try {
                bool foundEdge = false;
                foreach (Edge edge in face.AllEdges) {
                    if (edge == null) {
                        return false;
                    }
                    if (!ReferenceEquals(edge.PrimaryFace, face) && !ReferenceEquals(edge.SecondaryFace, face)) {
                        return false;
                    }
                    foundEdge = true;
                }
                return foundEdge;
            } catch {
                return false;
            }
        }
    }
    #endregion
}
