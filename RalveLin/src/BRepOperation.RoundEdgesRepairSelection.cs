/*
 * Helpers for the round-edges repair step. They choose a closed shell among repair candidates,
 * compare textual validation reports, and extend trimmed curves by world length. They also inflate
 * uv bounds, project onto three surfaces at once, locate rail crossings on fillet stripes and swap
 * provisional edges at Coons joints. Most methods are static and read shared state through ref
 * scope structs (`a`, `b`) supplied by the caller. Some helpers build on others:
 * `TryFindRailCrossing` samples through `TryEvaluateStripeSupportResidual` and ranks hits with
 * `ConsiderRailCandidate`. `TryExtendTrimmedCurve` searches parameters through
 * `ExtendLowerParameter`/`ExtendUpperParameter`, which measure lengths with `SubcurveLength`.
 */
using MathNet.Numerics.LinearAlgebra.Double;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using Plane = RalveLin.Plane;

namespace RalveLin {
    public partial class BRepOperation : OctTree<BRepItem> {
        /// <summary>
        /// Repairs each candidate in place and returns the accepted shell with the largest absolute
        /// volume, or null when none passes. Repair first tries `TryConnectOpenEdges`, then
        /// tolerance-based pairing at `b.localPrecision`. A candidate is accepted only if the
        /// result has no open edges, is closed and is consistent. Any exception thrown while
        /// handling a candidate drops that candidate and moves on to the next one.
        /// </summary>
        private static Shell SelectBestPlaneLinearCandidate(Shell[] candidates, string label, ref LocalTraceScope a, ref VolumeCheckScope b) {
            if (candidates==null || candidates.Length==0) { return null; }
            Shell best=null;
            // Starts at MinValue so any finite volume beats it, though the `best==null` test also
            // admits the first accepted shell.
            double bestVolume=double.MinValue; // absolute volume of the best accepted closed shell
            for (int i=0;i<candidates.Length;i++) {
                Shell candidate=candidates[i];
                if (candidate==null) { continue; }
                try {
                    if (candidate.OpenEdges.Length>0) { candidate.TryConnectOpenEdges(); }
                    // Re-reads `OpenEdges` because the first connection attempt may already have
                    // closed every gap, and then the tolerance pass is skipped.
                    if (candidate.OpenEdges.Length>0) {
                        TryConnectOpenEdgePairsWithTolerance(candidate,b.localPrecision,true,null,false,true,false);
                    }
                    // Vertices are recalculated and the orientation is forced outward before the
                    // closure and consistency checks and the volume measurement.
                    candidate.RecalcVertices();
                    candidate.AssertOutwardOrientation();
                    if (candidate.OpenEdges.Length!=0 || !candidate.IsClosed || !candidate.CheckConsistency()) {
                        // Diagnostics go to stderr only when `a.traceLocal` is set. At most 16
                        // open edges are listed, with coordinates in round-trip "R" format using
                        // the invariant culture.
                        if (a.traceLocal) {
                            System.Console.Error.WriteLine("[RoundEdges plane-linear] candidate rejected label="+label+" index="+i.ToString()+" open="+candidate.OpenEdges.Length.ToString()+" closed="+candidate.IsClosed.ToString()+" consistent="+candidate.CheckConsistency().ToString()+" faces="+candidate.Faces.Length.ToString());
                            Edge[] open=candidate.OpenEdges;
                            int limit=Math.Min(open.Length,16);
                            for (int oi=0;oi<limit;oi++) {
                                Edge e=open[oi];
                                if (e!=null) {
                                    Console.Error.WriteLine("[RoundEdges plane-linear]   open["+oi.ToString()+"] curve="+(e.Curve3D==null?"null":e.Curve3D.GetType().Name)+" p0=("+e.Vertex1.Position.x.ToString("R",CultureInfo.InvariantCulture)+","+e.Vertex1.Position.y.ToString("R",CultureInfo.InvariantCulture)+","+e.Vertex1.Position.z.ToString("R",CultureInfo.InvariantCulture)+") p1=("+e.Vertex2.Position.x.ToString("R",CultureInfo.InvariantCulture)+","+e.Vertex2.Position.y.ToString("R",CultureInfo.InvariantCulture)+","+e.Vertex2.Position.z.ToString("R",CultureInfo.InvariantCulture)+") primary="+(e.PrimaryFace?.Surface==null?"null":e.PrimaryFace.Surface.GetType().Name)+" secondary="+(e.SecondaryFace?.Surface==null?"null":e.SecondaryFace.Surface.GetType().Name));
                                }
                            }
                        }
                        continue;
                    }
                    double volume=Math.Abs(candidate.Volume(Precision.eps));
                    // Volume window relative to the input: with originalVolume 100, only volumes
                    // from 50 to 101 pass. When originalVolume is at or below eps, no window
                    // applies.
                    if (b.originalVolume>Precision.eps && (volume<b.originalVolume*0.5 || volume>b.originalVolume*1.01)) { continue; }
                    // Strict comparison, so on equal volumes the earlier candidate is kept.
                    if (best==null || volume>bestVolume) { best=candidate; bestVolume=volume; }
                } catch {
                }
            }
            return best;
        }


