/*
 * Builds pieces of a chamfer on a planar primary face from a loop of tangent segments and the side
 * faces reached across those segments' edges. Depth throughout is the dot product of a point's
 * offset from a reference point with the normalized inward vector. One helper turns a loop with
 * exactly one unselected segment into an open path of the selected curves. Two others check the
 * side walls: one checks that they end at a given distance, and the other finds a shared wall end
 * depth whose remaining wall equals the requested distance. With that depth, the remaining helpers
 * collect the walls' far boundary curves into a closed path and rebuild each wall as a face
 * trimmed at a retained depth. The last helper finds a planar cap at full shell depth and
 * translates its outline back by that depth, aligned to a reference path.
 */
using System;
using System.Buffers;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using RalveLin;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using RalveLin.Curve2D;
using System.Security.Cryptography;

namespace RalveLin {
    public partial class BRepOperation : OctTree<BRepItem> {
        /// <summary>
        /// Succeeds only when exactly one loop segment is unselected. The selected segments are
        /// then listed in loop order starting just after it, and their curves are oriented to run
        /// from each segment's start to its end and joined into an open path whose ends match the
        /// first segment's start and the last segment's end.
        /// </summary>
        private static bool TryMakeSelectedFaceLoopOpenPathForIxviTo(
            Plane plane,
            List<IxviToGeneralTangentSegment> fullLoop,
            HashSet<Edge> selectedSet,
            bool ccw,
            out List<Edge> orderedSelectedEdges,
            out RalveLin.GeoObject.Path selectedPath) {
            orderedSelectedEdges = new List<Edge>();
            selectedPath = null;
            // Both outputs are assigned before any return, so on failure the caller gets an empty
            // list and a null path rather than unassigned values.
            if (fullLoop == null || fullLoop.Count < 3 || selectedSet == null) return false;

            int firstUnselected = -1;
            int selectedCount = 0;
            // First pass counts the selected segments and records the index of the one unselected
            // segment. A null segment, a null edge, or a second unselected segment aborts at once.
            for (int i = 0; i < fullLoop.Count; i++) {
                IxviToGeneralTangentSegment segment = fullLoop[i];
                if (segment == null || segment.Edge == null) return false;
                if (selectedSet.Contains(segment.Edge)) {
                    selectedCount++;
                    continue;
                }
                if (firstUnselected >= 0) return false;
                firstUnselected = i;
            }
            // A fully selected loop leaves firstUnselected at -1 and is rejected. The count check
            // makes sure that every other segment is selected.
            if (firstUnselected < 0 || selectedCount != fullLoop.Count - 1) return false;

            List<IxviToGeneralTangentSegment> selectedSegments = new List<IxviToGeneralTangentSegment>();
            // Modulo walk starting after the gap. For example, in a loop of 5 with index 2
            // unselected, k = 1..4 visits indices 3, 4, 0, 1.
            for (int k = 1; k < fullLoop.Count; k++) {
                int idx = (firstUnselected + k) % fullLoop.Count;
                IxviToGeneralTangentSegment segment = fullLoop[idx];
                if (segment == null || !selectedSet.Contains(segment.Edge)) return false;
                selectedSegments.Add(segment);
                orderedSelectedEdges.Add(segment.Edge);
            }

            List<RalveLin.GeoObject.ICurve> outputCurves = new List<RalveLin.GeoObject.ICurve>();
            for (int i = 0; i < selectedSegments.Count; i++) {
                IxviToGeneralTangentSegment segment = selectedSegments[i];
                RalveLin.GeoObject.ICurve clone = segment.Edge.Curve3D.Clone();
                if (clone == null) return false;

                // If the curve does not start at the segment's start, it must end there and is
                // reversed. After that its end must equal the segment's end, or the segment and
                // curve disagree and the method fails.
                if (!SamePointForIxviToGeneral(clone.StartPoint, segment.StartPoint)) {
                    if (!SamePointForIxviToGeneral(clone.EndPoint, segment.StartPoint)) return false;
                    clone.Reverse();
                }

                if (!SamePointForIxviToGeneral(clone.EndPoint, segment.EndPoint)) return false;
                outputCurves.Add(clone);
            }

            selectedPath = RalveLin.GeoObject.Path.Construct();
            // Leaving one segment out should give an open chain, so a path that Set reports as
            // closed is rejected, as is a failed Set.
            if (!selectedPath.Set(outputCurves.ToArray()) || selectedPath.IsClosed) return false;
            if (!SamePointForIxviToGeneral(selectedSegments[0].StartPoint, selectedPath.StartPoint)) return false;
            if (!SamePointForIxviToGeneral(selectedSegments[selectedSegments.Count - 1].EndPoint, selectedPath.EndPoint)) return false;

            StringBuilder trace = new StringBuilder();
            for (int i = 0; i < selectedSegments.Count; i++) {
                if (i > 0) trace.Append(">");
                RalveLin.GeoObject.ICurve curve = selectedSegments[i].Edge.Curve3D;
                trace.Append(curve == null ? "null" : curve.GetType().Name);
            }

            return true;
        }

