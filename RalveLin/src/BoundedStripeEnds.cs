/*
 * Rebuilds a shell so that a cylindrical stripe face ends on bounded terminal supports. The
 * selected edge must join a plane and a cylinder. Each of its two vertices must touch exactly one
 * NURBS face and one ruled face besides the edge's own faces. For each such pair, TryComplete
 * finds where their shared edge crosses the stripe cylinder, splits the stripe's u range there,
 * and builds contact curves that become end caps and cut the owning faces. Straight side edges
 * close the new stripe. The faces are then sewn, coincident open edges are merged and the solid is
 * validated before a tangent setback pass.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;

namespace RalveLin
{
    internal static class BoundedStripeEnds
    {
        /// <summary>
        /// Sets result only on success; on any false return it stays null. trace is called
        /// null-conditionally, so a null delegate just disables logging.
        /// </summary>
        internal static bool TryComplete(Shell source, Edge selected, Face stripe, Action<string?> trace, out Shell? result)
        {
            result = null;
            // Since && binds tighter than ||, the plane and the cylinder may be on either side of
            // the edge; a null stripe also fails the pattern.
            if (stripe?.Surface is not ICylinder cylinder ||
                !(selected.PrimaryFace.Surface is PlaneSurface && selected.SecondaryFace.Surface is ICylinder ||
                selected.SecondaryFace.Surface is PlaneSurface && selected.PrimaryFace.Surface is ICylinder))
                return false;
            var primary = new[] { selected.PrimaryFace, selected.SecondaryFace };
            var terminalChains = new List<Face[]>();
            foreach (Vertex v in new[] { selected.Vertex1, selected.Vertex2 })
            {
                // Any count or mix other than one NURBS and one ruled face at a vertex rejects
                // before the try block.
                var chain = source.Faces.Where(f => !primary.Contains(f) && f.Vertices.Contains(v)).ToArray();
                if (chain.Length != 2 || chain.Count(f => f.Surface is NurbsSurface) != 1 || chain.Count(f => f.Surface is RuledSurface) != 1)
                    return false;
                terminalChains.Add(chain);
            }
            try
            {
                // cuts maps each original face to its trimmed replacement, and a later cut of the
                // same face overwrites the earlier one. caps holds, per terminal, the 2D contact
                // curves in stripe parameters.
                var cuts = new Dictionary<Face, Face>();
                var caps = new List<ICurve2D[]>();
                double from = stripe.Domain.Left, to = stripe.Domain.Right;
                trace?.Invoke($"compound stripe ends begin u={from:R}..{to:R}");
                // Shifts u by whole turns into [from, to] with 1e-8 slack, e.g. from=3, to=4, u=-3
                // gives -3+2π≈3.283.
                double Wrap(double u)
                {
                    while (u < from - 1e-8) u += 2 * Math.PI;
                    while (u > to + 1e-8) u -= 2 * Math.PI;
                    return u;
                }
                // Gives the signed distance from the cylinder wall: positive outside the radius,
                // negative inside. It is found by removing the axial part of the offset from the
                // axis origin.
                double Radial(GeoPoint p)
                {
                    var w = p - cylinder.Axis.Location; var a = cylinder.Axis.Direction.Normalized;
                    return (w - (w * a) * a).Length - cylinder.Radius;
                }
                foreach (var terminal in terminalChains)
                {
                    var curveCandidates = terminal[0].AllEdges.Where(e => e.OtherFace(terminal[0]) == terminal[1] && e.Curve3D != null).ToArray();
                    if (curveCandidates.Length != 1)
                        throw new InvalidOperationException("Ambiguous terminal chain.");
                    var curve = curveCandidates[0].Curve3D!;
                    var roots = new List<double>();
                    // Radial is sampled at 0, 1/64, …, 1. Each strict sign change brackets a root,
                    // and 48 halvings shrink that bracket from 1/64 to about 5.6e-17. A sample
                    // exactly on zero gives no sign change and adds no root.
                    const int samples = 64;
                    double prev = Radial(curve.PointAt(0));
                    for (int i = 1; i <= samples; i++)
                    {
                        double t = i / (double)samples, value = Radial(curve.PointAt(t));
                        if (prev * value < 0)
                        {
                            double lo = (i - 1) / (double)samples, hi = t, loValue = prev;
                            for (int iteration = 0; iteration < 48; iteration++)
                            {
                                double mid = .5 * (lo + hi), midValue = Radial(curve.PointAt(mid));
                                if (loValue * midValue <= 0) hi = mid; else lo = mid;
                            }
                            roots.Add(.5 * (lo + hi));
                        }
                        prev = value;
                    }
                    // Only crossings whose wrapped u lies strictly inside the stripe domain count,
                    // and exactly one must remain.
                    var transversal = roots.Select(curve.PointAt).Select(p => (point: p, sp: stripe.Surface.PositionOf(p)))
                        .Where(x => { double u = Wrap(x.sp.x); return u > from + 1e-8 && u < to - 1e-8; }).ToArray();
                    if (transversal.Length != 1)
                        throw new InvalidOperationException("Terminal split count=" + transversal.Length);
                    double sharedU = Wrap(transversal[0].sp.x), sharedV = transversal[0].sp.y;
                    // The crossing splits the stripe range, e.g. from=0, to=1, sharedU=0.4 gives
                    // [0,0.4] and [0.4,1].
                    var intervals = new[] { (from, sharedU), (sharedU, to) };
                    var cap = new List<ICurve2D>();
                    foreach (var interval in intervals)
                    {
                        Face? owner = null; ICurve2D? sharedCurve = null, capCurve = null;
                        // The shared curve lies on the stripe and the chamfer curve on the
                        // candidate. A candidate owns the interval when the chamfer midpoint lies
                        // inside it, and a second owner is an error.
                        foreach (var candidate in terminal)
                        {
                            var locus = new RollingBallSupportTransition.Locus(stripe.Surface, candidate.Surface, interval.Item1, interval.Item2, sharedV, candidate.Surface);
                            var shared = new RollingBallSupportTransition.ContactCurve(locus, true);
                            var chamfer = new RollingBallSupportTransition.ContactCurve(locus, false);
                            var middle = chamfer.PointAt(.5);
                            if (candidate.Contains(ref middle, true))
                            {
                                if (owner != null) throw new InvalidOperationException("Ambiguous bounded terminal branch.");
                                owner = candidate; sharedCurve = shared; capCurve = chamfer;
                            }
                        }
                        if (owner == null) throw new InvalidOperationException("No finite terminal branch.");
                        // At 129 samples the cap curve must stay inside the owner, and the
                        // matching stripe and owner points must agree within 1e-7.
                        for (int i = 0; i <= 128; i++)
                        {
                            var cp = capCurve!.PointAt(i / 128.0);
                            if (!owner.Contains(ref cp, true) || (stripe.Surface.PointAt(sharedCurve!.PointAt(i / 128.0)) | owner.Surface.PointAt(cp)) > 1e-7)
                                throw new InvalidOperationException("Compound end left its terminal support.");
                        }
                        cuts[owner] = RollingBallSupportTransition.CutAtContact(owner, capCurve!);
                        trace?.Invoke($"compound end {caps.Count} {owner.Surface.GetType().Name} u={interval.Item1:R}..{interval.Item2:R}");
                        // Only the stripe-side curve joins the cap, because the owner-side curve
                        // has already cut the owner.
                        cap.Add(sharedCurve!);
                    }
                    caps.Add(cap.ToArray());
                }
                var first = caps[0]; var second = caps[1];
                var transition = new ICurve2D[2];
                // Section 0 joins the starts of the two caps and section 1 joins their ends,
                // giving the stripe's two side edges.
                foreach (int section in new[] { 0, 1 })
                {
                    var p = section == 0 ? first[0].StartPoint : first[^1].EndPoint;
                    var q = section == 0 ? second[0].StartPoint : second[^1].EndPoint;
                    transition[section] = new Line2D(p, q);
                    // The stripe edge is constant in u.  Select the one support
                    // owner of that straight-ruling edge directly.
                    var stripeCurve = stripe.Surface.FixedU(p.x, p.y, q.y);
                    // The primary face nearest the side edge's midpoint owns it and is cut along
                    // the edge's projection.
                    var owner = primary.OrderBy(f => Math.Abs(f.Surface.GetDistance(stripeCurve.PointAt(.5)))).First();
                    var ownerCurve = owner.Surface.GetProjectedCurve(stripeCurve, 0);
                    cuts[owner] = RollingBallSupportTransition.CutAtContact(owner, ownerCurve);
                }
                // The loop runs first cap, end-side edge, the second cap's curves in reverse
                // order, then the start-side edge.
                var loop = first.Concat([transition[1]]).Concat(second.Reverse()).Concat([transition[0]]).ToList();
                var newStripe = Face.MakeFace(stripe.Surface.Clone(), new SimpleShape(Border.FromUnorientedList(loop.ToArray(), true)));
                foreach (var edge in newStripe.AllEdges)
                    trace?.Invoke($"compound new edge {edge.Curve2D(newStripe).StartPoint}->{edge.Curve2D(newStripe).EndPoint} xyz={edge.Curve3D?.StartPoint}->{edge.Curve3D?.EndPoint}");
                if (!BRepDiagnostics.ValidateFaceLoopsStrict(newStripe, 1e-7, out string beforeWire)) throw new InvalidOperationException("compound before sew " + beforeWire);
                var sewed = Shell.SewFacesTopology(source.Faces.Select(f => cuts.TryGetValue(f, out var g) ? g : (Face)f.Clone()).Append(newStripe).ToArray(), 1e-6);
                var openPoles = sewed.OpenEdgesExceptPoles;
                // For each pair of open edges without a secondary face, direction comes from which
                // vertex pairing is closer. All 129 samples must coincide within 1e-8 before a's
                // face takes b in its place.
                for (int i = 0; i < openPoles.Length; i++)
                    for (int j = i + 1; j < openPoles.Length; j++)
                    {
                        var a = openPoles[i]; var b = openPoles[j];
                        if (a.SecondaryFace != null || b.SecondaryFace != null) continue;
                        bool sameDirection = (a.Vertex1.Position | b.Vertex1.Position) < (a.Vertex1.Position | b.Vertex2.Position);
                        bool coincident = true;
                        for (int sample = 0; sample <= 128 && coincident; sample++)
                            coincident = (a.Curve3D!.PointAt(sample / 128.0) | b.Curve3D!.PointAt(sameDirection ? sample / 128.0 : 1.0 - sample / 128.0)) <= 1e-8;
                        if (coincident)
                            a.PrimaryFace.ReplaceEdgeKnownDirection(a, b, sameDirection, true, 1e-6);
                    }
                // Caches and vertices are rebuilt after edge replacement, before solid validation.
                sewed.ClearEdgeCache();
                sewed.RecalcVertices();
                if (!BRepDiagnostics.ValidateSolidStrict(Solid.MakeSolid(sewed), 1e-6, out string issue)) throw new InvalidOperationException(issue);
                // A null from the setback pass keeps the sewn shell.
                result = TangentSetbackTransition.Complete(sewed, trace) ?? sewed;
                trace?.Invoke("compound stripe ends completed");
                return true;
            }
            catch (Exception exception)
            {
                // Every exception from the steps above, including the explicit checks, is logged
                // with its type and message and becomes a false return.
                trace?.Invoke("compound stripe ends rejected: " + exception.GetType().Name + ": " + exception.Message);
                return false;
            }
        }
    }
}