        /// <summary>
        /// Accepts a repair only when every class of native BRep failure
        /// present in the exact input either disappears or decreases, and
        /// every error line of the candidate already occurs in the input.
        /// </summary>
        internal static bool RepairReducesAllFailures(string inputReport,string candidateReport) {
            // Blank or whitespace-only reports are never treated as an improvement.
            if (string.IsNullOrWhiteSpace(inputReport) || string.IsNullOrWhiteSpace(candidateReport)) { return false; }
            // Each metric must be readable in both reports. A missing metric, or a candidate count
            // above the input count, rejects the repair, while equal counts pass.
            string[] metrics={"openFaceEdges","invalidFaceLoops","wireFailures","regionFailures","loopMismatches","pcurveMessages","vertexMessages","curve3DMessages"};
            foreach (string metric in metrics) {
                if (!TryReadReportMetric(inputReport,metric,out int before) || !TryReadReportMetric(candidateReport,metric,out int after) || after>before) { return false; }
            }
            // Builds a multiset of trimmed input lines that start with "ERROR ", counting
            // duplicates.
            Dictionary<string,int> inputErrors=new Dictionary<string,int>();
            foreach (string raw in inputReport.Split(new[] {"\r\n","\n"},StringSplitOptions.None)) {
                string line=raw.Trim();
                if (line.StartsWith("ERROR ",StringComparison.Ordinal)) {
                    inputErrors.TryGetValue(line,out int count);
                    inputErrors[line]=count+1;
                }
            }
            // Each candidate error line consumes one matching input occurrence. If the input has
            // "ERROR x" twice and the candidate has it three times, the third occurrence returns
            // false.
            foreach (string raw in candidateReport.Split(new[] {"\r\n","\n"},StringSplitOptions.None)) {
                string line=raw.Trim();
                if (!line.StartsWith("ERROR ",StringComparison.Ordinal)) { continue; }
                if (!inputErrors.TryGetValue(line,out int count) || count==0) { return false; }
                inputErrors[line]=count-1;
            }
            return true;
        }

        /// <summary>
        /// Reads the unsigned integer after the first ordinal occurrence of `name=`, matched as a
        /// plain substring. For "openFaceEdges=12 wire..." the digit run "12" yields 12. A sign, no
        /// digits, or a value that int.TryParse rejects (such as an overflow) returns false with
        /// value 0.
        /// </summary>
        internal static bool TryReadReportMetric(string report,string name,out int value) {
            value=0;
            string key=name+"=";
            int start=report.IndexOf(key,StringComparison.Ordinal);
            if (start<0) { return false; }
            start+=key.Length;
            int end=start;
            while (end<report.Length && char.IsDigit(report[end])) { end++; }
            return end>start && int.TryParse(report.Substring(start,end-start),NumberStyles.Integer,CultureInfo.InvariantCulture,out value);
        }

        /// <summary>
        /// Compares by reference identity, not geometry, so a geometrically equal copy of a curve
        /// is not found. A null curve always returns false.
        /// </summary>
        internal static bool ContainsCurveReference(List<ICurve> curves,ICurve curve) {
            if (curve==null) { return false; }
            for (int i=0;i<curves.Count;++i) { if (object.ReferenceEquals(curves[i],curve)) { return true; } }
            return false;
        }

        /// <summary>
        /// Returns the world length of the part of `source` between two normalized parameters. The
        /// parameters are clamped to [0,1] and ordered, so (0.8, 0.3) measures [0.3, 0.8]. Trimming
        /// is applied to the object returned by Clone. The result is NaN for null or non-finite
        /// input or on any exception, and 0 when the span is 1e-12 or less.
        /// </summary>
        internal static double SubcurveLength(ICurve source,double from,double to) {
            if (source==null || !double.IsFinite(from) || !double.IsFinite(to)) { return double.NaN; }
            double lower=Math.Max(0.0,Math.Min(1.0,Math.Min(from,to)));
            double upper=Math.Max(0.0,Math.Min(1.0,Math.Max(from,to)));
            if (upper-lower<=1e-12) { return 0.0; }
            try {
                ICurve subcurve=source.Clone();
                if (subcurve==null) { return double.NaN; }
                subcurve.Trim(lower,upper);
                return subcurve.Length;
            } catch {
                return double.NaN;
            }
        }

