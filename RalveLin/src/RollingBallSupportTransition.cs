/*
 * Rebuilds a shell so that a rolling-ball fillet face meets two smaller rolling-ball bands through
 * new transition bands. TryComplete checks the neighbourhood at each end of the selected edge,
 * builds one band per end with CreateBand, and trims the affected faces with CutAtContact. It then
 * sews the faces again and validates the result. Each band rolls a sphere between the offsets of
 * two surfaces. A Locus traces where those offsets meet as seed pairs, and two ContactCurve
 * objects read that trace as parameter curves on either surface. Any failure after recognition is
 * caught, traced and reported as false.
 */
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
namespace RalveLin;

internal static class RollingBallSupportTransition
{
    /// <summary>
    /// Returns false without throwing when the shape is not recognised or the rebuild fails, so
    /// callers can try another strategy; result is only non-null on true.
    /// </summary>
    internal static bool TryComplete(Shell source, Edge selected, Face main, Action<string> trace, out Shell result)
    {
        result = null;
        if (main?.Surface is not RollingBallFilletSurface root || selected == null) return false;
        var supports = new[] { selected.PrimaryFace, selected.SecondaryFace };
        var ends = new List<(Face support, Face[] bands, Face[] ruled, double radius)>();
        foreach (var vertex in new[] { selected.Vertex1, selected.Vertex2 })
        {
            // Starts from the ruled faces touching this vertex and adds ruled faces adjacent to
            // them; exactly two must result, else the neighbourhood does not match.
            var ruled = source.Faces.Where(f => f.Surface is RuledSurface && f.Vertices.Contains(vertex)).ToArray();
            var ruledCut = ruled.Concat(ruled.SelectMany(f => f.AllEdges.Select(e => e.OtherFace(f))).Where(f => f?.Surface is RuledSurface)).Distinct().ToArray();
            trace?.Invoke($"rolling support recognition vertex={vertex.Position} ruled={ruledCut.Length}");
            if (ruledCut.Length != 2) return false;
            var bands = ruledCut.SelectMany(f => f.AllEdges.Select(e => e.OtherFace(f))).Where(f => f?.Surface is RollingBallFilletSurface).Distinct().ToArray();
            trace?.Invoke($"rolling support recognition bands={bands.Length}");
            if (bands.Length != 2) return false;
            // A face counts for a band when it is edge-adjacent to it and is not one of the
            // selected edge's two faces.
            var a = bands[0].AllEdges.Select(e => e.OtherFace(bands[0])).Where(f => f != null && !supports.Contains(f));
            var b = bands[1].AllEdges.Select(e => e.OtherFace(bands[1])).Where(f => f != null && !supports.Contains(f));
            // The side support must be the single NURBS face bordering both bands.
            var side = a.Intersect(b).Where(f => f.Surface is NurbsSurface).ToArray();
            trace?.Invoke($"rolling support recognition side={side.Length}");
            if (side.Length != 1) return false;
            var r = ((RollingBallFilletSurface)bands[0].Surface).ContactDefinition.Item4;
            // Both bands must share one radius within 1e-9, and that radius must be strictly
            // smaller than the main fillet's radius.
            if (Math.Abs(((RollingBallFilletSurface)bands[1].Surface).ContactDefinition.Item4 - r) > 1e-9 || r >= root.ContactDefinition.Item4) return false;
            ends.Add((side[0], bands, ruledCut, r));
        }
        // The two ends must land on different side supports, otherwise nothing below is attempted.
        if (ends[0].support == ends[1].support) return false;
        trace?.Invoke("rolling support transition: two consumed junction neighborhoods");
        try
        {
            main = (Face)main.Clone();
            root = (RollingBallFilletSurface)main.Surface;
            // Works on a clone so the caller's face is untouched. It flips orientation when the
            // fillet's normal at (0, 0.5) opposes the normal of the Item1 surface at the matching
            // contact.
            if (root.TryGetContactParameter(0.0, 0.5, root.ContactDefinition.Item1, out var rootContact) && root.GetNormal(new GeoPoint2D(0, .5)) * root.ContactDefinition.Item1.GetNormal(rootContact) < 0) main.ReverseOrientation();
            root = (RollingBallFilletSurface)main.Surface;
            // Rebuilds the main face on v from -0.2 to 1.2 so the band seeds may fall outside the
            // original strip.
            main = Face.MakeFace(root.WithOffsetContinuation(), new BoundingRect(0, -0.2, 1, 1.2));
            root = (RollingBallFilletSurface)main.Surface;
            var replacements = new Dictionary<Face, Face>();
            var transitionFaces = new List<Face>();
            var contactRails = new List<ICurve2D>();
            foreach (var end in ends)
            {
                Face transition = null;
                Exception lastArea = null;
                // Seed heights are tried from off-centre toward the middle. For example, p = 0.25
                // on the extended domain gives v = -0.2 + 0.25 * 1.4 = 0.15. Only
                // InvalidOperationException and ArithmeticException move on to the next seed;
                // other exceptions abort.
                foreach (var p in new[] { .25, .75, .1, .9, .4, .6, .5 })
                {
                    try { transition = CreateBand(main, end.support, end.radius, main.Domain.Bottom + p * main.Domain.Height); break; }
                    catch (Exception x) when (x is InvalidOperationException or ArithmeticException) { lastArea = x; }
                }
                if (transition == null) throw new InvalidOperationException("No bounded rolling transition.", lastArea);
                var contactSurface = (RollingBallFilletSurface)transition.Surface;
                var contact = contactSurface.ContactDefinition;
                // The Item5 flag decides which end of the transition touches the main surface; the
                // support is read at the opposite end. Both contacts are requested over the full
                // 0..1 range.
                var mainEnd = contact.Item5 ? 1.0 : 0.0;
                var supportEnd = 1.0 - mainEnd;
                if (!contactSurface.TryGetContactCurve(mainEnd, 0, 1, main.Surface, out var bridge) ||
                    !contactSurface.TryGetContactCurve(supportEnd, 0, 1, end.support.Surface, out var supportBridge)) throw new InvalidOperationException("Transition contact parameters are unavailable.");
                contactRails.Add(bridge);
                transitionFaces.Add(transition);
                replacements[end.support] = CutAtContact(end.support, supportBridge);
                // Each end of the transition's Item3 curve must lie on the Item3 curve of exactly
                // one adjacent band and strictly inside that band's v range. The band is then cut
                // along the constant-v line there.
                foreach (var a in new[] { 0.0, 1.0 })
                {
                    var point = contact.Item3.PointAt(a);
                    Face hit = null;
                    double hitParameter = 0;
                    foreach (var candidate in end.bands)
                    {
                        var c3 = ((RollingBallFilletSurface)candidate.Surface).ContactDefinition.Item3;
                        var p = c3.PositionOf(point);
                        if ((c3.PointAt(p) | point) > 1e-6) continue;
                        if (hit != null) throw new InvalidOperationException("Ambiguous transition end.");
                        hit = candidate; hitParameter = p;
                    }
                    if (hit == null || hitParameter <= hit.Domain.Bottom || hitParameter >= hit.Domain.Top)
                        throw new InvalidOperationException("Transition does not end inside its adjacent band.");
                    // Writing into the dictionary by face means two hits on one band keep only the
                    // last cut.
                    replacements[hit] = CutAtContact(hit, new Line2D(new GeoPoint2D(hit.Domain.Left, hitParameter), new GeoPoint2D(hit.Domain.Right, hitParameter)));
                }
            }
            // The rail with the lower v at its midpoint is the left one. The sampled check rejects
            // rails that touch or cross anywhere on 129 samples.
            var left = contactRails.OrderBy(c => c.PointAt(.5).y).First(); var right = contactRails.OrderBy(c => c.PointAt(.5).y).Last();
            for (int s = 0; s <= 128; s++) if (left.PointAt(s / 128.0).y >= right.PointAt(s / 128.0).y) throw new InvalidOperationException("Transition rails cross.");
            // The kept strip of the main surface is bounded by the two rails and the straight
            // lines joining their ends.
            transitionFaces.Add(Face.MakeFace(main.Surface.Clone(), new SimpleShape(Border.FromUnorientedList([left.Clone(), new Line2D(left.EndPoint, right.EndPoint), right.Clone(), new Line2D(left.StartPoint, right.StartPoint)], true))));
            // At u = 0 and u = 1, whichever selected-edge face the main fillet contacts between
            // the two rail heights is cut along that contact.
            foreach (var end in new[] { 0.0, 1.0 })
            {
                var cont = end == 0.0 ? left.StartPoint.y : left.EndPoint.y;
                var next = end == 0.0 ? right.StartPoint.y : right.EndPoint.y;
                Face face = null; ICurve2D hit = null;
                foreach (var candidate in supports)
                    if (root.TryGetContactCurve(end, cont, next, candidate.Surface, out var curve)) { face = candidate; hit = curve; break; }
                if (face == null) throw new InvalidOperationException("Transverse support rail is unavailable.");
                replacements[face] = CutAtContact(face, hit);
            }
            var removed = ends.SelectMany(n => n.ruled).ToHashSet();
            // Expected counts: two ends contribute two ruled faces each (4 removed). Each end
            // replaces one side support and two band pieces (6), plus the two selected-edge faces
            // (8 replacements).
            if (removed.Count != 4 || replacements.Count != 8) throw new InvalidOperationException("Unexpected consumed neighbourhood topology.");
            // Unreplaced faces are cloned, so the source shell keeps its own faces. The three
            // transition faces (two bands and the main strip) are appended.
            var faces = source.Faces.Where(f => !removed.Contains(f)).Select(f => replacements.TryGetValue(f, out var n) ? n : (Face)f.Clone()).Concat(transitionFaces).ToArray();
            var shell = Shell.SewFacesTopology(faces, 1e-6);
            if (shell == null) throw new InvalidOperationException("Rebuilt rolling transition has no shell.");
            var openEdges = shell.OpenEdgesExceptPoles;
            // After sewing, open edges that both belong only to transition faces and coincide
            // within 1e-8 on 129 samples are merged. Direction is inferred by which vertex of b
            // lies nearer a's first vertex.
            for (int i = 0; i < openEdges.Length; i++) for (int j = i + 1; j < openEdges.Length; j++)
            {
                var a = openEdges[i]; var b = openEdges[j];
                if (a.SecondaryFace != null || b.SecondaryFace != null || !transitionFaces.Contains(a.PrimaryFace) || !transitionFaces.Contains(b.PrimaryFace)) continue;
                var forward = (a.Vertex1.Position | b.Vertex1.Position) < (a.Vertex1.Position | b.Vertex2.Position);
                var coincident = true;
                for (int s = 0; s <= 128; s++) if ((a.Curve3D.PointAt(s / 128.0) | b.Curve3D.PointAt(forward ? s / 128.0 : 1 - s / 128.0)) > 1e-8) { coincident = false; break; }
                if (coincident) a.PrimaryFace.ReplaceEdge(a, b, 1e-8);
            }
            // Edge and vertex caches are rebuilt after the manual merges, before validation reads
            // them.
            shell.ClearEdgeCache(); shell.RecalcVertices();
            foreach (var e in shell.OpenEdgesExceptPoles) trace?.Invoke($"transition open {e.PrimaryFace.Surface.GetType().Name} {e.Vertex1.Position}->{e.Vertex2.Position} midpoint={e.Curve3D.PointAt(.5)}");
            // Open edges are traced before this check so a failing validation still leaves
            // diagnostics.
            if (!BRepDiagnostics.ValidateSolidStrict(Solid.MakeSolid(shell), 1e-6, out var diagnostic))
                throw new InvalidOperationException("Rebuilt rolling transition is not a closed solid: " + diagnostic);
            // Checks every edge of the transition faces and every edge of a replaced face that
            // borders one. The 2D trim mapped through the surface must match the 3D curve within
            // 1e-6 at 65 samples. A missing 3D curve is compared to its first vertex.
            foreach (var face in transitionFaces.Concat(replacements.Values))
                foreach (var edge in face.AllEdges)
                    if (transitionFaces.Contains(face) || transitionFaces.Contains(edge.OtherFace(face))) for (int i = 0; i <= 64; i++)
                    {
                        var p = (double)i / 64; var a=face.Surface.PointAt(edge.Curve2D(face).PointAt(p)); var b=edge.Curve3D==null ? edge.Vertex1.Position : edge.Curve3D.PointAt(edge.Forward(face) ? p : 1 - p);
                        if ((a | b) > 1e-6) throw new InvalidOperationException($"Rebuilt transition boundary residual: {(a|b):R} face={face.Surface.GetType().Name} curve={edge.Curve3D?.GetType().Name} sample={i} {edge.Vertex1.Position}->{edge.Vertex2.Position}");
                    }
            result = shell; trace?.Invoke($"rolling support transition completed faces={shell.Faces.Length}"); return true;
        }
        catch (Exception x) { trace?.Invoke($"rolling support transition rejected: {x.GetType().Name}: {x.Message}" + (x.InnerException == null ? "" : " / " + x.InnerException.Message)); return false; }
    }

