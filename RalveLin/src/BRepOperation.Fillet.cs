/*
 * Rounds selected edges of one four-sided planar face of a six-face prism by building a new shell
 * from scratch instead of trimming the source faces. It checks the input shape, then computes the
 * fillet geometry: tangent points on the top and side faces, a corner curve wherever a selected
 * edge ends, and one cylinder per selected edge. Every boundary curve is stored under a short text
 * key. Each result face lists a loop of keys with directions, and one shared Edge is built for
 * each key from the two faces that use it. Nearly every failure after the first argument checks
 * goes through FailFilletTrace, and the finished shell must pass ValidateResult.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    public partial class BRepOperation
    {
        /// <summary>
        /// Rounds two to four selected edges of the planar top face of a six-faced solid with
        /// quadrilateral planar faces. The top face, the four side faces and the bottom face are
        /// rebuilt with exact line and arc boundaries, and each selected edge gets a cylindrical
        /// fillet face. Returns null when the solid or the selection does not fit this shape.
        /// </summary>
        private static Shell TryRoundQuadrilateralPrismFaceEdgesLocally(Shell toRound, Edge[] edges, double radius)
        {
            // Compares vertices by reference and prefers first.Vertex1 when both ends match.
            // Returns null when either edge is null or no vertex is shared; the outline walk below
            // treats that as a broken loop.
            Vertex SharedVertex(Edge first, Edge second)
            {
                if (first == null || second == null) return null;
                if (first.Vertex1 == second.Vertex1 || first.Vertex1 == second.Vertex2) return first.Vertex1;
                if (first.Vertex2 == second.Vertex1 || first.Vertex2 == second.Vertex2) return first.Vertex2;
                return null;
            }
            // These argument checks return a plain null without a trace message: two to four
            // edges, a radius above Precision.eps and exactly six faces.
            if (toRound == null || edges == null || edges.Length < 2 || edges.Length > 4 || radius <= Precision.eps ||
                toRound.Faces == null || toRound.Faces.Length != 6)
                return null;
            // Tracing is on only when the variable holds "1"; the flag is passed to every later
            // FailFilletTrace call.
            bool trace = string.Equals(Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_BOX_LOOP"), "1", StringComparison.OrdinalIgnoreCase);
            double localPrecision = Math.Max(radius * 1e-06, Precision.eps * 1000d);
            // The tolerance grows with the radius, with a floor of 100 * Precision.eps; for radius
            // 5 it is 5e-7 unless that floor is larger.
            double pointTolerance = Math.Max(radius * 1e-07, Precision.eps * 100d);
            if (!TryGetCommonFace(edges, out Face topFace) || topFace == null ||
                !(topFace.Surface is PlaneSurface) || topFace.HoleCount != 0)
                return FailFilletTrace(trace, "selection has no common unperforated planar face");
            Edge[] topOutline;
            // Any exception thrown while reading the outline becomes a traced failure instead of
            // escaping.
            try { topOutline = topFace.OutlineEdges; } catch { return FailFilletTrace(trace, "common-face outline unavailable"); }
            if (topOutline == null || topOutline.Length != 4)
                return FailFilletTrace(trace, "common face is not a four-edge outline");
            // A selection that lists the same edge twice gives a set smaller than the array and is
            // rejected.
            HashSet<Edge> outlineEdges = new HashSet<Edge>(edges);
            if (outlineEdges.Count != edges.Length || outlineEdges.Any(edge => !topOutline.Contains(edge)))
                return FailFilletTrace(trace, "selection is not contained in the common-face outline");
            bool[] selectedEdge = new bool[4];
            Vertex[] topVertex = new Vertex[4]; GeoPoint[] top = new GeoPoint[4]; GeoVector[] topDir = new GeoVector[4];
            double[] edgeLength = new double[4]; GeoVector[] topInward = new GeoVector[4]; GeoVector[] sideInward = new GeoVector[4];
            Face[] side = new Face[4]; HashSet<Face> faces = new HashSet<Face>();
            GeoVector materialDirection = GeoVector.NullVector;
            // Every per-index array below follows topOutline order, so index i means outline edge
            // i and the corner where it starts.
            for (int i = 0; i < 4; ++i)
                selectedEdge[i] = outlineEdges.Contains(topOutline[i]);
            // With three or four of four edges chosen, some pair is always neighbours, so only a
            // pair of two needs this check; opposite edges 0 and 2 fail here.
            if (edges.Length == 2)
            {
                bool adjacent = false;
                for (int i = 0; i < 4; ++i)
                    adjacent |= selectedEdge[i] && selectedEdge[(i + 1) % 4];
                if (!adjacent) return FailFilletTrace(trace, "two selected edges are not adjacent");
            }
            for (int i = 0; i < 4; i++)
            {
                // Corner i sits between outline edge (i+3)%4 and edge i, so for i = 0 the previous
                // edge is edge 3.
                Edge previous = topOutline[(i + 3) % 4], next = topOutline[i];
                if (next == null || !(next.Curve3D is Line) || next.Vertex1 == null || next.Vertex2 == null)
                    return FailFilletTrace(trace, "common-face edge is not a finite line");
                topVertex[i] = SharedVertex(previous, next);
                if (topVertex[i] == null) return FailFilletTrace(trace, "common-face outline is not one connected closed loop");
                top[i] = topVertex[i].Position;
            }
            for (int i = 0; i < 4; ++i)
            {
                // topDir[i] is the unit vector from corner i to corner i+1; edgeLength is kept
                // only for the failure message.
                GeoVector edgeVector = top[(i + 1) % 4] - top[i]; double length = edgeVector.Length;
                if (length <= pointTolerance) return FailFilletTrace(trace, "common-face edge is degenerate " + i);
                edgeLength[i] = length; edgeVector.Norm(); topDir[i] = edgeVector;
                // The faces set makes sure that no one face lies across two outline edges.
                side[i] = GetOtherFace(topOutline[i], topFace);
                if (side[i] == null || !(side[i].Surface is PlaneSurface) || side[i].HoleCount != 0 ||
                    side[i].OutlineEdges == null || side[i].OutlineEdges.Length != 4 ||
                    side[i].OutlineEdges.Any(edge => !(edge?.Curve3D is Line)) || !faces.Add(side[i]))
                    return FailFilletTrace(trace, "side face is not one distinct planar quadrilateral");
                GeoPoint edgeMid = MidPoint(top[i], top[(i + 1) % 4]);
                // topInward points into the top face across edge i and sideInward into its side
                // face; both are unit vectors after the Norm calls below.
                if (!TryGetInwardDirectionOnFace(topFace, topOutline[i], edgeMid, edgeVector, out topInward[i]) ||
                    !TryGetInwardDirectionOnFace(side[i], topOutline[i], edgeMid, edgeVector, out sideInward[i]) ||
                    topInward[i].IsNullVector() || sideInward[i].IsNullVector())
                    return FailFilletTrace(trace, "cannot determine material-side directions");
                topInward[i].Norm(); sideInward[i].Norm();
                // The two faces must meet at a right angle within a cosine of 1e-7, because the
                // cylinder built later assumes a square cross-section at the edge.
                if (Math.Abs(topInward[i] * sideInward[i]) > 1e-07)
                    return FailFilletTrace(trace, "selected edge is not an orthogonal plane/plane edge");
                if (IsConcavePlanePlaneEdge(toRound, edgeMid, topInward[i], radius, sideInward[i], radius))
                    return FailFilletTrace(trace, "selected edge is concave");
                // Every side face must run away from the top in the same direction as side 0, with
                // a cosine of at least 0.9999999; that shared direction becomes materialDirection.
                if (i == 0) materialDirection = sideInward[i];
                else if (materialDirection * sideInward[i] < 0.9999999)
                    return FailFilletTrace(trace, "side-face material directions are not parallel");
            }
            // Each corner of the common face must be convex.
            for (int i = 0; i < 4; ++i)
            {
                int previous = (i + 3) % 4;
                // Edge i must leave the corner toward the material side of the previous edge, and
                // the previous edge must do the same for edge i. A cosine near zero means the two
                // inward normals are opposite, so the angle has folded flat.
                double tangentialToNext = topDir[i] * topInward[previous];
                double tangentialToPrevious = -topDir[previous] * topInward[i];
                double cosine = 1d + topInward[previous] * topInward[i];
                if (tangentialToNext <= 1e-07 || tangentialToPrevious <= 1e-07 ||
                    cosine <= 1e-07)
                    return FailFilletTrace(trace, "common face is not a convex quadrilateral");
            }
            GeoPoint[] lowerTop = new GeoPoint[4];
            // Gives the far end of the one edge of face that touches cornerVertex, apart from
            // excluded. It returns Invalid when there is no such edge or more than one.
            GeoPoint OtherEndpointAtCorner(Face face, Edge excluded, Vertex cornerVertex)
            {
                GeoPoint result = GeoPoint.Origin; bool found = false;
                foreach (Edge edge in face.OutlineEdges)
                {
                    if (edge == null || edge == excluded || edge.Vertex1 == null || edge.Vertex2 == null) continue;
                    if (edge.Vertex1 == cornerVertex)
                    {
                        if (found) return GeoPoint.Invalid;
                        result = edge.Vertex2.Position; found = true;
                    }
                    else if (edge.Vertex2 == cornerVertex)
                    {
                        if (found) return GeoPoint.Invalid;
                        result = edge.Vertex1.Position; found = true;
                    }
                }
                return found ? result : GeoPoint.Invalid;
            }
            for (int i = 0; i < 4; i++)
            {
                // Both side faces that meet at corner i must reach the same lower point; that
                // point is the far end of their shared vertical edge.
                GeoPoint lower1 = OtherEndpointAtCorner(side[i], topOutline[i], topVertex[i]);
                GeoPoint lower2 = OtherEndpointAtCorner(side[(i + 3) % 4], topOutline[(i + 3) % 4], topVertex[i]);
                if (!lower1.IsValid || !lower2.IsValid || (lower1 | lower2) > pointTolerance)
                    return FailFilletTrace(trace, "cannot identify one shared lower box corner");
                lowerTop[i] = lower1;
                GeoVector sideEdge = lowerTop[i] - top[i];
                // The vertical edge must point along materialDirection and be longer than the
                // radius. Otherwise the lower tangent line would reach the bottom face or pass it.
                if (sideEdge.IsNullVector() || sideEdge.Normalized * materialDirection < 0.9999999 ||
                    sideEdge.Length <= radius + pointTolerance)
                    return FailFilletTrace(trace, "box height is insufficient or side edge is not vertical");
            }
            Face bottomFace = null;
            foreach (Face face in toRound.Faces)
                if (face != topFace && !faces.Contains(face))
                {
                    // The one face that is neither the top nor a side becomes the bottom; a second
                    // candidate, or an unsuitable one, fails.
                    if (bottomFace != null || face == null || !(face.Surface is PlaneSurface) || face.HoleCount != 0 ||
                        face.OutlineEdges == null || face.OutlineEdges.Length != 4 ||
                        face.OutlineEdges.Any(edge => !(edge?.Curve3D is Line)))
                        return FailFilletTrace(trace, "remaining face is not one planar rectangular bottom");
                    bottomFace = face;
                }
            if (bottomFace == null) return FailFilletTrace(trace, "bottom face not found");
            for (int i = 0; i < 4; ++i) if (!FaceContainsPoint3D(bottomFace, lowerTop[i], pointTolerance))
                    return FailFilletTrace(trace, "lower corner is not on the bottom face");
            GeoPoint[] filletTop = new GeoPoint[4], filletSide = new GeoPoint[4];
            Ellipse[] filletArc = new Ellipse[4];
            bool[] activeCorner = new bool[4], doubleFilletCorner = new bool[4];
            for (int i = 0; i < 4; i++)
            {
                int topPreviousEdge = (i + 3) % 4;
                // A corner is active when at least one edge next to it is selected, and it is a
                // double corner when both are.
                activeCorner[i] = selectedEdge[topPreviousEdge] || selectedEdge[i];
                doubleFilletCorner[i] = selectedEdge[topPreviousEdge] && selectedEdge[i];
                GeoVector cornerBoundaryVector = GeoVector.NullVector;
                if (doubleFilletCorner[i])
                {
                    double cosine = 1d + topInward[topPreviousEdge] * topInward[i];
                    if (cosine <= 1e-07) return FailFilletTrace(trace, "selected-edge angle is degenerate");
                    // The vector v = (n1 + n2) / (1 + n1·n2) has a component of exactly 1 along
                    // each inward normal, so top + r·v is at distance r from both edge lines. For
                    // a square corner v = n1 + n2, which puts the point at (r, r).
                    cornerBoundaryVector = 1d / cosine * (topInward[topPreviousEdge] + topInward[i]);
                }
                else if (selectedEdge[i])
                {
                    // With only edge i selected, the tangent point slides along the unselected
                    // previous edge. Dividing by its component along topInward[i] places it at
                    // distance r from edge i; on a rectangle that is exactly r along the edge.
                    GeoVector direction = -topDir[topPreviousEdge];
                    double tangent = direction * topInward[i];
                    if (tangent <= 1e-07) return FailFilletTrace(trace, "open-chain start angle is degenerate");
                    cornerBoundaryVector = 1d / tangent * direction;
                }
                else if (selectedEdge[topPreviousEdge])
                {
                    GeoVector direction = topDir[i];
                    double tangent = direction * topInward[topPreviousEdge];
                    if (tangent <= 1e-07) return FailFilletTrace(trace, "open-chain end angle is degenerate");
                    cornerBoundaryVector = 1d / tangent * direction;
                }
                // At an active corner the lower tangent point lies r down the vertical edge; an
                // inactive corner keeps the original corner, and filletSide then equals top[i].
                filletTop[i] = activeCorner[i] ? top[i] + radius * materialDirection : top[i];
                filletSide[i] = top[i] + radius * cornerBoundaryVector;
                if (!FaceContainsPoint3D(topFace, filletSide[i], pointTolerance))
                    return FailFilletTrace(trace, "fillet tangent point lies outside a source face");
                if (activeCorner[i])
                {
                    if (!FaceContainsPoint3D(side[i], filletTop[i], pointTolerance) ||
                        !FaceContainsPoint3D(side[topPreviousEdge], filletTop[i], pointTolerance))
                        return FailFilletTrace(trace, "fillet lower tangent point lies outside a side face");
                    // The centre is r away from both the top plane and the side plane. The
                    // semi-axes are r·|v| and r, so at a square double corner the quarter curve is
                    // elliptical with semi-axes r√2 and r. From 0 to π/2 it runs from filletTop to
                    // filletSide, and the next check confirms this.
                    GeoPoint arcCenter = top[i] + radius * (materialDirection + cornerBoundaryVector);
                    Ellipse arc = Ellipse.Construct(); arc.SetEllipseArcCenterAxis(
                        arcCenter, -radius * cornerBoundaryVector, -radius * materialDirection, 0d, Math.PI / 2d);
                    if ((arc.StartPoint | filletTop[i]) > pointTolerance ||
                        (arc.EndPoint | filletSide[i]) > pointTolerance) return FailFilletTrace(trace, "exact corner curve construction failed");
                    filletArc[i] = arc;
                }
            }
            Line[] topFilletLine = new Line[4], sideFilletLine = new Line[4],
                   lowerFilletLine = new Line[4], lowerTrimLine = new Line[4];
            for (int i = 0; i < 4; ++i)
            {
                int next = (i + 1) % 4;
                // If the tangent points of neighbouring corners meet or cross, the radius has used up
                // the whole edge and the trimmed top outline would be degenerate.
                if ((filletSide[next] - filletSide[i]) * topDir[i] <= pointTolerance)
                    return FailFilletTrace(trace, "radius consumes quadrilateral face boundary " + i + " length=" + edgeLength[i].ToString("G17"));
                // T lines trim the top outline and L lines are the lower fillet boundaries on the
                // sides. B lines copy the bottom edges, and V lines run from each lower corner up
                // to filletTop, which is the whole vertical edge at an inactive corner.
                topFilletLine[i] = Line.TwoPoints(filletSide[i], filletSide[next]);
                if (selectedEdge[i]) sideFilletLine[i] = Line.TwoPoints(filletTop[i], filletTop[next]);
                lowerFilletLine[i] = Line.TwoPoints(lowerTop[i], lowerTop[next]);
                lowerTrimLine[i] = Line.TwoPoints(lowerTop[i], filletTop[i]);
            }
            // Key letters: T top, B bottom, V vertical, L lower fillet line, C corner curve, each
            // followed by its corner or edge index. L and C keys exist only where selected or
            // active, and each key must later appear in exactly two face loops.
            Dictionary<string, ICurve> boundaryCurves = new Dictionary<string, ICurve>();
            for (int i = 0; i < 4; ++i)
            {
                boundaryCurves["T" + i] = topFilletLine[i]; boundaryCurves["B" + i] = lowerFilletLine[i]; boundaryCurves["V" + i] = lowerTrimLine[i];
                if (selectedEdge[i]) boundaryCurves["L" + i] = sideFilletLine[i];
                if (activeCorner[i]) boundaryCurves["C" + i] = filletArc[i];
            }
            // Result face layout: 0 top, 1 bottom, 2 to 5 the sides in edge order, then one
            // cylinder per selected edge in ascending edge order. The loops below rely on this
            // same counting.
            int expectedFaceCount = 6 + edges.Length;
            ISurface[] resultSurface = new ISurface[expectedFaceCount];
            resultSurface[0] = topFace.Surface.Clone(); resultSurface[1] = bottomFace.Surface.Clone();
            for (int i = 0; i < 4; ++i) resultSurface[2 + i] = side[i].Surface.Clone();
            int extraFace = 6;
            for (int i = 0; i < 4; ++i)
            {
                if (!selectedEdge[i]) continue;
                // The axis passes through the fillet centre, r in from edge i in the top plane and
                // r down along materialDirection, and runs along topDir[i]. The two reference
                // vectors are the 45° combinations of r·m and -r·n, scaled by 1/√2, so both are
                // perpendicular and of length r.
                GeoVector cylinderCenter = -radius * topInward[i], cylinderRadial = radius * materialDirection;
                double invRoot2 = 1d / Math.Sqrt(2d);
                resultSurface[extraFace] = new CylindricalSurface(top[i] + radius * topInward[i] + radius * materialDirection,
                    invRoot2 * (cylinderRadial + cylinderCenter), invRoot2 * (cylinderRadial - cylinderCenter), topDir[i]);
                ++extraFace;
            }
            List<(string Name, bool Forward)>[] faceLoops = new List<(string, bool)>[expectedFaceCount];
            Face[] faceSource = new Face[expectedFaceCount]; Face[] resultObject = new Face[expectedFaceCount];
            ICurve2D[][] facePCurve = new ICurve2D[expectedFaceCount][];
            faceSource[0] = topFace; resultObject[0] = Face.Construct();
            faceLoops[0] = Enumerable.Range(0, 4).Select(index => ("T" + index, true)).ToList();
            faceSource[1] = bottomFace; resultObject[1] = Face.Construct();
            faceLoops[1] = Enumerable.Range(0, 4).Select(index => ("B" + index, true)).ToList();
            extraFace = 6;
            for (int i = 0; i < 4; ++i)
            {
                int next = (i + 1) % 4, faceIndex = 2 + i;
                faceSource[faceIndex] = side[i]; resultObject[faceIndex] = Face.Construct();
                // A selected edge's side face loses its top strip, so its loop is L, then V, B and
                // V back up. An unselected side keeps T and, at each active end corner, adds that
                // corner's C curve lying in its plane. Each entry's direction makes consecutive
                // curves meet end to start.
                if (selectedEdge[i]) faceLoops[faceIndex] = new List<(string, bool)>
                    { ("L" + i, true), ("V" + next, false), ("B" + i, false), ("V" + i, true) };
                else { var loop = new List<(string, bool)> { ("T" + i, true) };
                    if (activeCorner[next]) loop.Add(("C" + next, false)); loop.Add(("V" + next, false));
                    loop.Add(("B" + i, false)); loop.Add(("V" + i, true)); if (activeCorner[i]) loop.Add(("C" + i, true));
                    faceLoops[faceIndex] = loop; }
                if (selectedEdge[i])
                {
                    // The cylinder face takes its attributes from the side face of the same edge.
                    // Its loop runs C i, T i, C next reversed and L i reversed, closing at
                    // filletTop[i].
                    faceSource[extraFace] = side[i]; resultObject[extraFace] = Face.Construct();
                    faceLoops[extraFace] = new List<(string, bool)> { ("C" + i, true), ("T" + i, true), ("C" + next, false), ("L" + i, false) };
                    ++extraFace;
                }
            }
            for (int faceIndex = 0; faceIndex < resultObject.Length; ++faceIndex)
            {
                // facePCurve[f][k] is the 2D curve of loop entry k on face f; the edge builder
                // below depends on this one-to-one indexing.
                if (!TrySetExactBoundaryPCurves(resultSurface[faceIndex], faceLoops[faceIndex],
                    boundaryCurves, out facePCurve[faceIndex]))
                    return FailFilletTrace(trace, "exact face pcurve construction failed index=" + faceIndex);
            }
            Edge[][] loops = new Edge[expectedFaceCount][];
            for (int faceIndex = 0; faceIndex < loops.Length; ++faceIndex)
                loops[faceIndex] = new Edge[faceLoops[faceIndex].Count];
            // Records every loop position where a key is used, so each boundary curve can be
            // matched to its two faces.
            Dictionary<string, List<(int FaceIndex, int LoopIndex)>> owners = new Dictionary<string, List<(int FaceIndex, int LoopIndex)>>();
            for (int faceIndex = 0; faceIndex < resultObject.Length; ++faceIndex)
                for (int loopIndex = 0; loopIndex < faceLoops[faceIndex].Count; ++loopIndex)
                {
                    string name = faceLoops[faceIndex][loopIndex].Name;
                    if (!owners.TryGetValue(name, out List<(int FaceIndex, int LoopIndex)> uses)) owners[name] = uses = new List<(int FaceIndex, int LoopIndex)>();
                    uses.Add((faceIndex, loopIndex));
                }
            foreach (var boundary in boundaryCurves)
            {
                // A key with one use or with three uses means the loops do not close into a solid
                // shell, so construction stops here.
                if (!owners.TryGetValue(boundary.Key, out List<(int FaceIndex, int LoopIndex)> uses) || uses.Count != 2)
                    return FailFilletTrace(trace, "boundary does not have exactly two owners " + boundary.Key);
                (int firstFace, int firstLoop) = uses[0]; (int secondFace, int secondLoop) = uses[1];
                // One Edge carries a copy of the 3D curve together with both faces' pcurves and
                // directions. Storing this same object in both loops is what joins the faces.
                Edge shared = new Edge(resultObject[firstFace], CurveCopy(boundary.Value, false), resultObject[firstFace],
                    facePCurve[firstFace][firstLoop], faceLoops[firstFace][firstLoop].Forward,
                    resultObject[secondFace], facePCurve[secondFace][secondLoop], faceLoops[secondFace][secondLoop].Forward);
                loops[firstFace][firstLoop] = shared; loops[secondFace][secondLoop] = shared;
            }
            // Each face gets its single outer loop, no holes and the attributes of its source
            // face; an exception from Set or CopyAttributes becomes a traced failure.
            for (int faceIndex = 0; faceIndex < resultObject.Length; ++faceIndex)
                try { resultObject[faceIndex].Set(resultSurface[faceIndex], loops[faceIndex], new Edge[0][], false, true); resultObject[faceIndex].CopyAttributes(faceSource[faceIndex]); }
                catch { return FailFilletTrace(trace, "shared-topology face finalization failed index=" + faceIndex); }
            Shell result = Shell.Construct(); result.SetFaces(resultObject); result.CopyAttributes(toRound);
            // When ValidateResult rejects the shell it returns null, and the traced failure is
            // returned instead.
            return ValidateResult(result) ?? FailFilletTrace(trace, "exact shared prism-face topology failed");
        }
    }
}