        /// <summary>
        /// Widens a uv rectangle so that it covers roughly `worldDistance` in space. The distance
        /// is converted with the surface's first derivatives taken at the rectangle's center. If
        /// the UDirection length is 10 and worldDistance is 0.5, U grows by 0.05 on each side. The
        /// rectangle is returned unchanged for a null surface, infinite or empty bounds, or a
        /// distance that is not a positive finite number.
        /// </summary>
        internal static BoundingRect InflateUvBoundsByWorldDistance(ISurface surface,BoundingRect bounds,double worldDistance) {
            if (surface==null || bounds.IsInfinite || bounds.IsEmpty() || !(worldDistance>0.0) || !double.IsFinite(worldDistance)) {
                return bounds;
            }
            GeoPoint2D center=new GeoPoint2D(0.5*(bounds.Left+bounds.Right),0.5*(bounds.Bottom+bounds.Top));
            double scaleU=0.0, scaleV=0.0;
            try {
                scaleU=surface.UDirection(center).Length;
                scaleV=surface.VDirection(center).Length;
            } catch {
                return bounds;
            }
            // Lower bound for both directions: 1e-9 times the larger extent, but at least 1e-9.
            // This keeps the inflation from becoming zero when a derivative is very large.
            double floorU=Math.Max(Math.Max(bounds.Width,bounds.Height)*1e-9,1e-9);
            // When a derivative length is at or below eps, the scale is unknown. The fallback then
            // inflates by the rectangle's own extent in that direction, or by 1 if the extent is
            // smaller.
            double inflateU=scaleU>Precision.eps ? worldDistance/scaleU : Math.Max(bounds.Width,1.0);
            double inflateV=scaleV>Precision.eps ? worldDistance/scaleV : Math.Max(bounds.Height,1.0);
            inflateU=Math.Max(inflateU,floorU);
            inflateV=Math.Max(inflateV,floorU);
            // On periodic directions the growth per side is capped at 0.45 of the period, so the
            // widened range stays below one full period.
            if (surface.IsUPeriodic && double.IsFinite(surface.UPeriod) && surface.UPeriod>Precision.eps) {
                inflateU=Math.Min(inflateU,0.45*surface.UPeriod);
            }
            if (surface.IsVPeriodic && double.IsFinite(surface.VPeriod) && surface.VPeriod>Precision.eps) {
                inflateV=Math.Min(inflateV,0.45*surface.VPeriod);
            }
            bounds.Inflate(inflateU,inflateV);
            return bounds;
        }

        /// <summary>
        /// Takes normalized parameters on `untrimmed` and extends the trimmed piece by world
        /// lengths measured along the curve. The returned curve still runs from the `sourceStart`
        /// side to the `sourceEnd` side. The `actual*Extension` outputs report how much was added,
        /// which is less than requested when a curve end is reached. Returns false for non-finite
        /// input, a span of 1e-12 or less, a result no longer than eps, or an exception.
        /// </summary>
        internal static bool TryExtendTrimmedCurve(ICurve untrimmed,double sourceStart,double sourceEnd,double extendAtStart,double extendAtEnd,out ICurve extended,out double actualStartExtension,out double actualEndExtension) {
            extended=null;
            actualStartExtension=0.0; actualEndExtension=0.0;
            if (untrimmed==null || !double.IsFinite(sourceStart) || !double.IsFinite(sourceEnd)) { return false; }
            sourceStart=Math.Max(0.0,Math.Min(1.0,sourceStart));
            sourceEnd=Math.Max(0.0,Math.Min(1.0,sourceEnd));
            bool forward=sourceStart<=sourceEnd;
            double lower=Math.Min(sourceStart,sourceEnd);
            double upper=Math.Max(sourceStart,sourceEnd);
            if (forward) {
                lower=ExtendLowerParameter(lower,extendAtStart,out actualStartExtension,ref untrimmed);
                upper=ExtendUpperParameter(upper,extendAtEnd,out actualEndExtension,ref untrimmed);
            } else {
                upper=ExtendUpperParameter(upper,extendAtStart,out actualStartExtension,ref untrimmed);
                lower=ExtendLowerParameter(lower,extendAtEnd,out actualEndExtension,ref untrimmed);
            }
            if (upper-lower<=1e-12) { return false; }
            try {
                extended=untrimmed.Clone();
                if (extended==null) { return false; }
                extended.Trim(lower,upper);
                // Trimming yields increasing parameter order, so a backward source is reversed
                // again to restore its direction.
                if (!forward) { extended.Reverse(); }
                return extended.Length>Precision.eps;
            } catch {
                extended=null;
                return false;
            }
        }

        /// <summary>
        /// Finds the parameter p below `anchor` at which the arc length from p to anchor equals
        /// `requested`. If the whole stretch from 0 to the anchor is no longer than requested, it
        /// returns 0 and reports that full length. If nothing is requested, the anchor is at 0 or a
        /// length evaluation fails, it returns the anchor with actual 0.
        /// </summary>
        private static double ExtendLowerParameter(double anchor,double requested,out double actual,ref ICurve untrimmed) {
            actual=0.0;
            if (!(requested>0.0) || anchor<=1e-12) { return anchor; }
            double availableLength=SubcurveLength(untrimmed,0.0,anchor);
            if (!double.IsFinite(availableLength)) { return anchor; }
            if (availableLength<=requested) {
                actual=availableLength;
                return 0.0;
            }
            double lowerParameter=0.0;
            double upperParameter=anchor;
            // Bisection over [0, anchor]. After 48 halvings the bracket is anchor/2^48 wide, and
            // the midpoint of the final bracket is returned.
            for (int iteration=0;iteration<48;++iteration) {
                double candidate=0.5*(lowerParameter+upperParameter);
                double length=SubcurveLength(untrimmed,candidate,anchor);
                if (!double.IsFinite(length)) { return anchor; }
                // Arc length shrinks as the candidate approaches the anchor. If the piece is
                // longer than requested, the candidate is too far out, so the lower bound moves
                // up.
                if (length>requested) { lowerParameter=candidate; }
                else { upperParameter=candidate; }
            }
            double parameter=0.5*(lowerParameter+upperParameter);
            actual=SubcurveLength(untrimmed,parameter,anchor);
            return parameter;
        }

