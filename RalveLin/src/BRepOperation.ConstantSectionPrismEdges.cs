/*
 * Rounds straight edges between planar faces of a shell with a given radius by building a
 * replacement shell, using two independent strategies that give up by returning null or the result
 * of a Reject helper when their preconditions fail. The first treats the shell as a straight prism
 * of constant cross-section: it cuts circular pockets out of one end cap's profile, extrudes the
 * trimmed cap again and copies attributes from matching source faces. The second edits a clone in
 * place: where a selected edge bounds a planar strip already tangent to a cylinder of the same
 * radius, that strip becomes a further quarter cylinder and the edge's vertices move. Both check
 * topology, volume and bounding extent before returning, and report a summary through trace.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin {
    public partial class BRepOperation : OctTree<BRepItem> {

        /// <summary>
        /// Returns a new shell for the case where the whole source is one prism whose selected
        /// edges all run its full length along a common axis; null or a rejection result otherwise.
        /// </summary>
        private static GeoObject.Shell TryRoundConstantSectionPrismEdgesAdjacentToRoundedWalls(GeoObject.Shell source, Edge[] selected, double radius, Action<string> trace) {
            // Every selected edge must be a line whose two adjacent faces are both planes; any
            // other curve or surface rejects the whole selection.
            if (source == null || selected == null || selected.Length == 0 || radius <= Precision.eps || selected.Any(edge => !((edge?.Curve3D is GeoObject.Line) && (edge.PrimaryFace?.Surface is GeoObject.PlaneSurface) && (edge.SecondaryFace?.Surface is GeoObject.PlaneSurface)))) return null;
            // Tolerance scales with the radius but has a floor: for radius 2 it is the larger of
            // eps*1000 and 2e-7.
            double tolerance = Math.Max(Precision.eps * 1000d, Math.Abs(radius) * 1e-7);
            // The first selected edge fixes the prism axis and length; every other edge is
            // measured against it.
            GeoPoint first = selected[0].Vertex1.Position, second = selected[0].Vertex2.Position;
            GeoVector delta = second - first;
            double length = delta.Length;
            if (length <= tolerance) return null;
            GeoVector axis = delta / length;
            GeoPoint[] primaryCut = new GeoPoint[selected.Length], tangentCut = new GeoPoint[selected.Length];
            for (int i = 0; i < selected.Length; ++i) {
                Edge edge = selected[i];
                GeoVector edgeDelta = edge.Vertex2.Position - edge.Vertex1.Position;
                // Each edge must match the first edge's length within ten tolerances and be
                // parallel to the axis in either direction, so |cos| may differ from 1 by at most
                // 1e-8.
                if (edgeDelta.IsNullVector() || Math.Abs(edgeDelta.Length - length) > tolerance * 10d || Math.Abs(Math.Abs(edgeDelta.Normalized * axis) - 1d) > 1e-8) return null;
                // v1 and v2 are the edge end points' positions along the axis, measured from the
                // first edge's start.
                double v1 = (edge.Vertex1.Position - first) * axis, v2 = (edge.Vertex2.Position - first) * axis;
                // An edge may run either way, but it must span exactly from axial position 0 to
                // position length; an edge that starts or ends partway along rejects the
                // selection.
                bool direct = Math.Abs(v1) <= tolerance * 10d && Math.Abs(v2 - length) <= tolerance * 10d;
                bool inverse = Math.Abs(v2) <= tolerance * 10d && Math.Abs(v1 - length) <= tolerance * 10d;
                if (!direct && !inverse) return null;
                // primaryCut gathers the end points lying at axial position 0 and tangentCut those
                // at position length, whatever each edge's own direction.
                primaryCut[i] = direct ? edge.Vertex1.Position : edge.Vertex2.Position;
                tangentCut[i] = direct ? edge.Vertex2.Position : edge.Vertex1.Position;
            }
            // Each cap is looked up by the local function below, using the end points of one prism
            // end.
            GeoObject.Face firstCap = MakeParallelCap(primaryCut), secondCap = MakeParallelCap(tangentCut);
            // Both ends resolving to the same face means no proper pair of end caps was found.
            if (firstCap == null || secondCap == null || ReferenceEquals(firstCap, secondCap)) return null;
            double firstArea = Math.Abs(firstCap.Area.Area), secondArea = Math.Abs(secondCap.Area.Area);
            double sourceVolume = Math.Abs(source.Volume(tolerance));
            double prismVolume = firstArea * length;
            // For a cap area of 100 and length 10, the prism volume is 1000 and the volume
            // tolerance is the larger of 1e-4 and tolerance*100*10.
            double volumeTolerance = Math.Max(prismVolume * 1e-7, tolerance * Math.Max(firstArea, 1d) * 10d);
            // Equal cap areas and a source volume equal to cap area times length show the shell is
            // a straight prism with no other features; anything else rejects.
            if (firstArea <= tolerance * tolerance || Math.Abs(firstArea - secondArea) > Math.Max(firstArea * 1e-8, tolerance * tolerance) ||
                Math.Abs(sourceVolume - prismVolume) > volumeTolerance) return null;
            // The section starts as a copy of the first cap's 2D area; each edge subtracts one
            // pocket from it, and the final profile is extruded again.
            Shapes.CompoundShape sectionMaterial = new Shapes.CompoundShape(firstCap.Area.Clone());
            // consumed counts edges where a fillet swallows one adjacent face completely;
            // boundaryConsumed counts edges where at least one adjacent face passes
            // IsBoundaryDesignatedConvexFillet.
            int consumed = 0, boundaryConsumed = 0;
            for (int index = 0; index < selected.Length; ++index) {
                Edge edge = selected[index];
                bool firstDegenerate = IsBoundaryDesignatedConvexFillet(edge.PrimaryFace, edge);
                bool secondDegenerate = IsBoundaryDesignatedConvexFillet(edge.SecondaryFace, edge);
                if (firstDegenerate || secondDegenerate) ++boundaryConsumed;
                GeoPoint axial = primaryCut[index];
                // The edge midpoint is the probe used to find the inward directions on both faces
                // and to test the edge for concavity.
                GeoPoint probe = edge.Curve3D.PointAt(.5);
                // Any failure to get both inward directions or the fillet dimensions, or an edge
                // that IsConcavePlanePlaneEdge reports as concave, rejects the selection.
                if (!TryGetInwardDirectionOnFace(edge.PrimaryFace, edge, probe, axis, out GeoVector axisToFirst) ||
                    !TryGetInwardDirectionOnFace(edge.SecondaryFace, edge, probe, axis, out GeoVector axisToSecond) ||
                    !TryGetPocketFilletDimensions(axisToFirst, axisToSecond, radius, out double firstDepth, out double inset) ||
                    IsConcavePlanePlaneEdge(source, probe, axisToFirst, radius, axisToSecond, radius)) return null;
                // The roll points are where the fillet meets each face, both at the same distance
                // firstDepth from the edge end point on the first cap.
                GeoPoint firstRoll = axial + firstDepth * axisToFirst, secondRoll = axial + firstDepth * axisToSecond;
                // The arc center sits inset along the sum of the two inward directions, between
                // the two faces.
                GeoPoint center = axial + inset * (axisToFirst + axisToSecond);
                GeoVector centerToFirst = firstRoll - center, centerToSecond = secondRoll - center;
                // A null cross product means the center and both roll points lie on one line, so
                // no arc plane exists.
                GeoVector cross = centerToFirst ^ centerToSecond;
                if (centerToFirst.IsNullVector() || centerToSecond.IsNullVector() || cross.IsNullVector()) return null;
                cross.Norm();
                // transverse lies in the arc plane, perpendicular to centerToFirst and on the side
                // of centerToSecond, so angles from 0 up to sweep run from the first roll point
                // toward the second.
                GeoVector transverse = cross ^ centerToFirst;
                if (transverse.IsNullVector()) return null;
                transverse.Norm();
                // The cosine is clamped to [-1, 1] before Acos so rounding cannot produce NaN; for
                // perpendicular vectors, for example, sweep is pi/2.
                double sweep = Math.Acos(Math.Max(-1, Math.Min(1, centerToFirst.Normalized * centerToSecond.Normalized)));
                // Sweeps of about zero or of pi and above are rejected.
                if (sweep <= Precision.eps || sweep >= Math.PI) return null;
                GeoObject.Ellipse arc = GeoObject.Ellipse.Construct();
                arc.SetArcPlaneCenterRadiusAngles(new Plane(center, centerToFirst, transverse), center, radius, 0, sweep);
                // The pocket is a closed loop: from the edge end point to the first roll point,
                // along the arc, and from the second roll point back to the edge end point.
                Shapes.SimpleShape cut = MakeProjectedCutShape(firstCap, new GeoObject.ICurve[] {
                    GeoObject.Line.TwoPoints(axial, firstRoll), arc, GeoObject.Line.TwoPoints(secondRoll, axial) });
                if (cut == null) return RejectConcaveWall("section cut construction failed");
                // Area is summed before and after subtraction so a pocket that removes nothing can
                // be detected.
                double before = sectionMaterial.SimpleShapes.Sum(shape => Math.Abs(shape.Area));
                sectionMaterial = Shapes.CompoundShape.Difference(sectionMaterial, new Shapes.CompoundShape(cut), tolerance);
                if (sectionMaterial == null || sectionMaterial.Empty) return RejectConcaveWall("section difference removed the complete profile");
                double after = sectionMaterial.SimpleShapes.Sum(shape => Math.Abs(shape.Area));
                if (before - after <= tolerance * tolerance) return RejectConcaveWall("section difference did not remove material");
                // A roll point off its face means the fillet would take up that entire face, which
                // is accepted only when IsBoundaryDesignatedConvexFillet held for that face.
                bool firstIntact = FaceContainsPoint3D(edge.PrimaryFace, firstRoll, tolerance * 10d);
                bool secondIntact = FaceContainsPoint3D(edge.SecondaryFace, secondRoll, tolerance * 10d);
                if ((!firstIntact && !firstDegenerate) || (!secondIntact && !secondDegenerate)) return null;
                if (!firstIntact || !secondIntact) ++consumed;
            }
            // At least one edge must border such a face; otherwise this strategy does not apply.
            if (boundaryConsumed == 0) return null;
            // The pockets must leave exactly one connected profile, since one face is rebuilt from
            // it.
            if (sectionMaterial.SimpleShapes.Length != 1) return RejectConcaveWall("section difference split the source profile");
            // The trimmed profile is placed on a copy of the first cap's plane and extruded along
            // delta, the first edge's vector, so it reaches the other end.
            GeoObject.Face rebuiltCap = GeoObject.Face.MakeFace(firstCap.Surface.Clone(), sectionMaterial.SimpleShapes[0]);
            if (rebuiltCap == null) return RejectConcaveWall("rebuilt cap construction failed");
            rebuiltCap.CopyAttributes(firstCap);
            GeoObject.Solid solid = GeoObject.Make3D.MakePrism(rebuiltCap, delta, null, false) as GeoObject.Solid;
            if (solid?.Shells == null || solid.Shells.Length != 1) return RejectConcaveWall("analytic prism reconstruction failed");
            GeoObject.Shell result = solid.Shells[0];
            result.CopyAttributes(source);
            int mapped = 0;
            // Each new face takes its attributes from the source face it matches; faces that match
            // none keep their own attributes.
            foreach (GeoObject.Face face in result.Faces) {
                GeoPoint2D uv; GeoPoint point;
                // Faces with no inner point or no point on their surface are skipped.
                try { uv = face.Area.GetSomeInnerPoint(); point = face.Surface.PointAt(uv); } catch { continue; }
                GeoObject.Face designated = null;
                if (face.Surface is GeoObject.PlaneSurface plane) {
                    GeoVector normal = plane.Plane.Normal; if (!normal.IsNullVector()) {
                        // A plane whose normal is parallel to the axis is an end cap; its distance
                        // to the first or last cut points decides which source cap it inherits
                        // from.
                        normal.Norm(); if (Math.Abs(normal * axis) > 1 - 1e-8) {
                            if (Math.Abs(plane.Plane.Distance(primaryCut[0])) <= tolerance * 10d) designated = firstCap;
                            else if (Math.Abs(plane.Plane.Distance(tangentCut[0])) <= tolerance * 10d) designated = secondCap; } } }
                if (designated == null) foreach (GeoObject.Face source2 in source.Faces) {
                    // The first test is surface identity over both extents; exceptions count as no
                    // match.
                    bool same; try { same = source2.Surface.SameGeometry(source2.Area.GetExtent(), face.Surface, face.Area.GetExtent(), tolerance, out _); } catch { same = false; }
                    // Otherwise the face's inner point is projected onto the source surface and
                    // must lie within ten tolerances of it, with normals parallel in either sense,
                    // |cos| at least 0.999999.
                    if (!same) { try { GeoPoint2D sourceUv = source2.Surface.PositionOf(point); GeoPoint sourcePoint = source2.Surface.PointAt(sourceUv); GeoVector stNormal = source2.Surface.GetNormal(sourceUv), faceNormal = face.Surface.GetNormal(uv); same = (sourcePoint | point) <= tolerance * 10d && !stNormal.IsNullVector() && !faceNormal.IsNullVector() && Math.Abs(stNormal.Normalized * faceNormal.Normalized) >= .999999; } catch { same = false; } }
                    // A matching surface is not enough; the point must also lie inside that source
                    // face, and the first such face wins.
                    if (same && FaceContainsPoint3D(source2, point, tolerance * 10d)) { designated = source2; break; } }
                if (designated != null) { face.CopyAttributes(designated); ++mapped; }
            }
            // Caches are cleared, vertices recalculated and orientation set outward before the
            // checks below, which depend on them.
            result.ClearEdgeCache(); result.RecalcVertices(); result.AssertOutwardOrientation();
            string reason = null;
            if (result.OpenEdgesExceptPoles.Length != 0 || !result.IsClosed || !result.CheckConsistency() || !GeoObject.BRepDiagnostics.ValidateShellStrict(result, tolerance, out reason)) return RejectConcaveWall("rebuilt prism validation failed" + (string.IsNullOrWhiteSpace(reason) ? string.Empty : ": " + reason));
            double resultVolume = Math.Abs(result.Volume(tolerance));
            // Rounding may only remove material: the result must be smaller than the source by
            // more than the volume tolerance but keep more than half of its volume.
            if (!double.IsFinite(resultVolume) || resultVolume >= sourceVolume - volumeTolerance || resultVolume <= sourceVolume * .5) return RejectConcaveWall("rebuilt prism volume is implausible");
            BoundingCube sourceExtent = source.GetExtent(0), resultExtent = result.GetExtent(0);
            // The rebuilt prism may not reach outside the source bounding box by more than
            // tolerance along any axis.
            if (resultExtent.Xmin < sourceExtent.Xmin - tolerance || resultExtent.Ymin < sourceExtent.Ymin - tolerance || resultExtent.Zmin < sourceExtent.Zmin - tolerance ||
                resultExtent.Xmax > sourceExtent.Xmax + tolerance || resultExtent.Ymax > sourceExtent.Ymax + tolerance || resultExtent.Zmax > sourceExtent.Zmax + tolerance) return RejectConcaveWall("rebuilt prism escaped the source extent");
            // At least one exact convex fillet cylinder of this radius is required per selected
            // edge.
            int analyticCylinders = result.Faces.Count(face => IsExactConvexFilletCylinder(face, radius, tolerance));
            if (analyticCylinders < selected.Length) return RejectConcaveWall("requested analytic fillet cylinders are missing");
            trace?.Invoke("constant-section rounded-wall: accepted edges=" + selected.Length + " consumed=" + consumed + " mappedFaces=" + mapped + " faces=" + result.Faces.Length);
            return result;
            // The cap at one end of the prism is the planar source face normal to the axis that
            // contains all the edge end points of that end.
            GeoObject.Face MakeParallelCap(IEnumerable<GeoPoint> cut) {
                // Faces are searched in source order, and the first plane normal to the axis that
                // contains every given point is returned.
                foreach (GeoObject.Face face in source.Faces) {
                    if (!(face.Surface is GeoObject.PlaneSurface plane)) continue;
                    GeoVector normal = plane.Plane.Normal;
                    if (normal.IsNullVector() || Math.Abs(normal.Normalized * axis) < 1 - 1e-8) continue;
                    if (cut.All(point => FaceContainsPoint3D(face, point, tolerance * 10d))) return face;
                }
                return null;
            }
        }

        /// <summary>
        /// Returns a rounded clone when each selected edge borders a planar strip whose opposite
        /// side already meets a cylinder of the same radius; the strip then becomes a second
        /// quarter of that cylinder's round.
        /// </summary>
        private static GeoObject.Shell TryRoundFullyConsumedPlanarStripsLocally(GeoObject.Shell source, Edge[] selected, double radius, Action<string> trace) {
            // Duplicate edges reject the call, since each edge rewrites its own strip once.
            if (source == null || selected == null || selected.Length == 0 || radius <= Precision.eps ||
                selected.Distinct().Count() != selected.Length || selected.Any(e => !(e?.Curve3D is GeoObject.Line))) return null;
            double tol = Precision.eps * 100.0;
            // First pass over the unmodified source: every edge must border a suitable strip, or
            // nothing is changed.
            if (!selected.All(delegate (Edge e) {
                    GeoVector direction = e.Curve3D.EndPoint - e.Curve3D.StartPoint;
                    foreach (GeoObject.Face a in new[] { e.PrimaryFace, e.SecondaryFace }) {
                        // A strip is a four-sided planar face without holes, bounded only by
                        // lines.
                        if (a?.Surface is GeoObject.PlaneSurface && a.HoleCount == 0 && a.OutlineEdges.Length == 4) {
                            if (!a.OutlineEdges.Any((Edge q) => !(q.Curve3D is GeoObject.Line))) {
                                GeoVector normal = a.Surface.GetNormal(a.Area.GetSomeInnerPoint()), normalUnit = normal.Normalized;
                                foreach (Edge s in a.OutlineEdges) {
                                    // Only the side opposite e, sharing no vertex with it, can be
                                    // the seam to the cylinder.
                                    if (s != e && s.Vertex1 != e.Vertex1 && s.Vertex1 != e.Vertex2 && s.Vertex2 != e.Vertex1 && s.Vertex2 != e.Vertex2) {
                                        GeoObject.Face cyl = CommonFace(s, a);
                                        GeoObject.ICylinder c = cyl?.Surface as GeoObject.ICylinder;
                                        // The cylinder must be outward oriented and match the
                                        // radius within eps*10.
                                        if (c == null || !c.OutwardOriented || Math.Abs(Math.Abs(c.Radius) - radius) > Precision.eps * 10d) continue;
                                        Axis axis = c.Axis;
                                        if (Math.Abs(axis.Direction.Normalized * direction.Normalized) < 1 - 1e-10 ||
                                            Math.Abs(s.Curve3D.Length - direction.Length) > tol) continue;
                                        GeoVector toRim = e.Curve3D.PointAt(.5) - s.Curve3D.PointAt(.5);
                                        GeoPoint axialPoint = s.Curve3D.PointAt(.5) - radius * normalUnit;
                                        // The strip's width from seam to e must equal the radius,
                                        // measured square to the axis, and the seam point moved
                                        // radius against the strip normal must lie on the cylinder
                                        // axis.
                                        if (Math.Abs(toRim.Length - radius) > Precision.eps * 10d || Math.Abs(toRim * axis.Direction) > tol ||
                                            Geometry.DistPL(axialPoint, c.Axis.Location, c.Axis.Direction) > tol) continue;
                                        GeoVector cylNormal = cyl.Surface.GetNormal(cyl.Surface.PositionOf(s.Curve3D.PointAt(.5)));
                                        // The cylinder normal at the seam must equal the strip
                                        // normal, so the two surfaces meet tangentially.
                                        if (cylNormal.Normalized * normalUnit < 1 - 1e-10) continue;
                                        return true;
                                    }
                                }
                            }
                        }
                    }
                    return false;
                })) return null;

            // The clone records which cloned edge replaces each source edge, so the selected
            // source edges can be found in it.
            Dictionary<Edge, Edge> clonedEdges = new Dictionary<Edge, Edge>();
            GeoObject.Shell result = source.Clone(clonedEdges, new Dictionary<Vertex, Vertex>(), new Dictionary<GeoObject.Face, GeoObject.Face>());
            double removedVolume = 0.0;
            // Faces rebuilt for an earlier edge are recorded; an edge whose strip touches any of
            // them rejects the call.
            HashSet<GeoObject.Face> rebuilt = new HashSet<GeoObject.Face>();
            foreach (Edge rimSource in selected) {
                Edge rim = clonedEdges[rimSource]; GeoObject.Face strip = null; GeoObject.Face other = null; Edge seam = null;
                // Strip, seam and cylinder are found again on the clone with the same tests as the
                // first pass, this time keeping the matches.
                GeoVector axis = rim.Curve3D.EndPoint - rim.Curve3D.StartPoint; double length = axis.Length;
                if (length <= tol) return null; axis.Norm(); GeoVector normal = GeoVector.NullVector;
                foreach (GeoObject.Face supportOnStrip in new[] { rim.PrimaryFace, rim.SecondaryFace }) {
                    if (!(supportOnStrip?.Surface is GeoObject.PlaneSurface) || supportOnStrip.HoleCount != 0 || supportOnStrip.OutlineEdges.Length != 4 ||
                        supportOnStrip.OutlineEdges.Any(q => !(q.Curve3D is GeoObject.Line))) continue;
                    GeoVector naturalNormal = supportOnStrip.Surface.GetNormal(supportOnStrip.Area.GetSomeInnerPoint());
                    GeoVector normalUnit = naturalNormal.Normalized;
                    foreach (Edge candidate in supportOnStrip.OutlineEdges) {
                        if (candidate == rim || candidate.Vertex1 == rim.Vertex1 || candidate.Vertex1 == rim.Vertex2 || candidate.Vertex2 == rim.Vertex1 || candidate.Vertex2 == rim.Vertex2) continue;
                        GeoObject.Face cylinderSource = CommonFace(candidate, supportOnStrip); if (!(cylinderSource?.Surface is GeoObject.ICylinder c) || !c.OutwardOriented || Math.Abs(Math.Abs(c.Radius) - radius) > Precision.eps * 10d) continue;
                        Axis aa = c.Axis; if (Math.Abs(aa.Direction.Normalized * axis) < 1 - 1e-10 || Math.Abs(candidate.Curve3D.Length - length) > tol) continue;
                        GeoVector toCenter = rim.Curve3D.PointAt(.5) - candidate.Curve3D.PointAt(.5); GeoPoint seamPoint = candidate.Curve3D.PointAt(.5);
                        if (Math.Abs(toCenter.Length - radius) > Precision.eps * 10d || Math.Abs(toCenter * axis) > tol || Geometry.DistPL(seamPoint - radius * normalUnit, aa.Location, aa.Direction) > tol) continue;
                        GeoVector cylNormal = cylinderSource.Surface.GetNormal(cylinderSource.Surface.PositionOf(candidate.Curve3D.PointAt(.5))); if (cylNormal.Normalized * normalUnit < 1 - 1e-10) continue;
                        strip = supportOnStrip;
                        seam = candidate;
                        other = cylinderSource;
                        normal = normalUnit;
                        break;
                    }
                    if (strip != null) break;
                }
                if (strip == null) return null;
                // The two strays are the strip's sides joining the rim to the seam.
                Edge[] strays = strip.OutlineEdges.Where(e => e != rim && e != seam).ToArray();
                GeoObject.Face startSupport = CommonFace(rim, strip); GeoObject.Face[] neighbours = strays.Select(e => CommonFace(e, strip)).ToArray();
                // The five faces involved, the rim's other support, the strip, the cylinder and
                // the two faces across the strays, must be distinct, untouched so far, planar
                // where required, and the neighbours must not be coplanar with the strip.
                if (!(startSupport?.Surface is GeoObject.PlaneSurface) || neighbours.Any(f => !(f?.Surface is GeoObject.PlaneSurface)) || neighbours.Concat(new[] { startSupport, strip, other }).Distinct().Count() != 5 || neighbours.Concat(new[] { startSupport, strip, other }).Any(rebuilt.Contains) || strays.Any(e => e.Vertex1 == e.Vertex2 || (e.PrimaryFace == e.SecondaryFace && e.Curve3D is GeoObject.Ellipse)) || neighbours.Any(f => f.Surface.SameGeometry(f.Area.GetExtent(), strip.Surface, strip.Area.GetExtent(), tol, out _)))
                    return null;
                GeoVector inwardNormal = rim.Curve3D.PointAt(.5) - seam.Curve3D.PointAt(.5); GeoVector inwardUnit = inwardNormal.Normalized;
                // For a plane the normal is the same at every point, so the origin serves as the
                // sample point.
                GeoVector supportInward = startSupport.Surface.GetNormal(GeoPoint2D.Origin);
                // The support beyond the rim must face the seam-to-rim direction and lie
                // perpendicular to the strip.
                if (supportInward.Normalized * inwardUnit < 1 - 1e-10 || Math.Abs(normal * inwardUnit) > 1e-8) return RejectConsumedStrip("not orthogonal convex supports");
                Vertex[] rimVertices = new[] { rim.Vertex1, rim.Vertex2 };
                // changed grows to the rim, both strays and the two extension edges, five edges in
                // all.
                HashSet<Edge> changed = new HashSet<Edge>(strays) { rim };
                foreach (Vertex v in rimVertices) {
                    Edge[] all = v.AllEdges.Where(edge => edge != null).Distinct().ToArray(),
                        extension = all.Where(edge => !changed.Contains(edge)).ToArray();
                    // Each rim vertex must have exactly three edges: the rim, one stray and one
                    // straight extension along the support.
                    if (all.Length != 3 || extension.Length != 1 || !(extension[0].Curve3D is GeoObject.Line)) return null;
                    Edge ex = extension[0]; GeoPoint far = ex.Vertex1 == v ? ex.Vertex2.Position : ex.Vertex1.Position;
                    GeoVector outgoing = far - v.Position;
                    // The extension must run against the strip normal and be longer than radius
                    // plus tolerance, so the moved vertex still lies on it.
                    if (outgoing.Length <= radius + tol || outgoing.Normalized * -normal < 1 - 1e-10) return RejectConsumedStrip("support ends before the new tangent");
                    changed.Add(ex);
                }
                if (changed.Count != 5) return null;
                // Rim vertices move by radius against the strip normal, onto the support face,
                // where the new fillet is tangent to it.
                GeoVector shift = -radius * normal;
                Dictionary<Vertex, GeoPoint> originalPositions = rimVertices.ToDictionary(vertex => vertex, vertex => vertex.Position);
                // A curve end is moved only if it lies within tol of an original rim vertex
                // position, taken before any vertex moves.
                GeoPoint Shifted(GeoPoint point) => originalPositions.Values.Any(position => (position | point) < tol) ? point + shift : point;
                Dictionary<Edge, GeoObject.ICurve> replacements = new Dictionary<Edge, GeoObject.ICurve>();
                foreach (Edge e in changed) {
                    GeoObject.ICurve curve = e.Curve3D, replacement; GeoPoint start = Shifted(curve.StartPoint), end = Shifted(curve.EndPoint);
                    if (strays.Contains(e)) {
                        // apex is the stray's end that did not move, the seam end; center = apex +
                        // shift lies on the cylinder axis, and both radius vectors have length
                        // radius, so the arc is a quarter circle, angle 0 to pi/2.
                        GeoPoint apex = (start | curve.StartPoint) < tol ? start : end; GeoPoint center = apex + shift;
                        GeoObject.Ellipse circle = GeoObject.Ellipse.Construct(); circle.SetEllipseArcCenterAxis(center, start - center, end - center, 0, Math.PI / 2);
                        replacement = circle;
                    } else replacement = GeoObject.Line.TwoPoints(start, end);
                    (replacement as GeoObject.IGeoObject)?.CopyAttributes(curve as GeoObject.IGeoObject);
                    replacements.Add(e, replacement);
                }
                // Every replacement curve is checked on each kept face before anything is changed.
                foreach (GeoObject.Face keep in neighbours.Concat(new[] { startSupport }))
                    foreach (Edge e in changed.Where(edge => edge.PrimaryFace == keep || edge.SecondaryFace == keep)) {
                        if (!FaceContainsPoint3D(keep, replacements[e].PointAt(.5), tol)) return RejectConsumedStrip("replacement outside trimmed support");
                        Curve2D.ICurve2D projected = keep.Surface.GetProjectedCurve(replacements[e], 0);
                        foreach (Edge untouched in keep.AllEdges.Where(edge => !changed.Contains(edge)))
                            if (projected.Intersect(untouched.Curve2D(keep)).Any(ip => ip.par1 > 1e-8 && ip.par1 < .99999999 && ip.par2 > 1e-8 && ip.par2 < .99999999)) return RejectConsumedStrip("replacement crosses untouched boundary");
                    }
                // Curves are replaced first and vertices moved afterwards, both only after every
                // check on this edge passed.
                foreach (KeyValuePair<Edge, GeoObject.ICurve> kvp in replacements) kvp.Key.Curve3D = kvp.Value;
                foreach (Vertex v in rimVertices) v.Position = originalPositions[v] + shift;
                // The new cylinder starts at the moved seam start, on the existing cylinder's
                // axis, so the strip continues that round.
                GeoPoint origin = seam.Curve3D.StartPoint + shift; GeoObject.CylindricalSurface cylinder = new GeoObject.CylindricalSurface(origin, radius * normal, radius * (axis ^ normal), axis);
                HashSet<GeoObject.Face> faces = new HashSet<GeoObject.Face>(changed.SelectMany(e => new[] { e.PrimaryFace, e.SecondaryFace }));
                foreach (GeoObject.Face face in faces) {
                    // Only the strip gets the new cylinder surface; other faces keep their surface
                    // and reproject only changed edges.
                    GeoObject.ISurface target = face == strip ? (GeoObject.ISurface)cylinder : face.Surface; Edge[] outline = face.OutlineEdges; Curve2D.ICurve2D previous = null;
                    foreach (Edge e in outline) {
                        bool patchEdge = face == strip || changed.Contains(e);
                        Curve2D.ICurve2D p2 = patchEdge ? target.GetProjectedCurve(e.Curve3D, 0) : e.Curve2D(face).Clone();
                        bool direct = e.Forward(face);
                        if (patchEdge && !direct) p2.Reverse();
                        // On the periodic cylinder each parameter curve is shifted to start where
                        // the previous one ended, keeping the outline continuous.
                        if (face == strip && previous != null) GeoObject.SurfaceHelper.AdjustPeriodicStartPoint(target, previous.EndPoint, p2);
                        if (e.PrimaryFace == face) e.SetPrimary(face, p2, direct); else e.SetSecondary(face, p2, direct);
                        previous = p2;
                    }
                    // The reprojected outline must still run counterclockwise in parameter space.
                    if (!Shapes.Border.CounterClockwise(outline.Select(e => e.Curve2D(face).Clone()).ToArray())) return RejectConsumedStrip("replacement wire orientation");
                    Edge[][] holes = Enumerable.Range(0, face.HoleCount).Select(face.HoleEdges).ToArray();
                    face.Set(target, outline, holes, false, true); face.InvalidateSecondaryData(); rebuilt.Add(face);
                }
                // Each edge removes the corner between a radius-by-radius square and a quarter
                // disc along its length: for length 10 and radius 2 that is 10*4*(1-pi/4), about
                // 8.58.
                removedVolume += length * radius * radius * (1 - Math.PI / 4);
                result.ClearEdgeCache();
            }
            if (result.OpenEdgesExceptPoles.Length != 0 || !result.CheckConsistency() || !GeoObject.BRepDiagnostics.ValidateShellStrict(result, tol, out _)) return RejectConsumedStrip("invalid rebuilt topology");
            double before = Math.Abs(source.Volume(tol)), after = Math.Abs(result.Volume(tol));
            // The measured volume loss must equal the analytic sum within 1e-5 of the larger of
            // source volume and removed volume.
            if (Math.Abs(before - after - removedVolume) > Math.Max(before * 1e-5, removedVolume * 1e-5)) return RejectConsumedStrip("analytic removed volume mismatch");
            BoundingCube oldExtent = source.GetExtent(0), newExtent = result.GetExtent(0);
            // As with the prism case, the result may not extend past the source bounding box by
            // more than tol.
            if (newExtent.Xmin < oldExtent.Xmin - tol || newExtent.Ymin < oldExtent.Ymin - tol || newExtent.Zmin < oldExtent.Zmin - tol || newExtent.Xmax > oldExtent.Xmax + tol || newExtent.Ymax > oldExtent.Ymax + tol || newExtent.Zmax > oldExtent.Zmax + tol) return RejectConsumedStrip("extent expanded");
            trace?.Invoke("consumed planar strip: accepted edges=" + selected.Length);
            return result;
        }
    }
}