        /// <summary>
        /// True only if every distinct side face across the selected edges has all vertex depths in
        /// [-tol, distance + tol], has at least one vertex at depth 0 (touching the primary plane),
        /// and has at least one vertex at the given distance.
        /// </summary>
        private static bool SelectedChamferSideFacesEndAtDistanceForIxviTo(
            Face primaryFace,
            IEnumerable<Edge> selectedEdges,
            Plane primaryPlane,
            GeoVector inward,
            double distance) {
            if (primaryFace == null || selectedEdges == null || inward.IsNullVector() || distance <= Precision.eps) return false;

            // Normalized so that each Dot below gives a true distance along the inward direction.
            inward.Norm();
            // The tolerance grows with the distance. For example, with distance 2 it is the larger
            // of eps*10000 and 2e-7.
            double depthTolerance = Math.Max(Precision.eps * 10000.0, distance * 1e-7);
            HashSet<Face> sideFaces = new HashSet<Face>();
            foreach (Edge edge in selectedEdges) {
                if (edge == null) return false;
                Face sideFace;
                try {
                    // Any exception from OtherFace is treated like a missing neighbour, and the
                    // whole check fails.
                    sideFace = edge.OtherFace(primaryFace);
                } catch {
                    return false;
                }
                if (sideFace == null) return false;
                // Several selected edges may share one side face. The set checks each face only
                // once.
                sideFaces.Add(sideFace);
            }
            if (sideFaces.Count == 0) return false;

            foreach (Face sideFace in sideFaces) {
                Vertex[] vertices = sideFace.Vertices;
                if (vertices == null || vertices.Length == 0) return false;
                bool touchesPrimary = false;
                bool reachesDistance = false;
                for (int i = 0; i < vertices.Length; i++) {
                    // Signed depth from the plane's location. With distance 2, a vertex at depth
                    // 2.5 exceeds distance + tol and fails the whole check.
                    double depth = Dot(vertices[i].Position - primaryPlane.Location, inward);
                    if (depth < -depthTolerance || depth > distance + depthTolerance) return false;
                    if (Math.Abs(depth) <= depthTolerance) touchesPrimary = true;
                    if (Math.Abs(depth - distance) <= depthTolerance) reachesDistance = true;
                }
                if (!touchesPrimary || !reachesDistance) return false;
            }
            return true;
        }