        /// <summary>
        /// Mirror of `ExtendLowerParameter` toward parameter 1. It returns 1 with the full
        /// available length when the remaining piece is no longer than requested.
        /// </summary>
        private static double ExtendUpperParameter(double anchor,double requested,out double actual,ref ICurve untrimmed) {
            actual=0.0;
            if (!(requested>0.0) || anchor>=1.0-1e-12) { return anchor; }
            double availableLength=SubcurveLength(untrimmed,anchor,1.0);
            if (!double.IsFinite(availableLength)) { return anchor; }
            if (availableLength<=requested) {
                actual=availableLength;
                return 1.0;
            }
            double lowerParameter=anchor;
            double upperParameter=1.0;
            for (int iteration=0;iteration<48;++iteration) {
                double candidate=0.5*(lowerParameter+upperParameter);
                double length=SubcurveLength(untrimmed,anchor,candidate);
                if (!double.IsFinite(length)) { return anchor; }
                // Here the length grows with the candidate, so a piece that is too short raises
                // the lower bound.
                if (length<requested) { lowerParameter=candidate; }
                else { upperParameter=candidate; }
            }
            double parameter=0.5*(lowerParameter+upperParameter);
            actual=SubcurveLength(untrimmed,anchor,parameter);
            return parameter;
        }

        /// <summary>
        /// Returns a cylinder description of the face's surface, or null. Three cases are handled:
        /// a surface that already implements ICylinder, a Coons boundary surface passed to
        /// CoonsFilletRecognition, and a linear extrusion whose canonical form over the face's uv
        /// bounds is a cylinder. The canonical-form tolerance is max(eps*1000, 1e-10). A null face
        /// falls through every test to null.
        /// </summary>
        internal static ICylinder ExactCylinderOf(Face face) {
            ICylinder cylinder=face?.Surface as ICylinder;
            if (cylinder!=null) { return cylinder; }
            if (face?.Surface is CoonsBoundarySurface) { return CoonsFilletRecognition.ExactCylinder(face); }
            SurfaceOfLinearExtrusion extruded=face?.Surface as SurfaceOfLinearExtrusion;
            if (extruded==null) { return null; }
            try {
                ISurface canonical=extruded.GetCanonicalForm(Math.Max(Precision.eps*1000.0,1e-10),face.GetUVBounds());
                return canonical as ICylinder;
            } catch {
                return null;
            }
        }

        /// <summary>
        /// Shifts u by whole multiples of 2π until it lies within π of the reference, so periodic u
        /// values compare on the same sheet. With reference 0.1 and u 6.2, u becomes about -0.083.
        /// The v component is left unchanged.
        /// </summary>
        internal static GeoPoint2D AlignPeriodicU(GeoPoint2D uv,GeoPoint2D reference) {
            double period=2.0*Math.PI;
            while (uv.x-reference.x>Math.PI) { uv.x-=period; }
            while (reference.x-uv.x>Math.PI) { uv.x+=period; }
            return uv;
        }

        /// <summary>
        /// Newton iteration on six unknowns (uv1, uv2, uv3) that drives three surface points toward
        /// one common point. The residual is the sum of the three pairwise distances. The uv
        /// arguments are updated in place even when the method fails. It returns true only if the
        /// final residual is below eps, and `center` is then built from the three points.
        /// </summary>
        internal static bool TryProjectToThreeSurfaces(ISurface surface1,ISurface surface2,ISurface surface3,ref GeoPoint center,ref GeoPoint2D uv1,ref GeoPoint2D uv2,ref GeoPoint2D uv3) {
            GeoPoint p1=surface1.PointAt(uv1), p2=surface2.PointAt(uv2), p3=surface3.PointAt(uv3);
            double residual=(p1|p2)+(p2|p3)+(p3|p1);
            for (int iteration=0;iteration<48 && residual>0.0;++iteration) {
                GeoVector du1=surface1.UDirection(uv1), dv1=surface1.VDirection(uv1);
                GeoVector du2=surface2.UDirection(uv2), dv2=surface2.VDirection(uv2);
                GeoVector du3=surface3.UDirection(uv3), dv3=surface3.VDirection(uv3);
                // The first three rows are the derivative of p1−p2 and the last three the
                // derivative of p3−p2. The right-hand side is the negated residual vector, so
                // solving gives the full Newton step.
                var jacobian=MathNet.Numerics.LinearAlgebra.Double.DenseMatrix.OfArray(new double[,] {
                    {du1.x,dv1.x,-du2.x,-dv2.x,0,0},
                    {du1.y,dv1.y,-du2.y,-dv2.y,0,0},
                    {du1.z,dv1.z,-du2.z,-dv2.z,0,0},
                    {0,0,-du2.x,-dv2.x,du3.x,dv3.x},
                    {0,0,-du2.y,-dv2.y,du3.y,dv3.y},
                    {0,0,-du2.z,-dv2.z,du3.z,dv3.z}});
                MathNet.Numerics.LinearAlgebra.Double.Vector delta;
                try {
                    delta=(MathNet.Numerics.LinearAlgebra.Double.Vector)jacobian.Solve(new MathNet.Numerics.LinearAlgebra.Double.DenseVector(new[] {
                        p2.x-p1.x,p2.y-p1.y,p2.z-p1.z,p2.x-p3.x,p2.y-p3.y,p2.z-p3.z}));
                } catch {
                    // When the solve throws, for example on a singular Jacobian, the current
                    // points are kept and success depends only on whether they already meet the
                    // tolerance.
                    center=new GeoPoint(p1,p2,p3);
                    return residual<Precision.eps;
                }
                if (!delta.IsValid()) { center=new GeoPoint(p1,p2,p3); return residual<Precision.eps; }
                uv1.x+=delta[0]; uv1.y+=delta[1]; uv2.x+=delta[2]; uv2.y+=delta[3]; uv3.x+=delta[4]; uv3.y+=delta[5];
                GeoPoint next1=surface1.PointAt(uv1), next2=surface2.PointAt(uv2), next3=surface3.PointAt(uv3);
                double nextResidual=(next1|next2)+(next2|next3)+(next3|next1);
                if (!double.IsFinite(nextResidual)) { return false; }
                // Each step must cut the residual to at most 0.75 of its previous value. A stalled
                // step is accepted only if it already lies below eps.
                if (nextResidual>residual*0.75) {
                    // A fixed three-surface solve has no true descent guarantee.  Keep a finite residual
                    // if near the zero tolerance; otherwise reject the projection.
                    if (nextResidual<Precision.eps) { p1=next1; p2=next2; p3=next3; residual=nextResidual; break; }
                    return false;
                }
                p1=next1; p2=next2; p3=next3; residual=nextResidual;
                // Stops early once the residual drops below eps*1e-4.
                if (residual<Precision.eps*1e-4) { break; }
            }
            center=new GeoPoint(p1,p2,p3);
            return double.IsFinite(residual) && residual<Precision.eps;
        }

