/*
 * Rounds straight edges between plane faces of a closed shell locally, without a general boolean
 * operation. One routine rounds a corner where three mutually orthogonal edges meet, using a
 * sphere patch and three edge fillets. Another rounds a single straight edge between two planes,
 * and a helper tries to close sewn shells that still have open edges next to a fillet face. Each
 * rounding routine works out tangent points from inward directions on the faces and collects
 * planar cut regions per face in a dictionary. It then cuts those regions out of the original
 * faces or hands them to builder helpers, adds the new fillet faces, and sews or rebuilds a closed
 * shell. A failed geometric check makes a routine return null, so the caller can try another
 * method.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Rounds the corner with a sphere patch centred one radius along each edge, plus one swept
        /// fillet face per edge running from the sphere to the far end of that edge. The three
        /// corner faces and the end face at each far end are trimmed by the cut regions. The
        /// preconditions are: exactly three line edges sharing one vertex, each between two planes,
        /// each longer than the radius, pairwise orthogonal, convex, and with pocket dimensions
        /// equal to the radius. Any failed check returns null through Reject.
        /// </summary>
        static Shell TryRoundOrthogonalThreePlaneCornerLocally(
            Shell toRound,
            Edge[] edges,
            double radius)
        {
            // Formats the vector with six significant digits; it is used only to build trace
            // messages.
            static string FormatVector(GeoVector vector)
            {
                return vector.x.ToString("G6") + "," + vector.y.ToString("G6") + "," + vector.z.ToString("G6");
            }

            // Builds a face from a cloned copy of the source surface and one remaining outline,
            // then copies the source attributes onto it. Null inputs or any exception give null,
            // and the caller then skips that piece.
            static Face? MakeRemainingFace(Face? sourceFace, SimpleShape remainingShape)
            {
                if (sourceFace == null || remainingShape == null)
                    return null;
                try
                {
                    Face? result = Face.MakeFace(sourceFace.Surface.Clone(), remainingShape);
                    result?.CopyAttributes(sourceFace);
                    return result;
                }
                catch
                {
                    return null;
                }
            }

            // These checks return null directly, before the trace setting is read, so they leave
            // no trace message.
            if (toRound == null || edges == null || edges.Length != 3 || radius <= Precision.eps)
                return null;

            // The tolerances scale with the radius but never fall below a thousand times
            // Precision.eps; for example, radius 2 gives max(2e-5, 1000·eps).
            double localPrecision = Math.Max(radius * 1e-5, Precision.eps * 1e3);
            double volumeCheckPrecision = Math.Max(localPrecision, radius * 1e-4);
            // This is the largest allowed absolute cosine between two unit edge directions, a
            // deviation from a right angle of roughly 1e-4 radians.
            double orthogonalTolerance = 1e-4;
            double pointTolerance = Math.Max(radius * 1e-5, Precision.eps * 1e3);
            // Tracing is on only when the environment variable is set to "1".
            bool traceCorner = string.Equals(Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_CORNER"), "1", StringComparison.OrdinalIgnoreCase);

            // The corner is the end of edges[0] that both other edges reference by identity;
            // Vertex1 is tried before Vertex2.
            Vertex? cornerVertex = null;
            foreach (Vertex? candidate in new[] { edges[0]?.Vertex1, edges[0]?.Vertex2 })
            {
                if (candidate == null)
                    continue;
                bool isShared = true;
                for (int i = 1; i < edges.Length; i++)
                {
                    Edge? edge = edges[i];
                    // Because && binds tighter than ||, an edge fails when it is null or when
                    // neither of its vertices is the candidate.
                    if (edge == null || !ReferenceEquals(edge.Vertex1, candidate) && !ReferenceEquals(edge.Vertex2, candidate))
                    {
                        isShared = false;
                        break;
                    }
                }
                if (isShared)
                {
                    cornerVertex = candidate;
                    break;
                }
            }
            if (cornerVertex == null)
                return Reject("no shared vertex");

            GeoPoint cornerPoint = cornerVertex.Position;
            if (traceCorner)
                Trace("enter radius=" + radius.ToString("G17") + " corner=" + FormatPoint(cornerPoint));

            // All per-edge arrays are indexed by the edge's position in edges.
            GeoPoint[] farPoints = new GeoPoint[3];
            GeoVector[] edgeDirections = new GeoVector[3];
            double[] edgeLengths = new double[3];
            Face?[] primaryFaces = new Face?[3];
            Face?[] secondaryFaces = new Face?[3];
            GeoVector[] primaryInwards = new GeoVector[3];
            GeoVector[] secondaryInwards = new GeoVector[3];
            Ellipse[] startCylinderArcs = new Ellipse[3];
            GeoVector[] perpendicularToCutExtrusions = new GeoVector[3];
            List<Face> cornerFaces = new List<Face>();
            List<Face> filletFaces = new List<Face>();

            for (int i = 0; i < edges.Length; i++)
            {
                Edge edge = edges[i];
                if (edge == null || edge.Curve3D is not Line || edge.Vertex1 == null || edge.Vertex2 == null ||
                    edge.PrimaryFace?.Surface is not PlaneSurface || edge.SecondaryFace?.Surface is not PlaneSurface)
                    return Reject("edge " + i + " is not line/plane-plane");

                // The far vertex is whichever end of this edge is not the corner.
                Vertex far = ReferenceEquals(edge.Vertex1, cornerVertex) ? edge.Vertex2 : edge.Vertex1;
                if (far == null)
                    return Reject("edge " + i + " missing far vertex");

                farPoints[i] = far.Position;
                GeoVector dir = farPoints[i] - cornerPoint;
                edgeLengths[i] = dir.Length;
                // The far end must lie beyond the fillet start. With radius 1, pointTolerance is
                // 1e-5, so an edge of length 1.000005 is rejected.
                if (edgeLengths[i] <= radius + pointTolerance)
                    return Reject("edge " + i + " too short length=" + edgeLengths[i].ToString("G17"));
                dir.Norm();
                edgeDirections[i] = dir;
                primaryFaces[i] = edge.PrimaryFace;
                secondaryFaces[i] = edge.SecondaryFace;

                // Around an orthogonal corner, the six face references from the three edges must
                // collapse to exactly three distinct faces.
                if (!AddCornerFace(primaryFaces[i]!) || !AddCornerFace(secondaryFaces[i]!))
                    return Reject("edge " + i + " rejected by corner face collection");

                // Inward directions are taken at the midpoint of the edge, away from both of its
                // ends.
                GeoPoint edgeMidPoint = MidPoint(cornerPoint, farPoints[i]);
                if (!TryGetInwardDirectionOnFace(primaryFaces[i]!, edge, edgeMidPoint, dir, out primaryInwards[i]) ||
                    !TryGetInwardDirectionOnFace(secondaryFaces[i]!, edge, edgeMidPoint, dir, out secondaryInwards[i]))
                    return Reject("edge " + i + " inward direction failed");
                if (primaryInwards[i].IsNullVector() || secondaryInwards[i].IsNullVector())
                    return Reject("edge " + i + " inward direction is null");

                primaryInwards[i].Norm();
                secondaryInwards[i].Norm();

                double tangentDistance, centerDistance;
                // The plane-plane routine below places the arc centre at centerDistance times the
                // sum of the two inward vectors. So both values equal the radius only when the two
                // faces meet at a right angle, which the check after the concavity test requires.
                if (!TryGetPocketFilletDimensions(primaryInwards[i], secondaryInwards[i], radius, out tangentDistance, out centerDistance))
                    return Reject("edge " + i + " invalid fillet dimensions");

                if (IsConcavePlanePlaneEdge(toRound, edgeMidPoint, primaryInwards[i], radius, secondaryInwards[i], radius))
                    return Reject("edge " + i + " is concave");

                if (Math.Abs(tangentDistance - radius) > Math.Max(radius * 1e-4, Precision.eps * 1e3) ||
                    Math.Abs(centerDistance - radius) > Math.Max(radius * 1e-4, Precision.eps * 1e3))
                {
                    return Reject("edge " + i + " non-orthogonal dimensions tangent=" +
                        tangentDistance.ToString("G17") + " center=" + centerDistance.ToString("G17"));
                }

                if (traceCorner)
                {
                    Trace("edge " + i +
                        " far=" + FormatPoint(farPoints[i]) +
                        " dir=" + FormatVector(edgeDirections[i]) +
                        " primaryInward=" + FormatVector(primaryInwards[i]) +
                        " secondaryInward=" + FormatVector(secondaryInwards[i]));
                }
            }

            // Checked again after the loop, because fewer than three distinct faces would leave a
            // side of the sphere without a supporting face.
            if (cornerFaces.Count != 3)
                return Reject("corner face count=" + cornerFaces.Count);

            // Each of the three pairs is tested once by using j > i.
            for (int i = 0; i < edgeDirections.Length; i++)
            {
                for (int j = i + 1; j < edgeDirections.Length; j++)
                {
                    double dot = edgeDirections[i] * edgeDirections[j];
                    if (Math.Abs(dot) > orthogonalTolerance)
                        return Reject("edge directions not orthogonal " + i + "/" + j + " dot=" + dot.ToString("G17"));
                }
            }

            // With edges along the axes from the origin and radius 2, the centre is (2,2,2), one
            // radius away from each of the three corner planes.
            GeoPoint sphereCenter =
                cornerPoint + radius * edgeDirections[0] +
                radius * edgeDirections[1] +
                radius * edgeDirections[2];
            if (traceCorner)
                Trace("sphereCenter=" + FormatPoint(sphereCenter));

            // This maps each original face to the regions that must be subtracted from it; a face
            // can gather several cuts, one per edge it borders plus end cuts.
            Dictionary<Face, List<SimpleShape>> cutsByFace = new Dictionary<Face, List<SimpleShape>>();
            List<Ellipse> cornerArcs = new List<Ellipse>();

            for (int i = 0; i < edges.Length; i++)
            {
                GeoPoint far = farPoints[i];
                GeoVector along = edgeDirections[i];
                // These four points are the edge's endpoints shifted one radius into each face;
                // they mark the tangent lines where the fillet meets the planes.
                GeoPoint primaryPoint1 = cornerPoint + radius * primaryInwards[i];
                GeoPoint primaryPoint2 = far + radius * primaryInwards[i];
                GeoPoint secondaryPoint1 = cornerPoint + radius * secondaryInwards[i];
                GeoPoint secondaryPoint2 = far + radius * secondaryInwards[i];

                // This is the strip on the primary face between the edge and its tangent line,
                // from the corner to the far end, given as a closed loop of four lines.
                SimpleShape? primarySide = MakeProjectedCutShape(
                    primaryFaces[i]!,
                    new ICurve[]
                    {
                        Line.TwoPoints(cornerPoint, far),
                        Line.TwoPoints(far, primaryPoint2),
                        Line.TwoPoints(primaryPoint1, primaryPoint2),
                        Line.TwoPoints(primaryPoint1, cornerPoint)
                    });
                SimpleShape? secondarySide = MakeProjectedCutShape(
                    secondaryFaces[i]!,
                    new ICurve[]
                    {
                        Line.TwoPoints(cornerPoint, far),
                        Line.TwoPoints(far, secondaryPoint2),
                        Line.TwoPoints(secondaryPoint1, secondaryPoint2),
                        Line.TwoPoints(secondaryPoint1, cornerPoint)
                    });
                if (primarySide == null || secondarySide == null)
                    return Reject("edge " + i + " side cut failed");

                AddCutShape(cutsByFace, primaryFaces[i]!, primarySide);
                AddCutShape(cutsByFace, secondaryFaces[i]!, secondarySide);

                // Both arc ends lie in the plane one radius along the edge. With edges on the
                // axes, radius 2, along x and primary inward y, arcStart is (2,2,0), which is
                // exactly one radius from the centre (2,2,2).
                GeoPoint arcStart = cornerPoint + radius * along + radius * primaryInwards[i];
                GeoPoint arcEnd = cornerPoint + radius * along + radius * secondaryInwards[i];
                startCylinderArcs[i] = MakeArcOnSphere(sphereCenter, arcStart, arcEnd, along);
                if (startCylinderArcs[i] == null)
                    return Reject("edge " + i + " cylinder start arc failed");
                cornerArcs.Add(startCylinderArcs[i]);

                // The fillet is swept from the arc plane to the far end, so this vector has length
                // edgeLength minus radius; for example 10 − 2 = 8 along the edge.
                perpendicularToCutExtrusions[i] = far - (cornerPoint + radius * along);
                if (perpendicularToCutExtrusions[i].IsNullVector())
                    return Reject("edge " + i + " null cylinder extrusion");

                Face? cylinderFace = MakeSplinePocketFaceOnPlainSurface(
                    sphereCenter,
                    startCylinderArcs[i],
                    perpendicularToCutExtrusions[i]);
                if (cylinderFace == null)
                    return Reject("edge " + i + " cylinder face failed");

                // The swept fillet takes the attributes of the edge's primary face.
                cylinderFace.CopyAttributes(primaryFaces[i]!);
                filletFaces.Add(cylinderFace);

                // The end arc is the start arc moved to the far end; it bounds the cut on the end
                // face.
                ICurve endArcCurve = ((ICurve)startCylinderArcs[i]).CloneModified(ModOp.Translate(perpendicularToCutExtrusions[i]));
                if (endArcCurve is not Ellipse endArc)
                    return Reject("edge " + i + " end arc clone failed");

                Face? endFace = FindEndFace(i, primaryPoint2, secondaryPoint2);
                if (endFace == null)
                    return Reject("edge " + i + " end face not found");

                // The end cut is bounded by the two radial lines from the far vertex and by the
                // end arc.
                SimpleShape? endCut = MakeProjectedCutShape(
                    endFace,
                    new ICurve[]
                    {
                        Line.TwoPoints(far, primaryPoint2),
                        endArc,
                        Line.TwoPoints(secondaryPoint2, far)
                    });
                if (endCut == null)
                    return Reject("edge " + i + " end cut failed");

                AddCutShape(cutsByFace, endFace, endCut);
            }

            // The sphere patch is bounded by the three start arcs collected in edge order.
            Face? sphereFace = MakeFilletedCornerShereFace(cornerArcs);
            if (sphereFace == null)
                return Reject("sphere corner face failed");
            sphereFace.CopyAttributes(primaryFaces[0]!);
            filletFaces.Add(sphereFace);

            List<Face> rebuiltFaces = new List<Face>();
            // Faces without cuts are cloned unchanged. Cut faces have each of their cuts
            // subtracted in turn from a clone of their area.
            foreach (Face? originalFace in toRound.Faces)
            {
                if (originalFace == null)
                    continue;
                List<SimpleShape>? cuts;
                if (!cutsByFace.TryGetValue(originalFace, out cuts))
                {
                    Face? reuse = originalFace.Clone() as Face;
                    if (reuse != null)
                        rebuiltFaces.Add(reuse);
                    continue;
                }

                CompoundShape remaining = new CompoundShape(new[] { originalFace.Area.Clone() });
                for (int i = 0; i < cuts.Count; i++)
                {
                    // A failed difference aborts the whole rounding, because a face without its
                    // cut would overlap the fillet.
                    remaining = CompoundShape.Difference(remaining, new CompoundShape(new[] { cuts[i] }), localPrecision);
                    if (remaining == null)
                        return Reject("remaining face difference failed");
                }
                // An empty remainder drops the face entirely; a remainder that falls apart yields
                // one face per piece.
                if (!remaining.Empty)
                {
                    for (int i = 0; i < remaining.SimpleShapes.Length; i++)
                    {
                        Face? rebuilt = MakeRemainingFace(originalFace, remaining.SimpleShapes[i]);
                        if (rebuilt != null)
                            rebuiltFaces.Add(rebuilt);
                    }
                }
            }

            rebuiltFaces.AddRange(filletFaces);

            if (traceCorner)
                Trace("rebuiltFaces=" + rebuiltFaces.Count + " filletFaces=" + filletFaces.Count + " cutsByFace=" + cutsByFace.Count);

            // A first sew runs without connecting open edges. Only when that gives no accepted
            // closed shell is it repeated with the connect flag set to true.
            Shell[] sewn = Make3D.SewFaces(rebuiltFaces.ToArray(), localPrecision, false);
            Shell? result = AcceptOrientedClosedShell(sewn, out double _);
            if (result == null)
            {
                Trace("retry sewing with connect=true");
                sewn = Make3D.SewFaces(rebuiltFaces.ToArray(), localPrecision, true);
                result = AcceptOrientedClosedShell(sewn, out double _);
            }
            return result;

            // Compares by reference. It returns true for a face that is already collected and
            // false when a fourth distinct face would be added.
            bool AddCornerFace(Face face)
            {
                for (int i = 0; i < cornerFaces.Count; i++)
                {
                    if (ReferenceEquals(cornerFaces[i], face))
                        return true;
                }
                if (cornerFaces.Count >= 3)
                    return false;
                cornerFaces.Add(face);
                return true;
            }

            // Returns the first planar face in toRound.Faces whose surface differs from both side
            // surfaces of the edge. Its normal at the far point must be within |cos| ≥ 0.9 of the
            // edge (about 26°), and it must contain the far point and both tangent end points.
            Face? FindEndFace(int edgeIndex, GeoPoint primaryEndPoint, GeoPoint secondaryEndPoint)
            {
                GeoPoint far = farPoints[edgeIndex];
                GeoVector along = edgeDirections[edgeIndex];

                foreach (Face? f in toRound.Faces)
                {
                    if (f == null || ReferenceEquals(f.Surface, primaryFaces[edgeIndex]!.Surface) || ReferenceEquals(f.Surface, secondaryFaces[edgeIndex]!.Surface))
                        continue;
                    if (f.Surface is not PlaneSurface)
                        continue;

                    GeoVector normal = f.Surface.GetNormal(f.Surface.PositionOf(far));
                    if (normal.IsNullVector())
                        continue;
                    normal.Norm();
                    double alignment = Math.Abs(normal * along);
                    if (alignment < 0.9)
                        continue;

                    if (!IsPointInFace(f, far) ||
                        !IsPointInFace(f, primaryEndPoint) ||
                        !IsPointInFace(f, secondaryEndPoint))
                    {
                        continue;
                    }
                    return f;
                }
                return null;
            }

            // Traces the reason and returns null, so every early exit above is a single
            // expression.
            Shell? Reject(string reason = "")
            {
                Trace(reason);
                return null;
            }

            // Empty messages and disabled tracing print nothing; output goes only to the debug
            // listener.
            void Trace(string message)
            {
                if (!traceCorner || message.Length == 0)
                    return;
                System.Diagnostics.Debug.WriteLine("TryRoundOrthogonalThreePlaneCornerLocally: " + message);
            }
        }

        /// <summary>
        /// Tries to turn the result of sewing into one closed shell by joining open edges that
        /// coincide within tolerance, with priority for edges of the shell holding the fillet face.
        /// It returns null when nothing could be joined or the final shell is not closed and
        /// consistent. Exceptions from the edge operations are swallowed.
        /// </summary>
        static Shell? TryConnectLocalFilletFace(Shell[] sewn, Face filletFace, double precision)
        {
            if (sewn == null || filletFace == null)
                return null;

            // First attempt: a single sewn shell with one to four open edges is connected in
            // place, its vertices are recalculated and it is oriented. It is returned only if it
            // is then closed and consistent.
            if (sewn.Length == 1 && sewn[0] != null)
            {
                try
                {
                    Shell directShell = sewn[0];
                    if (directShell.OpenEdges.Length > 0 && directShell.OpenEdges.Length <= 4)
                    {
                        directShell.TryConnectOpenEdges();
                        directShell.RecalcVertices();
                        directShell.AssertOutwardOrientation();
                        if (directShell.OpenEdges.Length == 0 && directShell.IsClosed && directShell.CheckConsistency())
                            return directShell;
                    }
                }
                catch
                {
                }
            }

            // The distinct faces of all shells are later rebuilt into one shell; without the
            // fillet face among them there is nothing to join.
            List<Face> allFaces = new List<Face>();
            for (int i = 0; i < sewn.Length; i++)
            {
                if (sewn[i] == null)
                    continue;
                for (int j = 0; j < sewn[i].Faces.Length; j++)
                {
                    if (!allFaces.Contains(sewn[i].Faces[j]))
                        allFaces.Add(sewn[i].Faces[j]);
                }
            }
            if (allFaces.Count == 0 || !allFaces.Contains(filletFace))
                return null;

            // Open edges are split by whether their shell contains the fillet face, so the fillet
            // side can be matched against the rest.
            List<Edge> filletOpenEdges = new List<Edge>();
            List<Edge> otherOpenEdges = new List<Edge>();
            for (int i = 0; i < sewn.Length; i++)
            {
                if (sewn[i] == null)
                    continue;
                bool containsFillet = sewn[i].Faces.Contains(filletFace);
                Edge[] openEdges = sewn[i].OpenEdges;
                for (int j = 0; j < openEdges.Length; j++)
                {
                    Edge edge = openEdges[j];
                    if (edge == null || edge.PrimaryFace == null)
                        continue;
                    if (containsFillet)
                        filletOpenEdges.Add(edge);
                    else
                        otherOpenEdges.Add(edge);
                }
            }

            // The matching tolerance is a hundred times the sewing precision, with a floor of a
            // thousand eps.
            double tolerance = Math.Max(precision * 100, Precision.eps * 1e3);
            int replacedPairs = 0;

            // When every open edge belongs to the fillet's shell and there are two to four of
            // them, they are paired among themselves, skipping pairs that lie on the same face.
            if (otherOpenEdges.Count == 0 && filletOpenEdges.Count > 1 && filletOpenEdges.Count <= 4)
            {
                for (int i = 0; i < filletOpenEdges.Count; i++)
                {
                    Edge e1 = filletOpenEdges[i];
                    if (e1 == null || e1.PrimaryFace == null || e1.SecondaryFace != null)
                        continue;
                    for (int j = i + 1; j < filletOpenEdges.Count; j++)
                    {
                        Edge e2 = filletOpenEdges[j];
                        if (e2 == null || e2.PrimaryFace == null || e2.SecondaryFace != null || ReferenceEquals(e2.PrimaryFace, e1.PrimaryFace))
                            continue;

                        // Sums of endpoint distances for same-order and reversed matching. For e1
                        // from A to B and e2 from B to A, the direct sum is 2|AB| and the crossed
                        // sum is near zero, so the reversed direction is used.
                        double directDistance = (e1.Vertex1.Position | e2.Vertex1.Position) + (e1.Vertex2.Position | e2.Vertex2.Position);
                        double crossedDistance = (e1.Vertex1.Position | e2.Vertex2.Position) + (e1.Vertex2.Position | e2.Vertex1.Position);
                        if (Math.Min(directDistance, crossedDistance) >= tolerance)
                            continue;

                        try
                        {
                            // An edge on the fillet face or on a non-planar face is kept fixed. e1
                            // is fixed unless only e2 qualifies, and the other edge is replaced on
                            // its primary face.
                            bool e1Fixed = ReferenceEquals(e1.PrimaryFace, filletFace) ||
                                !(e1.PrimaryFace?.Surface is PlaneSurface);
                            bool e2Fixed = ReferenceEquals(e2.PrimaryFace, filletFace) ||
                                !(e2.PrimaryFace?.Surface is PlaneSurface);
                            Edge fixedEdge = e1Fixed || !e2Fixed ? e1 : e2;
                            Edge replaceEdge = ReferenceEquals(fixedEdge, e1) ? e2 : e1;
                            if (replaceEdge.PrimaryFace == null)
                                continue;
                            bool useDirect = directDistance <= crossedDistance;
                            if (replaceEdge.PrimaryFace.ReplaceEdgeKnownDirection(
                                replaceEdge,
                                fixedEdge,
                                useDirect,
                                true,
                                tolerance,
                                false,
                                null,
                                true))
                            {
                                replacedPairs++;
                                // After a successful join the inner loop stops and moves on to the
                                // next fillet edge.
                                break;
                            }
                        }
                        catch
                        {
                        }
                    }
                }
            }

            // Second pass: each still-unpaired fillet edge is matched against the other shells'
            // open edges. A joined edge is removed from that list, and the search stops once the
            // fillet edge has a second face.
            for (int i = 0; i < filletOpenEdges.Count; i++)
            {
                Edge fixedEdge = filletOpenEdges[i];
                if (fixedEdge.SecondaryFace != null || fixedEdge.PrimaryFace == null)
                    continue;

                for (int j = 0; j < otherOpenEdges.Count; j++)
                {
                    Edge replaceEdge = otherOpenEdges[j];
                    if (replaceEdge == null || replaceEdge.PrimaryFace == null || replaceEdge.SecondaryFace != null)
                        continue;
                    double directDistance = (fixedEdge.Vertex1.Position | replaceEdge.Vertex1.Position) + (fixedEdge.Vertex2.Position | replaceEdge.Vertex2.Position);
                    double crossedDistance = (fixedEdge.Vertex1.Position | replaceEdge.Vertex2.Position) + (fixedEdge.Vertex2.Position | replaceEdge.Vertex1.Position);
                    if (Math.Min(directDistance, crossedDistance) >= tolerance)
                        continue;

                    try
                    {
                        bool useDirect = directDistance <= crossedDistance;
                        if (replaceEdge.PrimaryFace.ReplaceEdgeKnownDirection(
                            replaceEdge,
                            fixedEdge,
                            useDirect,
                            true,
                            tolerance,
                            false,
                            null,
                            true))
                        {
                            replacedPairs++;
                            otherOpenEdges.RemoveAt(j);
                        }
                    }
                    catch
                    {
                    }
                    if (fixedEdge.SecondaryFace != null)
                        break;
                }
            }

            // Without any joined pair the rebuilt shell could not differ from the input, so
            // nothing is returned.
            if (replacedPairs == 0)
                return null;

            try
            {
                // All collected faces are rebuilt into one shell, which is accepted only if it has
                // no open edges, is closed and passes the consistency check.
                Shell shell = Shell.MakeShell(allFaces.ToArray(), false);
                shell.RecalcVertices();
                shell.AssertOutwardOrientation();
                if (shell.OpenEdges.Length == 0 && shell.IsClosed && shell.CheckConsistency())
                    return shell;
            }
            catch
            {
            }
            return null;
        }

        /// <summary>
        /// Rounds one straight edge between two plane faces with a circular fillet of the given
        /// radius. Despite the name, concave edges are handled too, through the concavePlaneEdge
        /// flag. It first tries PlanarSplitEndFillet. Otherwise it builds the section arc, side
        /// cuts and one end cut at each edge end, then tries three rebuild strategies in turn:
        /// splitting the cut faces, sewing with connection, and plain sewing.
        /// </summary>
        static Shell? TryRoundConvexPlanePlaneEdgeLocally(
            Shell toRound,
            Edge edge,
            double radius,
            Action<string>? trace = null)
        {
            trace?.Invoke("local plane-plane enter");
            if (toRound == null || edge == null || radius <= Precision.eps)
                return Reject("invalid input");

            // The specialised split-end construction is tried first, and its shell is returned as
            // it is when it succeeds.
            if (PlanarSplitEndFillet.TryCreate(toRound, new[] { edge }, radius, out Shell? splitEndResult, true) &&
                splitEndResult != null)
                return splitEndResult;

            if (!TryGetRoundableStraightEdgeLine(edge, out Line edgeLine))
                return Reject("edge is not a straight roundable edge");
            if (edge.PrimaryFace?.Surface is not PlaneSurface || edge.SecondaryFace?.Surface is not PlaneSurface)
                return Reject("support surface is not plane-plane");

            // The edge direction runs from Vertex1 to Vertex2, and p0/p1 keep that order for both
            // end passes.
            GeoPoint p0 = edge.Vertex1.Position;
            GeoPoint p1 = edge.Vertex2.Position;
            GeoVector edgeDir = p1 - p0;
            if (edgeDir.IsNullVector())
                return Reject("zero edge direction");
            edgeDir.Norm();
            GeoPoint edgeMidPoint = MidPoint(p0, p1);

            if (!TryGetInwardDirectionOnFace(edge.PrimaryFace, edge, edgeMidPoint, edgeDir, out GeoVector primaryInward))
                return Reject("primary inward direction");
            if (!TryGetInwardDirectionOnFace(edge.SecondaryFace, edge, edgeMidPoint, edgeDir, out GeoVector secondaryInward))
                return Reject("secondary inward direction");

            if (!TryGetPocketFilletDimensions(primaryInward, secondaryInward, radius,
                out double primaryDistance, out double arcCenterDistance))
                return Reject("fillet dimensions");

            bool concavePlaneEdge = IsConcavePlanePlaneEdge(toRound, edgeMidPoint, primaryInward, radius, secondaryInward, radius);
            // This precision is tighter than the corner routine's (1e-6 of the radius), again with
            // a floor of a thousand eps.
            double precision = Math.Max(radius * 1e-6, Precision.eps * 1e3);
            // Both sides are offset by primaryDistance, so the tangent lines lie at the same
            // distance from the edge on each face.
            GeoPoint primaryPoint0 = p0 + primaryDistance * primaryInward;
            GeoPoint primaryPoint1 = p1 + primaryDistance * primaryInward;
            GeoPoint secondaryPoint0 = p0 + primaryDistance * secondaryInward;
            GeoPoint secondaryPoint1 = p1 + primaryDistance * secondaryInward;
            // For a right angle with radius 1 and inward directions (0,1,0) and (0,0,1), the
            // tangent points are p0+(0,1,0) and p0+(0,0,1), and the centre is p0+(0,1,1).
            GeoPoint arcCenter = p0 + arcCenterDistance * (primaryInward + secondaryInward);
            trace?.Invoke("local plane-plane geometry concave=" + concavePlaneEdge +
                " p0=" + p0 + " primary=" + primaryPoint0 + " secondary=" + secondaryPoint0 +
                " center=" + arcCenter);
            GeoVector radiusToTangent0 = primaryPoint0 - arcCenter;
            GeoVector radiusToTangent1 = secondaryPoint0 - arcCenter;
            if (radiusToTangent0.IsNullVector() || radiusToTangent1.IsNullVector())
                return Reject("zero tangent radius");

            // The order of the cross product sets the sweep direction. In the example,
            // (0,0,-1)^(0,-1,0) gives a normal of (-1,0,0), and the y axis becomes (0,-1,0),
            // pointing towards the second tangent point.
            GeoVector arcNormal = radiusToTangent0 ^ radiusToTangent1;
            if (arcNormal.IsNullVector())
                return Reject("zero arc normal");
            arcNormal.Norm();
            GeoVector arcYAxis = arcNormal ^ radiusToTangent0;
            if (arcYAxis.IsNullVector())
                return Reject("zero arc y direction");
            arcYAxis.Norm();

            // The cosine is clamped to [-1,1] so that rounding just outside that range cannot make
            // Acos return NaN; the example gives a sweep of π/2.
            double sweepAngle = Math.Acos(Math.Max(-1.0,
                Math.Min(1.0, radiusToTangent0.Normalized * radiusToTangent1.Normalized)));
            // A zero sweep or a half-turn or more cannot form the section of a fillet between two
            // faces.
            if (sweepAngle <= Precision.eps || sweepAngle >= Math.PI)
                return Reject("invalid arc sweep");

            // The arc starts on the x axis of the plane, which points at the first tangent point,
            // and sweeps through sweepAngle to the second.
            Ellipse sectionArc = Ellipse.Construct();
            sectionArc.SetArcPlaneCenterRadiusAngles(new Plane(arcCenter, radiusToTangent0, arcYAxis),
                arcCenter, radius, 0.0, sweepAngle);
            // The same arc moved by the edge vector gives the section at Vertex2.
            ICurve sectionArcAtEdgeEnd = ((ICurve)sectionArc).CloneModified(ModOp.Translate(p1 - p0));
            if (sectionArcAtEdgeEnd == null)
                return Reject("end section arc");

            Line primaryTangentLine = Line.TwoPoints(primaryPoint0, primaryPoint1);
            Line secondaryTangentLine = Line.TwoPoints(secondaryPoint0, secondaryPoint1);
            // Each side cut is the quadrilateral made of the edge, the offset at p1, the tangent
            // line and the offset back to p0.
            SimpleShape? primaryCut = MakeProjectedCutShape(edge.PrimaryFace!,
                new ICurve[] { edgeLine, Line.TwoPoints(p1, primaryPoint1), primaryTangentLine,
                    Line.TwoPoints(primaryPoint0, p0) });
            SimpleShape? secondaryCut = MakeProjectedCutShape(edge.SecondaryFace!,
                new ICurve[] { edgeLine, Line.TwoPoints(p1, secondaryPoint1), secondaryTangentLine,
                    Line.TwoPoints(secondaryPoint0, p0) });
            if (primaryCut == null || secondaryCut == null)
                return Reject("side cut");

            Dictionary<Face, List<SimpleShape>> cutsByFace = new Dictionary<Face, List<SimpleShape>>();
            // Collects the end faces chosen for a concave edge or by tangency expansion; they are
            // handed to the builders as additiveEndFaces.
            HashSet<Face> additiveEndFaces = new HashSet<Face>();
            AddCutShape(cutsByFace, edge.PrimaryFace!, primaryCut);
            AddCutShape(cutsByFace, edge.SecondaryFace!, secondaryCut);

            int capCount = 0;
            Face? startEndFace = null;
            Face? finishEndFace = null;
            Face[] originalFaces = toRound.Faces;
            // Pass 0 works at p0 and Vertex1 with the original arc; pass 1 works at p1 and Vertex2
            // with the translated arc.
            for (int endIndex = 0; endIndex < 2; endIndex++)
            {
                GeoPoint endpoint = endIndex == 0 ? p0 : p1;
                GeoPoint primaryCutPoint = endIndex == 0 ? primaryPoint0 : primaryPoint1;
                GeoPoint secondaryCutPoint = endIndex == 0 ? secondaryPoint0 : secondaryPoint1;
                ICurve sectionArcCurve = endIndex == 0 ? sectionArc : sectionArcAtEdgeEnd;
                Vertex edgeVertex = endIndex == 0 ? edge.Vertex1 : edge.Vertex2;
                Face? endFace = null;
                bool expandEndFaceByTangencyLine = false;

                // A candidate end face must be planar, must not be one of the two side faces, must
                // have a normal within |cos| ≥ 0.9 of the edge, and must contain the endpoint
                // within the precision.
                for (int i = 0; i < originalFaces.Length; i++)
                {
                    Face? candidate = originalFaces[i];
                    if (candidate == null || ReferenceEquals(candidate, edge.PrimaryFace) || ReferenceEquals(candidate, edge.SecondaryFace) ||
                        candidate.Surface is not PlaneSurface)
                        continue;
                    GeoVector normal = candidate.Surface.GetNormal(candidate.Surface.PositionOf(endpoint));
                    if (normal.IsNullVector())
                        continue;
                    normal.Norm();
                    double alignment = Math.Abs(normal * edgeDir);
                    if (alignment < 0.9)
                    {
                        trace?.Invoke("local plane-plane endpoint " + endIndex + " skip face=" + i + " alignment=" + alignment.ToString("G17"));
                        continue;
                    }
                    if (!FaceContainsPoint3D(candidate, endpoint, precision))
                    {
                        trace?.Invoke("local plane-plane endpoint " + endIndex + " skip face=" + i + " corner outside");
                        continue;
                    }
                    bool containsPrimaryCutPoint = FaceContainsPoint3D(candidate, primaryCutPoint, precision);
                    bool containsSecondaryCutPoint = FaceContainsPoint3D(candidate, secondaryCutPoint, precision);
                    // Expansion applies only to a convex edge where a tangent point falls outside
                    // the candidate and the matching side face is tangent at this edge vertex.
                    bool tangencyExpandEndFace = !concavePlaneEdge &&
                        ((!containsPrimaryCutPoint && IsTangentAtEdgeVertex(edge.PrimaryFace!, edgeVertex)) ||
                            (!containsSecondaryCutPoint && IsTangentAtEdgeVertex(edge.SecondaryFace!, edgeVertex)));
                    trace?.Invoke("local plane-plane endpoint " + endIndex + " face=" + i +
                        " concave=" + concavePlaneEdge +
                        " primaryInside=" + containsPrimaryCutPoint +
                        " secondaryInside=" + containsSecondaryCutPoint +
                        " tangentExpand=" + tangencyExpandEndFace);
                    // For a convex edge, a face is accepted only if it holds both tangent points
                    // or expansion applies. For a concave edge, any aligned face containing the
                    // endpoint is taken. The first accepted face wins.
                    if (!concavePlaneEdge && (!(containsPrimaryCutPoint && containsSecondaryCutPoint) && !tangencyExpandEndFace))
                        continue;
                    endFace = candidate;
                    expandEndFaceByTangencyLine = tangencyExpandEndFace;
                    break;
                }

                if (endFace == null)
                    return Reject("missing end face " + endIndex);

                // The end cut is bounded by the two radial lines from the endpoint and by the
                // section arc at that end.
                SimpleShape? endCut = MakeProjectedCutShape(endFace,
                    new ICurve[] { Line.TwoPoints(endpoint, primaryCutPoint), sectionArcCurve,
                        Line.TwoPoints(secondaryCutPoint, endpoint) });
                if (endCut == null)
                    return Reject("end cut " + endIndex);
                AddCutShape(cutsByFace, endFace, endCut);
                if (concavePlaneEdge || expandEndFaceByTangencyLine)
                    additiveEndFaces.Add(endFace);
                if (endIndex == 0)
                    startEndFace = endFace;
                else
                    finishEndFace = endFace;
                capCount++;
            }

            if (capCount != 2)
                return Reject("end face cut count " + capCount);

            // The faces are rebuilt by splitting first; the two sewing variants are only
            // fallbacks.
            Shell? rebuilt = TryRebuildBySplittingCutFaces();
            if (rebuilt != null)
            {
                trace?.Invoke("local plane-plane rebuilt by replacing faces");
                return rebuilt;
            }

            trace?.Invoke("local plane-plane replace-faces rebuild failed");
            // An exception from sewing with connection counts as failure, so plain sewing still
            // gets its turn.
            try
            {
                rebuilt = TryRebuildBySewing(connectOpenEdges: true);
            }
            catch (Exception)
            {
                rebuilt = null;
            }
            if (rebuilt != null)
            {
                trace?.Invoke("local plane-plane rebuild/sew(true) succeeded");
                return rebuilt;
            }
            trace?.Invoke("local plane-plane rebuild/sew(true) failed");

            try
            {
                rebuilt = TryRebuildBySewing(connectOpenEdges: false);
                if (rebuilt != null)
                {
                    trace?.Invoke("local plane-plane rebuild/sew(false) succeeded");
                    return rebuilt;
                }
                return Reject("rebuild/sew(false)");
            }
            catch (Exception)
            {
                return null;
            }

            // The cut faces of a clone of toRound are replaced by their remaining pieces and the
            // fillet face is added (the end faces exactly where that can be built).
            Shell? TryRebuildBySplittingCutFaces()
            {
                // Each call builds a fresh candidate, with its own list of additive end faces, so
                // changes made through ref by one attempt do not carry over into the next.
                IxviToPlanePlaneLocalFilletCandidate candidate = LocalFilletCandidate();
                return IxviToTryBuildLocalPlanePlaneFilletShell(ref candidate);
            }

            // Fresh copies of the faces with the cuts applied, joined with the fillet face; with
            // connectOpenEdges the unchanged faces keep their shared edges and open edges are
            // connected, otherwise all faces are sewn by tolerance.
            Shell? TryRebuildBySewing(bool connectOpenEdges)
            {
                IxviToPlanePlaneLocalFilletCandidate candidate = LocalFilletCandidate();
                return IxviToBuildLocalPlanePlaneReplaceMergeShell(connectOpenEdges, ref candidate);
            }

            // Bundles the computed geometry and cut map. Both end faces are set here, because each
            // end pass either assigns its face or returns early.
            IxviToPlanePlaneLocalFilletCandidate LocalFilletCandidate()
            {
                return new IxviToPlanePlaneLocalFilletCandidate
                {
                    toRound = toRound, edge = edge, radius = radius, precision = precision, trace = trace,
                    p0 = p0, p1 = p1, primary0 = primaryPoint0, primary1 = primaryPoint1, secondary0 = secondaryPoint0, secondary1 = secondaryPoint1,
                    primaryTangentLine = primaryTangentLine, secondaryTangentLine = secondaryTangentLine,
                    sectionArc = sectionArc, sectionArcAtEnd = sectionArcAtEdgeEnd, originalFaces = originalFaces,
                    cutsByFace = cutsByFace, additiveEndFaces = additiveEndFaces.ToList(), startEndFace = startEndFace!, finishEndFace = finishEndFace!
                };
            }
        }
    }
}