        /// <summary>
        /// Finds the depth where the selected side walls stop, for a shell of depth shellDepth.
        /// Each selected edge must lead to its own side face that touches the primary plane and
        /// stops strictly between requestedDistance and shellDepth. All faces must stop at the same
        /// depth, and the leftover wall shellDepth - depth must equal requestedDistance. For
        /// example, with shellDepth 10 and requested 3, walls must end at 7.
        /// </summary>
        private static bool TryGetOppositeEqualChamferWallEndDepthForIxviTo(
            Face primaryFace,
            IEnumerable<Edge> selectedEdges,
            Plane primaryPlane,
            GeoVector inward,
            double requestedDistance,
            double shellDepth,
            out double wallEndDepth) {
            wallEndDepth = 0.0;
            if (primaryFace == null || selectedEdges == null || inward.IsNullVector() ||
                requestedDistance <= Precision.eps || shellDepth <= requestedDistance + Precision.eps) {
                return false;
            }

            inward.Norm();
            // The tolerance scales with the larger of the two depths, so deep shells get
            // proportionally looser matching.
            double depthTolerance = Math.Max(Precision.eps * 10000.0, Math.Max(shellDepth, requestedDistance) * 1e-7);
            double matchedWallEnd = double.NaN;
            HashSet<Face> sideFaces = new HashSet<Face>();
            int edgeCount = 0;
            foreach (Edge edge in selectedEdges) {
                edgeCount++;
                if (edge == null) return false;
                Face sideFace;
                try {
                    sideFace = edge.OtherFace(primaryFace);
                } catch {
                    return false;
                }
                // Add returning false means two selected edges share a side face, which this case
                // does not allow. Edges and walls must match one to one.
                if (sideFace == null || !sideFaces.Add(sideFace)) return false;

                Vertex[] vertices = sideFace.Vertices;
                if (vertices == null || vertices.Length == 0) return false;
                bool touchesPrimary = false;
                // Tracks the deepest vertex of this wall. That value is the wall end depth for
                // this face.
                double sideMaximum = double.MinValue;
                foreach (Vertex v in vertices) {
                    double depth = Dot(v.Position - primaryPlane.Location, inward);
                    if (depth < -depthTolerance || depth > shellDepth + depthTolerance) return false;
                    if (Math.Abs(depth) <= depthTolerance) touchesPrimary = true;
                    if (depth > sideMaximum) sideMaximum = depth;
                }
                // The wall must reach past the requested distance but stop short of the full shell
                // depth. A wall going all the way through, or one only as deep as the chamfer, is
                // rejected.
                if (!touchesPrimary || sideMaximum <= requestedDistance + depthTolerance || sideMaximum >= shellDepth - depthTolerance) {
                    return false;
                }
                // The first wall sets the common end depth, and every later wall must match it
                // within tolerance.
                if (double.IsNaN(matchedWallEnd)) matchedWallEnd = sideMaximum;
                else if (Math.Abs(sideMaximum - matchedWallEnd) > depthTolerance) return false;

                bool farBoundaryFound = false;
                // Looks for the wall's far boundary. This is an edge with both vertices at the
                // deepest depth, bordering a face other than the primary face, whose curve equals
                // the selected edge shifted inward by that depth.
                foreach (Edge candidate in sideFace.Edges) {
                    if (candidate == null || candidate == edge || candidate.Vertex1 == null || candidate.Vertex2 == null ||
                        candidate.Curve3D == null || edge.Curve3D == null) {
                        continue;
                    }
                    double d1 = Dot(candidate.Vertex1.Position - primaryPlane.Location, inward);
                    double d2 = Dot(candidate.Vertex2.Position - primaryPlane.Location, inward);
                    if (Math.Abs(d1 - sideMaximum) > depthTolerance || Math.Abs(d2 - sideMaximum) > depthTolerance) continue;

                    Face opposite;
                    try { opposite = candidate.OtherFace(sideFace); } catch { opposite = null; }
                    if (opposite == null || opposite == primaryFace) continue;

                    GeoVector shift = sideMaximum * inward;
                    /*
                     * The selected edge, shifted to the wall's deepest boundary, must coincide
                     * with the candidate edge in either direction.
                     */
                    GeoPoint shiftedStart = edge.Curve3D.StartPoint + shift;
                    GeoPoint shiftedEnd = edge.Curve3D.EndPoint + shift;
                    GeoPoint shiftedMid = edge.Curve3D.PointAt(0.5) + shift;
                    GeoPoint wallOppositeStart = candidate.Curve3D.StartPoint;
                    GeoPoint wallOppositeEnd = candidate.Curve3D.EndPoint;
                    GeoPoint wallOppositeMid = candidate.Curve3D.PointAt(0.5);
                    bool sameDirection =
                        ((shiftedStart | wallOppositeStart) <= depthTolerance &&
                         (shiftedEnd | wallOppositeEnd) <= depthTolerance);
                    bool reversedDirection =
                        ((shiftedStart | wallOppositeEnd) <= depthTolerance &&
                         (shiftedEnd | wallOppositeStart) <= depthTolerance);
                    // Matching endpoints in either direction is not enough on its own. The points
                    // at parameter 0.5 must also agree, which tells apart curves that share
                    // endpoints but bend differently, such as a line and an arc.
                    if ((sameDirection || reversedDirection) &&
                        (shiftedMid | wallOppositeMid) <= depthTolerance) {
                        farBoundaryFound = true;
                        break;
                    }
                }
                if (!farBoundaryFound) return false;
            }

            // Guards against an empty edge sequence, which would otherwise pass the loop
            // untouched.
            if (edgeCount == 0 || sideFaces.Count != edgeCount || double.IsNaN(matchedWallEnd)) return false;
            // For example, with shellDepth 10 and matchedWallEnd 7, requiredWall is 3 and must
            // equal requestedDistance within tolerance.
            double requiredWall = shellDepth - matchedWallEnd;
            if (Math.Abs(requiredWall - requestedDistance) > depthTolerance) return false;
            wallEndDepth = matchedWallEnd;
            return true;
        }