        /// <summary>
        /// Projects the point onto `a.originalGuide`. It succeeds only for a finite parameter in
        /// [0,1] whose curve point lies within `a.jointTolerance` of the point.
        /// </summary>
        private static bool TryGuideParameter(GeoPoint point,out double parameter,ref GuideJointScope a) {
            parameter=a.originalGuide.PositionOf(point);
            return double.IsFinite(parameter) && parameter>=0.0 && parameter<=1.0 && (a.originalGuide.PointAt(parameter)|point)<=a.jointTolerance;
        }

        /// <summary>
        /// Returns the rail's 2D curve on the support face. It prefers the pcurve that a
        /// SurfaceCurve rail computes on the support surface over the face's area extent. Otherwise
        /// it falls back to a clone of the edge's stored 2D curve for that face. Returns null on
        /// missing input or an exception.
        /// </summary>
        internal static ICurve2D RailPCurveOnSupport(Edge rail,Face support) {
            if (rail?.Curve3D==null || support?.Surface==null) { return null; }
            try {
                SurfaceCurve surfaceCurve=rail.Curve3D as SurfaceCurve;
                if (surfaceCurve!=null && surfaceCurve.TryGetPCurveOnSurface(support.Surface,support.Area.GetExtent(),out ICurve2D exact) && exact!=null) {
                    return exact;
                }
                return rail.Curve2D(support)?.Clone();
            } catch {
                return null;
            }
        }

        /// <summary>
        /// When the rail has a pcurve on the stripe face, this uses the distance from the candidate
        /// point to the nearer of that pcurve's mapped endpoints, if it lies within
        /// `a.exactTolerance`. Otherwise it falls back to the surface's general distance to the
        /// point.
        /// </summary>
        private static double StripeDistance(IxviToFilletStripeData stripe,Edge rail,ref ExactToleranceScope a,ref CandidatePointScope b) {
            Face stripeFace=stripe.StripeFace;
            ICurve2D exact=rail.Curve2D(stripeFace);
            if (exact!=null) {
                double exactDistance=Math.Min(b.candidatePoint|stripeFace.Surface.PointAt(exact.StartPoint),b.candidatePoint|stripeFace.Surface.PointAt(exact.EndPoint));
                if (exactDistance<=a.exactTolerance) { return exactDistance; }
            }
            return stripeFace.Surface.GetDistance(b.candidatePoint);
        }

        /// <summary>
        /// Maps a parameter on the stripe's uv line to 3D, then projects that point onto the common
        /// face. The projected uv is moved onto the periodic sheet of `b.supportReference`, and a
        /// failure of that adjustment is ignored. The first output is the signed uv distance from
        /// the support line. The second is the 3D gap between the point and its projection.
        /// </summary>
        private static bool TryEvaluateStripeSupportResidual(double stripeParameter,out GeoPoint stripePoint,out GeoPoint2D supportUv,out double signedLineResidual,out double supportResidual,ref CommonFaceExtensionState a,ref StripeCrossingState b) {
            stripePoint=GeoPoint.Origin; supportUv=GeoPoint2D.Origin; signedLineResidual=double.NaN; supportResidual=double.MaxValue;
            try {
                stripePoint=b.stripeFace.Surface.PointAt(b.stripeLine.PointAt(stripeParameter));
                supportUv=a.commonFace.Surface.PositionOf(stripePoint);
                try { SurfaceHelper.AdjustPeriodic(a.commonFace.Surface,b.supportReference,ref supportUv); } catch { }
                GeoVector2D difference=supportUv-b.supportLine.StartPoint;
                // This is a 2D cross product divided by the direction length. With direction (1,0)
                // and an offset of (0.3,−0.2), the residual is −0.2, so the sign tells which side
                // of the line the point is on.
                signedLineResidual=(b.supportDirection.x*difference.y-b.supportDirection.y*difference.x)/b.supportDirectionLength;
                supportResidual=stripePoint|a.commonFace.Surface.PointAt(supportUv);
                return double.IsFinite(signedLineResidual) && double.IsFinite(supportResidual);
            } catch {
                return false;
            }
        }

