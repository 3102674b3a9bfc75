#nullable disable
using MathNet.Numerics.LinearAlgebra;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

#if WEBASSEMBLY
using IxviTo.BRepInterface;
#endif

namespace RalveLin
{
    /// <summary>
    /// Providing some operations with BREPs (Boundary REPresentation = shell model)
    /// </summary>
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class FilletStripesState
        {
            internal bool fzw(GeoObject.Shell result, string stage)
            {
                if (result == null) return true;
                foreach (GeoObject.Face f in result.Faces)
                    if (fzv(f, out GeoObject.ICurve type)) { WriteTrace("construction rail survived final topology stage=" + (stage ?? "unknown") + " type=" + (type?.GetType().Name ?? "null")); return true; }
                return false;
            }
            internal bool fzx(Edge edge, Vertex vertex)
            {
                if (edge == null || vertex == null) return false;
                if (!selectedVertexUseCount.TryGetValue(vertex, out int useCount) || useCount < 2) return false;
                GeoVector incoming = edge.Vertex1 == vertex ? edge.Curve3D.StartDirection : -edge.Curve3D.EndDirection;
                if (incoming.IsNullVector()) return false;
                incoming.Norm();
                for (int j = 0; j < edges.Length; ++j)
                {
                    Edge other = edges[j];
                    if (other == null || other == edge || other.Curve3D == null || (other.Vertex1 != vertex && other.Vertex2 != vertex)) continue;
                    GeoVector candidate = other.Vertex1 == vertex ? other.Curve3D.StartDirection : -other.Curve3D.EndDirection;
                    if (candidate.IsNullVector()) continue;
                    candidate.Norm();
                    if (Math.Abs(incoming * candidate) > 0.985) return true;
                }
                return false;
            }
            internal bool fzy(Edge edge, Vertex vertex)
            {
                if (edge == null || vertex == null || edge.Curve3D == null) return false;
                if (!selectedVertexUseCount.TryGetValue(vertex, out int useCount) || useCount < 2) return false;
                GeoVector incoming = edge.Vertex1 == vertex ? edge.Curve3D.StartDirection : -edge.Curve3D.EndDirection;
                if (incoming.IsNullVector()) return false;
                incoming.Norm();
                for (int j = 0; j < edges.Length; ++j)
                {
                    Edge other = edges[j];
                    if (other == null || other == edge || other.Curve3D == null || (other.Vertex1 != vertex && other.Vertex2 != vertex)) continue;
                    GeoVector candidate = other.Vertex1 == vertex ? other.Curve3D.StartDirection : -other.Curve3D.EndDirection;
                    if (candidate.IsNullVector())
                    {
                        continue;
                    }

                    candidate.Norm();
                    if (Math.Abs(incoming * candidate) > 0.99999999)
                    {
                        return true;
                    }
                }
                return false;
            }
            internal bool fzz(Edge edge, Vertex vertex)
            {
                if (edge == null || vertex == null) return false;
                if (!selectedVertexUseCount.TryGetValue(vertex, out int useCount) || useCount < 2) return false;
                for (int j = 0; j < edges.Length; ++j)
                {
                    Edge other = edges[j];
                    if (other == null || other == edge || (other.Vertex1 != vertex && other.Vertex2 != vertex)) continue;
                    bool direct = edge.PrimaryFace == other.PrimaryFace && edge.SecondaryFace == other.SecondaryFace;
                    bool reversed = edge.PrimaryFace == other.SecondaryFace && edge.SecondaryFace == other.PrimaryFace;
                    if (direct || reversed) return true;
                }
                return false;
            }
            internal bool gaa(Edge edge, Vertex vertex)
            {
                if (edge == null || vertex == null) return false;
                if (!selectedVertexUseCount.TryGetValue(vertex, out int useCount) || useCount < 2) return false;
                for (int j = 0; j < edges.Length; ++j)
                {
                    Edge other = edges[j];
                    if (other == null || other == edge || (other.Vertex1 != vertex && other.Vertex2 != vertex)) continue;
                    GeoObject.Face common = null;
                    if (edge.PrimaryFace == other.PrimaryFace || edge.PrimaryFace == other.SecondaryFace) common = edge.PrimaryFace;
                    else if (edge.SecondaryFace == other.PrimaryFace || edge.SecondaryFace == other.SecondaryFace) common = edge.SecondaryFace;
                    if (common == null) continue;
                    GeoObject.Face otherEdgeFace = edge.PrimaryFace == common ? edge.SecondaryFace : edge.PrimaryFace;
                    GeoObject.Face otherCandidateFace = other.PrimaryFace == common ? other.SecondaryFace : other.PrimaryFace;
                    if (otherEdgeFace?.Surface == null || otherCandidateFace?.Surface == null) continue;
                    bool edgeCylinderTarget = otherEdgeFace.Surface is GeoObject.ICylinder && otherCandidateFace.Surface is GeoObject.PlaneSurface;
                    bool candidateCylinderTarget = otherCandidateFace.Surface is GeoObject.ICylinder && otherEdgeFace.Surface is GeoObject.PlaneSurface;
                    if (edgeCylinderTarget || candidateCylinderTarget) return true;
                }
                return false;
            }
            internal bool gab(Edge edge, Vertex vertex)
            {
                if (edge == null || vertex == null) return false;
                if (!selectedVertexUseCount.TryGetValue(vertex, out int useCount) || useCount < 2) return false;
                for (int j = 0; j < edges.Length; ++j)
                {
                    Edge other = edges[j];
                    if (other == null || other == edge || (other.Vertex1 != vertex && other.Vertex2 != vertex)) continue;
                    HashSet<GeoObject.Face> localFaces = new HashSet<GeoObject.Face>();
                    if (edge.PrimaryFace != null)
                    {
                        localFaces.Add(edge.PrimaryFace);
                    }

                    if (edge.SecondaryFace != null)
                    {
                        localFaces.Add(edge.SecondaryFace);
                    }

                    if (other.PrimaryFace != null)
                    {
                        localFaces.Add(other.PrimaryFace);
                    }

                    if (other.SecondaryFace != null)
                    {
                        localFaces.Add(other.SecondaryFace);
                    }

                    if (localFaces.Count == 4)
                    {
                        return true;
                    }
                }
                return false;
            }
            internal GeoObject.Face gac(Edge edge, Vertex vertex)
            {
                if (edge == null || vertex == null || edge.Curve3D == null) return null;
                if (!selectedVertexUseCount.TryGetValue(vertex, out int useCount) || useCount != 1) return null;
                GeoVector incoming = edge.Vertex1 == vertex ? edge.Curve3D.StartDirection : edge.Curve3D.EndDirection;
                if (incoming.IsNullVector()) return null;
                incoming.Norm();
                double spatialTolerance = Math.Max(Math.Abs(radius) * 1e-05, Precision.eps * 1000.0);
                GeoObject.Face best = null;
                double bestAlignment = 0.90;
                foreach (GeoObject.Face c in toRound.Faces)
                {
                    if (c == null || c == edge.PrimaryFace || c == edge.SecondaryFace) continue;
                    if (!(c.Surface is GeoObject.PlaneSurface) || !FaceContainsPoint3D(c, vertex.Position, spatialTolerance)) continue;
                    GeoVector n = c.Surface.GetNormal(c.Surface.PositionOf(vertex.Position));
                    if (n.IsNullVector()) continue;
                    n.Norm();
                    double alignment = Math.Abs(n * incoming);
                    if (alignment > bestAlignment) { bestAlignment = alignment; best = c; }
                }
                return best;
            }
            internal bool gad(Edge source, GeoObject.ICurve guide, GeoObject.ISurface firstSupport, GeoObject.ISurface secondSupport, out GeoObject.ICurve continued)
            {
                GuideContinuationScope continuation = new GuideContinuationScope();
                continuation.stripes = this;
                continuation.source = source;
                continuation.firstSupport = firstSupport;
                continuation.secondSupport = secondSupport;
                continued = null;
                bool nurbsSourceSurfaces = source.PrimaryFace.Surface is GeoObject.NurbsSurface && source.SecondaryFace.Surface is GeoObject.NurbsSurface;
                continuation.nurbsCylinder = source.PrimaryFace.Surface is GeoObject.NurbsSurface && source.SecondaryFace.Surface is GeoObject.CylindricalSurface
                    || source.PrimaryFace.Surface is GeoObject.CylindricalSurface && source.SecondaryFace.Surface is GeoObject.NurbsSurface
                    || source.PrimaryFace.Surface is GeoObject.ToroidalSurface && source.SecondaryFace.Surface is GeoObject.CylindricalSurface
                    || source.PrimaryFace.Surface is GeoObject.CylindricalSurface && source.SecondaryFace.Surface is GeoObject.ToroidalSurface;
                if ((!nurbsSourceSurfaces && !continuation.nurbsCylinder) || !(guide is IDualSurfaceCurve guideCurves)) return false;
                bool sourceStart = continuation.gfh(source.Vertex1);
                bool sourceEnd = continuation.gfh(source.Vertex2);
                if (continuation.nurbsCylinder) WriteTrace("NURBS/cylinder continuation ends=" + sourceStart.ToString() + "/" + sourceEnd.ToString());
                if (!sourceStart && !sourceEnd) return false;
                Curve2D.ICurve2D firstGuide = guideCurves.Surface1 == firstSupport ? guideCurves.Curve2D1 : guideCurves.Surface2 == firstSupport ? guideCurves.Curve2D2 : null;
                Curve2D.ICurve2D secondGuide = guideCurves.Surface1 == secondSupport ? guideCurves.Curve2D1 : guideCurves.Surface2 == secondSupport ? guideCurves.Curve2D2 : null;
                if (firstGuide == null || secondGuide == null) return false;
                try
                {
                    StationPoints stations3D = new StationPoints();
                    stations3D.points = new List<GeoPoint>();
                    stations3D.firstUV = new List<GeoPoint2D>();
                    stations3D.secondUV = new List<GeoPoint2D>();
                    const int stations = 32;
                    for (int i = 0; i <= stations; ++i)
                    {
                        double t = i / (double)stations;
                        GeoPoint p = guide.PointAt(t);
                        GeoPoint2D fuv = firstGuide.PointAt(t);
                        GeoPoint2D suv = secondGuide.PointAt(t);
                        if (nurbsSourceSurfaces && !InterpolatedDualSurfaceCurve.TryRefineStation(firstSupport, secondSupport, p, guide.DirectionAt(t), ref fuv, ref suv, out p, 1e-10))
                        {
                            return false;
                        }
                        stations3D.points.Add(p);
                        stations3D.firstUV.Add(fuv);
                        stations3D.secondUV.Add(suv);
                    }
                    if (sourceStart && !continuation.gfi(true, ref stations3D)) return false;
                    if (sourceEnd && !continuation.gfi(false, ref stations3D)) return false;
                    continued = new InterpolatedDualSurfaceCurve(firstSupport, BoundingRect.EmptyBoundingRect, secondSupport, BoundingRect.EmptyBoundingRect, stations3D.points, stations3D.firstUV, stations3D.secondUV, true);
                    return true;
                }
                catch (Exception ex)
                {
                    WriteTrace("rolling continuation failed " + ex.Message);
                    return false;
                }
            }
            internal bool gae(Edge edge, double signedOffset, out GeoPoint center, out GeoObject.Face patch)
            {
                center = GeoPoint.Origin;
                patch = null;
                TorusScope torusCapture = new TorusScope();
                GeoObject.Face torusFace = edge.Faces.FirstOrDefault(f => f.Surface is GeoObject.ToroidalSurface);
                GeoObject.ISurface torusUntyped = torusFace?.Surface;
                torusCapture.torus = torusUntyped as GeoObject.ToroidalSurface;
                GeoObject.ToroidalSurface torus = torusCapture.torus;
                if (torus == null || !(edge.OtherFace(torusFace)?.Surface is GeoObject.PlaneSurface plane) || System.Math.Abs(torus.MinorRadius - radius) > 1e-08) return false;
                try
                {
                    GeoPoint mid = edge.Curve3D.PointAt(0.5);
                    GeoPoint2D midUV = torus.PositionOf(mid);
                    GeoVector xAxis = torus.XAxis.Normalized;
                    GeoVector yAxis = torus.YAxis.Normalized;
                    TorusAxisFrame frame = new TorusAxisFrame();
                    frame.p = mid;
                    frame.x = xAxis;
                    frame.y = yAxis;
                    if ((mid - frame.gfn(midUV.x, ref torusCapture)).Normalized * torus.GetNormal(midUV).Normalized * signedOffset >= 0) return false;
                    GeoObject.Ellipse axis = GeoObject.Ellipse.Construct();
                    axis.SetArcPlaneCenterRadiusAngles(new Plane(torus.Location, xAxis, yAxis), torus.Location, torus.MajorRadius, 0, 2 * Math.PI);
                    GeoObject.PlaneSurface ps = plane.GetOffsetSurface(signedOffset) as GeoObject.PlaneSurface;
                    GeoPoint[] xp = axis.PlaneIntersection(ps.Plane);
                    if (xp != null && xp.Length == 0) return false;
                    center = xp.OrderBy<GeoPoint, double>(frame.gfo).First();
                    if ((center | mid) > 8 * radius) return false;
                    GeoVector r = (center - torus.Location).Normalized;
                    double phi2 = Math.Atan2(r * yAxis, r * xAxis);
                    GeoPoint2D v1 = torus.PositionOf(edge.Vertex1.Position);
                    GeoPoint2D v2 = torus.PositionOf(edge.Vertex2.Position);
                    GeoObject.SurfaceHelper.AdjustPeriodic(torus, new BoundingRect(new[] { v1 }), ref v2);
                    GeoPoint t1 = torus.PointAt(new GeoPoint2D(phi2, v1.y)), t2 = torus.PointAt(new GeoPoint2D(phi2, v2.y));
                    GeoPoint plugCenter = center - signedOffset * plane.GetNormal(GeoPoint2D.Origin).Normalized;
                    GeoObject.ICurve rail = torus.FixedU(phi2, v1.y, v2.y);
                    return gaf(plane, torusFace, center, plugCenter, t1, t2, rail, out patch);
                }
                catch (Exception ex) { WriteTrace("singular torus stripe failed " + ex.Message); return false; }
            }
            internal bool gaf(GeoObject.ISurface contactSurface, GeoObject.Face cylinderFace, GeoPoint sphereCenter, GeoPoint planeTouch, GeoPoint cylinderTouch1, GeoPoint cylinderTouch2, GeoObject.ICurve suppliedRail, out GeoObject.Face sphericalFillet)
            {
                SphereCenterScope arcCenter = new SphereCenterScope();
                arcCenter.sphereCenter = sphereCenter;
                sphericalFillet = null;
                try
                {
                    GeoObject.ICurve planeRail = gag(planeTouch, cylinderTouch1, ref arcCenter);
                    GeoObject.ICurve cylinderRail = suppliedRail ?? gag(cylinderTouch1, cylinderTouch2, ref arcCenter);
                    if (cylinderRail == null) return false;
                    if (!Precision.IsEqual(cylinderRail.StartPoint, cylinderTouch1) && Precision.IsEqual(cylinderRail.EndPoint, cylinderTouch1)) cylinderRail.Reverse();
                    GeoObject.ICurve capRail = gag(cylinderTouch2, planeTouch, ref arcCenter);
                    if (planeRail == null || cylinderRail == null || capRail == null) return false;
                    GeoVector fromPlane = planeTouch - sphereCenter;
                    GeoVector fromFirstCylinder = cylinderTouch1 - sphereCenter;
                    GeoVector fromSecondCylinder = cylinderTouch2 - sphereCenter;
                    if (fromPlane.IsNullVector() || fromFirstCylinder.IsNullVector() || fromSecondCylinder.IsNullVector()) return false;
                    fromPlane.Norm();
                    fromFirstCylinder.Norm();
                    fromSecondCylinder.Norm();
                    GeoVector sharedInterior = fromPlane + fromFirstCylinder + fromSecondCylinder;
                    if (sharedInterior.IsNullVector()) sharedInterior = fromPlane + fromFirstCylinder;
                    if (sharedInterior.IsNullVector()) sharedInterior = fromPlane - fromFirstCylinder;
                    if (sharedInterior.IsNullVector()) return false;
                    sharedInterior.Norm();
                    GeoVector plane1 = fromFirstCylinder - fromPlane, plane2 = fromSecondCylinder - fromPlane, plane3 = plane1 ^ plane2;
                    GeoVector primaryPolarAxis = sharedInterior ^ plane3;
                    if (primaryPolarAxis.IsNullVector()) primaryPolarAxis = fromFirstCylinder - fromSecondCylinder;
                    primaryPolarAxis -= primaryPolarAxis * sharedInterior * sharedInterior;
                    if (primaryPolarAxis.IsNullVector()) primaryPolarAxis = fromPlane ^ sharedInterior;
                    if (primaryPolarAxis.IsNullVector()) return false;
                    primaryPolarAxis.Norm();
                    GeoVector tangentAxis = primaryPolarAxis ^ sharedInterior;
                    if (tangentAxis.IsNullVector()) return false;
                    tangentAxis.Norm();
                    GeoVector xAxis = radius * sharedInterior, yAxis = radius * tangentAxis, zAxis = radius * primaryPolarAxis;
                    GeoObject.SphericalSurface sphere = new GeoObject.SphericalSurface(sphereCenter, xAxis, yAxis, zAxis);
                    BoundingRect bnds = new BoundingRect(new[] { sphere.PositionOf(planeTouch) });
                    GeoPoint2D sph = sphere.PositionOf(cylinderTouch1);
                    GeoObject.SurfaceHelper.AdjustPeriodic(sphere, bnds, ref sph);
                    bnds.MinMax(sph);
                    sph = sphere.PositionOf(cylinderTouch2);
                    GeoObject.SurfaceHelper.AdjustPeriodic(sphere, bnds, ref sph);
                    bnds.MinMax(sph);
                    sphere.SetBounds(bnds);
                    Curve2D.ICurve2D pc1 = sphere.GetProjectedCurve(planeRail, 0), pc2 = sphere.GetProjectedCurve(cylinderRail, 0), pc3 = sphere.GetProjectedCurve(capRail, 0);
                    if (pc1 == null || pc2 == null || pc3 == null) return false;
                    GeoObject.SurfaceHelper.AdjustPeriodic(sphere, bnds, pc1);
                    GeoObject.SurfaceHelper.AdjustPeriodic(sphere, bnds, pc2);
                    GeoObject.SurfaceHelper.AdjustPeriodic(sphere, bnds, pc3);
                    GeoPoint2D poleUV = cxl(sphere.PositionOf(planeTouch), pc1.StartPoint);
                    GeoPoint2D cyl1UV = cxl(sphere.PositionOf(cylinderTouch1), pc1.EndPoint);
                    GeoPoint2D cyl2UV = cxl(sphere.PositionOf(cylinderTouch2), pc2.EndPoint);
                    pc1.StartPoint = poleUV; pc1.EndPoint = cyl1UV;
                    pc2.StartPoint = cyl1UV; pc2.EndPoint = cyl2UV;
                    pc3.StartPoint = cyl2UV; pc3.EndPoint = poleUV;
                    WriteTrace("degenerate sphere pcurves first=" + pc1.StartPoint.ToString() + " -> " + pc1.EndPoint.ToString() + " cylinder=" + pc2.StartPoint.ToString() + " -> " + pc2.EndPoint.ToString() + " second=" + pc3.StartPoint.ToString() + " -> " + pc3.EndPoint.ToString());
                    pc2.UserData.Add("BRepOperation.OnDegenerateCylinder", true);
                    Shapes.Border fillBoundary = Shapes.Border.FromUnorientedList(new[] { pc1, pc2, pc3 }, true);
                    sphericalFillet = GeoObject.Face.MakeFace(sphere, new Shapes.SimpleShape(fillBoundary));
                    if (sphericalFillet == null) return false;
                    if (traceRoundEdges)
                    {
                        WriteTrace("degenerate sphere planeTouch=" + planeTouch.ToString() + " uv=" + poleUV.ToString() + " surfacePoint=" + sphere.PointAt(poleUV).ToString());
                        foreach (Vertex vertex in sphericalFillet.Vertices)
                        {
                            GeoPoint point = vertex.Position;
                            GeoPoint onPlane = contactSurface.PointAt(contactSurface.PositionOf(point));
                            WriteTrace("degenerate sphere vertex=" + point.ToString() + " planeResidual=" + (point | onPlane).ToString("G17"));
                        }
                    }
                    foreach (Edge edge in sphericalFillet.Edges)
                    {
                        if (edge.PrimaryCurve2D.UserData.Contains("BRepOperation.OnDegenerateCylinder"))
                        {
                            Curve2D.ICurve2D cylinderPCurve = cylinderFace.Surface.GetProjectedCurve(edge.Curve3D, 0);
                            if (!fyq(edge, sphericalFillet, cylinderFace, cylinderPCurve, Math.Max(Precision.eps * 1000.0, Math.Abs(radius) * 1e-06), out Edge nativeRail, out string replacementReason, false, null) || nativeRail == null)
                            {
                                WriteTrace("degenerate sphere shared cylinder rail rejected: " + (replacementReason ?? "not created"));
                                sphericalFillet = null;
                                return false;
                            }

                            double forwardError = (edge.Vertex1.Position | nativeRail.Vertex1.Position) + (edge.Vertex2.Position | nativeRail.Vertex2.Position);
                            double reversedError = (edge.Vertex1.Position | nativeRail.Vertex2.Position) + (edge.Vertex2.Position | nativeRail.Vertex1.Position);
                            if (!sphericalFillet.ReplaceEdgeKnownDirection(edge, nativeRail, forwardError <= reversedError, true, Math.Max(Precision.eps * 1000.0, Math.Abs(radius) * 1e-05), true, null, true))
                            {
                                WriteTrace("degenerate sphere shared cylinder rail replacement failed");
                                sphericalFillet = null;
                                return false;
                            }

                            tangentialIntersectionEdges[nativeRail] = new Tuple<GeoObject.Face, GeoObject.Face>(cylinderFace, sphericalFillet);
                            if (nativeRail.Curve3D is GeoObject.IGeoObject go)
                            {
                                IxviToUnmarkConstructionOnlyRail(nativeRail.Curve3D);
                                IxviToUnmarkCalculationRail(nativeRail.Curve3D);
                                go.UserData[IxviToPhysicalCurvedJunctionRailKey] = true;
                                go.UserData["IxviTo.RoundEdges.DiscardSmallerSupportSide"] = true;
                            }
                            edge.PrimaryCurve2D.UserData.Remove("BRepOperation.OnDegenerateCylinder");
                            break;
                        }
                    }
                    return true;
                }
                catch (Exception ex)
                {
                    WriteTrace("singular sphere patch failed " + ex.Message);
                    sphericalFillet = null;
                    return false;
                }
            }
            internal GeoObject.ICurve gag(GeoPoint startPoint, GeoPoint endPoint, ref SphereCenterScope arcCenter)
            {
                GeoVector ds = startPoint - arcCenter.sphereCenter; GeoVector de = endPoint - arcCenter.sphereCenter;
                if (ds.IsNullVector() || de.IsNullVector()) return null; ds.Norm(); de.Norm();
                GeoVector axis = ds ^ de; if (axis.IsNullVector()) return null; axis.Norm();
                GeoVector m = axis ^ ds; if (m.IsNullVector()) return null; m.Norm();
                double angle = Math.Acos(Math.Max(-1.0, Math.Min(1.0, ds * de)));
                if (angle <= Precision.eps) return null;
                Plane plane = new Plane(arcCenter.sphereCenter, ds, m);
                GeoObject.Ellipse e = GeoObject.Ellipse.Construct(); e.SetArcPlaneCenterRadiusAngles(plane, arcCenter.sphereCenter, radius, 0.0, angle);
                return e;
            }
        }
    }

}
