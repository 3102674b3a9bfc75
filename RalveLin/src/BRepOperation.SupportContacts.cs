/*
 * Small predicates and helper routines that support fillet-stripe construction: tests on vertices,
 * edges and faces against support surfaces, tangential-intersection records and selected-edge
 * data. Most helper classes carry captured values in public fields, such as an edge, a vertex
 * entry, an axis or a FilletStripesState, and expose lambda-like methods that compare geometry
 * against those fields. Most tests use fixed distance or dot-product thresholds on normalized
 * vectors. GuideContinuationScope.gfi extends a list of rolling-ball centre stations outward.
 * OffsetBlendScope.ggm replaces blend-centre data with stations solved on an
 * offset-rolling-ball/plane pair.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using MathNet.Numerics.LinearAlgebra.Double;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class FilletStripesState
        {
            internal bool
            gdl(Edge selectedEdge, Face rawFace, Face supportFace)
            {
                // Null inputs or a support face without a surface give false before any geometry
                // is touched.
                if (selectedEdge == null || rawFace == null || supportFace?.Surface == null)
                {
                    return false;
                }

                // A recorded tangential intersection with Item1 as the support face and Item2 as
                // the raw face is accepted at once. The order matters, because the swapped pair
                // does not match.
                foreach (var kv in tangentialIntersectionEdges)
                {
                    if (kv.Key?.Curve3D != null && kv.Value != null &&
                        kv.Value.Item1 == supportFace && kv.Value.Item2 == rawFace)
                        return true;
                }

                // Scales with the radius but has a floor. For example, radius 5 gives max(0.005,
                // 20000·eps). A zero radius leaves only the floor.
                double tolerance = Math.Max(Math.Abs(radius) * 0.001, Precision.eps * 20000);
                List<GeoPoint> contacts = new List<GeoPoint>();
                // Stays at double.MaxValue in the trace when no vertex could be projected.
                double minResidual = double.MaxValue;
                foreach (Vertex vertex in rawFace.Vertices)
                {
                    if (vertex == null)
                        continue;
                    GeoPoint position = vertex.Position;
                    GeoPoint projected;
                    try
                    {
                        // Projects the vertex onto the support surface through its parameter
                        // position. A surface that throws for this vertex is skipped rather than
                        // failing the whole test.
                        projected = supportFace.Surface.PointAt(supportFace.Surface.PositionOf(position));
                    }
                    catch
                    {
                        continue;
                    }
                    // The | operator gives the distance between the vertex and its projection,
                    // which is the contact residual.
                    double residual = position | projected;
                    minResidual = Math.Min(minResidual, residual);
                    if (residual > tolerance)
                        continue;
                    bool duplicate = false;
                    // Vertices within tolerance of an earlier contact count as the same point, so
                    // coincident vertices do not inflate the count.
                    for (int i = 0; i < contacts.Count; i++)
                    {
                        if ((contacts[i] | position) <= tolerance)
                        {
                            duplicate = true;
                            break;
                        }
                    }
                    if (!duplicate)
                        contacts.Add(position);
                }
                // Only a single distinct touching point counts as a contact. Zero points, or two
                // separate ones, are traced and rejected.
                bool gd = contacts.Count == 1;
                if (!gd)
                {
                    WriteTrace("closed smooth support contact miss surface=" +
                        supportFace.Surface.GetType().Name +
                        " points=" + contacts.Count +
                        " minResidual=" + minResidual.ToString("G17") +
                        " tolerance=" + tolerance.ToString("G17"));
                }
                return gd;
            }

            internal bool
            gdm(Edge e)
            {
                Tuple<ICurve, Face> rawFillet;
                // All three conditions are required: a raw fillet entry for the edge, a
                // rolling-ball surface on its face, and a stripe registered for the same edge.
                return rawFillets.TryGetValue(e, out rawFillet) &&
                    rawFillet.Item2.Surface is RollingBallFilletSurface &&
                    filletStripes.ContainsKey(e);
            }

            internal bool
            gdn(KeyValuePair<Vertex,int> kv)
            {
                // First throws if no selected edge touches the vertex. When several do, only the
                // first one in edges is checked.
                Edge selectedEdge = edges.First(x => x.Vertex1 == kv.Key || x.Vertex2 == kv.Key);
                // Looks for a tangential hit on this edge's raw fillet face whose other face is a
                // plane that contains the vertex and is neither of the edge's own two faces.
                return tangentialIntersectionEdges.Any(hit =>
                    hit.Value.Item2 == rawFillets[selectedEdge].Item2 &&
                    hit.Value.Item1 != selectedEdge.PrimaryFace &&
                    hit.Value.Item1 != selectedEdge.SecondaryFace &&
                    hit.Value.Item1.Surface is PlaneSurface &&
                    hit.Value.Item1.Vertices.Contains(kv.Key));
            }

            internal bool
            gdo(Vertex v)
            {
                // Same test as gdn, but made against the bounded stripe face and edges[0]'s faces.
                // It also accepts cylinders, ruled surfaces and rolling-ball surfaces as the other
                // face.
                return tangentialIntersectionEdges.Any(hit =>
                    hit.Value.Item2 == boundedStripe.StripeFace &&
                    hit.Value.Item1 != edges[0].PrimaryFace &&
                    hit.Value.Item1 != edges[0].SecondaryFace && hit.Value.Item1.Vertices.Contains(v) &&
                    (hit.Value.Item1.Surface is PlaneSurface ||
                     hit.Value.Item1.Surface is ICylinder ||
                     hit.Value.Item1.Surface is RuledSurface ||
                     hit.Value.Item1.Surface is RollingBallFilletSurface));
            }

            internal bool
            gdp(KeyValuePair<Vertex,int> kv)
            {
                // Single throws unless exactly one selected edge ends at the vertex.
                Edge joint = edges.Single(e => e.Vertex1 == kv.Key || e.Vertex2 == kv.Key);
                if (!filletStripes.TryGetValue(joint, out IxviToFilletStripeData sameFaceData) ||
                    !(sameFaceData.StripeFace.Surface is RollingBallFilletSurface))
                {
                    return false;
                }

                // The vertex at the edge's Vertex1 end maps to SectionEdge1, and otherwise to
                // SectionEdge2.
                Edge corner = joint.Vertex1 == kv.Key ?
                    sameFaceData.SectionEdge1 : sameFaceData.SectionEdge2;
                // True only for a collapsed section, with length under 1e-7, that also starts
                // within 1e-7 of the vertex.
                return corner?.Curve3D != null && corner.Curve3D.Length < 1e-7 &&
                    (corner.Curve3D.StartPoint | kv.Key.Position) < 1e-7;
            }
        }

        private sealed class qs
        {
            public KeyValuePair<Vertex, List<Edge>> vertexToEdge;
            public FilletStripesState stripes;

            internal Edge gdr(Edge source, IxviToFilletStripeData stripe)
            {
                if (source == null || stripe == null)
                {
                    return null;
                }

                // Chooses the section edge by which end of the source edge is the scope's vertex.
                // Vertex1 is tested first, so an edge with both ends at that vertex gets
                // SectionEdge1. Null results when neither end matches.
                return source.Vertex1 == vertexToEdge.Key ? stripe.SectionEdge1 :
                    source.Vertex2 == vertexToEdge.Key ? stripe.SectionEdge2 :
                    null;
            }

            internal void gds(string label, Edge sourceEdge, IxviToFilletStripeData stripe)
            {
                if (stripe == null || sourceEdge == null)
                {
                    return;
                }

                // Uses the same end-to-section mapping as gdr, and prints only the endpoints of
                // the mapped section curve.
                Edge sectionEdge = sourceEdge.Vertex1 == vertexToEdge.Key ?
                    stripe.SectionEdge1 :
                    sourceEdge.Vertex2 == vertexToEdge.Key ?
                    stripe.SectionEdge2 : null;
                stripes.WriteTrace("more-three-corner mapped[" + label + "]=" +
                    (sectionEdge?.Curve3D == null ? "null" :
                    sectionEdge.Curve3D.StartPoint + " -> " + sectionEdge.Curve3D.EndPoint));
            }
        }

        private sealed class qt
        {
            public Ellipse arc;
            public Face exactEndFace;
            public double endpointPrecision;
            public GeoVector terminalNormal;
            public qs outer;

            internal bool
            gdu(int i)
            {
                // Samples the arc at i/8, so i in 0..8 spans the whole arc.
                GeoPoint p = arc.PointAt(i / 8.0);
                // The sample must lie on the end face within endpointPrecision. The point moved
                // back by 5% of the radius against terminalNormal must also satisfy
                // toRound.Contains.
                return exactEndFace.Surface.GetDistance(p) <= endpointPrecision &&
                    outer.stripes.toRound.Contains(p - (outer.stripes.radius * 0.05 * terminalNormal));
            }

            internal bool
            gdv(Face support)
            {
                // A dot product below 1e-10 in magnitude means the support normal at the vertex is
                // perpendicular to terminalNormal. The support must also share a boundary edge
                // with the end face that runs through the vertex.
                return Math.Abs(terminalNormal *
                    support.Surface.GetNormal(support.Surface.PositionOf(outer.vertexToEdge.Key.Position))
                    .Normalized) < 1e-10 && exactEndFace.AllEdges.Any(boundary =>
                    boundary.OtherFace(exactEndFace) == support &&
                    (boundary.Vertex1 == outer.vertexToEdge.Key || boundary.Vertex2 == outer.vertexToEdge.Key));
            }

            internal bool
            gdw(int i)
            {
                // Uses a finer grid than gdu (i/16) and a distance-only test.
                return exactEndFace.Surface.GetDistance(arc.PointAt(i / 16.0)) <= endpointPrecision;
            }
        }

        private sealed class qw
        {
            public GeoVector tzaxis;

            /// <summary>
            /// The cast throws for any non-plane face. The result is |cos| of the angle between the
            /// plane normal and tzaxis, so 1 means the plane is perpendicular to the axis.
            /// </summary>
            internal double
            gdz(Face face) => Math.Abs(((PlaneSurface)face.Surface).Normal.Normalized * tzaxis.Normalized);

            internal bool
            gea(Face face)
            {
                // Accepts cylinders whose axis is parallel or antiparallel to tzaxis, with |cos|
                // at least 1 - 1e-10.
                return face?.Surface is ICylinder surface &&
                    !surface.Axis.Direction.IsNullVector() &&
                    Math.Abs(surface.Axis.Direction.Normalized * tzaxis.Normalized) >= 1 - 1e-10;
            }

            internal bool
            geb(Face face)
            {
                // A looser test than gea's negation. Cylinders with |cos| between 0.999999 and 1 -
                // 1e-10 satisfy neither gea nor geb.
                return face?.Surface is ICylinder surface &&
                    !surface.Axis.Direction.IsNullVector() &&
                    Math.Abs(surface.Axis.Direction.Normalized * tzaxis.Normalized) < 0.999999;
            }
        }

        private sealed class qx
        {
            public GeoVector candidateAxis;

            internal bool
            gec(Face face)
            {
                // candidateAxis is used without normalizing. The 1 - 1e-10 bound therefore means
                // parallel only when that vector has unit length.
                return face?.Surface is ICylinder surface &&
                    !surface.Axis.Direction.IsNullVector() &&
                    Math.Abs(surface.Axis.Direction.Normalized * candidateAxis) >= 1 - 1e-10;
            }
        }

        private sealed class ra
        {
            public ICurve verticalSection;
            public Face sideCylinder;

            /// <summary>
            /// Distance of the face surface to whichever end of the vertical section is closer.
            /// </summary>
            internal double
            ged(Face face) => Math.Min(
                Math.Abs(face.Surface.GetDistance(verticalSection.StartPoint)),
                Math.Abs(face.Surface.GetDistance(verticalSection.EndPoint)));

            internal double
            gee(double fixedParameter, ref SampledSurfaceScope surfaceData, ref AxialPlaneOptions options)
            {
                // fixedParameter becomes u or v depending on verticalFixedU. axialPlaneVariable
                // fills the other coordinate.
                GeoPoint2D candidateUv = options.verticalFixedU
                    ? new GeoPoint2D(fixedParameter, options.axialPlaneVariable)
                    : new GeoPoint2D(options.axialPlaneVariable, fixedParameter);
                // The residual is how far the sampled-surface point lies from the side cylinder,
                // as a function of fixedParameter.
                return Math.Abs(sideCylinder.Surface.GetDistance(surfaceData.ts.PointAt(candidateUv)));
            }
        }

        private sealed class rh
        {
            public Edge edge;

            /// <summary>
            /// True when the two edges share any endpoint, which includes the edge itself.
            /// </summary>
            internal bool
            gef(Edge e) =>
                e.Vertex1 == edge.Vertex1 || e.Vertex1 == edge.Vertex2 ||
                e.Vertex2 == edge.Vertex1 || e.Vertex2 == edge.Vertex2;
        }

        private sealed class rj
        {
            public KeyValuePair<Vertex, int> item;
            public Edge endpointEdge;
            public FilletStripesState stripes;

            internal bool
            geh(KeyValuePair<Edge, Tuple<Face, Face>> kv) =>
                kv.Value.Item2 == stripes.rawFillets[endpointEdge].Item2 &&
                kv.Value.Item1 != endpointEdge.PrimaryFace &&
                kv.Value.Item1 != endpointEdge.SecondaryFace &&
                kv.Value.Item1.Surface is CylindricalSurface &&
                kv.Value.Item1.Vertices.Contains(item.Key);
        }

        private sealed class rr
        {
            public Edge calculationEdge;
            public FilletStripesState stripes;
            public Func<Edge, bool> ger, ges, geu;

            /// <summary>
            /// Indexing collapsedTerminalBoundarySources requires key to be present in it.
            /// </summary>
            internal bool
            gev(Edge key) => stripes.collapsedTerminalBoundarySources[key] == calculationEdge;

            internal bool gew(Edge edge) => edge == calculationEdge;

            /// <summary>
            /// ges is filled with gey on the first call and reused after that, so the same delegate
            /// serves every face.
            /// </summary>
            internal bool gex(Face face) => face.AllEdges.Any(ges ?? (ges = gey));

            internal bool gey(Edge edge) => edge == calculationEdge;

            internal bool gez(Edge edge) => edge == calculationEdge;

            internal bool gfa(Edge edge) => edge == calculationEdge;

            internal bool gfb(Edge edge) => edge == calculationEdge;

            /// <summary>
            /// Null lists give false. geu is cached lazily in the same way as ges.
            /// </summary>
            internal bool gfc(List<Edge> list) => list != null && list.Any(geu ?? (geu = gfd));

            internal bool gfd(Edge edge) => edge == calculationEdge;

            /// <summary>
            /// Matches calculationEdge against both tangent rails and both section edges of the
            /// stripe.
            /// </summary>
            internal bool gfe(IxviToFilletStripeData stripe) =>
                stripe != null &&
                (stripe.TangentRailOnSupport1 == calculationEdge ||
                 stripe.TangentRailOnSupport2 == calculationEdge ||
                 stripe.SectionEdge1 == calculationEdge || stripe.SectionEdge2 == calculationEdge);
        }

        private sealed class rt
        {
            public KeyValuePair<Vertex, int> item;

            /// <summary>
            /// Null-safe test that an edge ends at the captured vertex.
            /// </summary>
            internal bool
            gff(Edge edge) => edge != null && (edge.Vertex1 == item.Key || edge.Vertex2 == item.Key);
        }

        private sealed class GuideContinuationScope
        {
            public Edge source;
            public bool nurbsCylinder;
            public ISurface firstSupport, secondSupport;
            public FilletStripesState stripes;

            /// <summary>
            /// Requires the vertex to have exactly one recorded use. Another face of toRound, a
            /// plane or (for nurbsCylinder) a NurbsSurface and neither of the source edge's faces,
            /// must also have an edge ending at that vertex.
            /// </summary>
            internal bool
            gfh(Vertex vertex) => stripes.selectedVertexUseCount.TryGetValue(vertex, out int uses) &&
                uses == 1 && stripes.toRound.Faces.Any(f =>
                    f != source.PrimaryFace && f != source.SecondaryFace &&
                    (f.Surface is PlaneSurface || (nurbsCylinder && f.Surface is NurbsSurface)) &&
                    f.Edges.Any(e => e.Vertex1 == vertex || e.Vertex2 == vertex));

            internal bool
            gfi(bool start, ref StationPoints data)
            {
                // NURBS-cylinder supports allow up to 128 added stations. Other supports stop
                // after 8.
                int limit = nurbsCylinder ? 128 : 8;
                for (int step = 0; step < limit; step++)
                {
                    // Recomputed every step because inserting at the end grows the list. At least
                    // two points are needed to form the outward direction.
                    int end = start ? 0 : data.points.Count - 1;
                    int neighbor = start ? 1 : data.points.Count - 2;
                    GeoVector outward = data.points[end] - data.points[neighbor];
                    double tangentLength = outward.Length;
                    if (tangentLength <= Precision.eps)
                    {
                        return false;
                    }

                    // For radius 2 the first try is 0.5, or 0.125 for nurbsCylinder. In the
                    // nurbsCylinder case it can halve down to 0.125/128.
                    double requestedStep = Math.Abs(stripes.radius) / (nurbsCylinder ? 16.0 : 4.0);
                    GeoPoint2D candidateU = GeoPoint2D.Origin, candidateV = GeoPoint2D.Origin;
                    GeoPoint candidateCenter = GeoPoint.Origin;
                    bool solved = false;
                    for (int halve = 0; halve < (nurbsCylinder ? 8 : 1); halve++)
                    {
                        // The point and both UV pairs are extrapolated linearly by the same ratio
                        // along their last segments.
                        GeoPoint guess = data.points[end] + (requestedStep / tangentLength) * outward;
                        candidateU = data.firstUV[end] +
                            (requestedStep / tangentLength) * (data.firstUV[end] - data.firstUV[neighbor]);
                        candidateV = data.secondUV[end] +
                            (requestedStep / tangentLength) * (data.secondUV[end] - data.secondUV[neighbor]);
                        // Acceptance has three parts: the refinement succeeds, the centre lands
                        // within requestedStep of the guess, and the centre moves forward along
                        // outward. The last part keeps the list from folding back.
                        if (InterpolatedDualSurfaceCurve.TryRefineStation(
                            firstSupport, secondSupport,
                            guess, outward,
                            ref candidateU, ref candidateV, out candidateCenter,
                            nurbsCylinder ? 0.0 : 1e-12) &&
                            (candidateCenter | guess) <= requestedStep &&
                            ((candidateCenter - data.points[end]) * outward) > 0.0)
                        {
                            solved = true;
                            break;
                        }
                        requestedStep *= 0.5;
                    }
                    if (!solved)
                    {
                        stripes.WriteTrace("rolling continuation station failed start=" + start + " step=" + step +
                            " uv=" + candidateU + "/" + candidateV);
                        // A failed first step always fails. In the nurbsCylinder case, failing
                        // after at least one added station still counts as success.
                        return nurbsCylinder && step > 0;
                    }
                    // Start extension prepends. End extension appends, so the three lists stay
                    // index-aligned.
                    int insertAt = start ? 0 : data.points.Count;
                    data.points.Insert(insertAt, candidateCenter);
                    data.firstUV.Insert(insertAt, candidateU);
                    data.secondUV.Insert(insertAt, candidateV);

                    if (!nurbsCylinder)
                    {
                        continue;
                    }

                    // Copies are used because Contains takes its point by ref.
                    GeoPoint2D p = candidateU, q = candidateV;
                    // The NURBS-cylinder continuation stops as soon as the station leaves both
                    // source faces.
                    if (!source.PrimaryFace.Contains(ref p, true) && !source.SecondaryFace.Contains(ref q, true))
                    {
                        stripes.WriteTrace("rolling continuation clears source faces start=" + start + " step=" + step);
                        return true;
                    }
                }

                return true;
            }
        }

        private sealed class TorusAxisFrame
        {
            public GeoVector x;
            public GeoVector y;
            public GeoPoint p;

            internal GeoPoint
            gfn(double u, ref TorusScope data) =>
                data.torus.Location + data.torus.MajorRadius * (Math.Cos(u) * x + Math.Sin(u) * y);

            internal double
            gfo(GeoPoint q) => q | p;
        }

        private sealed partial class CylinderContactScope
        {
            public Edge edge;
            public ISurface contactSurface;
            public Face cylinderFace;
            public ICylinder cylinder;
            public FilletStripesState stripes;

            internal bool
            gfq(Vertex vertex)
            {
                // A positive fzx result accepts the vertex without the normal test.
                if (stripes.fzx(edge, vertex))
                {
                    return true;
                }
                if (!stripes.selectedVertexUseCount.TryGetValue(vertex, out int uses) || uses != 1)
                {
                    return false;
                }
                GeoVector cap = contactSurface.GetNormal(contactSurface.PositionOf(vertex.Position)).Normalized;
                GeoVector tangent = cylinderFace.Surface.GetNormal(cylinderFace.Surface.PositionOf(vertex.Position)).Normalized;
                // The normals must point the same way. Opposite normals give a dot product near -1
                // and are rejected.
                return cap * tangent > 1 - 1e-10;
            }

            /// <summary>
            /// Uses a looser bound (1e-8) than gfq's 1e-10, so it is not simply gfq's normal test
            /// negated.
            /// </summary>
            internal bool gfr(Vertex v) =>
                contactSurface.GetNormal(contactSurface.PositionOf(v.Position)).Normalized *
                    cylinderFace.Surface.GetNormal(cylinderFace.Surface.PositionOf(v.Position)).Normalized
                < 1 - 1e-8;

            /// <summary>
            /// Offsets jointCenter by radius along the radial direction from the cylinder axis to
            /// the vertex. The direction comes from the vector between DropPL's point and the
            /// vertex position.
            /// </summary>
            internal GeoPoint gfs(Vertex v, ref JointCenterScope data) =>
                data.jointCenter + stripes.radius * (v.Position -
                    DropPL(v.Position, cylinder.Axis.Location, cylinder.Axis.Direction)).Normalized;
        }

        private sealed class sk
        {
            public Ellipse candidate;

            /// <summary>
            /// Two-way check at sample i/32: true if either curve strays more than 1e-7 from the
            /// other at that sample.
            /// </summary>
            internal bool gfu(int i) =>
                candidate.DistanceTo(contactScope.edge.Curve3D.PointAt(i / 32.0)) > 1e-7 ||
                contactScope.edge.Curve3D.DistanceTo(candidate.PointAt(i / 32.0)) > 1e-7;

            internal BRepOperation.CylinderContactScope contactScope;
        }

        private sealed class sl
        {
            public GeoPoint circleCenter;
            public GeoVector cy, cx;
            public Ellipse candidate;

            internal double
            gfw(GeoPoint p)
            {
                GeoVector d = p - circleCenter;
                // Angle of p about the circle centre in the cx/cy frame, mapped into [0, 2π). For
                // example, d along -cy gives -π/2, which becomes 3π/2.
                double angle = Math.Atan2(d * cy, d * cx);
                return angle < 0 ? angle + 2 * Math.PI : angle;
            }

            internal bool
            gfx(int i) =>
                candidate.DistanceTo(contactScope.edge.Curve3D.PointAt(i / 32.0)) <= 1e-7 &&
                contactScope.edge.Curve3D.DistanceTo(candidate.PointAt(i / 32.0)) <= 1e-7;

            internal BRepOperation.CylinderContactScope contactScope;
        }

        private sealed class so
        {
            public Edge boundary;

            /// <summary>
            /// Samples the boundary curve at i/16 and compares its distance to the contact surface
            /// with 1e-7.
            /// </summary>
            internal bool gfz(int i) =>
                gfy.contactSurface.GetDistance(boundary.Curve3D.PointAt(i / 16.0)) < 1e-7;

            internal BRepOperation.CylinderContactScope gfy;
        }

        private sealed partial class OffsetBlendScope
        {
            public ISurface offsetSurface1, offsetSurface2;
            public Edge sourceEdge;
            public double signedOffset;
            public FilletStripesState stripes;

            // Verify interior stations against the actual rolling-ball offset
            // and support plane.
            internal bool
            ggm(ref BlendCenterData data)
            {
                // The pair is accepted only as an offset of a rolling-ball fillet surface together
                // with a plane. The roll may be on either side.
                bool firstIsRoll = offsetSurface1 is OffsetSurface roll1 &&
                    roll1.BaseSurface is RollingBallFilletSurface &&
                    offsetSurface2 is PlaneSurface;
                if (!firstIsRoll)
                    firstIsRoll = offsetSurface2 is OffsetSurface roll2 &&
                        roll2.BaseSurface is RollingBallFilletSurface &&
                        offsetSurface1 is PlaneSurface;
                if (!firstIsRoll)
                    return false;

                bool rollOnFirst = offsetSurface1 is OffsetSurface;
                OffsetSurface roll = rollOnFirst ? (OffsetSurface)offsetSurface1 : (OffsetSurface)offsetSurface2;
                PlaneSurface plane = rollOnFirst ? (PlaneSurface)offsetSurface2 : (PlaneSurface)offsetSurface1;
                // The source face is the one whose side holds the rolling-ball offset, and its 2D
                // curve gives the starting parameters.
                Face sourceFace = rollOnFirst ? sourceEdge.PrimaryFace : sourceEdge.SecondaryFace;
                ICurve2D sourceCurve = sourceEdge.Curve2D(sourceFace);
                if (sourceCurve == null)
                    return false;

                // Orients the parameter curve along the edge's direction on that face.
                GeoPoint2D forwardStart = sourceEdge.Forward(sourceFace) ?
                    sourceCurve.StartPoint : sourceCurve.EndPoint;
                GeoPoint2D forwardEnd = sourceEdge.Forward(sourceFace) ?
                    sourceCurve.EndPoint : sourceCurve.StartPoint;
                // Interpolation runs along u. An edge whose ends share the same u cannot supply
                // distinct stations.
                if (Math.Abs(forwardStart.x - forwardEnd.x) < 1e-8)
                    return false;

                List<(GeoPoint center, GeoPoint2D rollUv, GeoPoint2D planeUv, double parameter)> solved =
                    new List<(GeoPoint, GeoPoint2D, GeoPoint2D, double)>();
                const int interiorCount = 17;
                for (int station = 0; station < interiorCount; station++)
                {
                    // Stations sit at midpoints of 17 equal slices, from 0.5/17 ≈ 0.029 to 16.5/17
                    // ≈ 0.971, so the endpoints are never used.
                    double candidate = (station + 0.5) / interiorCount;
                    GeoPoint2D rollUv = forwardStart + candidate * (forwardEnd - forwardStart);
                    // Newton iteration on v alone, holding u from the interpolation. For example,
                    // a residual of 0.2 with a rate of 0.5 moves v from 0.4 to 0.0.
                    for (int iteration = 0; iteration < 40; iteration++)
                    {
                        GeoPoint p = roll.PointAt(rollUv);
                        double residual = plane.Plane.Distance(p);
                        if (Math.Abs(residual) <= 1e-10)
                        {
                            break;
                        }
                        double direction = plane.Plane.Normal * roll.VDirection(rollUv);
                        if (Math.Abs(direction) < 1e-12)
                            return false;
                        double v = rollUv.y - residual / direction;
                        // A non-finite step, or one leaving the [0, 1] v range, rejects the whole
                        // pair.
                        if (!double.IsFinite(v) || v < 0.0 || v > 1.0)
                            return false;
                        rollUv.y = v;
                    }
                    GeoPoint center = roll.PointAt(rollUv);
                    GeoPoint2D planeUv = plane.PositionOf(center);
                    // The loop can end after 40 iterations without converging. This reprojection
                    // onto the plane is what actually enforces the 1e-9 fit.
                    if ((plane.PointAt(planeUv) | center) > 1e-9)
                        return false;
                    solved.Add((center, rollUv, planeUv, candidate));
                }

                // The clearing happens only after all 17 stations are solved, so an earlier
                // rejection leaves the caller's data untouched.
                data.centers.Clear();
                data.uvOnFirst.Clear();
                data.uvOnSecond.Clear();
                data.centerParameters.Clear();
                foreach (var item in solved)
                {
                    data.centers.Add(item.center);
                    // The UV pairs are stored back in the offsetSurface1/offsetSurface2 order,
                    // wherever the roll was found.
                    data.uvOnFirst.Add(rollOnFirst ? item.rollUv : item.planeUv);
                    data.uvOnSecond.Add(rollOnFirst ? item.planeUv : item.rollUv);
                    data.centerParameters.Add(item.parameter);
                }
                stripes.WriteTrace("rolling offset/plane stations accepted count=" + solved.Count);
                return true;
            }
        }
    }
}
