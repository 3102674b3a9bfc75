/*
 * Builds a chamfer along a closed loop of edges where one planar face meets one circular cylinder,
 * rebuilding the owning shell locally instead of running a general boolean. The main method first
 * checks that every edge joins the same plane and cylinder with the same circle and distances. It
 * then derives a cone joining the plane's new, resized circle to a point on the cylinder axis.
 * Plane faces get a scaled circle, cylinder faces are shortened and cone faces are added in a
 * clone of the source shell. The new faces are joined by TryConnectAnalyticSharedEdges and checked
 * by volume, edge-kind, closedness, consistency and containment gates. The remaining private
 * helpers build each replacement face or count edge kinds for those gates.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        /// <summary>
        /// Returns true with rebuilt set only when every gate passes; otherwise returns false and
        /// rebuilt stays null. primaryDist applies to the face that matches primaryFace and
        /// secondaryDist to the other face of each edge. The source shell is never modified; all
        /// changes happen on a clone or on new faces.
        /// </summary>
        internal static bool TryChamferCircularCylinderLoopLocal(Face primaryFace, Edge[] edges, double primaryDist, double secondaryDist, Action<string> trace, out Shell rebuilt)
        {
            rebuilt = null;

            // The shell that owns primaryFace is the one rebuilt; a face without a Shell owner, a
            // null array or an empty edge array ends the attempt at once.
            Shell sourceShell = primaryFace?.Owner as Shell;
            if (sourceShell == null || edges == null || edges.Length == 0) return false;

            // These values come from the first edge; every later edge must match them, so the loop
            // describes one circle between one plane and one cylinder.
            Face planeFace = null;
            double planeDist = 0.0;
            double cylinderDist = 0.0;
            GeoPoint sharedEdgePoint = GeoPoint.Origin;
            double sharedRadius = 0.0;
            GeoVector sharedEdgeDirection = GeoVector.NullVector;
            List<CylinderLoopChamferSection> sections = new List<CylinderLoopChamferSection>();
            HashSet<Face> removedPlaneFaces = new HashSet<Face>();
            HashSet<Face> removedCylinderFaces = new HashSet<Face>();

            for (int edgeIndex = 0; edgeIndex < edges.Length; edgeIndex++)
            {
                Edge edge = edges[edgeIndex];
                if (edge == null) return false;

                Face plane = null;
                Face cylinder = null;
                double currentPlaneDist = 0.0;
                double currentCylinderDist = 0.0;
                Face edgePrimary = edge.PrimaryFace;
                Face edgeSecondary = edge.SecondaryFace;
                if (edgePrimary == null || edgeSecondary == null) return false;
                // Either face order is accepted; any edge that is not exactly one plane plus one
                // cylinder rejects the whole loop.
                if (edgePrimary.Surface is PlaneSurface && edgeSecondary.Surface is CylindricalSurface)
                {
                    plane = edgePrimary;
                    cylinder = edgeSecondary;
                }
                else if (edgeSecondary.Surface is PlaneSurface && edgePrimary.Surface is CylindricalSurface)
                {
                    plane = edgeSecondary;
                    cylinder = edgePrimary;
                }
                else return false;

                bool isPlaneFace = false;
                bool isCylinderFace = false;
                try
                {
                    // A match is either the same object or an equal surface of the same kind; an
                    // exception from SameSurface leaves both flags false, which rejects the edge
                    // below.
                    isPlaneFace = (object)primaryFace == (object)plane ||
                        (primaryFace.Surface is PlaneSurface && primaryFace.SameSurface(plane));
                    isCylinderFace = (object)primaryFace == (object)cylinder ||
                        (primaryFace.Surface is CylindricalSurface && primaryFace.SameSurface(cylinder));
                }
                catch
                {
                }
                // Distances follow primaryFace: for example primaryDist 3 and secondaryDist 1 with
                // primaryFace on the cylinder give cylinderDist 3 and planeDist 1.
                if (isPlaneFace)
                {
                    currentPlaneDist = primaryDist;
                    currentCylinderDist = secondaryDist;
                }
                else if (isCylinderFace)
                {
                    currentCylinderDist = primaryDist;
                    currentPlaneDist = secondaryDist;
                }
                else return false;

                // Zero or negative distances are refused before any geometry is built.
                if (currentPlaneDist <= 0.0 || currentCylinderDist <= 0.0) return false;
                if (!TryGetCircularChamferEdgeGeometry(edge, plane, out GeoPoint edgePoint, out double radius, out GeoVector edgeDirection)) return false;

                if (planeFace == null)
                {
                    planeFace = plane;
                    planeDist = currentPlaneDist;
                    cylinderDist = currentCylinderDist;
                    sharedEdgePoint = edgePoint;
                    sharedRadius = radius;
                    sharedEdgeDirection = edgeDirection;
                }
                else
                {
                    try
                    {
                        if (!plane.SameSurface(planeFace)) return false;
                        // sections[0] is always set here, because planeFace became non-null on an
                        // earlier pass, which also added the first section.
                        if (!cylinder.SameSurface(sections[0].CylinderFace)) return false;
                    }
                    catch
                    {
                        return false;
                    }
                    if (Math.Abs(currentPlaneDist - planeDist) > Precision.eps) return false;
                    if (Math.Abs(currentCylinderDist - cylinderDist) > Precision.eps) return false;
                    // Point and radius tolerance scales with the radius: for radius 10 it is
                    // max(eps*100, 1e-6).
                    if ((edgePoint | sharedEdgePoint) > Math.Max(Precision.eps * 100.0, sharedRadius * 1e-7)) return false;
                    if (Math.Abs(radius - sharedRadius) > Math.Max(Precision.eps * 100.0, sharedRadius * 1e-7)) return false;
                }

                if (!(cylinder.Surface is CylindricalSurface cyl)) return false;
                if (!TryGetCylinderEdgeUInterval(edge, cylinder, out double uMin, out double uMax)) return false;
                // VCap is the cylinder v of the shared point, taken from the first edge and used
                // for every section, not this edge's own point.
                GeoPoint2D edgeOnCylinder = cyl.PositionOf(sharedEdgePoint);
                sections.Add(new CylinderLoopChamferSection
                {
                    SourceEdge = edge,
                    PlaneFace = plane,
                    CylinderFace = cylinder,
                    Cylinder = cyl,
                    UMin = uMin,
                    UMax = uMax,
                    VCap = edgeOnCylinder.y
                });
                // Sets record each face once even when several loop edges lie on it; they drive
                // both removal from the clone and the volume check.
                removedPlaneFaces.Add(plane);
                removedCylinderFaces.Add(cylinder);
            }

            if (planeFace == null || sharedRadius <= Precision.eps) return false;

            // The axis is flipped to point from the shared point toward the vertex centre of the
            // first cylinder face, so positive steps along it go into the cylinder's body.
            CylindricalSurface originalCylinder = sections[0].Cylinder;
            GeoVector axis = originalCylinder.ZAxis;
            if (axis.IsNullVector()) return false;
            axis.Norm();
            GeoVector sourceCenterDirection = CenterOfFaceVertices(sections[0].CylinderFace) - sharedEdgePoint;
            if (Dot(axis, sourceCenterDirection) < 0.0) axis = -axis;

            // cylinderCenter is the point on that oriented axis cylinderDist away; the chamfer's
            // body-side circle lies in the plane through it. With cylinderDist 2 it is 2 units in
            // from the shared point.
            GeoPoint cylinderCenter = sharedEdgePoint + cylinderDist * axis;
            GeoVector xAxis = originalCylinder.XAxis;
            if (xAxis.IsNullVector()) xAxis = sharedEdgeDirection;
            if (xAxis.IsNullVector()) return false;
            xAxis.Norm();

            // planeOffsetAlongX is later used as the new circle radius on the plane (capRadius),
            // and capEdgePoint is the point that must lie inside the finished shell.
            if (!TryGetCylinderChamferCapOffset(
                    planeFace,
                    sharedEdgePoint,
                    sharedRadius,
                    xAxis,
                    axis,
                    planeDist,
                    cylinderDist,
                    out double planeOffsetAlongX,
                    out GeoPoint capEdgePoint)) return false;

            GeoVector capCenterDirection = sharedEdgePoint - cylinderCenter;
            if (capCenterDirection.IsNullVector()) return false;
            // Crossing with capCenterDirection twice removes the axis part of xAxis, leaving a
            // vector perpendicular to the axis; if xAxis was parallel to the axis the result is
            // null and the cylinder's XAxis is used instead.
            xAxis = capCenterDirection ^ xAxis ^ capCenterDirection;
            if (xAxis.IsNullVector()) xAxis = originalCylinder.XAxis;
            if (xAxis.IsNullVector()) return false;
            xAxis.Norm();
            GeoVector yAxis = capCenterDirection ^ xAxis;
            if (yAxis.IsNullVector()) return false;
            yAxis.Norm();

            // The generatrix runs from the new plane circle point to the body circle point.
            // Example: radius 10, cylinderDist 2, capRadius 12 gives 2·axis − 2·x.
            GeoVector coneGeneratrix = cylinderCenter + sharedRadius * xAxis - (sharedEdgePoint + planeOffsetAlongX * xAxis);
            // The apex is where the generatrix line meets the axis; in the example it lies 10
            // along the axis beyond cylinderCenter.
            GeoPoint coneApex = Geometry.IntersectLL(cylinderCenter, capCenterDirection, cylinderCenter + sharedRadius * xAxis, coneGeneratrix);
            Angle halfAngle = new Angle(capCenterDirection, coneGeneratrix);
            // The angle to capCenterDirection may exceed 90°; in the example it is 135°, folded to
            // a 45° half-angle.
            if ((double)halfAngle > Math.PI / 2.0) halfAngle = (Angle)(Math.PI - (double)halfAngle);
            ConicalSurface connectingSurface = new ConicalSurface(coneApex, xAxis, yAxis, capCenterDirection.Normalized, (double)halfAngle, 0.0);

            // All caps are built before the clone is touched, so a cap failure returns without any
            // shell work.
            Dictionary<Face, Face> replacementCaps = new Dictionary<Face, Face>();
            foreach (Face removedPlane in removedPlaneFaces)
            {
                // The hole variant is tried first, for a plane that has the circle as an inner
                // border; the outer variant handles a plane bounded by the circle itself.
                if (!TryMakeChamferedCylinderCapFace(removedPlane, sharedEdgePoint, sharedRadius, planeOffsetAlongX, out Face cap) &&
                    !TryMakeChamferedCylinderOuterCapFace(removedPlane, sections, sharedEdgePoint, sharedRadius, planeOffsetAlongX, out cap))
                {
                    if (trace != null) trace("local circular loop failed: cap face");
                    return false;
                }
                replacementCaps[removedPlane] = cap;
            }

            Dictionary<Edge, Edge> edgeMap = new Dictionary<Edge, Edge>();
            Dictionary<Vertex, Vertex> vertexMap = new Dictionary<Vertex, Vertex>();
            Dictionary<Face, Face> faceMap = new Dictionary<Face, Face>();
            // The maps record which clone stands for each source face; a face count that differs
            // from the source means the maps cannot be trusted.
            Shell candidate = sourceShell.Clone(edgeMap, vertexMap, faceMap);
            if (candidate == null || faceMap.Count != sourceShell.Faces.Length)
            {
                if (trace != null) trace("local circular loop failed: source transaction clone");
                return false;
            }

            foreach (Face source in sourceShell.Faces)
            {
                // Only faces recorded while scanning the edges are removed from the clone; all
                // other faces stay as cloned.
                if (!removedPlaneFaces.Contains(source) && !removedCylinderFaces.Contains(source)) continue;
                if (!faceMap.TryGetValue(source, out Face cloneToRemove))
                {
                    if (trace != null) trace("local circular loop failed: replaced face clone");
                    return false;
                }
                candidate.RemoveFace(cloneToRemove);
            }

            // The list starts with the surviving clones, so Skip(candidate.Faces.Length) later
            // yields exactly the caps, shortened cylinders and cones added after them.
            List<Face> newFaces = new List<Face>(candidate.Faces);
            foreach (KeyValuePair<Face, Face> replacement in replacementCaps)
            {
                // Each cap takes the attributes of the plane it replaces; a failure to copy is
                // ignored and the cap is still used.
                try { replacement.Value.CopyAttributes(replacement.Key); }
                catch { }
                newFaces.Add(replacement.Value);
            }

            for (int sectionIndex = 0; sectionIndex < sections.Count; sectionIndex++)
            {
                CylinderLoopChamferSection section = sections[sectionIndex];
                // VBody is the cylinder v of cylinderCenter, the height where the shortened
                // cylinder meets the cone.
                GeoPoint2D coneOnCylinder = section.Cylinder.PositionOf(cylinderCenter);
                section.VBody = coneOnCylinder.y;

                if (!TryMakeShortenedCylinderChamferFace(section, out Face shortenedCylinder))
                {
                    if (trace != null) trace("local circular loop failed: cylinder segment");
                    return false;
                }
                try { shortenedCylinder.CopyAttributes(section.CylinderFace); }
                catch { }
                newFaces.Add(shortenedCylinder);

                if (!TryMakeConicalChamferSectionFace(
                        connectingSurface,
                        sharedEdgePoint,
                        cylinderCenter,
                        section.SourceEdge,
                        section.PlaneFace,
                        sharedRadius,
                        planeOffsetAlongX,
                        out Face conical))
                {
                    if (trace != null) trace("local circular loop failed: cone segment");
                    return false;
                }
                try
                {
                    // Cones inherit the cylinder face's attributes except the entry keyed
                    // "RalveLin.RememberFace", which is removed from the copy.
                    conical.CopyAttributes(section.CylinderFace);
                    conical.UserData.Remove("RalveLin.RememberFace");
                }
                catch { }
                newFaces.Add(conical);
            }

            Face[] workingFaces = newFaces.ToArray();
            BoundingCube sourceExtent = sourceShell.GetExtent(0.0);
            // Joining tolerance grows with model size: an extent of size 1000 gives 1e-5, unless
            // eps*100 is larger.
            double connectPrecision = Math.Max(Precision.eps * 100.0, sourceExtent.Size * 1e-8);
            // New faces start with separate, single-sided edges; joining makes coincident edges
            // shared so the shell can close.
            TryConnectAnalyticSharedEdges(workingFaces, connectPrecision, trace);
            Shell result = Shell.Construct();
            result.CopyAttributes(sourceShell);
            result.SetFaces(workingFaces);
            // Orientation failures are ignored here; the later gates decide whether the result is
            // accepted.
            try { result.AssertOutwardOrientation(); }
            catch { }
            int oldFaceCount = sourceShell.Faces == null ? 0 : sourceShell.Faces.Length;

            // Exact volume data is available only when the edge lengths add up to a full turn:
            // radius 10 needs a total of about 62.83 within eps*10.
            bool hasExactMeasureData = Math.Abs(edges.Sum(e => e.Curve3D.Length) - 2.0 * Math.PI * sharedRadius) <= Precision.eps * 10.0;
            // Gathers the given faces into a separate shell to measure their volume; clones go in,
            // so the faces themselves are not given to that shell.
            double PatchVolume(IEnumerable<Face> faces)
            {
                Shell patch = Shell.Construct();
                patch.SetFaces(faces.Select(fc => (Face)fc.Clone()).ToArray());
                return patch.Volume(Precision.eps);
            }
            bool removedVolumeAlreadyValidated = false;
            double preValidationVolume = double.NaN;
            if (hasExactMeasureData)
            {
                // Removed volume is the volume of the old plane and cylinder faces minus the
                // volume of the faces that replace them.
                double removedVolume = PatchVolume(removedPlaneFaces.Concat(removedCylinderFaces)) -
                    PatchVolume(workingFaces.Skip(candidate.Faces.Length));
                double height = Math.Abs(planeOffsetAlongX - sharedRadius);
                // This is a frustum ring volume: πd(R·h ± h²/3) with h = |capRadius − R|, plus
                // when the cap circle is larger. Example R 10, d 2, capRadius 12: π·2·(20 + 4/3) ≈
                // 134.04.
                double expectedRemovedVolume = Math.PI * cylinderDist *
                    (sharedRadius * height + (planeOffsetAlongX > sharedRadius ? 1.0 : -1.0) * height * height / 3.0);
                // Relative tolerance 1e-7 of the expected value, but never below 1e-6; NaN or
                // infinite results fail.
                removedVolumeAlreadyValidated = Double.IsFinite(removedVolume) &&
                    Math.Abs(removedVolume - expectedRemovedVolume) <=
                    Math.Max(1e-6, expectedRemovedVolume * 1e-7);
                if (!removedVolumeAlreadyValidated)
                {
                    if (trace != null) trace("local circular chamfer volume rejected removed=" + removedVolume.ToString("G17") + " expected=" + expectedRemovedVolume.ToString("G17"));
                    return false;
                }
            }
            else
            {
                // Without a full turn, the source volume is stored so
                // IsReasonableCylinderChamferResult can compare against it.
                preValidationVolume = GetCylinderChamferValidationVolume(sourceShell);
            }

            // The result may not carry more approximated (surface-intersection or projected)
            // curves than the source had.
            int sourceDegradedEdgeCount = CountDegradedBRepEdges(sourceShell);
            int candidateDegradedEdgeCount = CountDegradedBRepEdges(result);
            if (candidateDegradedEdgeCount > sourceDegradedEdgeCount)
            {
                if (trace != null) trace("local circular loop rejected by analytic edge gate source=" + sourceDegradedEdgeCount.ToString() + " candidate=" + candidateDegradedEdgeCount.ToString());
                return false;
            }

            // A volume-checked result only needs no open edges except poles and more faces than
            // before; otherwise IsReasonableCylinderChamferResult decides.
            if (!(removedVolumeAlreadyValidated
                ? !result.HasOpenEdgesExceptPoles() && result.Faces.Length > oldFaceCount
                : IsReasonableCylinderChamferResult(oldFaceCount, preValidationVolume, result)))
            {
                if (trace != null) trace("local circular loop rejected faces=" + (result.Faces == null ? "null" : result.Faces.Length.ToString()) + " open=" + result.HasOpenEdgesExceptPoles().ToString() + " volume=" + GetCylinderChamferValidationVolume(result).ToString("G17", System.Globalization.CultureInfo.InvariantCulture));
                if (trace != null)
                {
                    // Diagnostics only: each open edge is reported with its face index, surface
                    // and curve types, ends and midpoint.
                    Edge[] openEdges = result.OpenEdgesExceptPoles;
                    for (int openIndex = 0; openIndex < openEdges.Length; openIndex++)
                    {
                        Edge openEdge = openEdges[openIndex];
                        trace("local circular loop open[" + openIndex.ToString() + "] face=" + Array.IndexOf(result.Faces, openEdge.PrimaryFace).ToString() + " surface=" + (openEdge.PrimaryFace?.Surface?.GetType().Name ?? "null") + " curve=" + (openEdge.Curve3D?.GetType().Name ?? "null") + " start=" + (openEdge.Curve3D?.StartPoint.ToString() ?? "null") + " end=" + (openEdge.Curve3D?.EndPoint.ToString() ?? "null") + " middle=" + (openEdge.Curve3D?.PointAt(0.5).ToString() ?? "null"));
                    }
                }
                return false;
            }

            try
            {
                // A false result and a thrown exception from CheckConsistency both reject the
                // shell.
                if (!result.CheckConsistency())
                {
                    if (trace != null) trace("local circular loop rejected by CheckConsistency");
                    return false;
                }
            }
            catch (Exception ex)
            {
                if (trace != null) trace("local circular loop consistency exception " + ex.GetType().Name + ": " + ex.Message);
                return false;
            }

            // If Contains throws, the check is skipped and the result is still accepted.
            try { if (!result.Contains(capEdgePoint)) { if (trace != null) trace("local circular loop keep point outside result"); return false; } }
            catch { }
            rebuilt = result;
            return true;
        }

        /// <summary>
        /// Joins single-sided analytic edges of different faces that have the same geometry, so the
        /// later face takes the earlier face's edge. It runs at most four passes and stops early
        /// after a pass with no join; the join count is traced.
        /// </summary>
        private static void TryConnectAnalyticSharedEdges(Face[] faces, double precision, Action<string> trace)
        {
            if (faces == null || faces.Length < 2) return;

            int joins = 0;
            for (int pass = 0; pass < 4; pass++)
            {
                bool changed = false;
                List<Tuple<Face, Edge>> candidates = new List<Tuple<Face, Edge>>();
                for (int fi = 0; fi < faces.Length; fi++)
                {
                    Face face = faces[fi];
                    if (face == null || face.Edges == null) continue;
                    foreach (Edge edge in face.Edges)
                    {
                        if (!IsAnalyticConnectCandidate(edge)) continue;
                        // Only edges still missing one face are candidates; edges already shared
                        // are left alone.
                        if (edge.PrimaryFace == null || edge.SecondaryFace == null)
                            candidates.Add(new Tuple<Face, Edge>(face, edge));
                    }
                }

                for (int i = 0; i < candidates.Count; i++)
                {
                    Face facei = candidates[i].Item1;
                    Edge edgei = candidates[i].Item2;
                    if (!IsAnalyticConnectCandidate(edgei)) continue;
                    // Re-checked because a join earlier in this pass may already have given this
                    // edge its second face.
                    if (edgei.PrimaryFace != null && edgei.SecondaryFace != null) continue;
                    for (int j = i + 1; j < candidates.Count; j++)
                    {
                        Face facej = candidates[j].Item1;
                        Edge edgej = candidates[j].Item2;
                        // Two edges of the same face are never joined to each other.
                        if (facei == facej) continue;
                        if (!IsAnalyticConnectCandidate(edgej)) continue;
                        if (edgej.PrimaryFace != null && edgej.SecondaryFace != null) continue;
                        if (!SameAnalyticEdgeGeometry(edgei, edgej, precision)) continue;
                        // After the first geometric match the inner search stops whether UseEdge
                        // succeeds or not, so each edge is tried against at most one partner per
                        // pass.
                        if (!facej.UseEdge(edgei)) break;
                        joins++;
                        changed = true;
                        break;
                    }
                }

                if (!changed) break;
            }

            if (joins > 0 && trace != null)
                trace("local circular loop analytic edge joins=" + joins.ToString());
        }

        /// <summary>
        /// Accepts lines, ellipses, surface curves and dual-surface curves; every other curve kind,
        /// and null, is never joined.
        /// </summary>
        private static bool IsAnalyticConnectCandidate(Edge edge)
        {
            if (edge == null || edge.Curve3D == null) return false;
            return edge.Curve3D is Line || edge.Curve3D is Ellipse ||
                   edge.Curve3D is SurfaceCurve || edge.Curve3D is InterpolatedDualSurfaceCurve;
        }

        /// <summary>
        /// Two edges match when their ends coincide in either direction and each curve's midpoint
        /// lies on the other curve. Any exception counts as no match.
        /// </summary>
        private static bool SameAnalyticEdgeGeometry(Edge a, Edge b, double precision)
        {
            if (a == null || b == null || a.Curve3D == null || b.Curve3D == null) return false;
            try
            {
                double tol = Math.Max(precision, Precision.eps * 100.0);
                GeoPoint as_ = a.Curve3D.StartPoint;
                GeoPoint ae = a.Curve3D.EndPoint;
                GeoPoint bs = b.Curve3D.StartPoint;
                GeoPoint be = b.Curve3D.EndPoint;
                // Ends are compared both ways, so an edge and its reverse still match.
                double sameDirection = (as_ | bs) + (ae | be);
                double oppositeDirection = (as_ | be) + (ae | bs);
                // The limit is 4·tol on the summed end gaps: with tol 1e-5, gaps adding up to more
                // than 4e-5 reject the pair.
                if (Math.Min(sameDirection, oppositeDirection) > tol * 4.0) return false;

                // Matching ends alone would accept two different curves between the same points,
                // such as two halves of a circle; the midpoint test rejects that.
                GeoPoint sampleA = a.Curve3D.PointAt(0.5);
                GeoPoint sampleB = b.Curve3D.PointAt(0.5);
                double distAtoB = b.Curve3D.DistanceTo(sampleA);
                double distBtoA = a.Curve3D.DistanceTo(sampleB);
                return distAtoB <= tol * 4.0 && distBtoA <= tol * 4.0;
            }
            catch { return false; }
        }

        /// <summary>
        /// Counts approximated curves: each edge's 3D curve once, but its 2D curve once per face
        /// that uses it. A shared edge can therefore add up to three.
        /// </summary>
        private static int CountDegradedBRepEdges(Shell shell)
        {
            if (shell == null || shell.Faces == null) return 0;
            int count = 0;
            HashSet<Edge> seen = new HashSet<Edge>();
            for (int fi = 0; fi < shell.Faces.Length; fi++)
            {
                Face face = shell.Faces[fi];
                if (face == null || face.Edges == null) continue;
                foreach (Edge edge in face.Edges)
                {
                    if (edge == null) continue;
                    // The seen set ensures that only the 3D curve is counted once; the 2D count
                    // below runs for every face use.
                    if (seen.Add(edge))
                    {
                        if (IsDegraded3DCurve(edge.Curve3D)) count++;
                    }
                    try
                    {
                        ICurve2D c2 = edge.Curve2D(face);
                        if (IsDegraded2DCurve(c2)) count++;
                    }
                    catch { }
                }
            }
            return count;
        }

        /// <summary>
        /// Surface-intersection curves, and any type whose name contains "ProjectedCurve", count as
        /// degraded; lines and circles do not.
        /// </summary>
        private static bool IsDegraded3DCurve(ICurve curve)
        {
            if (curve == null) return false;
            if (curve is SurfaceCurve || curve is InterpolatedDualSurfaceCurve) return true;
            string name = curve.GetType().Name;
            return name.IndexOf("ProjectedCurve", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>
        /// 2D curves are judged only by their type name.
        /// </summary>
        private static bool IsDegraded2DCurve(ICurve2D curve)
        {
            if (curve == null) return false;
            string name = curve.GetType().Name;
            return name.IndexOf("ProjectedCurve", StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>
        /// Gives the u range the edge covers on the cylinder face; it fails on null input, a
        /// missing 2D curve, non-finite ends or a span below eps.
        /// </summary>
        private static bool TryGetCylinderEdgeUInterval(Edge edge, Face cylinderFace, out double uMin, out double uMax)
        {
            uMin = 0.0;
            uMax = 0.0;
            if (edge == null || cylinderFace == null) return false;
            // The circle's curve on the cylinder runs at one height; its ends give the interval, whatever kind of curve
            // carries it (a boolean's edge has a projected one, not a line).
            ICurve2D p = edge.Curve2D(cylinderFace);
            if (p == null) return false;
            double a = p.StartPoint.x;
            double b = p.EndPoint.x;
            // Non-finite u values would spread into the rectangle built for the shortened
            // cylinder, so they end the attempt here.
            if (double.IsNaN(a) || double.IsNaN(b) || double.IsInfinity(a) || double.IsInfinity(b)) return false;
            // A closed edge with a span near 2π is a full-turn pcurve. Taking min and max would be
            // wrong if the seam is shifted, so the whole [0, 2π] is returned.
            if (Math.Abs(b - a) > Math.PI * 1.5 && Math.Abs(b - a) < Math.PI * 2.5 &&
                edge.Curve3D != null && (edge.Curve3D.StartPoint | edge.Curve3D.EndPoint) < Precision.eps)
            {
                // A wrap-around pcurve must not be abs-min/max'ed by callers.
                // The loop chamfer operates on a complete cylindrical corner.
                uMin = 0.0;
                uMax = 2.0 * Math.PI;
                return true;
            }
            // An open edge uses its ends sorted: u from 5.5 to 0.8 gives uMin 0.8 and uMax 5.5.
            uMin = Math.Min(a, b);
            uMax = Math.Max(a, b);
            if (uMax - uMin < Precision.eps) return false;
            return true;
        }

        /// <summary>
        /// Builds a plane face like planeFace but with its first hole that matches the source
        /// circle rescaled to capRadius; the outline and other holes are cloned unchanged.
        /// </summary>
        private static bool TryMakeChamferedCylinderCapFace(Face planeFace, GeoPoint centerOnCap, double sourceRadius, double capRadius, out Face capFace)
        {
            capFace = null;
            if (planeFace == null || planeFace.Area == null) return false;

            GeoPoint2D centerInPlane = planeFace.Surface.PositionOf(centerOnCap);
            // Radii are measured in the plane's own 2D coordinates by mapping points one radius
            // along DirectionX, so a scaled plane parameter system still gives correct 2D radii.
            GeoPoint2D sourceCurvePoint = planeFace.Surface.PositionOf(centerOnCap + sourceRadius * ((PlaneSurface)planeFace.Surface).Plane.DirectionX);
            GeoPoint2D capCurvePoint = planeFace.Surface.PositionOf(centerOnCap + capRadius * ((PlaneSurface)planeFace.Surface).Plane.DirectionX);
            double sourceRadiusInPlane = centerInPlane | sourceCurvePoint;
            double capRadiusInPlane = centerInPlane | capCurvePoint;
            if (sourceRadiusInPlane <= Precision.eps || capRadiusInPlane <= Precision.eps) return false;

            Border[] holes = planeFace.Area.Holes;
            Border[] modified = new Border[holes.Length];
            bool scaledOne = false;
            for (int i = 0; i < holes.Length; i++)
            {
                // Only the first hole that lies on the source circle is scaled; later matches are
                // cloned as they are.
                if (!scaledOne && TryScaleCircularHoleBorder(holes[i], centerInPlane, sourceRadiusInPlane, capRadiusInPlane, out Border scaled))
                {
                    modified[i] = scaled;
                    scaledOne = true;
                }
                else modified[i] = holes[i].Clone();
            }
            // A plane with no matching hole fails, so the caller can try the outer variant.
            if (!scaledOne) return false;

            capFace = Face.MakeFace(planeFace.Surface.Clone(), new SimpleShape(planeFace.Area.Outline.Clone(), modified));
            return capFace != null;
        }

        /// <summary>
        /// Handles a hole-free plane bounded by the source circle, such as an end disc, by scaling
        /// its whole area about the centre. The plane must own one of the loop's source edges in
        /// its outline.
        /// </summary>
        private static bool TryMakeChamferedCylinderOuterCapFace(Face planeFace, IEnumerable<CylinderLoopChamferSection> sections, GeoPoint centerOnCap, double sourceRadius, double capRadius, out Face capFace)
        {
            capFace = null;
            PlaneSurface planeSurface = planeFace?.Surface as PlaneSurface;
            if (planeSurface == null || planeFace.Area == null || planeFace.Area.Holes.Length != 0 ||
                sections == null || sourceRadius <= Precision.eps || capRadius <= Precision.eps) return false;

            bool ownsLoopEdge = false;
            // Ownership is checked by reference against the outline edges of this exact face
            // object.
            Edge[] outlineEdges = planeFace.GetOutlineEdgesReference();
            foreach (CylinderLoopChamferSection section in sections)
            {
                if (!ReferenceEquals(section?.PlaneFace, planeFace) || section.SourceEdge == null) continue;
                for (int i = 0; i < outlineEdges.Length; i++)
                {
                    if (ReferenceEquals(outlineEdges[i], section.SourceEdge))
                    {
                        ownsLoopEdge = true;
                        break;
                    }
                }
                if (ownsLoopEdge) break;
            }
            if (!ownsLoopEdge) return false;

            GeoPoint2D center = planeFace.Surface.PositionOf(centerOnCap);
            GeoPoint2D sourceCurvePoint = planeFace.Surface.PositionOf(centerOnCap + sourceRadius * planeSurface.Plane.DirectionX);
            double sourceRadiusInPlane = center | sourceCurvePoint;
            if (sourceRadiusInPlane <= Precision.eps) return false;

            Border outline = planeFace.Area.Outline;
            // Every outline segment must lie on the source circle within this tolerance; one
            // segment that does not rejects the face.
            double acceptance = Math.Max(Precision.eps * 100.0, sourceRadiusInPlane * 1e-7);
            bool hadCircularBoundary = false;
            for (int i = 0; i < outline.Count; i++)
            {
                ICurve2D b = outline[i];
                if (b is Arc2D a)
                {
                    if ((a.Center | center) > acceptance ||
                        Math.Abs(a.Radius - sourceRadiusInPlane) > acceptance) return false;
                    hadCircularBoundary = true;
                }
                else if (b is Circle2D circle)
                {
                    if ((circle.Center | center) > acceptance ||
                        Math.Abs(circle.Radius - sourceRadiusInPlane) > acceptance) return false;
                    hadCircularBoundary = true;
                }
                else if (b is EllipseArc2D e)
                {
                    // an arc of the circle given as an ellipse arc (the halves of the program's own cylinder's cap)
                    if ((e.Center | center) > acceptance || Math.Abs(e.MajorAxis.Length - sourceRadiusInPlane) > acceptance ||
                        Math.Abs(e.MinorAxis.Length - sourceRadiusInPlane) > acceptance) return false;
                    hadCircularBoundary = true;
                }
                else if (b is Line2D)
                {
                    // Lines are allowed only when each end is at the centre or on the circle, like
                    // a seam or radius line.
                    double startRadius = center | b.StartPoint;
                    double endRadius = center | b.EndPoint;
                    bool startOnOldOrScaledCircle = startRadius <= acceptance ||
                        Math.Abs(startRadius - sourceRadiusInPlane) <= acceptance;
                    bool endOnOldOrScaledCircle = endRadius <= acceptance ||
                        Math.Abs(endRadius - sourceRadiusInPlane) <= acceptance;
                    if (!startOnOldOrScaledCircle || !endOnOldOrScaledCircle) return false;
                }
                else return false;
            }
            // At least one circular segment is needed, so an outline made only of lines fails.
            if (!hadCircularBoundary) return false;

            // The scale uses the 3D radii: R 10 and capRadius 8 give 0.8. A NaN scale also fails
            // the test below.
            double scale = capRadius / sourceRadius;
            if (!(scale > 0.0)) return false;
            SimpleShape capArea = planeFace.Area.GetModified(ModOp2D.Scale(center, scale));
            capFace = Face.MakeFace(planeFace.Surface.Clone(), capArea);
            return capFace != null;
        }

        /// <summary>
        /// Rebuilds a hole border at targetRadius about center; it fails if any segment is not an
        /// arc, circle or ellipse arc on the source circle.
        /// </summary>
        private static bool TryScaleCircularHoleBorder(Border source, GeoPoint2D center, double sourceRadius, double targetRadius, out Border scaled)
        {
            scaled = null;
            if (source == null || source.Count == 0 || sourceRadius <= Precision.eps || targetRadius <= Precision.eps) return false;

            ICurve2D[] curves = new ICurve2D[source.Count];
            double acceptance = Math.Max(Precision.eps * 100.0, sourceRadius * 1e-7);
            for (int i = 0; i < source.Count; i++)
            {
                if (source[i] is Arc2D a)
                {
                    if ((a.Center | center) > acceptance) return false;
                    if (Math.Abs(a.Radius - sourceRadius) > acceptance) return false;
                    // Arcs keep their start parameter and sweep, so the new border covers the same
                    // angles at the new radius.
                    curves[i] = new Arc2D(center, targetRadius, new Angle(a.StartParameter), a.SweepAngle);
                }
                else if (source[i] is Circle2D circle)
                {
                    if ((circle.Center | center) > acceptance) return false;
                    if (Math.Abs(circle.Radius - sourceRadius) > acceptance) return false;
                    curves[i] = new Circle2D(center, targetRadius);
                }
                else if (source[i] is EllipseArc2D e)
                {
                    // an arc of the circle given as an ellipse arc (a boolean's edge): scaled about the centre
                    if ((e.Center | center) > acceptance) return false;
                    if (Math.Abs(e.MajorAxis.Length - sourceRadius) > acceptance || Math.Abs(e.MinorAxis.Length - sourceRadius) > acceptance) return false;
                    // Ellipse arcs are scaled about the centre by targetRadius/sourceRadius, which
                    // keeps their angular span.
                    curves[i] = e.GetModified(ModOp2D.Scale(center, targetRadius / sourceRadius));
                }
                else return false;
            }

            scaled = new Border(curves);
            return true;
        }

        /// <summary>
        /// Makes the part of the cylinder beyond the chamfer as a u–v rectangle, from the section's
        /// u range and the v range on the side away from the cap.
        /// </summary>
        private static bool TryMakeShortenedCylinderChamferFace(CylinderLoopChamferSection section, out Face face)
        {
            face = null;
            if (section == null || section.CylinderFace == null || section.Cylinder == null) return false;
            BoundingRect region = section.CylinderFace.Area.GetExtent();
            double vMin, vMax;
            // The side is chosen by comparing VBody with VCap. Example: VCap 0, VBody 2 and face
            // top 30 give v from 2 to 30. With VBody below VCap the range runs from the face
            // bottom up to VBody.
            if (section.VBody > section.VCap)
            {
                vMin = section.VBody;
                vMax = region.Top;
            }
            else
            {
                vMin = region.Bottom;
                vMax = section.VBody;
            }
            // A rectangle of zero height means nothing of the cylinder is left beyond the chamfer,
            // and that case fails.
            if (Math.Abs(vMax - vMin) < Precision.eps) return false;
            // Only the face's v extent is used; the rectangle takes u from UMin and UMax, not from
            // the face's original trim.
            face = Face.MakeFace(section.Cylinder.Clone(), new SimpleShape(Border.MakeRectangle(section.UMin, section.UMax, Math.Min(vMin, vMax), Math.Max(vMin, vMax))));
            return face != null;
        }
    }
}