        /// <summary>
        /// Finds the stripe-line parameter at which the mapped point lies on the support line.
        /// Parameters i/128 are sampled, 129 samples in all. Samples whose residual is already near
        /// zero are offered directly, and every sign change between consecutive samples is refined
        /// by bisection. Among all hits, `ConsiderRailCandidate` keeps the one closest to
        /// `b.movingContact`. Returns false if nothing qualifies.
        /// </summary>
        private static bool TryFindRailCrossing(out double railParameter,out GeoPoint railPoint,out GeoPoint2D railUv,out double railValue,out double railSupportResidual,ref CommonFaceExtensionState a,ref StripeCrossingState b) {
            railParameter=double.NaN; railPoint=GeoPoint.Origin; railUv=GeoPoint2D.Origin; railValue=double.NaN; railSupportResidual=double.MaxValue;
            RailCandidateResult result;
            result.bestDistance=double.MaxValue; result.resultParameter=double.NaN; result.resultPoint=GeoPoint.Origin; result.resultUv=GeoPoint2D.Origin; result.resultValue=double.NaN; result.resultSupportResidual=double.MaxValue;
            const int samples=128;
            bool havePrevious=false;
            double previousParameter=0.0;
            GeoPoint previousPoint=GeoPoint.Origin; GeoPoint2D previousUv=GeoPoint2D.Origin;
            double previousValue=double.NaN, previousResidual=double.MaxValue;
            for (int i=0;i<=samples;++i) {
                double parameter=i/(double)samples;
                // A failed evaluation clears `havePrevious`, so no bracket ever spans an
                // unevaluated sample.
                if (!TryEvaluateStripeSupportResidual(parameter,out GeoPoint p,out GeoPoint2D uv,out double value,out double residual,ref a,ref b)) { havePrevious=false; continue; }
                if (Math.Abs(value)<=b.lineZeroTolerance) { ConsiderRailCandidate(parameter,p,uv,value,residual,ref a,ref b,ref result); }
                // Sampling makes every sign change of the line residual visible; bisection then
                // localizes each crossing.
                if (havePrevious && previousValue*value<0.0) {
                    // Bisection keeps the end with the smaller |residual| as the running best. On
                    // a tie it prefers the lower end.
                    double lower=previousParameter, upper=parameter;
                    double lowerValue=previousValue, upperValue=value;
                    GeoPoint bestPoint=Math.Abs(lowerValue)<=Math.Abs(upperValue)?previousPoint:p;
                    GeoPoint2D bestUv=Math.Abs(lowerValue)<=Math.Abs(upperValue)?previousUv:uv;
                    double bestValue=Math.Abs(lowerValue)<=Math.Abs(upperValue)?lowerValue:upperValue;
                    double bestResidual=Math.Abs(lowerValue)<=Math.Abs(upperValue)?previousResidual:residual;
                    double bestParameter=Math.Abs(lowerValue)<=Math.Abs(upperValue)?lower:upper;
                    for (int iteration=0;iteration<64;++iteration) {
                        double middle=0.5*(lower+upper);
                        if (!TryEvaluateStripeSupportResidual(middle,out GeoPoint mp,out GeoPoint2D mu,out double mv,out double mr,ref a,ref b)) { break; }
                        if (Math.Abs(mv)<Math.Abs(bestValue)) { bestParameter=middle; bestPoint=mp; bestUv=mu; bestValue=mv; bestResidual=mr; }
                        // Stops as soon as the midpoint is within tolerance. Otherwise it keeps
                        // the half whose ends still have opposite signs, for at most 64 halvings.
                        if (Math.Abs(mv)<=b.lineZeroTolerance) { break; }
                        if (lowerValue*mv<=0.0) { upper=middle; upperValue=mv; } else { lower=middle; lowerValue=mv; }
                    }
                    ConsiderRailCandidate(bestParameter,bestPoint,bestUv,bestValue,bestResidual,ref a,ref b,ref result);
                }
                havePrevious=true;
                previousParameter=parameter; previousPoint=p; previousUv=uv; previousValue=value; previousResidual=residual;
            }
            if (!double.IsFinite(result.resultParameter)) { return false; }
            railParameter=result.resultParameter; railPoint=result.resultPoint; railUv=result.resultUv; railValue=result.resultValue; railSupportResidual=result.resultSupportResidual;
            return true;
        }