        /// <summary>
        /// For each ordered segment, finds on its side face the edge lying at wallEndDepth that
        /// equals the segment shifted inward by that depth. A clone of that edge's curve is
        /// oriented to run in segment order. The clones are joined into one path, which is returned
        /// only if it closes, and otherwise null.
        /// </summary>
        private static RalveLin.GeoObject.Path MakeSelectedSideFarBoundaryPathForIxviTo(
            Face primaryFace,
            List<IxviToGeneralTangentSegment> ordered,
            Plane primaryPlane,
            GeoVector inward,
            double wallEndDepth) {
            if (primaryFace == null || ordered == null || ordered.Count == 0 || inward.IsNullVector() ||
                wallEndDepth <= Precision.eps) {
                return null;
            }

            inward.Norm();
            // The tolerance is relative to wallEndDepth, with an absolute floor from
            // Precision.eps.
            double tolerance = Math.Max(Precision.eps * 10000.0, wallEndDepth * 1e-7);
            GeoVector offset = wallEndDepth * inward;
            List<RalveLin.GeoObject.ICurve> pathCurves = new List<RalveLin.GeoObject.ICurve>();

            for (int i = 0; i < ordered.Count; i++) {
                IxviToGeneralTangentSegment segment = ordered[i];
                if (segment?.Edge == null) return null;

                Face sideFace;
                try {
                    sideFace = segment.Edge.OtherFace(primaryFace);
                } catch {
                    return null;
                }
                if (sideFace == null) return null;

                // The expected far boundary is the segment translated by offset. Its start, end
                // and the edge curve's parameter-0.5 point are compared with each candidate.
                GeoPoint startFar = segment.StartPoint + offset;
                GeoPoint endFar = segment.EndPoint + offset;
                GeoPoint middleFar = segment.Edge.Curve3D.PointAt(0.5) + offset;
                RalveLin.GeoObject.ICurve matched = null;

                foreach (Edge candidate in sideFace.Edges) {
                    if (candidate == null || candidate == segment.Edge || candidate.Vertex1 == null ||
                        candidate.Vertex2 == null || candidate.Curve3D == null) {
                        continue;
                    }

                    double d1 = Dot(candidate.Vertex1.Position - primaryPlane.Location, inward);
                    double d2 = Dot(candidate.Vertex2.Position - primaryPlane.Location, inward);
                    // Both candidate vertices must lie at the wall end depth, which filters out
                    // the side edges running across the wall.
                    if (Math.Abs(d1 - wallEndDepth) > tolerance || Math.Abs(d2 - wallEndDepth) > tolerance) continue;

                    RalveLin.GeoObject.ICurve curve = candidate.Curve3D.Clone();
                    if (curve == null) continue;

                    bool sameDirection = (curve.StartPoint | startFar) <= tolerance &&
                        (curve.EndPoint | endFar) <= tolerance;
                    bool reversedDirection = (curve.StartPoint | endFar) <= tolerance &&
                        (curve.EndPoint | startFar) <= tolerance;
                    if (!sameDirection && !reversedDirection) continue;
                    if ((curve.PointAt(0.5) | middleFar) > tolerance) continue;

                    // Reversing the clone makes consecutive path curves run head to tail in the
                    // same order as the segments.
                    if (reversedDirection) curve.Reverse();
                    matched = curve;
                    break;
                }

                if (matched == null) return null;
                pathCurves.Add(matched);
            }

            RalveLin.GeoObject.Path result = RalveLin.GeoObject.Path.Construct();
            // A closed result is required, so the ordered segments must form a complete loop.
            if (!result.Set(pathCurves.ToArray()) || !result.IsClosed) return null;
            return result;
        }