    /// <summary>
    /// Splits the face outline along a cut whose endpoints both lie on the outline and keeps one
    /// piece. That is the piece containing keepPoint, or the larger one when keepPoint is null.
    /// Holes are carried over unchanged.
    /// </summary>
    internal static Face CutAtContact(Face face, ICurve2D cut, GeoPoint2D? keepPoint = null)
    {
        var curves = face.Area.Outline.AsPath().SubCurves;
        (int curve, double parameter) Locate(GeoPoint2D point)
        {
            double distance = double.MaxValue; double p = 0; int i = -1;
            for (int n = 0; n < curves.Length; n++)
            {
                // Endpoints are matched in 3D through the surface, not in parameter space. The
                // tolerance is 1e-7.
                var t = Math.Clamp(curves[n].PositionOf(point),0,1);
                var error = face.Surface.PointAt(curves[n].PointAt(t)) | face.Surface.PointAt(point);
                if (error < distance) { distance = error; p = t; i = n; }
            }
            if (distance > 1e-7) throw new InvalidOperationException("Transition cut endpoint misses its existing boundary: "+distance.ToString("R"));
            return (i,p);
        }
        List<ICurve2D> Collect((int curve,double parameter) from,(int curve,double parameter) to)
        {
            var result = new List<ICurve2D>();
            // Walks the outline forward from one location to the other, wrapping past the last
            // subcurve. If both lie on one subcurve with from ≥ to, the walk goes once round the
            // whole loop. Ends within 1e-12 of a subcurve boundary add no zero-length piece.
            if (from.curve == to.curve && from.parameter < to.parameter) { result.Add(curves[from.curve].Trim(from.parameter,to.parameter)); return result; }
            if (from.parameter < 1 - 1e-12) result.Add(curves[from.curve].Trim(from.parameter,1));
            for (int n = (from.curve+1)%curves.Length; n != to.curve; n = (n+1)%curves.Length) result.Add(curves[n].Clone());
            if (to.parameter > 1e-12) result.Add(curves[to.curve].Trim(0,to.parameter));
            return result;
        }
        var start = Locate(cut.StartPoint); var end = Locate(cut.EndPoint);
        var first = Collect(start,end);
        // The first loop closes with the reversed cut and the second with the cut itself, so each
        // border runs in one direction.
        var reverse = cut.Clone(); reverse.Reverse();
        first.Add(reverse);
        var second=Collect(end,start);
        second.Add(cut.Clone());
        var shapes = new[] { new SimpleShape(Border.FromUnorientedList(first.ToArray(), true)), new SimpleShape(Border.FromUnorientedList(second.ToArray(), true)) };
        // Single throws if keepPoint lies in neither piece or in both.
        var area = keepPoint is GeoPoint2D p ? shapes.Single(s => s.Contains(p, false)) : shapes.OrderByDescending(s => s.Area).First();
        area = new SimpleShape(area.Outline, face.Area.Holes.Select(h => h.Clone()).ToArray());
        // Without keepPoint the kept piece must be at least half the original. With an area of 10,
        // anything below 5 is rejected. Any piece above the original area by more than one part in
        // a million is also rejected.
        if (area.Area < (keepPoint == null ? .5 * face.Area.Area : 1e-8) || area.Area > face.Area.Area * 1.000001)
            throw new InvalidOperationException("Transition cut is not a local face reduction: "+face.Surface.GetType().Name+" area="+area.Area.ToString("R")+" original="+face.Area.Area.ToString("R")+" cut="+cut.StartPoint+"->"+cut.EndPoint);
        return Face.MakeFace(face.Surface.Clone(), area);
    }