        /// <summary>
        /// Keeps the candidate nearest to `b.movingContact`. It must lie within
        /// `a.maximumExtension` (with a relative slack of 1e-6) and have a line residual and a
        /// support residual within ten times their tolerances. The tenfold slack also admits
        /// bisection results that stopped short of the tolerance. Because the comparison is strict,
        /// the first of two equidistant candidates wins.
        /// </summary>
        private static void ConsiderRailCandidate(double candidateParameter,GeoPoint candidatePoint,GeoPoint2D candidateUv,double candidateValue,double candidateSupportResidual,ref CommonFaceExtensionState a,ref StripeCrossingState b,ref RailCandidateResult best) {
            double distance=candidatePoint|b.movingContact;
            if (!double.IsFinite(distance) || distance>a.maximumExtension*1.000001 || Math.Abs(candidateValue)>b.lineZeroTolerance*10.0 || candidateSupportResidual>b.supportTolerance*10.0) { return; }
            if (distance>=best.bestDistance) { return; }
            best.bestDistance=distance;
            best.resultParameter=candidateParameter;
            best.resultPoint=candidatePoint;
            best.resultUv=candidateUv;
            best.resultValue=candidateValue;
            best.resultSupportResidual=candidateSupportResidual;
        }

        /// <summary>
        /// Endpoint distance to the current section, taking the cheaper of the two end pairings so
        /// that curve direction does not matter. An edge from A to B against a section from B to A
        /// scores 0. Edges without a 3D curve score MaxValue.
        /// </summary>
        private static double SectionDistance(Edge edge,ref CurrentSectionScope a) {
            if (edge?.Curve3D==null) { return double.MaxValue; }
            return Math.Min((edge.Curve3D.StartPoint|a.currentSection.StartPoint)+(edge.Curve3D.EndPoint|a.currentSection.EndPoint),(edge.Curve3D.StartPoint|a.currentSection.EndPoint)+(edge.Curve3D.EndPoint|a.currentSection.StartPoint));
        }

        /// <summary>
        /// Same orientation-independent endpoint measure, against the exact joint curve.
        /// </summary>
        private static double JointCurveDistance(Edge candidate,ref CoonsJointScope a) {
            if (candidate?.Curve3D==null) { return double.MaxValue; }
            return Math.Min((candidate.Curve3D.StartPoint|a.exactJointCurve.StartPoint)+(candidate.Curve3D.EndPoint|a.exactJointCurve.EndPoint),(candidate.Curve3D.StartPoint|a.exactJointCurve.EndPoint)+(candidate.Curve3D.EndPoint|a.exactJointCurve.StartPoint));
        }

        /// <summary>
        /// The rail vertex nearer to either end of the joint curve becomes `jointPoint`, with
        /// Vertex1 winning ties. It succeeds only if that vertex is within twice
        /// `a.boundaryTolerance`. The points are still assigned when the method returns false for
        /// being too far away.
        /// </summary>
        private static bool TryOrderRailEndpoints(Edge rail,out GeoPoint jointPoint,out GeoPoint otherPoint,ref CoonsJointScope a) {
            jointPoint=GeoPoint.Origin; otherPoint=GeoPoint.Origin;
            if (rail?.Vertex1==null || rail.Vertex2==null) { return false; }
            double d1=Math.Min(rail.Vertex1.Position|a.exactJointCurve.StartPoint,rail.Vertex1.Position|a.exactJointCurve.EndPoint);
            double d2=Math.Min(rail.Vertex2.Position|a.exactJointCurve.StartPoint,rail.Vertex2.Position|a.exactJointCurve.EndPoint);
            bool first=d1<=d2;
            jointPoint=first?rail.Vertex1.Position:rail.Vertex2.Position;
            otherPoint=first?rail.Vertex2.Position:rail.Vertex1.Position;
            return Math.Min(d1,d2)<=a.boundaryTolerance*2.0;
        }

        /// <summary>
        /// Returns a copy of the curve, reversed if the crossed pairing of ends is strictly closer.
        /// It is kept only if both ends then lie within twice `a.boundaryTolerance` of the expected
        /// points, otherwise the result is null.
        /// </summary>
        private static ICurve OrientCurveBetween(ICurve source,GeoPoint expectedStart,GeoPoint expectedEnd,ref CoonsJointScope a) {
            if (source==null) { return null; }
            ICurve curve=source.Clone();
            double direct=(curve.StartPoint|expectedStart)+(curve.EndPoint|expectedEnd);
            double reverse=(curve.StartPoint|expectedEnd)+(curve.EndPoint|expectedStart);
            if (reverse<direct) { curve.Reverse(); }
            if (!((curve.StartPoint|expectedStart)<=a.boundaryTolerance*2.0) || !((curve.EndPoint|expectedEnd)<=a.boundaryTolerance*2.0)) { return null; }
            return curve;
        }

        /// <summary>
        /// Chooses the edge of `a.newFace` whose two vertices best match start and end in either
        /// order, keeping the first edge on ties. It returns null if the summed gap exceeds four
        /// times `a.boundaryTolerance`.
        /// </summary>
        private static Edge FindProvisionalEdge(GeoPoint start,GeoPoint end,ref CoonsJointScope a) {
            Edge best=null;
            double bestDistance=double.MaxValue;
            foreach (Edge edge in a.newFace.Edges) {
                if (edge?.Vertex1==null || edge.Vertex2==null) { continue; }
                double direct=(edge.Vertex1.Position|start)+(edge.Vertex2.Position|end);
                double reverse=(edge.Vertex1.Position|end)+(edge.Vertex2.Position|start);
                double value=Math.Min(direct,reverse);
                if (value<bestDistance) { bestDistance=value; best=edge; }
            }
            return bestDistance<=a.boundaryTolerance*4.0?best:null;
        }