        /// <summary>
        /// Appends one rebuilt wall face per ordered segment. Each face lies on a clone of the side
        /// face's plane or cylinder and is bounded in parameter space by a line at
        /// retainedStartDepth, the wall's far boundary, and two connecting lines. Requires 0 &lt;
        /// retainedStartDepth &lt; wallEndDepth. Returns true only when all faces are added.
        /// </summary>
        private static bool AddTrimmedSelectedSideFacesForIxviTo(
            List<Face> faces,
            Face primaryFace,
            List<IxviToGeneralTangentSegment> ordered,
            Plane primaryPlane,
            GeoVector inward,
            double retainedStartDepth,
            double wallEndDepth) {
            if (faces == null || primaryFace == null || ordered == null || ordered.Count == 0 ||
                inward.IsNullVector() || retainedStartDepth <= Precision.eps ||
                wallEndDepth <= retainedStartDepth + Precision.eps) {
                return false;
            }

            inward.Norm();
            double tolerance = Math.Max(Precision.eps * 10000.0, wallEndDepth * 1e-7);
            // Remembered so that Reject can roll the list back to its length at entry.
            int originalCount = faces.Count;
            // Rejection reasons are written to standard error only when this environment variable
            // equals "1".
            bool trace = Environment.GetEnvironmentVariable("IXVITO_TRACE_GENERAL_CHAMFER") == "1";
            // Every failure path goes through this function. It removes the faces added by this
            // call, so the caller's list is never left partly extended.
            bool Reject(string reason) {
                while (faces.Count > originalCount) faces.RemoveAt(faces.Count - 1);
                if (trace) {
                    try {
                        Console.Error.WriteLine("[General chamfer prism] retained wall rejected: " + reason);
                    } catch {
                    }
                }
                return false;
            }

            // Unexpected exceptions are also routed to Reject, so a throw in the middle of the
            // loop still rolls back the faces added so far.
            try {
                for (int i = 0; i < ordered.Count; i++) {
                    IxviToGeneralTangentSegment segment = ordered[i];
                    if (segment?.Edge?.Curve3D == null) return Reject("missing segment curve at " + i.ToString());
                    Face sideFace;
                    try { sideFace = segment.Edge.OtherFace(primaryFace); } catch { return Reject("side lookup failed at " + i.ToString()); }
                    if (sideFace?.Surface == null) return Reject("missing side surface at " + i.ToString());
                    GeoVector offset = wallEndDepth * inward;
                    GeoPoint startFar = segment.StartPoint + offset;
                    GeoPoint endFar = segment.EndPoint + offset;
                    GeoPoint middleFar = segment.Edge.Curve3D.PointAt(0.5) + offset;
                    Edge wallFarBoundary = null;
                    // Same far-boundary search as in MakeSelectedSideFarBoundaryPathForIxviTo.
                    // Here the Edge is kept so that its parameter curve on the side face can be
                    // used.
                    foreach (Edge candidate in sideFace.Edges) {
                        if (candidate == null || candidate == segment.Edge || candidate.Vertex1 == null ||
                            candidate.Vertex2 == null || candidate.Curve3D == null) continue;
                        double d1 = Dot(candidate.Vertex1.Position - primaryPlane.Location, inward);
                        double d2 = Dot(candidate.Vertex2.Position - primaryPlane.Location, inward);
                        if (Math.Abs(d1 - wallEndDepth) > tolerance || Math.Abs(d2 - wallEndDepth) > tolerance) continue;
                        var clone = candidate.Curve3D.Clone();
                        if (clone == null) continue;
                        bool same = (clone.StartPoint | startFar) <= tolerance && (clone.EndPoint | endFar) <= tolerance;
                        bool reversed = (clone.StartPoint | endFar) <= tolerance && (clone.EndPoint | startFar) <= tolerance;
                        if (!same && !reversed) continue;
                        if ((clone.PointAt(0.5) | middleFar) <= tolerance) { wallFarBoundary = candidate; break; }
                    }
                    if (wallFarBoundary == null) return Reject("far curve missing at " + i.ToString());

                    var originalSurface = sideFace.Surface.Clone();
                    // Only planes and cylinders are accepted. The parameter-space interpolation
                    // below is checked for depth afterwards in any case.
                    if (!(originalSurface is PlaneSurface) && !(originalSurface is CylindricalSurface)) {
                        return Reject("unsupported retained wall surface at " + i.ToString() + ": " + originalSurface.GetType().Name);
                    }
                    var nearPcurve = segment.Edge.Curve2D(sideFace)?.Clone();
                    var farPcurve = wallFarBoundary.Curve2D(sideFace)?.Clone();
                    if (nearPcurve == null || farPcurve == null) return Reject("missing wall pcurve at " + i.ToString());
                    // The near pcurve is oriented so that its start maps closest to the segment's
                    // start point, and the far pcurve so that its start maps closest to startFar.
                    // Both starts then lie on the same side edge of the wall.
                    if ((originalSurface.PointAt(nearPcurve.EndPoint) | segment.StartPoint) <
                        (originalSurface.PointAt(nearPcurve.StartPoint) | segment.StartPoint)) {
                        nearPcurve.Reverse();
                    }
                    if ((originalSurface.PointAt(farPcurve.EndPoint) | startFar) <
                        (originalSurface.PointAt(farPcurve.StartPoint) | startFar)) {
                        farPcurve.Reverse();
                    }

                    // Fraction of the wall to keep out. For example, retainedStartDepth 3 and
                    // wallEndDepth 7 give wallT of about 0.4286, so retainedNear is 3/7 of the way
                    // from the near start to the far start in (u,v).
                    double wallT = retainedStartDepth / wallEndDepth;
                    GeoPoint2D retainedNear = nearPcurve.StartPoint + wallT * (farPcurve.StartPoint - nearPcurve.StartPoint);
                    GeoPoint2D retainedFar = nearPcurve.EndPoint + wallT * (farPcurve.EndPoint - nearPcurve.EndPoint);
                    GeoPoint retainedNearPoint = originalSurface.PointAt(retainedNear);
                    GeoPoint retainedFarPoint = originalSurface.PointAt(retainedFar);
                    double retainedNearDepth = Dot(retainedNearPoint - primaryPlane.Location, inward);
                    double retainedFarDepth = Dot(retainedFarPoint - primaryPlane.Location, inward);
                    // Straight-line interpolation in (u,v) must map to points at the retained
                    // depth. If it does not, the trimmed wall would not meet the retained cut and
                    // the wall is rejected.
                    if (Math.Abs(retainedNearDepth - retainedStartDepth) > tolerance ||
                        Math.Abs(retainedFarDepth - retainedStartDepth) > tolerance) {
                        return Reject("interpolated wall pcurve is not at retained depth at " + i.ToString());
                    }
                    // Closed border in order: along the retained cut from retainedNear to
                    // retainedFar, down to the far end, back along the reversed far boundary, and
                    // up from the far start to retainedNear.
                    var wallPcurves = new RalveLin.Curve2D.ICurve2D[] {
                        new RalveLin.Curve2D.Line2D(retainedNear, retainedFar),
                        new RalveLin.Curve2D.Line2D(retainedFar, farPcurve.EndPoint),
                        farPcurve.CloneReverse(true),
                        new RalveLin.Curve2D.Line2D(farPcurve.StartPoint, retainedNear)
                    };
                    var wallBorder = Border.FromOrientedList(wallPcurves);
                    if (wallBorder == null) return Reject("border failed at " + i.ToString());
                    var wallFace = Face.MakeFace(originalSurface, new SimpleShape(wallBorder));
                    if (wallFace == null) return Reject("face failed at " + i.ToString());
                    // If the first orientation fails the consistency check, the face is reversed
                    // once. If it still fails, the wall is rejected.
                    if (!wallFace.CheckConsistency()) {
                        wallFace.ReverseOrientation();
                        if (!wallFace.CheckConsistency()) return Reject("face consistency failed at " + i.ToString());
                    }
                    // Copying attributes is best effort. A failure here does not reject the wall.
                    try { wallFace.CopyAttributes(sideFace); } catch {}
                    faces.Add(wallFace);
                }
                // Succeeds only when exactly one face per segment was appended.
                return faces.Count - originalCount == ordered.Count;
            } catch (Exception ex) {
                return Reject(ex.GetType().Name + ": " + ex.Message);
            }
        }
        /// <summary>
        /// Searches the shell for a planar face, not the primary face, with the same hole count and
        /// every vertex at shellDepth from the primary face's first vertex. Its outline is
        /// translated back by shellDepth against inward and compared with referencePath in both
        /// senses. The best-aligned result is returned, or null if no face qualifies.
        /// </summary>
        private static RalveLin.GeoObject.Path TranslatedOppositeCapOutlineForConsumedChamferIxviTo(
            RalveLin.GeoObject.Shell shell,
            Face primaryFace,
            GeoVector inward,
            double shellDepth,
            RalveLin.GeoObject.Path referencePath) {
            if (shell == null || primaryFace == null || referencePath == null || !referencePath.IsClosed ||
                inward.IsNullVector() || shellDepth <= Precision.eps) {
                return null;
            }

            inward.Norm();
            // The tolerance uses the larger of the shell depth and the shell's extent size, so
            // large shells get looser matching.
            double tolerance = Math.Max(Precision.eps * 10000.0, Math.Max(shellDepth, shell.GetExtent(0.0).Size) * 1e-7);
            // A candidate outline must have exactly as many edges as the reference has curves, or
            // it is skipped.
            int expectedCurveCount = referencePath.Curves.Length;

            // Rebuilds the face's outline as 3D curves, translates each toward the primary face,
            // and orients it from the edge's start vertex on this face. Returns the curves only if
            // they close into a path.
            RalveLin.GeoObject.Path BuildTranslatedPath(Face oppositeFace) {
                Edge[] edges = oppositeFace?.OutlineEdges;
                if (edges == null || edges.Length != expectedCurveCount) return null;
                GeoVector translation = -shellDepth * inward;
                List<RalveLin.GeoObject.ICurve> curves = new List<RalveLin.GeoObject.ICurve>();
                for (int i = 0; i < edges.Length; i++) {
                    Edge edge = edges[i];
                    if (edge?.Curve3D == null) return null;
                    RalveLin.GeoObject.ICurve curve = null;
                    // Prefer the pcurve on the opposite face, fall back to the 3D curve.
                    try {
                        RalveLin.Curve2D.ICurve2D endPcurve = edge.Curve2D(oppositeFace)?.Clone();
                        if (endPcurve != null) curve = oppositeFace.Surface.Make3dCurve(endPcurve);
                    } catch {
                        curve = null;
                    }
                    if (curve == null && edge.Curve3D != null) curve = edge.Curve3D.Clone();
                    // Translating by -shellDepth*inward moves a cap at depth shellDepth back to
                    // depth 0, the level of the primary face's first vertex.
                    RalveLin.GeoObject.ICurve translated = curve?.CloneModified(ModOp.Translate(translation));
                    if (translated == null) return null;
                    Vertex sourceStart = null;
                    // If the start vertex is unavailable, the curve keeps its orientation and the
                    // path check below decides.
                    try { sourceStart = edge.StartVertex(oppositeFace); } catch {}
                    if (sourceStart != null) {
                        GeoPoint expectedTranslatedStart = sourceStart.Position + translation;
                        // Reverses the curve when its end is closer than its start to where the
                        // translated start vertex should be.
                        if ((translated.EndPoint | expectedTranslatedStart) <
                            (translated.StartPoint | expectedTranslatedStart)) {
                            translated.Reverse();
                        }
                    }
                    curves.Add(translated);
                }
                RalveLin.GeoObject.Path path = RalveLin.GeoObject.Path.Construct();
                if (!path.Set(curves.ToArray()) || !path.IsClosed) return null;
                return path;
            }

            // Returns double.MaxValue for unusable candidates. Otherwise, after
            // BestCyclicalPosition succeeds against the reference, it sums the distances between
            // matching curve start points. For example, three curves each starting 0.01 away give
            // 0.03.
            double AlignmentError(RalveLin.GeoObject.Path candidate) {
                if (candidate == null || !candidate.IsClosed || candidate.Curves.Length != expectedCurveCount) {
                    return double.MaxValue;
                }
                if (!candidate.BestCyclicalPosition(referencePath)) return double.MaxValue;
                RalveLin.GeoObject.ICurve[] candidateCurves = candidate.Curves;
                RalveLin.GeoObject.ICurve[] referenceCurves = referencePath.Curves;
                double error = 0.0;
                for (int i = 0; i < candidateCurves.Length; i++) {
                    error += candidateCurves[i].StartPoint | referenceCurves[i].StartPoint;
                }
                return error;
            }

            // An empty reference has nothing to align to, so the search is skipped.
            if (expectedCurveCount == 0) return null;
            RalveLin.GeoObject.Path best = null;
            double bestError = double.MaxValue;
            foreach (Face candidateFace in shell.Faces) {
                if (candidateFace == null || candidateFace == primaryFace ||
                    !(candidateFace.Surface is PlaneSurface) ||
                    candidateFace.HoleCount != primaryFace.HoleCount) {
                    continue;
                }

                Vertex[] vertices = candidateFace.Vertices;
                if (vertices == null || vertices.Length == 0) continue;
                bool planarWholeShellCap = true;
                for (int i = 0; i < vertices.Length; i++) {
                    // Depth here is measured from the primary face's first vertex rather than a
                    // plane location.
                    double depth = Dot(vertices[i].Position - primaryFace.Vertices[0].Position, inward);
                    if (Math.Abs(depth - shellDepth) > tolerance) {
                        planarWholeShellCap = false;
                        break;
                    }
                }
                if (!planarWholeShellCap) continue;

                RalveLin.GeoObject.Path translated = BuildTranslatedPath(candidateFace);
                if (translated == null) continue;

                /*
                 * The translated outline may match the reference with its curve cycle
                 * rotated or reversed; try both senses and keep the better match.
                 */
                RalveLin.GeoObject.Path translatedForward = (translated.Clone() as RalveLin.GeoObject.Path);
                double translatedError = AlignmentError(translatedForward);
                RalveLin.GeoObject.Path translatedReversed = (translated.Clone() as RalveLin.GeoObject.Path);
                if (translatedReversed != null) translatedReversed.Reverse();
                double reversedError = AlignmentError(translatedReversed);
                // On equal errors the forward orientation is kept.
                RalveLin.GeoObject.Path candidate = translatedError <= reversedError
                    ? translatedForward
                    : translatedReversed;
                double candidateError = Math.Min(translatedError, reversedError);
                // Only a strictly smaller error replaces the current best, so among equally
                // aligned caps the first one found wins.
                if (candidate != null && candidateError < bestError) {
                    best = candidate;
                    bestError = candidateError;
                }
            }

            return best;
        }
    }
}
