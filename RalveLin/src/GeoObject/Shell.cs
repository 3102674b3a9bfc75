/*
 * Stores the faces of a shell, builds its edge and vertex sets from those faces, and offers
 * construction entry points that run optional creation hooks. Most of this part is static helpers
 * that give one face's signed share of an enclosed volume, each result divided by three. For a
 * face, each boundary loop's edges are turned into parameter-space curves (pcurves). Curves that
 * still depend on iterative projection are replaced by an exact pcurve or by a fitted cubic
 * BSpline2D. Each curve is then integrated in closed form or by adaptive Gauss–Kronrod quadrature.
 * Any non-finite value or caught exception makes the helper return false, so callers never get a
 * partial sum.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using Wintellect.PowerCollections;
using RalveLin;
using RalveLin.Curve2D;
using RalveLin.Attribute;

namespace RalveLin.GeoObject
{
    [Serializable()]
    public partial class Shell : IGeoObjectImpl, ISerializable, IColorDef, ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
    {
        /// <summary>
        /// Kept per thread, so concurrent threads do not share this attempt counter. There is no
        /// initializer, so it starts at 0 on every thread.
        /// </summary>
        [ThreadStatic]
        private static int thickIntersectionEdgeAttempts;
        /// <summary>
        /// Also per thread; it is null on each thread until something assigns it.
        /// </summary>
        [ThreadStatic]
        private static HashSet<string> thickIntersectionRejectedPairs;
        /// <summary>
        /// A default limit of zero attempts, with a separate hard cap of eight.
        /// </summary>
        private const int DefaultMaxThickIntersectionEdgeAttempts = 0;
        private const int HardMaxThickIntersectionEdgeAttempts = 8;

        /// <summary>
        /// The face array is returned by Faces without copying, so callers see and can change the
        /// stored array.
        /// </summary>
        private Face[] faces;
        /// <summary>
        /// Lazily built cache behind Edges. It stays null until first read and goes back to null in
        /// ClearEdgeCache.
        /// </summary>
        private Edge[] edges;
        private string name;
        private List<ParametricProperty> parametricProperties;
        private bool orientedAndSeamless;
        public ShellFlags State;
        private GeoObjectList featureAxis;
        /// <summary>
        /// The construtor to be used when constructing a Shell
        /// </summary>
        public static ConstructionDelegate Constructor;
        /// <summary>
        /// The second part of construction, independet of the design object Constructor
        /// </summary>
        public static ConstructedDelegate Constructed;
        /// <summary>
        /// A static hook shared by every shell.
        /// </summary>
        public static PaintTo3DDelegate OnPaintTo3D;
        private ColorDef colorDef;
        private int transparency;
        /// <summary>
        /// Nullable and per thread, so null can mean "no override on this thread".
        /// </summary>
        [ThreadStatic]
        private static int? thickIntersectionEdgeBudgetOverride;
        [ThreadStatic]
        private static bool? thickForceSkipExpensiveBuild;

        /// <summary>
        /// Creates a new shell, using <see cref="Constructor"/> if it is set
        /// </summary>
        public static Shell Construct()
        {
            // When a Constructor delegate is set, its result is returned instead of a plain Shell,
            // so callers get whatever type the hook creates.
            if (Constructor != null)
            {
                return Constructor();
            }
            return new Shell();
        }
        /// <summary>
        /// Protected, so outside code goes through Construct and its hook. The Constructed callback
        /// runs on every instance, whichever path created it.
        /// </summary>
        protected Shell()
            : base()
        {
            if (Constructed != null)
            {
                Constructed(this);
            }
        }
        /// <summary>
        /// Constructs a shell from the provided faces. Does not check for connectivity.
        /// </summary>
        /// <param name="faces"></param>
        /// <returns></returns>
        public static Shell FromFaces(params Face[] faces)
        {
            // Faces go in as given. No connectivity check is done here.
            Shell res = Construct();
            res.SetFaces(faces);
            return res;
        }
        /// <summary>
        /// Constructs a shell from the provided faces. Will connect the faces if requested.
        /// </summary>
        /// <param name="faces">Array of faces</param>
        /// <param name="connect">connect or not</param>
        /// <returns></returns>
        public static Shell FromFaces(Face[] faces, bool connect = false)
        {
            Shell res = Construct();
            // ConnectFaces runs on the caller's array before SetFaces, so the shell gets the faces
            // in their connected state.
            if (connect)
            {
                ConnectFaces(faces, Precision.eps, 0.0);
            }
            {
                res.SetFaces(faces);
            }
            return res;
        }
        /// <summary>
        /// The edges in all faces that make the edges in the shell. An edge lying between exactly
        /// two faces will be returned once.
        /// </summary>
        public Edge[] Edges
        {
            get
            {
                // Built once and then reused. A face change that does not clear this cache leaves
                // Edges stale until ClearEdgeCache is called.
                if (edges == null)
                {
                    // A set removes duplicates. An edge shared by two faces appears in both faces'
                    // AllEdges but is kept once.
                    Wintellect.PowerCollections.Set<Edge> allEdges = new Wintellect.PowerCollections.Set<Edge>();
                    foreach (Face fc in Faces)
                    {
                        foreach (Edge edg in fc.AllEdges)
                        {
                            allEdges.Add(edg);
                        }
                    }
                    edges = allEdges.ToArray();
                }
                return edges;
            }
        }
        internal void ClearEdgeCache()
        {
            // The next read of Edges rebuilds the array from the current Faces.
            edges = null;
        }
        /// <summary>
        /// Shows or hides the feature axis of this shell.
        /// </summary>
        internal bool ShowFeatureAxis
        {
            get
            {
                // Only the first feature-axis object is checked, and an empty list reads as
                // hidden.
                return (FeatureAxis.Count > 0) && FeatureAxis[0].IsVisible;
            }
            set
            {
                // The opposite of the new value is passed as the previous state, and the change
                // scope wraps the whole loop.
                using (new ChangingAttribute(this, "ShowFeatureAxis", !value))
                {
                    for (int i = 0; i < FeatureAxis.Count; i++)
                    {
                        FeatureAxis[i].IsVisible = value;
                    }
                }
            }
        }
        /// <summary>
        /// All faces of this shell. If this shell contains one or more voids, the faces of the voids are also part of the 
        /// array. Most times the voids and the body are closed and seamless. which means that all edges are used twice.
        /// </summary>
        public Face[] Faces
        {
            get { return faces; }
        }
        /// <summary>
        /// Obtains all vertices used in this shell. This in most cases is equal to all 
        /// used vertices of all faces
        /// </summary>
        public Vertex[] Vertices
        {
            get
            {
                // Rebuilt on every read and not cached. A vertex shared by several faces is kept
                // once, and the array order is not fixed.
                HashSet<Vertex> allVertices = new HashSet<Vertex>();
                foreach (Face face in Faces)
                {
                    allVertices.UnionWith(face.Vertices);
                }
                return allVertices.ToArray();
            }
        }

        /// <summary>
        /// Used by every volume helper to reject NaN and ±infinity before a value is added to a
        /// sum.
        /// </summary>
        private static bool IxviToVolumeFinite(double value)
            => !double.IsNaN(value) && !double.IsInfinity(value);

        private static bool IxviToVolumeFinite(GeoPoint point)
            => IxviToVolumeFinite(point.x) && IxviToVolumeFinite(point.y) && IxviToVolumeFinite(point.z);

        private static bool IxviToVolumeFinite(GeoPoint2D point)
            => IxviToVolumeFinite(point.x) && IxviToVolumeFinite(point.y);

        /// <summary>
        /// On a plane, the dot product of position and normal is the same at every point. The
        /// face's share is therefore its area times that value, divided by three.
        /// </summary>
        private static bool IxviToTryPlanarFaceVolume(Face face, out double volume)
        {
            volume = 0.0;
            PlaneSurface surface = face?.Surface as PlaneSurface;
            if (surface == null) return false;
            try
            {
                // The outline's signed area in (u,v) comes first. Any failing loop makes the whole
                // face fail, with volume 0.
                if (!IxviToTryPlanarLoopArea(face, face.OutlineEdges, out double signedArea)) return false;
                for (int i = 0; i < face.HoleCount; i++)
                {
                    if (!IxviToTryPlanarLoopArea(face, face.HoleEdges(i), out double holeArea)) return false;
                    // Each hole's signed area is added unchanged, so the hole's own sign decides
                    // whether it removes area from the outline.
                    signedArea += holeArea;
                }
                GeoPoint2D uv = GeoPoint2D.Origin;
                // The derivatives at uv (0,0) give the plane's origin point and its du×dv.
                // Multiplying du×dv by the uv area turns it into an area-weighted 3D normal.
                surface.DerivationAt(uv, out GeoPoint location, out GeoVector du, out GeoVector dv);
                GeoVector normal = signedArea * (du ^ dv);
                // The position vector dotted with the weighted normal, divided by three. For
                // example, a plane at z=2 with du×dv=(0,0,1) and signed area 5 gives 2·5/3 ≈ 3.33.
                volume = ((location - GeoPoint.Origin) * normal) / 3.0;
                return IxviToVolumeFinite(volume);
            }
            catch
            {
                volume = 0.0;
                return false;
            }
        }

        private static ICurve2D IxviToPrepareVolumePCurve(Face face, ICurve2D curve)
            => IxviToPrepareVolumePCurve(face, curve, 0);

        /// <summary>
        /// Wrappers such as transformed curves and intervals are looked through recursively, so a
        /// projected curve hidden inside them still counts as needing projection.
        /// </summary>
        private static bool IxviToVolumePCurveNeedsProjection(ICurve2D curve)
        {
            if (curve is TransformedCurve2D transformed) return IxviToVolumePCurveNeedsProjection(transformed.OriginalCurve);
            if (curve is Curve2DInterval interval) return IxviToVolumePCurveNeedsProjection(interval.OriginalCurve);
            return curve is ProjectedCurve || curve is InterpolatedDualSurfaceCurve.ProjectedCurve ||
                   GeneralCurve.ProjectedVolumeCurveRequiresIteration(curve, 0);
        }

        /// <summary>
        /// unwrapDepth stops the recursion at 8 levels. At that depth the interval and exact-pcurve
        /// branches stop recursing and the remaining steps are tried without going deeper.
        /// </summary>
        private static ICurve2D IxviToPrepareVolumePCurve(Face face, ICurve2D curve, int unwrapDepth)
        {
            if (face == null || curve == null) return curve;
            // An interval over a source that needs projection is first handled by preparing its
            // source. The interval keeps its range, and only a prepared source that no longer
            // needs projection is used.
            if (unwrapDepth < 8 && curve is Curve2DInterval interval && interval.CanPrepareVolumeSource &&
                IxviToVolumePCurveNeedsProjection(curve))
            {
                ICurve2D preparedSource = IxviToPrepareVolumePCurve(face, interval.OriginalCurve, unwrapDepth + 1);
                if (preparedSource != null && !IxviToVolumePCurveNeedsProjection(preparedSource))
                {
                    return interval.WithVolumeSource(preparedSource);
                }
            }
            // Wrapped curves that still need projection are fitted on a clone, so the caller's
            // curve stays unchanged. If fitting fails, the original is returned.
            if ((curve is TransformedCurve2D || curve is Curve2DInterval) && IxviToVolumePCurveNeedsProjection(curve))
            {
                return IxviToFreezeProjectedVolumeCurve(face, curve.Clone()) ?? curve;
            }
            // On planes, any curve whose projection would need iteration is fitted as well.
            if (face.Surface is PlaneSurface && GeneralCurve.ProjectedVolumeCurveRequiresIteration(curve, 0))
            {
                return IxviToFreezeProjectedVolumeCurve(face, curve.Clone()) ?? curve;
            }
            if (curve is InterpolatedDualSurfaceCurve.ProjectedCurve dualProjection)
            {
                try
                {
                    // The fitting tolerance grows with face size. For an extent of 50 it is the
                    // larger of 100·eps and 5e-6. Below extent 1, the 1e-7 floor from scale 1 is
                    // used.
                    double extent = face.GetExtent(0.0).Size;
                    double scale = Math.Max(extent, 1.0);
                    double freezePrecision = Math.Max(Precision.eps * 100.0, scale * 1e-7);
                    // Three fallbacks are tried in order: the curve's own frozen spline, then its
                    // swept trace, then the generic fit. The first non-null result wins.
                    BSpline2D volumeCurve = dualProjection.FreezeForVolumeIntegration(freezePrecision);
                    if (volumeCurve != null) return volumeCurve;
                    ICurve2D sweptTrace = dualProjection.FreezeSweptTraceForIntegration();
                    if (sweptTrace != null) return sweptTrace;
                    ICurve2D frozen = IxviToFreezeProjectedVolumeCurve(face, dualProjection.Clone());
                    if (frozen != null) return frozen;
                }
                catch (Exception ex)
                {
                    // Failures are only logged when the trace variable is exactly "1". Otherwise
                    // the code falls through and returns the curve unchanged.
                    if (Environment.GetEnvironmentVariable("IXVITO_TRACE_VOLUME_FACES") == "1")
                        Console.Error.WriteLine($"[VolumePCurve] dual freeze failed type={ex.GetType().Name} message={ex.Message}");
                }
            }
            else if (curve is ProjectedCurve projectedCurve)
            {
                try
                {
                    // An exact pcurve for this surface is preferred. If that result still needs
                    // projection, it is prepared again at the next depth.
                    if (projectedCurve.TryGetExactPCurveOnSurface(face.Surface, face.Domain, out ICurve2D exactPCurve)
                        && exactPCurve != null)
                    {
                        return unwrapDepth < 8 && IxviToVolumePCurveNeedsProjection(exactPCurve)
                            ? IxviToPrepareVolumePCurve(face, exactPCurve, unwrapDepth + 1)
                            : exactPCurve;
                    }
                }
                catch
                {
                    // Fall back to projecting the recorded 3D curve onto this exact host.
                }
                // On a plane the recorded 3D curve can be projected onto the plane directly. Any
                // failure here drops to the later checks.
                if (face.Surface is PlaneSurface planeSurface)
                {
                    try
                    {
                        ICurve curve3d = projectedCurve.Curve3DFromParams;
                        ICurve2D planePCurve = curve3d?.GetProjectedCurve(planeSurface.Plane);
                        if (planePCurve != null) return planePCurve;
                    }
                    catch
                    {
                        // Continue with the generic path.
                    }
                }
                // The generic fit is tried only for these surface kinds: the analytic types, swept
                // circles, and non-periodic NURBS that pass the uniform-weight check. Other
                // surfaces keep the projected curve as it is.
                if (face.Surface is CylindricalSurface || face.Surface is ConicalSurface ||
                    face.Surface is SphericalSurface || face.Surface is ToroidalSurface ||
                    face.Surface is SurfaceOfRevolution ||
                    face.Surface.GetType() == typeof(GeneralSweptCurve) &&
                    ((GeneralSweptCurve)face.Surface).SweepCurve is Ellipse { IsCircle: true, IsClosed: true } ||
                    face.Surface is NurbsSurface { IsUPeriodic: false, IsVPeriodic: false } weightedNurbs &&
                    IxviToNurbsHasUniformWeights(weightedNurbs))
                {
                    if (IxviToFreezeProjectedVolumeCurve(face, projectedCurve.Clone()) is { } frozenCurve)
                        return frozenCurve;
                }
            }
            return curve;
        }

        /// <summary>
        /// Replaces a curve with a cubic BSpline2D made of Bezier pieces joined end to end. The
        /// result is accepted only if it stays within tolerance in both (u,v) and 3D. Any failure
        /// or exception gives null.
        /// </summary>
        private static ICurve2D IxviToFreezeProjectedVolumeCurve(Face face, ICurve2D curve)
        {
            try
            {
                ISurface surface = face.Surface;
                double minPrecision = Precision.eps * 10.0;
                double maxPrecision = 1.0;
                // The tolerance is size relative with a floor. For an extent of 1000 it is 1e-6.
                // For extents up to 1 it is the larger of 1e-9 and 10·eps.
                double precision = Math.Max(minPrecision,
                    Math.Max(maxPrecision, face.GetExtent(0.0).Size) * 1e-9);
                InterpolatedDualSurfaceCurve.ProjectedCurve projectedSource = curve as InterpolatedDualSurfaceCurve.ProjectedCurve;
                // Projected dual-surface curves get four segments per base-point span, with at
                // least 16. For example, 11 base points give 40 segments.
                int initialSegments = projectedSource != null
                    ? Math.Max(16, (projectedSource.Curve3D.BasePoints.Length - 1) * 4)
                    : 16;
                GeoPoint2D[] anchors = new GeoPoint2D[initialSegments + 1];

                // Shifts point by whole periods so it lies nearest to reference. For example, with
                // a u period of 2π and reference u 6.2, a point at u 0.1 becomes about 6.383. This
                // stops fitted pieces from jumping across the seam.
                GeoPoint2D Near(GeoPoint2D point, GeoPoint2D reference)
                {
                    if (surface.IsUPeriodic)
                        point.x += surface.UPeriod * Math.Round((reference.x - point.x) / surface.UPeriod);
                    if (surface.IsVPeriodic)
                        point.y += surface.VPeriod * Math.Round((reference.y - point.y) / surface.VPeriod);
                    return point;
                }
                // Evaluates the curve at y and unwraps the result toward a straight-line estimate
                // between anchors. With 16 segments, y=0.5 uses anchors[8]; y=1 clamps to segment
                // 15 with local 1, giving anchors[16].
                GeoPoint2D LiftedPoint(double y)
                {
                    int segment = Math.Clamp((int)(y * initialSegments), 0, initialSegments - 1);
                    double localParam = y * initialSegments - segment;
                    GeoPoint2D anchor = anchors[segment] + localParam * (anchors[segment + 1] - anchors[segment]);
                    return Near(curve.PointAt(y), anchor);
                }
                // The uv distance is scaled by the largest derivative length, which roughly
                // converts it to 3D. The 3D points are also compared, so both tests must pass.
                bool Close(GeoPoint2D candidate, double y, double tolerance)
                {
                    GeoPoint2D reference = LiftedPoint(y);
                    surface.DerivationAt(reference, out GeoPoint surfacePoint,
                        out GeoVector du, out GeoVector dv);
                    double scale = Math.Max(1.0, Math.Max(du.Length, dv.Length));
                    return IxviToVolumeFinite(candidate) && IxviToVolumeFinite(reference) &&
                           (candidate | reference) * scale <= tolerance &&
                           (surface.PointAt(candidate) | surfacePoint) <= tolerance;
                }

                List<double> knots;
                List<GeoPoint2D> poles;
                // Fits one cubic Bezier over [from,to] and bisects the span until it fits. The
                // left half is always finished before the right, so knots and poles are added in
                // increasing parameter order.
                bool Refine(double from, double to, int depth)
                {
                    // Stops fitting once more than 4096 knots exist, which limits the size of the
                    // result.
                    if (knots.Count > 4096) return false;
                    double span = to - from;
                    GeoPoint2D p0 = LiftedPoint(from);
                    GeoPoint2D p3 = LiftedPoint(to);
                    GeoPoint2D helper1 = LiftedPoint(from + span / 3.0);
                    GeoPoint2D helper2 = LiftedPoint(from + 2.0 * span / 3.0);
                    // pole1 and pole2 solve the cubic Bezier that passes through the lifted points
                    // at 1/3 and 2/3 of the span, as well as through both ends.
                    GeoPoint2D pole1 = new GeoPoint2D(
                        3.0 * helper1.x - 1.5 * helper2.x - (5.0 / 6.0) * p0.x + p3.x / 3.0,
                        3.0 * helper1.y - 1.5 * helper2.y - (5.0 / 6.0) * p0.y + p3.y / 3.0);
                    GeoPoint2D pole2 = new GeoPoint2D(
                        3.0 * helper2.x - 1.5 * helper1.x - (5.0 / 6.0) * p3.x + p0.x / 3.0,
                        3.0 * helper2.y - 1.5 * helper1.y - (5.0 / 6.0) * p3.y + p0.y / 3.0);
                    bool splineOk = IxviToVolumeFinite(p0) && IxviToVolumeFinite(pole1) &&
                                    IxviToVolumeFinite(pole2) && IxviToVolumeFinite(p3);
                    // Seven interior samples are checked at half the tolerance. This leaves margin
                    // for the final check at full tolerance.
                    for (int sample = 1; sample < 8 && splineOk; sample++)
                    {
                        double u = sample / 8.0;
                        double q = 1.0 - u;
                        GeoPoint2D evaluated = new GeoPoint2D(
                            q * q * q * p0.x + 3.0 * q * q * u * pole1.x + 3.0 * q * u * u * pole2.x +
                            u * u * u * p3.x,
                            q * q * q * p0.y + 3.0 * q * q * u * pole1.y + 3.0 * q * u * u * pole2.y +
                            u * u * u * p3.y);
                        splineOk = Close(evaluated, from + u * span, precision * 0.5);
                    }
                    if (!splineOk)
                    {
                        // At 16 bisections a span is at most 1/65536 of its starting width. Past
                        // that the fit gives up and the whole conversion returns null.
                        if (depth >= 16)
                        {
                            if (Environment.GetEnvironmentVariable("IXVITO_TRACE_VOLUME_FACES") == "1")
                                Console.Error.WriteLine($"[VolumeFreeze] failed surface={surface.GetType().Name} curve={curve.GetType().FullName} span={from:R},{to:R} p0={p0} p3={p3}");
                            return false;
                        }
                        double middle = (from + to) * 0.5;
                        return Refine(from, middle, depth + 1) && Refine(middle, to, depth + 1);
                    }
                    // Only the two inner poles and the end pole are added, because the start pole
                    // is the previous piece's end pole.
                    poles.Add(pole1);
                    poles.Add(pole2);
                    poles.Add(p3);
                    knots.Add(to);
                    return true;
                }

                // Anchors are unwrapped in sequence, each toward the one before, so a periodic
                // curve crossing the seam keeps rising instead of jumping back.
                for (int i = 0; i <= initialSegments; i++)
                {
                    anchors[i] = curve.PointAt((double)i / initialSegments);
                    if (i > 0) anchors[i] = Near(anchors[i], anchors[i - 1]);
                }
                knots = new List<double> { 0.0 };
                poles = new List<GeoPoint2D> { LiftedPoint(0.0) };
                var knotsToRefine = new SortedSet<double>();
                // The span edges start as the uniform anchor parameters. The sorted set keeps them
                // in order and drops duplicates.
                for (int i = 0; i <= initialSegments; i++) knotsToRefine.Add((double)i / initialSegments);
                // On swept surfaces also refine at the triangulation knots of the pCurve.
                if (surface.GetType() == typeof(GeneralSweptCurve) && curve is GeneralCurve2D sweptPCurve)
                {
                    // Interior knots from the swept pcurve's triangulation are added so fitted
                    // pieces break where that curve does. Values that are not finite or lie
                    // outside (0,1) are ignored.
                    sweptPCurve.GetTriangulationPoints(out _, out double[] sweptKnots);
                    foreach (double sweptKnot in sweptKnots)
                        if (double.IsFinite(sweptKnot) && sweptKnot > 0.0 && sweptKnot < 1.0)
                            knotsToRefine.Add(sweptKnot);
                    if (knotsToRefine.Count > 4096) return null;
                }
                double[] spans = knotsToRefine.ToArray();
                for (int i = 1; i < spans.Length; i++)
                {
                    if (!Refine(spans[i - 1], spans[i], 0)) return null;
                }
                // End knots get multiplicity 4 and interior knots 3, which gives a degree-3
                // clamped spline with 3·pieces+1 poles. This matches how Refine appends poles, and
                // it joins the pieces with position continuity only.
                int[] multiplicities = new int[knots.Count];
                for (int i = 0; i < multiplicities.Length; i++)
                    multiplicities[i] = i == 0 || i == multiplicities.Length - 1 ? 4 : 3;
                BSpline2D result = new BSpline2D(poles.ToArray(), null, knots.ToArray(), multiplicities, 3);
                // Validate the frozen pCurve between knots as well.
                for (int i = 0; i < knots.Count - 1; i++)
                    for (int sample = 0; sample <= 11; sample++)
                    {
                        double y = knots[i] + (knots[i + 1] - knots[i]) * sample / 11.0;
                        if (!Close(result.PointAt(y), y, precision)) return null;
                    }
                return result;
            }
            catch
            {
                return null;
            }
        }
        /// <summary>
        /// Gives a loop's signed area in (u,v) by Green's theorem, adding each edge's share. A
        /// missing pcurve, one that still needs projection, or a non-finite part fails the whole
        /// loop.
        /// </summary>
        private static bool IxviToTryPlanarLoopArea(Face face, Edge[] edges, out double signedArea)
        {
            signedArea = 0.0;
            if (face == null || edges == null || edges.Length == 0) return false;
            ICurve2D[] pcurves = new ICurve2D[edges.Length];
            bool traceLoop = Environment.GetEnvironmentVariable("IXVITO_TRACE_VOLUME_FACES") == "1";
            for (int i = 0; i < edges.Length; i++)
            {
                if (traceLoop) Console.Error.WriteLine("[VolumeLoop] edge=" + i + " pcurve-begin");
                // The array of pcurves already prepared, filled up to the previous edge, is passed
                // along with this edge's request.
                ICurve2D pcurve = edges[i]?.Curve2D(face, pcurves);
                if (traceLoop) Console.Error.WriteLine("[VolumeLoop] edge=" + i + " pcurve-end type=" + (pcurve?.GetType().Name ?? "null"));
                if (pcurve == null) return false;
                pcurve = IxviToPrepareVolumePCurve(face, pcurve);
                if (IxviToVolumePCurveNeedsProjection(pcurve)) return false;
                pcurves[i] = pcurve;
                double loopArea;
                // These curve types use their own GetArea. Other types go to adaptive quadrature,
                // split at analytic knots when some are given.
                if (pcurve is Line2D || pcurve is Arc2D || pcurve is Circle2D || pcurve is EllipseArc2D ||
                    pcurve is Ellipse2D || pcurve is Polyline2D || pcurve is BSpline2D)
                {
                    if (traceLoop) Console.Error.WriteLine("[VolumeLoop] edge=" + i + " direct-area-begin");
                    loopArea = pcurve.GetArea();
                    if (traceLoop) Console.Error.WriteLine("[VolumeLoop] edge=" + i + " direct-area-end");
                }
                else
                {
                    if (traceLoop) Console.Error.WriteLine("[VolumeLoop] edge=" + i + " adaptive-area-begin");
                    double[] analyticKnots = GeneralCurve.AnalyticProjectedVolumeKnots(pcurve);
                    loopArea = analyticKnots != null
                        ? IxviToIntegratePlanarAreaCurve(pcurve, 0.0, 1.0, 1e-12, 0, analyticKnots)
                        : IxviToIntegratePlanarAreaCurve(pcurve, 0.0, 1.0, 1e-12, 0);
                    if (traceLoop) Console.Error.WriteLine("[VolumeLoop] edge=" + i + " adaptive-area-end");
                }
                if (!IxviToVolumeFinite(loopArea)) return false;
                signedArea += loopArea;
            }
            return IxviToVolumeFinite(signedArea);
        }

        private static double IxviToIntegratePlanarAreaCurve(
            ICurve2D curve,
            double t0,
            double t1,
            double tolerance,
            int depth,
            double[] knots = null)
        {
            // Intervals are ordered by negative error, so the interval with the largest error is
            // split first.
            var intervals = new PriorityQueue<(double Start, double End, double Value, double Error, int Depth), double>();
            double total = 0.0;
            double totalError = 0.0;
            int evaluations = 0;
            // Given knots are kept only if strictly inside (t0,t1). They are merged with the ends,
            // deduplicated and sorted, so each knot-free span is integrated on its own.
            double[] intervalKnots = knots == null
                ? new double[] { t0, t1 }
                : knots.Where(t => t > t0 && t < t1).Concat(new[] { t0, t1 }).Distinct().OrderBy(t => t).ToArray();
            for (int i = 1; i < intervalKnots.Length; i++)
            {
                if (!IxviToTryGaussKronrodPlanarArea(curve, intervalKnots[i - 1], intervalKnots[i],
                    out double value, out double error)) return double.NaN;
                intervals.Enqueue((intervalKnots[i - 1], intervalKnots[i], value, error, 0), -error);
                total += value;
                totalError += error;
                evaluations++;
            }

            // The tolerance is mixed: an absolute 1e-12 for totals near zero, growing with |total|
            // for large totals.
            while (totalError > tolerance * (1.0 + Math.Abs(total)))
            {
                // Any of these gives NaN: an empty queue, an interval split 40 times, or more than
                // 100000 Gauss–Kronrod evaluations. Callers see NaN as failure.
                if (!intervals.TryDequeue(out var interval, out _) || interval.Depth >= 40 || evaluations > 100000)
                    return double.NaN;
                double middle = (interval.Start + interval.End) * 0.5;
                if (!IxviToTryGaussKronrodPlanarArea(curve, interval.Start, middle,
                        out double leftValue, out double leftError) ||
                    !IxviToTryGaussKronrodPlanarArea(curve, middle, interval.End,
                        out double rightValue, out double rightError))
                    return double.NaN;
                // Each split replaces the parent's value and error with those of its two halves,
                // so the totals stay current without adding everything up again.
                total += leftValue + rightValue - interval.Value;
                totalError = Math.Max(0.0, totalError + leftError + rightError - interval.Error);
                intervals.Enqueue((interval.Start, middle, leftValue, leftError, interval.Depth + 1), -leftError);
                intervals.Enqueue((middle, interval.End, rightValue, rightError, interval.Depth + 1), -rightError);
                evaluations += 2;
            }
            return total;
        }

        /// <summary>
        /// Uses fifteen points (the centre plus seven symmetric pairs) for the main estimate. The
        /// seven-point Gauss estimate reuses the centre and pairs 1, 3 and 5, and their difference
        /// is the error estimate.
        /// </summary>
        private static bool IxviToTryGaussKronrodPlanarArea(
            ICurve2D curve,
            double t0,
            double t1,
            out double integral,
            out double error)
        {
            const double root1 = 0.9914553711208126;
            const double root2 = 0.9491079123427585;
            const double root3 = 0.8648644233597691;
            const double root4 = 0.7415311855993945;
            const double root5 = 0.5860872354676911;
            const double root6 = 0.4058451513773972;
            const double root7 = 0.20778495500789848;
            double[] xgk = { root1, root2, root3, root4, root5, root6, root7, 0.0 };
            double[] wgk = { 0.022935322010529224, 0.06309209262997856, 0.10479001032225019,
                0.14065325971552592, 0.1690047266392679, 0.19035057806478542,
                0.20443294007529889, 0.20948214108472782 };
            double[] gaussWeights = { 0.1294849661688697, 0.27970539148927664,
                0.3818300505051189, 0.4179591836734694 };

            integral = 0.0;
            // The error is infinite until success, so a failed sample never looks converged.
            error = double.PositiveInfinity;
            double center = (t0 + t1) * 0.5;
            double halfLength = (t1 - t0) * 0.5;
            if (!IxviToTryPlanarAreaIntegrand(curve, center, out double centerValue)) return false;
            double gk = wgk[7] * centerValue;
            double gauss = gaussWeights[3] * centerValue;

            for (int i = 0; i < 7; i++)
            {
                double offset = halfLength * xgk[i];
                if (!IxviToTryPlanarAreaIntegrand(curve, center - offset, out double left) ||
                    !IxviToTryPlanarAreaIntegrand(curve, center + offset, out double right))
                    return false;
                double pair = left + right;
                gk += wgk[i] * pair;
                if (i == 1) gauss += gaussWeights[0] * pair;
                else if (i == 3) gauss += gaussWeights[1] * pair;
                else if (i == 5) gauss += gaussWeights[2] * pair;
            }
            integral = halfLength * gk;
            error = Math.Abs(halfLength * (gk - gauss));
            return IxviToVolumeFinite(integral) && IxviToVolumeFinite(error);
        }

        private static bool IxviToTryPlanarAreaIntegrand(ICurve2D curve, double parameter, out double value)
        {
            value = 0.0;
            try
            {
                GeoPoint2D point = curve.PointAt(parameter);
                GeoVector2D tangent = GeneralCurve.TryAnalyticProjectedVolumeDirection(curve, parameter, out GeoVector2D exactTangent)
                    ? exactTangent
                    : curve.DirectionAt(parameter);
                // The Green's-theorem area integrand ½(x·y′ − y·x′). For the unit circle it is ½
                // at every point, giving π over a full loop.
                value = 0.5 * (point.x * tangent.y - point.y * tangent.x);
                return IxviToVolumeFinite(value);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Handles only true spheres, after checking that the first axis has non-zero length and
        /// the three axes are not degenerate. Outline and hole loops are summed as in the planar
        /// case.
        /// </summary>
        private static bool IxviToTrySphericalFaceVolume(Face face, out double volume)
        {
            volume = 0.0;
            SphericalSurface sphere = face?.Surface as SphericalSurface;
            if (sphere == null || !sphere.IsRealSphere) return false;

            try
            {
                GeoVector x = sphere.XAxis;
                GeoVector y = sphere.YAxis;
                GeoVector z = sphere.ZAxis;
                double xx = x * x;
                double determinant = x * (y ^ z);
                if (!IxviToVolumeFinite(xx) || xx <= 0.0 ||
                    !IxviToVolumeFinite(determinant) || Math.Abs(determinant) <= Precision.eps)
                    return false;

                GeoVector centre = sphere.Location - GeoPoint.Origin;
                // The sphere centre is given in the surface frame by dotting with each axis and
                // dividing by x·x. This division uses the first axis's squared length for all
                // three components.
                double centreX = (centre * x) / xx;
                double centreY = (centre * y) / xx;
                double centreZ = (centre * z) / xx;
                if (!IxviToTryIntegrateSphericalEdges(face, face.OutlineEdges, centreX, centreY, centreZ,
                        out double boundaryIntegral))
                    return false;
                for (int i = 0; i < face.HoleCount; i++)
                {
                    if (!IxviToTryIntegrateSphericalEdges(face, face.HoleEdges(i), centreX, centreY, centreZ,
                            out double holeIntegral))
                        return false;
                    boundaryIntegral += holeIntegral;
                }

                // The summed boundary integral is scaled by the axis triple product and divided by
                // three.
                volume = determinant * boundaryIntegral / 3.0;
                return IxviToVolumeFinite(volume);
            }
            catch
            {
                volume = 0.0;
                return false;
            }
        }


        private static bool IxviToTryCylindricalFaceVolume(Face face, out double volume)
        {
            volume = 0.0;
            CylindricalSurface cylinder = face?.Surface as CylindricalSurface;
            if (cylinder == null) return false;
            try
            {
                GeoVector x = cylinder.XAxis, y = cylinder.YAxis, z = cylinder.ZAxis;
                GeoVector location = cylinder.Location - GeoPoint.Origin;
                double determinant = x * (y ^ z);
                if (!IxviToVolumeFinite(determinant) || Math.Abs(determinant) <= Precision.eps) return false;
                // The cylinder origin is dotted with y×z and z×x. These values weight the sin and
                // cos terms of the integrand, which depends only on u.
                double locationX = location * (y ^ z), locationY = location * (z ^ x);
                if (!IxviToTryIntegrateParametricVolumeFace(face, uv =>
                    determinant * uv.x + locationX * Math.Sin(uv.x) - locationY * Math.Cos(uv.x), out double integral))
                    return false;
                volume = integral / 3.0;
                return IxviToVolumeFinite(volume);
            }
            catch { volume = 0.0; return false; }
        }
        /// <summary>
        /// Same pattern as the planar and spherical cases: outline plus holes, any failure gives
        /// false and volume 0, and the sum is divided by three.
        /// </summary>
        private static bool IxviToTryLinearExtrusionFaceVolume(Face face, out double volume)
        {
            volume = 0.0;
            SurfaceOfLinearExtrusion extrusion = face?.Surface as SurfaceOfLinearExtrusion;
            if (extrusion == null) return false;
            try
            {
                if (!IxviToTryIntegrateLinearExtrusionEdges(face, extrusion, face.OutlineEdges, out double integral)) return false;
                for (int i = 0; i < face.HoleCount; i++)
                {
                    if (!IxviToTryIntegrateLinearExtrusionEdges(face, extrusion, face.HoleEdges(i), out double holeIntegral)) return false;
                    integral += holeIntegral;
                }
                volume = integral / 3.0;
                return IxviToVolumeFinite(volume);
            }
            catch { volume = 0.0; return false; }
        }
        private static bool IxviToTryIntegrateLinearExtrusionEdges(Face face, SurfaceOfLinearExtrusion extrusion, Edge[] edges, out double result)
        {
            result = 0.0;
            if (face == null || extrusion == null || edges == null || edges.Length == 0) return false;
            ICurve2D[] pcurves = new ICurve2D[edges.Length];
            for (int i = 0; i < edges.Length; i++)
            {
                ICurve2D pcurve = edges[i]?.Curve2D(face, pcurves);
                if (pcurve == null) return false;
                pcurve = IxviToPrepareVolumePCurve(face, pcurve);
                if (IxviToVolumePCurveNeedsProjection(pcurve)) return false;
                pcurves[i] = pcurve;
                if (!IxviToTryIntegrateLinearExtrusionCurve(pcurve, extrusion, out double value)) return false;
                result += value;
            }
            return IxviToVolumeFinite(result);
        }
        private static bool IxviToTryIntegrateLinearExtrusionCurve(ICurve2D curve, SurfaceOfLinearExtrusion extrusion, out double integral)
        {
            integral = 0.0;
            // Path pieces are integrated one by one, because the quadrature below works on a
            // single smooth parameter range.
            if (curve is Path2D path)
            {
                foreach (ICurve2D part in path.SubCurves)
                {
                    if (!IxviToTryIntegrateLinearExtrusionCurve(part, extrusion, out double value)) return false;
                    integral += value;
                }
                return IxviToVolumeFinite(integral);
            }
            integral = IxviToIntegrateLinearExtrusionCurve(curve, extrusion, 0.0, 1.0, 1e-11, 0);
            return IxviToVolumeFinite(integral);
        }
        /// <summary>
        /// Plain recursive bisection. Each half gets half the tolerance, so the total stays near
        /// the request. At depth 13 the estimate is accepted whatever its error, instead of
        /// failing.
        /// </summary>
        private static double IxviToIntegrateLinearExtrusionCurve(ICurve2D curve, SurfaceOfLinearExtrusion extrusion, double t0, double t1, double tolerance, int depth)
        {
            if (!IxviToTryGaussKronrodLinearExtrusion(curve, extrusion, t0, t1, out double value, out double error)) return double.NaN;
            if (depth >= 13 || error <= tolerance * (1.0 + Math.Abs(value))) return value;
            double middle = (t0 + t1) * 0.5;
            return IxviToIntegrateLinearExtrusionCurve(curve, extrusion, t0, middle, tolerance * 0.5, depth + 1)
                 + IxviToIntegrateLinearExtrusionCurve(curve, extrusion, middle, t1, tolerance * 0.5, depth + 1);
        }
        /// <summary>
        /// The same 15/7-point node and weight scheme as the planar area rule, with the
        /// linear-extrusion integrand. Any failed sample returns false.
        /// </summary>
        private static bool IxviToTryGaussKronrodLinearExtrusion(ICurve2D curve, SurfaceOfLinearExtrusion extrusion, double t0, double t1, out double integral, out double error)
        {
            const double root1 = 0.9914553711208126, root2 = 0.9491079123427585, root3 = 0.8648644233597691, root4 = 0.7415311855993945;
            const double root5 = 0.5860872354676911, root6 = 0.4058451513773972, root7 = 0.20778495500789848;
            double[] xgk = { root1, root2, root3, root4, root5, root6, root7, 0.0 };
            double[] wgk = { 0.022935322010529224, 0.06309209262997856, 0.10479001032225019, 0.14065325971552592,
                             0.1690047266392679, 0.19035057806478542, 0.20443294007529889, 0.20948214108472782 };
            double[] gaussWeights = { 0.1294849661688697, 0.27970539148927664, 0.3818300505051189, 0.4179591836734694 };
            integral = 0.0; error = double.PositiveInfinity;
            double center = (t0 + t1) * 0.5, half = (t1 - t0) * 0.5;
            if (!IxviToTryLinearExtrusionIntegrand(curve, extrusion, center, out double centerValue)) return false;
            double gk = wgk[7] * centerValue, gauss = gaussWeights[3] * centerValue;
            for (int node = 0; node < 7; node++)
            {
                double offset = half * xgk[node];
                if (!IxviToTryLinearExtrusionIntegrand(curve, extrusion, center - offset, out double left) ||
                    !IxviToTryLinearExtrusionIntegrand(curve, extrusion, center + offset, out double right)) return false;
                double pair = left + right; gk += wgk[node] * pair;
                if (node == 1) gauss += gaussWeights[0] * pair; else if (node == 3) gauss += gaussWeights[1] * pair;
                else if (node == 5) gauss += gaussWeights[2] * pair;
            }
            integral = half * gk; error = Math.Abs(half * (gk - gauss));
            return IxviToVolumeFinite(integral) && IxviToVolumeFinite(error);
        }
    }
}
