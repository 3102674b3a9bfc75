/*
 * Groups, orders and uses rail edges to trim a support face. GroupConnectedRails splits flagged
 * rails into groups that touch through shared vertices or vertices within tolerance.
 * TryOrderRailChain turns a rail set into one chain with a direction flag per rail and stores a
 * RailChainScope. TryTrimSupportByRailChain calls it for multi-rail input, builds continuous 2D
 * curves on the support, stores a SupportTrimScope and builds two candidate faces. It then picks
 * one candidate, matches each rail to an outline edge of that face and commits it, writing
 * committedTrimmedReplacement and knownIntersections.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;

namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private sealed partial class StripeAssemblyScope
        {
/// <summary>
/// Returns true only when rawFillets holds an entry for the edge and its face's surface is a
/// RollingBallFilletSurface; a null face in the entry gives false.
/// </summary>
internal bool IsRollingBallFillet(Edge e)
{
if (rawFillets.TryGetValue(e, out Tuple<ICurve, Face> face))
{
return face.Item2?.Surface is RollingBallFilletSurface;
}
return false;
}
/// <summary>
/// A null rail or one without a 3D curve fails both this test and IsUnflaggedRail, so the two are
/// not exact complements.
/// </summary>
internal bool IsFlaggedRail(Edge rail)
{
return rail?.Curve3D != null && IsCalculationOrConstructionRail(rail);
}
internal bool IsUnflaggedRail(Edge rail)
{
return rail?.Curve3D != null && !IsCalculationOrConstructionRail(rail);
}
/// <summary>
/// Like IsRollingBallFillet, but a SphericalSurface face is also accepted.
/// </summary>
internal bool IsRollingBallOrSphericalFillet(Edge edge)
{
if (rawFillets.TryGetValue(edge, out Tuple<ICurve, Face> value))
{
return value.Item2?.Surface is RollingBallFilletSurface || value.Item2?.Surface is SphericalSurface;
}
return false;
}
/// <summary>
/// Breadth-first flood fill over flagged rails only; unflagged rails never appear in any group.
/// </summary>
internal List<List<Edge>> GroupConnectedRails(IReadOnlyList<Edge> rails)
{
List<List<Edge>> list = new List<List<Edge>>();
// Null input gives an empty list, not null.
if (rails == null)
{
return list;
}
// The set also drops duplicate rails, so each rail can land in at most one group.
HashSet<Edge> hashSet = new HashSet<Edge>(rails.Where(IsFlaggedRail));
while (hashSet.Count > 0)
{
   // The seed is arbitrary, so group order and order within a group are not defined.
   Edge edge = hashSet.First();
   hashSet.Remove(edge);
   List<Edge> list2 = new List<Edge> { edge };
   Queue<Edge> queue = new Queue<Edge>();
   queue.Enqueue(edge);
   while (queue.Count > 0)
   {
       Edge current = queue.Dequeue();
       // Rails connect by sharing a vertex object or by vertex positions within
       // max(localPrecision*4, eps*1000). With localPrecision 1e-3 that is 4e-3 unless eps*1000 is
       // larger. Because the queue is transitive, one group can span rails whose own vertices are
       // far apart.
       List<Edge> list3 = (from candidate in hashSet
                           where candidate != current && (ReferenceEquals(candidate.Vertex1, current.Vertex1) || ReferenceEquals(candidate.Vertex1, current.Vertex2) || ReferenceEquals(candidate.Vertex2, current.Vertex1) || ReferenceEquals(candidate.Vertex2, current.Vertex2) || (candidate.Vertex1 != null && current.Vertex1 != null && (candidate.Vertex1.Position | current.Vertex1.Position) <= Math.Max(localPrecision * 4.0, Precision.eps * 1000.0)) || (candidate.Vertex1 != null && current.Vertex2 != null && (candidate.Vertex1.Position | current.Vertex2.Position) <= Math.Max(localPrecision * 4.0, Precision.eps * 1000.0)) || (candidate.Vertex2 != null && current.Vertex1 != null && (candidate.Vertex2.Position | current.Vertex1.Position) <= Math.Max(localPrecision * 4.0, Precision.eps * 1000.0)) || (candidate.Vertex2 != null && current.Vertex2 != null && (candidate.Vertex2.Position | current.Vertex2.Position) <= Math.Max(localPrecision * 4.0, Precision.eps * 1000.0)))
                           select candidate).ToList();
       // Each rail is removed before it is enqueued, so it is visited once and the inner loop
       // ends.
       foreach (Edge item in list3)
       {
           hashSet.Remove(item);
           list2.Add(item);
           queue.Enqueue(item);
       }
   }
   list.Add(list2);
}
return list;
}
/// <summary>
/// Null vertices never coincide. The tolerance matches the one used in GroupConnectedRails.
/// </summary>
internal bool VerticesCoincide(Vertex first, Vertex second)
{
if (first == null || second == null)
{
return false;
}
if (ReferenceEquals(first, second))
{
return true;
}
double num = Math.Max(localPrecision * 4.0, Precision.eps * 1000.0);
return (first.Position | second.Position) <= num;
}
/// <summary>
/// railChainScope is replaced before any check, so even a failing call overwrites it. In the
/// output, true means the rail runs from Vertex1 to Vertex2 along the chain.
/// </summary>
internal bool TryOrderRailChain(IReadOnlyList<Edge> rails, out List<Tuple<Edge, bool>> orderedRails)
{
railChainScope = new RailChainScope { rails = rails, assembly = this };
orderedRails = new List<Tuple<Edge, bool>>();
if (rails == null || rails.Count == 0)
{
    return false;
}
// Rejects the whole set if any rail is null or lacks a 3D curve or either vertex. That check also
// stops the next test from reading a null edge.
if (rails.Any(delegate(Edge edge)
   {
       if (edge?.Curve3D != null && edge.Vertex1 != null)
       {
           return edge.Vertex2 == null;
       }
       return true;
   }))
{
    return false;
}
List<Edge> list = new List<Edge>(rails);
// A closed rail whose two ends are one vertex object cannot be placed in an open chain.
if (rails.Any((Edge edge) => ReferenceEquals(edge.Vertex1, edge.Vertex2)))
{
    return false;
}
// A rail with a vertex of RailCountAtVertex count 1 is preferred as the seed; with none found, the first rail is
// used.
Edge edge2 = list.FirstOrDefault((Edge edge) => RailCountAtVertex(edge.Vertex1) == 1 || RailCountAtVertex(edge.Vertex2) == 1) ?? list[0];
// If Vertex1 is a free end (count 1), the flag is true and the chain starts there. If only Vertex2
// is free, the flag is false. With the fallback seed, where neither is free, the flag is true.
bool flag = RailCountAtVertex(edge2.Vertex1) == 1 || RailCountAtVertex(edge2.Vertex2) != 1;
orderedRails.Add(Tuple.Create(edge2, flag));
list.Remove(edge2);
Vertex chainStart = (flag ? edge2.Vertex1 : edge2.Vertex2);
Vertex chainEnd = (flag ? edge2.Vertex2 : edge2.Vertex1);
// Greedy growth removes one rail per pass. The call fails when no remaining rail touches either
// end, for example with a disconnected rail or one that starts a branch.
while (list.Count > 0)
{
    // Growth at the end accepts rails meeting chainEnd with either vertex; flag2 records whether
    // the rail keeps its stored direction.
    Edge edge3 = list.FirstOrDefault((Edge edge) => VerticesCoincide(edge.Vertex1, chainEnd) || VerticesCoincide(edge.Vertex2, chainEnd));
    if (edge3 != null)
    {
        bool flag2 = VerticesCoincide(edge3.Vertex1, chainEnd);
        orderedRails.Add(Tuple.Create(edge3, flag2));
        chainEnd = (flag2 ? edge3.Vertex2 : edge3.Vertex1);
        list.Remove(edge3);
        continue;
    }
    // Growth at the front accepts rails meeting chainStart with either vertex; flag3 records
    // whether the inserted rail keeps its stored direction.
    Edge edge4 = list.FirstOrDefault((Edge edge) => VerticesCoincide(edge.Vertex2, chainStart) || VerticesCoincide(edge.Vertex1, chainStart));
    if (edge4 == null)
    {
        return false;
    }
    // When the rail's Vertex2 meets the current start, it already points into the chain, so its
    // Vertex1 becomes the new start.
    bool flag3 = VerticesCoincide(edge4.Vertex2, chainStart);
    orderedRails.Insert(0, Tuple.Create(edge4, flag3));
    chainStart = (flag3 ? edge4.Vertex1 : edge4.Vertex2);
    list.Remove(edge4);
}
return true;
}
/// <summary>
/// Returns false with trimmedReplacement possibly set if a later commit check fails; a single rail
/// is handed to goc.
/// </summary>
internal bool TryTrimSupportByRailChain(Face sourceSupport, Face currentReplacement, IReadOnlyList<Edge> junctionRails, out Face trimmedReplacement, IReadOnlyList<Edge> railsWhichMustRemain = null)
{
LogUnionStage("support rail trim entered rails=" + (junctionRails?.Count.ToString() ?? "0") + " surface=" + (sourceSupport?.Surface?.GetType().Name ?? "null"));
trimmedReplacement = null;
if (junctionRails == null || junctionRails.Count == 0)
{
return false;
}
// Rails without a 3D curve are dropped and duplicates removed before validation.
List<Edge> list = junctionRails.Where(delegate(Edge rail)
   {
       return rail?.Curve3D != null;
   }).Distinct().ToList();
if (list.Count == 0)
{
    return false;
}
// One rail failing gmp rejects the whole call.
for (int i = 0; i < list.Count; i++)
{
    if (!gmp(list[i]))
    {
        trace?.Invoke("direct support trim rejected invalid rail=" + ((list[i] != null) ? list[i].GetHashCode().ToString() : "null"));
        return false;
    }
}
if (list.Count == 1)
{
    return goc(sourceSupport, currentReplacement, list[0], out trimmedReplacement, railsWhichMustRemain);
}
if (sourceSupport?.Surface == null || currentReplacement?.Surface == null || currentReplacement.Area?.Outline == null || !TryOrderRailChain(list, out var orderedRails))
{
    return false;
}
var outline = currentReplacement.Area.Outline;
List<ICurve2D> orderedRailCurves = new List<ICurve2D>();
for (int j = 0; j < orderedRails.Count; j++)
{
    Edge edge = orderedRails[j].Item1;
    Vertex orientedStart = (orderedRails[j].Item2 ? edge.Vertex1 : edge.Vertex2);
    Vertex orientedEnd = (orderedRails[j].Item2 ? edge.Vertex2 : edge.Vertex1);
    // The 2D curve comes from the first source that yields one: the edge's stored curve on the
    // support, the surface curve's pcurve, then projection. The clone is reversed or its start
    // moved below, not the stored curve.
    ICurve2D curve2D = edge.Curve2D(sourceSupport)?.Clone();
    if (curve2D == null && edge.Curve3D is SurfaceCurve surfaceCurve)
    {
        surfaceCurve.TryGetPCurveOnSurface(sourceSupport.Surface, sourceSupport.Domain, out curve2D);
    }
    if (curve2D == null)
    {
        curve2D = sourceSupport.Surface.GetProjectedCurve(edge.Curve3D, endpointTolerance);
    }
    if (curve2D == null)
    {
        return false;
    }
    // A failed periodic adjustment is ignored and the curve is used unadjusted.
    try
    {
        SurfaceHelper.AdjustPeriodic(currentReplacement.Surface, currentReplacement.Area.GetExtent(), curve2D);
    }
    catch
    {
    }
    GeoPoint v = currentReplacement.Surface.PointAt(curve2D.StartPoint);
    GeoPoint v2 = currentReplacement.Surface.PointAt(curve2D.EndPoint);
    // Sums endpoint distances for both pairings and reverses if the swapped pairing is closer. If
    // the start lands 0.01 from orientedStart and the end 0.02 from orientedEnd, num is 0.03. With
    // swapped sums near 5 the curve stays as is.
    double num = (v | orientedStart.Position) + (v2 | orientedEnd.Position);
    double num2 = (v2 | orientedStart.Position) + (v | orientedEnd.Position);
    if (num2 < num)
    {
        curve2D.Reverse();
    }
    // Snapping each start to the previous end makes the 2D chain continuous despite small
    // projection gaps.
    if (j > 0)
    {
        curve2D.StartPoint = orderedRailCurves[j - 1].EndPoint;
    }
    orderedRailCurves.Add(curve2D);
}
Vertex vertex = (orderedRails[0].Item2 ? orderedRails[0].Item1.Vertex1 : orderedRails[0].Item1.Vertex2);
Vertex vertex2 = (orderedRails[orderedRails.Count - 1].Item2 ? orderedRails[orderedRails.Count - 1].Item1.Vertex2 : orderedRails[orderedRails.Count - 1].Item1.Vertex1);
// The scope is stored before the outline lookups and candidate construction that follow.
supportTrimScope = new SupportTrimScope { sourceSupport = sourceSupport, outline = outline, currentReplacement = currentReplacement, orderedRails = orderedRails, chainStartVertex = vertex, chainEndVertex = vertex2, orderedRailCurves = orderedRailCurves, assembly = this };
double gap = double.MaxValue;
double gap2 = double.MaxValue;
// Both chain ends must pass TryLocateOnOutline against their vertex positions; the side multipliers found here
// later build the two candidate faces.
bool flag = TryLocateOnOutline(orderedRailCurves[0].StartPoint, vertex.Position, out double sideMultiplier, out gap);
bool flag2 = TryLocateOnOutline(orderedRailCurves[orderedRailCurves.Count - 1].EndPoint, vertex2.Position, out var sideMultiplier2, out gap2);
if (!flag || !flag2)
{
    if (trace != null)
    {
        trace("direct replacement chain endpoint start=" + vertex.Position.x.ToString("G17") + "," + vertex.Position.y.ToString("G17") + "," + vertex.Position.z.ToString("G17") + " end=" + vertex2.Position.x.ToString("G17") + "," + vertex2.Position.y.ToString("G17") + "," + vertex2.Position.z.ToString("G17"));
        if (!flag)
        {
            gqu("start", vertex.Position);
        }
        if (!flag2)
        {
            gqu("end", vertex2.Position);
        }
    }
    // Recovery tries gqv at the start side first, then the end side. A returned rail that is not
    // protected is retired only when the chain has more than one rail. The trim then recurses on
    // consumedChainRails.
    Edge edge2 = null;
    List<Edge> consumedChainRails = null;
    if (!flag)
    {
        gqv(true, out edge2, out consumedChainRails);
    }
    if (edge2 == null && !flag2)
    {
        gqv(false, out edge2, out consumedChainRails);
    }
    if (edge2 != null && orderedRails.Count > 1 && !IsProtectedRail(edge2))
    {
        gms(edge2);
        IxviToSetRailOrigin(edge2.Curve3D, "pre-face-detached-terminal");
        trace?.Invoke("direct curved junction discarded terminal construction rail before face support=" + sourceSupport.GetHashCode() + " rail=" + edge2.GetHashCode() + " gaps=" + gap.ToString("G17") + "/" + gap2.ToString("G17"));
        RetireConstructionRail(edge2, "pre-face-detached-terminal");
        return TryTrimSupportByRailChain(sourceSupport, currentReplacement, consumedChainRails, out trimmedReplacement, railsWhichMustRemain);
    }
    trace?.Invoke("direct curved junction chain endpoints not on replacement support=" + sourceSupport.GetHashCode() + " surface=" + sourceSupport.Surface.GetType().Name + " gaps=" + gap.ToString("G17") + "/" + gap2.ToString("G17"));
    return false;
}
// Every chain rail needs an owner face from gqx that contains it. Rails already passed to gms stay
// that way if a later rail fails here.
List<(Edge, Face)> list2 = new List<(Edge, Face)>();
foreach (Tuple<Edge, bool> item in orderedRails)
{
    Edge item2 = item.Item1;
    Face ownerFace = gqx(item2);
    if (ownerFace == null || !ownerFace.AllEdges.Contains(item2))
    {
        trace?.Invoke("direct curved junction pre-face calculation rail has no physical owner helper=" + item2.GetHashCode());
        return false;
    }
    gms(item2);
    IxviToSetRailOrigin(item2.Curve3D, "pre-face-consumed-chain-calculation-rail");
    list2.Add((item2, ownerFace));
}
// Swapping the two side multipliers yields the two candidate faces on opposite sides of the chain.
Face face = gqy(gqw(sideMultiplier, sideMultiplier2));
Face face2 = gqy(gqw(sideMultiplier2, sideMultiplier));
LogUnionStage("support rail trim candidates created");
if (face == null && face2 == null)
{
    return false;
}
double item3 = double.NaN;
double item4 = double.NaN;
double num3 = double.NaN;
// A candidate is taken only if exactly one of them contains an inner point of the current
// replacement. An exception or a tie leaves trimmedReplacement null, so the area fallback runs.
if (allowDistributedJunctionPatches)
{
    try
    {
        GeoPoint2D someInnerPoint = currentReplacement.Area.GetSomeInnerPoint();
        bool flag3 = face != null && face.Area.Contains(someInnerPoint, false);
        bool flag4 = face2 != null && face2.Area.Contains(someInnerPoint, false);
        LogUnionStage("support rail trim retained-point test=" + flag3 + "/" + flag4);
        if (flag3 != flag4)
        {
            trimmedReplacement = (flag3 ? face : face2);
        }
    }
    catch
    {
        trimmedReplacement = null;
    }
}
if (trimmedReplacement == null)
{
    LogUnionStage("support rail trim area fallback started");
    item3 = BRepOperation.FaceArea(face);
    item4 = BRepOperation.FaceArea(face2);
    num3 = BRepOperation.FaceArea(currentReplacement);
    LogUnionStage("support rail trim area fallback completed");
    // An area of 100 gives a threshold of 1e-10 unless eps is larger; candidates at or under it
    // are discarded.
    double num4 = Math.Max(Precision.eps, num3 * 1E-12);
    if (face != null && item3 <= num4)
    {
        trace?.Invoke("direct curved junction chain rejected zero-area candidate side=first area=" + item3.ToString("G17") + " threshold=" + num4.ToString("G17"));
        face = null;
    }
    if (face2 != null && item4 <= num4)
    {
        trace?.Invoke("direct curved junction chain rejected zero-area candidate side=second area=" + item4.ToString("G17") + " threshold=" + num4.ToString("G17"));
        face2 = null;
    }
    // A rail curve carrying this marker makes the larger candidate win; otherwise the smaller one
    // wins. Equal areas pick the first candidate either way.
    bool routeCompatibleTrimToMin = orderedRails.Any((Tuple<Edge, bool> item) => item.Item1.Curve3D is IGeoObject geoObject3 && geoObject3.UserData.ContainsData("IxviTo.RoundEdges.DiscardSmallerSupportSide"));
    if (face == null)
    {
        trimmedReplacement = face2;
    }
    else if (face2 == null)
    {
        trimmedReplacement = face;
    }
    else
    {
        trimmedReplacement = (routeCompatibleTrimToMin ? ((item3 >= item4) ? face : face2) : ((item3 <= item4) ? face : face2));
    }
}
if (trimmedReplacement == null)
{
    return false;
}
List<(Edge, Edge, Edge, bool, Face)> list3 = new List<(Edge, Edge, Edge, bool, Face)>();
HashSet<Edge> hashSet = new HashSet<Edge>();
foreach (var (edge3, item5) in list2)
{
    Edge edge4 = null;
    bool item6 = true;
    double num5 = double.MaxValue;
    foreach (Edge outlineEdge in trimmedReplacement.OutlineEdges)
    {
        if (outlineEdge?.Curve3D == null || outlineEdge.Vertex1 == null || outlineEdge.Vertex2 == null || hashSet.Contains(outlineEdge))
        {
            continue;
        }
        double num6 = Math.Max(outlineEdge.Vertex1.Position | edge3.Vertex1.Position, outlineEdge.Vertex2.Position | edge3.Vertex2.Position);
        double num7 = Math.Max(outlineEdge.Vertex1.Position | edge3.Vertex2.Position, outlineEdge.Vertex2.Position | edge3.Vertex1.Position);
        double num8 = Math.Min(num6, num7);
        if (num8 < num5)
        {
            num5 = num8;
            edge4 = outlineEdge;
            item6 = num6 <= num7;
        }
    }
    // A match farther than twenty times endpointTolerance fails the whole trim.
    if (edge4 == null || num5 > endpointTolerance * 20.0)
    {
        trace?.Invoke("direct curved junction chain provisional edge failed");
        return false;
    }
    // Marking the edge as used stops two rails from claiming the same outline edge.
    hashSet.Add(edge4);
    Face item7 = item5;
    if (item7 == null || !item7.AllEdges.Contains(edge3))
    {
        trace?.Invoke("direct curved junction chain calculation rail has no physical owner rail=" + edge3.GetHashCode());
        return false;
    }
    // gni must produce a rail from the matched outline edge, or the call fails.
    Edge edge5 = gni(edge4);
    if (edge5 == null)
    {
        trace?.Invoke("direct curved junction chain official trimmed rail creation failed helper=" + edge3.GetHashCode());
        return false;
    }
    list3.Add((edge3, edge4, edge5, item6, item7));
}
// After each commit, the calculation rail must be gone from both faces and must fail gnc.
foreach (var (calculationRail, _, item12, item13, item14) in list3)
{
    bool flag5 = gnj(calculationRail, item14, item12, item13, new Face[2] { trimmedReplacement, item14 }, "physical-trimmed-boundary-committed");
    if (!flag5)
    {
        trace?.Invoke("direct curved junction physical chain commit failed");
        return false;
    }
    if (trimmedReplacement.AllEdges.Contains(calculationRail) || item14.AllEdges.Contains(calculationRail) || gnc(calculationRail))
    {
        trace?.Invoke("direct curved junction calculation rail survived physical chain commit helper=" + calculationRail.GetHashCode());
        return false;
    }
}
// This is set before the gqz check, so it stays set even when that check returns false.
committedTrimmedReplacement = trimmedReplacement;
if (list3.Any(gqz))
{
    trace?.Invoke("direct curved junction physical boundary share failed");
    return false;
}
foreach (var (helper, _, item15, _, _) in list3)
{
    trace?.Invoke("direct curved junction physical chain committed rail=" + item15.GetHashCode() + " helper=" + helper.GetHashCode() + " vSame=" + ReferenceEquals(item15.Vertex1, item15.Vertex2) + " p0=" + item15.Vertex1.Position.ToString() + " p1=" + item15.Vertex2.Position.ToString() + " curve0=" + item15.Curve3D.StartPoint.ToString() + " curve1=" + item15.Curve3D.EndPoint.ToString());
}
// Each committed rail is recorded as the intersection of the trimmed replacement and the rail's
// owner face, replacing any earlier entry.
foreach (var (_, _, item16, _, item17) in list3)
{
    knownIntersections[item16] = new Tuple<Face, Face>(trimmedReplacement, item17);
}
// The logged areas stay NaN when the inner-point test chose the face.
trace?.Invoke("direct curved junction exact support chain shared surface=" + sourceSupport.Surface.GetType().Name + " rails=" + list3.Count + " areas=" + item3.ToString("G17") + "/" + item4.ToString("G17"));
LogUnionStage("support rail trim committed");
return true;
}
internal bool IsProtectedRail(Edge rail)
{
// Rails with no 3D curve or that IsCalculationOrConstructionRail flags are never protected.
if (rail?.Curve3D == null || IsCalculationOrConstructionRail(rail))
{
    return false;
}
return IsPhysicalJunctionRail(rail);
}
}
}
}