        /// <summary>
        /// Compares the provisional edge's direction in the new face with the retained edge's
        /// direction in the old face. If the vertices pair up crosswise, the provisional direction
        /// is flipped first. For example, a provisional edge that is forward with crossed vertices
        /// counts as not forward, so against a retained edge that is forward in the old face it
        /// reports a difference.
        /// </summary>
        private static bool OrientationDiffers(Edge retained,Edge provisional,ref CoonsJointScope a) {
            double direct=(retained.Vertex1.Position|provisional.Vertex1.Position)+(retained.Vertex2.Position|provisional.Vertex2.Position);
            double reverse=(retained.Vertex1.Position|provisional.Vertex2.Position)+(retained.Vertex2.Position|provisional.Vertex1.Position);
            bool sameDirection=provisional.Forward(a.newFace);
            if (reverse<direct) { sameDirection=!sameDirection; }
            return sameDirection!=retained.Forward(a.oldFace);
        }

        /// <summary>
        /// Moves the retained edge onto the new face in place of the provisional one. The
        /// provisional 2D curve becomes the retained edge's pcurve there while its 3D curve is
        /// kept. The vertex pairing and direction are worked out as in `OrientationDiffers`.
        /// Because of the short-circuit &amp;&amp;, the face replacement is attempted only if the
        /// remap succeeds.
        /// </summary>
        private static bool TryReplaceProvisionalEdge(Edge retained,Edge provisional,ref CoonsJointScope a) {
            ICurve2D provisionalCurve=provisional.Curve2D(a.newFace)?.Clone();
            if (provisionalCurve==null) { return false; }
            double direct=(retained.Vertex1.Position|provisional.Vertex1.Position)+(retained.Vertex2.Position|provisional.Vertex2.Position);
            double reverse=(retained.Vertex1.Position|provisional.Vertex2.Position)+(retained.Vertex2.Position|provisional.Vertex1.Position);
            bool useDirectVertices=direct<=reverse;
            bool sameDirection=provisional.Forward(a.newFace);
            if (!useDirectVertices) { sameDirection=!sameDirection; }
            return retained.RemapFacePreservingCurve3D(a.oldFace,a.newFace,provisionalCurve,sameDirection) &&
                   a.newFace.ReplaceEdgeKnownDirection(provisional,retained,useDirectVertices,true,a.boundaryTolerance*4.0,true,provisionalCurve,true);
        }

        /// <summary>
        /// The identity test on the joint vertex comes first. Otherwise either end counts if it
        /// lies within `a.vertexTolerance` of the joint vertex position.
        /// </summary>
        private static bool TouchesJointVertex(Edge candidate,ref JointVertexIncidence a) {
            if (candidate==null) { return false; }
            if (object.ReferenceEquals(candidate.Vertex1,a.jointVertex) || object.ReferenceEquals(candidate.Vertex2,a.jointVertex)) { return true; }
            return (candidate.Vertex1!=null && (candidate.Vertex1.Position|a.jointVertex.Position)<=a.vertexTolerance) ||
                   (candidate.Vertex2!=null && (candidate.Vertex2.Position|a.jointVertex.Position)<=a.vertexTolerance);
        }

        /// <summary>
        /// Membership is by reference identity over the face's edges.
        /// </summary>
        internal static bool FaceContainsEdge(Face face,Edge candidate) {
            if (face==null || candidate==null) { return false; }
            foreach (Edge edge in face.Edges) {
                if (object.ReferenceEquals(edge,candidate)) { return true; }
            }
            return false;
        }

        /// <summary>
        /// Same endpoint measure as `SectionDistance`, against `a.expectedSection`. It returns
        /// MaxValue when that section or the candidate's curve is missing.
        /// </summary>
        private static double ExpectedSectionDistance(Edge candidate,ref ExpectedSectionLookup a) {
            if (candidate?.Curve3D==null || a.expectedSection==null) { return double.MaxValue; }
            return Math.Min((candidate.Curve3D.StartPoint|a.expectedSection.StartPoint)+(candidate.Curve3D.EndPoint|a.expectedSection.EndPoint),(candidate.Curve3D.StartPoint|a.expectedSection.EndPoint)+(candidate.Curve3D.EndPoint|a.expectedSection.StartPoint));
        }

        /// <summary>
        /// Replaces whichever section slot holds `replacedSection` by reference and refreshes that
        /// slot's pcurve from the exact edge on the stripe face. Slot 1 is checked first, and at
        /// most one slot changes. If neither slot matches, or any argument is null, nothing
        /// changes.
        /// </summary>
        private static void ReplaceStripeSection(IxviToFilletStripeData stripe,Edge replacedSection,Edge exactSection) {
            if (stripe==null || replacedSection==null || exactSection==null) { return; }
            if (object.ReferenceEquals(stripe.SectionEdge1,replacedSection)) {
                stripe.SectionEdge1=exactSection;
                stripe.SectionPCurve1=exactSection.Curve2D(stripe.StripeFace);
            } else if (object.ReferenceEquals(stripe.SectionEdge2,replacedSection)) {
                stripe.SectionEdge2=exactSection;
                stripe.SectionPCurve2=exactSection.Curve2D(stripe.StripeFace);
            }
        }

    }
}