    /// <summary>
    /// Builds a band of the given radius rolling between a fillet face and a NURBS face. The
    /// contacts are traced across the fillet's full u range, starting at height seedV.
    /// </summary>
    internal static Face CreateBand(Face first, Face second, double radius, double seedV)
    {
        if(first.Surface is not RollingBallFilletSurface || second.Surface is not NurbsSurface)
            throw new ArgumentException("Unsupported rolling contact transition supports.");
        // Sphere centres lie on both surfaces offset by -radius. The contact curves found on these
        // offsets are evaluated directly on the original surfaces and faces below.
        var a = first.Surface.GetOffsetSurface(-radius);
        var b = second.Surface.GetOffsetSurface(-radius);
        var ribbon = new Locus(a,b,first.Domain.Left,first.Domain.Right,seedV,second.Surface);
        var contactA = new ContactCurve(ribbon,true); var contactB=new ContactCurve(ribbon,false);
        var curve=new DualSurfaceCurve(new SurfaceCurve(a,contactA),a,contactA,b,contactB);
        var point=curve.StartPoint;
        var va=first.Surface.PointAt(contactA.StartPoint)-point; var vb=second.Surface.PointAt(contactB.StartPoint)-point;
        // The centre must be exactly radius from both contacts within 1e-7, otherwise the offsets
        // do not match the supports.
        if(Math.Abs(va.Length-radius)>1e-7 || Math.Abs(vb.Length-radius)>1e-7) throw new InvalidOperationException("Transition contacts do not lie on the rolling sphere.");
        var plane=new Plane(point,va,vb);
        // The cross-section arc starts at angle 0 and sweeps the angle between the two contact
        // directions. Clamping keeps Acos defined under rounding.
        var arc=Ellipse.Construct(); arc.SetArcPlaneCenterRadiusAngles(plane,point,radius,0,Math.Acos(Math.Clamp(va.Normalized*vb.Normalized,-1,1)));
        var surface=new RollingBallFilletSurface(curve,a,b,first.Surface,second.Surface,contactA,contactB,radius,arc);
        if(surface.GetNormal(new GeoPoint2D(0,.5))*first.Surface.GetNormal(contactA.PointAt(.5))<0) surface.ReverseOrientation();
        // Over 257 samples, each contact must stay inside its finite face (Contains may adjust the
        // point by ref). Both offset points must coincide within 1e-8.
        for(int i=0;i<=256;i++) { var p=contactA.PointAt(i/256.0); var q=contactB.PointAt(i/256.0); if(!first.Contains(ref p,true)||!second.Contains(ref q,true)) throw new InvalidOperationException("Transition contact leaves the finite support."); if((a.PointAt(p)|b.PointAt(q))>1e-8) throw new InvalidOperationException("Transition support residual."); }
        return Face.MakeFace(surface,new SimpleShape(Border.MakeRectangle(0,1,0,1)));
    }

    /// <summary>
    /// Pairs of parameter points, one on each surface, where the two surfaces meet. The first
    /// surface's u runs linearly from from to to, and 65 seed pairs are stored for interpolation.
    /// </summary>
    [Serializable] internal sealed class Locus : IJsonSerialize
    {
        /// <summary>
        /// stations is a per-t cache of solved pairs. It is not serialized and is created on first
        /// use.
        /// </summary>
        internal ISurface first, second; internal double from,to; GeoPoint2D[] a,b; [NonSerialized] System.Collections.Concurrent.ConcurrentDictionary<double,(GeoPoint2D,GeoPoint2D)> stations;
        Locus() {}
        void IJsonSerialize.GetObjectData(IJsonWriteData data) { data.AddProperty("First", first); data.AddProperty("Second", second); data.AddProperty("From", from); data.AddProperty("To", to); data.AddProperty("FirstSeeds", a); data.AddProperty("SecondSeeds", b); }
        void IJsonSerialize.SetObjectData(IJsonReadData data) { first=data.GetProperty<ISurface>("First"); second=data.GetProperty<ISurface>("Second"); from=data.GetDoubleProperty("From"); to=data.GetDoubleProperty("To"); a=data.GetProperty<GeoPoint2D[]>("FirstSeeds"); b=data.GetProperty<GeoPoint2D[]>("SecondSeeds"); }
        internal Locus(ISurface first, ISurface second, double from,double to,double seedV,ISurface secondContact)
        {
            this.first=first.Clone(); this.second=second.Clone(); this.from=from; this.to=to;
            a=new GeoPoint2D[65]; b=new GeoPoint2D[65];
            var pa=new GeoPoint2D(from,seedV);
            // The first partner is found by projecting onto secondContact rather than onto second.
            var pb=secondContact.PositionOf(first.PointAt(pa));
            for(int i=0;i<a.Length;i++) { pa.x=from+(to-from)*i/(a.Length-1); Solve(ref pa,ref pb); a[i]=pa; b[i]=pb; }
        }
        /// <summary>
        /// Newton iteration on three unknowns (first's v, second's u and v) with first's u held
        /// fixed. Each step solves the linear system by Cramer's rule and halves it up to 18 times
        /// until the gap stops growing. It stops after 40 iterations or below 1e-10 and throws
        /// unless the final gap is at most 1e-8.
        /// </summary>
        void Solve(ref GeoPoint2D pa,ref GeoPoint2D pb)
        {
            for(int it=0;it<40;it++)
            {
                var d=second.PointAt(pb)-first.PointAt(pa); if(d.Length<1e-10) return;
                var pu=first.VDirection(pa); var su=-second.UDirection(pb); var sv=-second.VDirection(pb);
                var det=pu*(su^sv); if(!double.IsFinite(det) || Math.Abs(det)<1e-14) break;
                var da=d*(su^sv)/det; var db=new GeoVector2D(pu*(d^sv)/det,pu*(su^d)/det);
                bool accepted=false;
                for(int h=0;h<18;h++)
                {
                    var scale=Math.Pow(.5,h); var qa=new GeoPoint2D(pa.x,pa.y+scale*da); var qb=pb+scale*db;
                    if(!((first.PointAt(qa)|second.PointAt(qb))>=d.Length)) { pa=qa; pb=qb; accepted=true; break; }
                }
                if(!accepted) break;
            }
            var error=first.PointAt(pa)|second.PointAt(pb);
            if(!double.IsFinite(error) || error>1e-8) throw new SurfaceContinuationException("Rolling support transition did not converge: "+error.ToString("R"));
        }
        internal void At(double t,out GeoPoint2D pa,out GeoPoint2D pb)
        {
            // CompareExchange ensures concurrent first calls all end up using one dictionary.
            if(stations==null) System.Threading.Interlocked.CompareExchange(ref stations,new(1,1024),null);
            var cache=stations;
            if(cache.TryGetValue(t,out var cached)) { pa=cached.Item1; pb=cached.Item2; return; }
            // Interpolates between neighbouring seeds as a start for Solve. For t = 0.5, i = 32
            // and r = 0. For t = 1, i is clamped to 63 and r = 1, giving seed 64.
            var i=Math.Clamp((int)Math.Floor(t*(a.Length-1)),0,a.Length-2); var r=t*(a.Length-1)-i;
            pa=a[i]+r*(a[i+1]-a[i]); pb=b[i]+r*(b[i+1]-b[i]); pa.x=from+(to-from)*t; Solve(ref pa,ref pb);
            // The cache is emptied wholesale once it passes 1024 entries.
            if(cache.Count>1024) cache.Clear(); cache.TryAdd(t,(pa,pb));
        }
        /// <summary>
        /// Projects the point onto the seed polyline of one side and returns the nearest position
        /// as a fraction of the 64 segments.
        /// </summary>
        internal double NearestSeed(GeoPoint2D point,bool onFirst)
        {
            var seed=onFirst ? a : b;
            double bestDistance=double.MaxValue,bestParameter=0;
            for(int i=0;i<seed.Length-1;i++)
            {
                var edge=seed[i+1]-seed[i]; var r=edge*edge;
                var t=r>0 ? Math.Clamp((point-seed[i])*edge/r,0,1) : 0;
                var d=point|(seed[i]+t*edge);
                if(d<bestDistance) { bestDistance=d; bestParameter=(i+t)/(seed.Length-1); }
            }
            return bestParameter;
        }
        internal void Derivatives(double t,out GeoVector2D da,out GeoVector2D db)
        {
            // Differentiating first(pa(t)) = second(pb(t)) with du/dt = to - from gives the same
            // 3x3 system as Solve. The right-hand side is -(to - from) times first's u tangent.
            At(t,out var pa,out var pb); var pu=first.VDirection(pa); var su=-second.UDirection(pb); var sv=-second.VDirection(pb); var prime=-(to-from)*first.UDirection(pa);
            var det=pu*(su^sv); if(!double.IsFinite(det) || Math.Abs(det)<1e-14) throw new SurfaceContinuationException("Singular rolling support transition tangent.");
            da=new GeoVector2D(to-from,prime*(su^sv)/det);
            db=new GeoVector2D(pu*(prime^sv)/det,pu*(su^prime)/det);
        }
    }
    /// <summary>
    /// A parameter-space curve on one side of a Locus. Reversal maps t to 1 - t and a 2D transform
    /// is applied after evaluation. Clones and copies share the same Locus instance.
    /// </summary>
    [Serializable] internal sealed class ContactCurve:GeneralCurve2D,System.Runtime.Serialization.ISerializable
    {
        Locus locus; bool onFirst; bool reverse; ModOp2D transform=ModOp2D.Identity;
        internal ContactCurve(Locus locus,bool onFirst) { this.locus=locus; this.onFirst=onFirst; }
        ContactCurve(System.Runtime.Serialization.SerializationInfo info,System.Runtime.Serialization.StreamingContext context):base(info,context)
        { locus=(Locus)info.GetValue("Locus",typeof(Locus)); onFirst=info.GetBoolean("First"); transform=(ModOp2D)info.GetValue("Transform",typeof(ModOp2D)); reverse=info.GetBoolean("Reverse"); }
        public override GeoPoint2D PointAt(double t) { locus.At(reverse?1-t:t,out var pa,out var pb); return transform*(onFirst?pa:pb); }
        public override GeoVector2D DirectionAt(double t) { locus.Derivatives(reverse?1-t:t,out var da,out var db); return transform*((reverse?-1.0:1.0)*(onFirst?da:db)); }
        /// <summary>
        /// The first guess is exact in u on the first side and comes from the seed polyline on the
        /// other. Clamped Newton steps refine it while the distance keeps dropping. If the result
        /// is not within 1e-8, the base projection is used instead.
        /// </summary>
        public override double PositionOf(GeoPoint2D point) { var local=transform.GetInverse()*point; double t=onFirst ? (local.x-locus.from)/(locus.to-locus.from) : locus.NearestSeed(local,false); t=Math.Clamp(reverse?1-t:t,0,1); for(int i=0;i<16;i++) { var p=PointAt(t); var r=point-p; if(r.Length<1e-10) return t; var tangent=DirectionAt(t); var denominator=tangent*tangent; if(!(denominator>0) || !double.IsFinite(denominator)) break; var correction=Math.Clamp(t+r*tangent/denominator,0,1); if(correction==t || (PointAt(correction)|point)>=r.Length) break; t=correction; } if((PointAt(t)|point)<1e-8) return t; return base.PositionOf(point); }
        public override ICurve2D Clone() { return new ContactCurve(locus,onFirst){transform=transform,reverse=reverse}; }
        public override void Copy(ICurve2D source) { var c=(ContactCurve)source; locus=c.locus; onFirst=c.onFirst; transform=c.transform; reverse=c.reverse; ClearTriangulation(); }
        public override void Reverse() { reverse=!reverse; ClearTriangulation(); }
        /// <summary>
        /// Trimming wraps this curve in an interval rather than copying the trace; equal ends give
        /// null.
        /// </summary>
        public override ICurve2D Trim(double from,double to) { return from==to ? null : new Curve2DInterval(this,from,to); }
        public override ICurve2D[] Split(double p) { return (p<=0||p>=1) ? new[]{Clone()} : new[]{Trim(0,p),Trim(p,1)}; }
        /// <summary>
        /// The new transform is composed after the existing one, so successive modifications
        /// accumulate.
        /// </summary>
        public override ICurve2D GetModified(ModOp2D m) { var result=(ContactCurve)Clone(); result.transform=m*transform; return result; }
        public override void Move(double x,double y) { transform=ModOp2D.Translate(x,y)*transform; ClearTriangulation(); }
        void System.Runtime.Serialization.ISerializable.GetObjectData(System.Runtime.Serialization.SerializationInfo info,System.Runtime.Serialization.StreamingContext context) { base.GetObjectData(info,context); info.AddValue("Locus",locus); info.AddValue("First",onFirst); info.AddValue("Transform",transform); info.AddValue("Reverse",reverse); }
    }
}
