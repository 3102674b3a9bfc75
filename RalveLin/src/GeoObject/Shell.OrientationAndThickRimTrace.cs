/*
 * Orients the faces of a closed shell, tests whether a point lies inside it, and traces the work
 * of making a shell thick. ReverseOrientation flips every face. AssertOutwardOrientation first
 * finds a seed face by casting rays, then OrientFaces spreads the seed's orientation across shared
 * edges until no pending edges are left. AssertOutwardOrientationFromKnownFace starts from a face
 * given by the caller and does a breadth-first walk. ResolveCurrentMappedThickRimEdge builds an
 * expected offset rim curve and scores the offset shell's open edges against it. The trace helpers
 * write to standard error only when their environment variables are set.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.Serialization;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using Wintellect.PowerCollections;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A Shell represents a collection of <see cref="RalveLin.GeoObject.Face"/> objects,
    /// which should fulfill the condition that each
    /// <see cref="RalveLin.GeoObject.Edge"/> of a face should
    /// match some other <see cref="RalveLin.GeoObject.Edge"/>,
    /// so that all edges build a closed shell.
    /// Every face has a normal vector that should show outside the closed shell.
    /// </summary>
    public partial class Shell : IGeoObjectImpl, ISerializable, RalveLin.Attribute.IColorDef, RalveLin.Attribute.ITransparency, IGetSubShapes, IGeoObjectOwner, IDeserializationCallback, IExportStep, IJsonSerialize, IJsonSerializeDone
    {
        /// <summary>
        /// Reverses the orientation of all faces as well as of this shell
        /// </summary>
        public void ReverseOrientation()
        {
            // Identity tracing is on only when its environment variable is "1" or "true"
            // (case-insensitive). Any exception from reading the variable is swallowed, and the
            // flag stays false.
            bool tracingIdentity = false;
            try
            {
                string traceIdentityEnv = System.Environment.GetEnvironmentVariable("IXVITO_TRACE_SHELL_IDENTITY");
                tracingIdentity = traceIdentityEnv == "1" || string.Equals(traceIdentityEnv, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
            }
            // The map holds each distinct edge with a 3D curve and its start and end points, taken
            // before any face is reversed. It stays null when tracing is off, so the comparison
            // loop below is skipped.
            Dictionary<Edge, Tuple<GeoPoint, GeoPoint>> edgeSnapshots = null;
            if (tracingIdentity)
            {
                edgeSnapshots = new Dictionary<Edge, Tuple<GeoPoint, GeoPoint>>();
                foreach (Face snapshotFace in faces)
                {
                    if (snapshotFace == null)
                        continue;
                    foreach (Edge edge in snapshotFace.Edges)
                    {
                        // An edge shared by two faces is met twice. The ContainsKey check keeps
                        // the first snapshot, and it also prevents Add from throwing on a
                        // duplicate key.
                        if (edge?.Curve3D == null || edgeSnapshots.ContainsKey(edge))
                            continue;
                        edgeSnapshots.Add(edge, Tuple.Create(edge.Curve3D.StartPoint, edge.Curve3D.EndPoint));
                    }
                }
            }
            // Faces are reversed one at a time. After each reversal, every edge whose curve
            // endpoints moved is reported together with the index of the face whose reversal moved
            // it.
            for (int i = 0; i < faces.Length; ++i)
            {
                Face face = faces[i];
                // The stage trace lines come in pairs around each face reversal. If a reversal
                // throws, the log ends with a "start" line and no matching "done" line.
                TraceThickStage("Shell.ReverseOrientation face[" + i.ToString() + "] start surface=" + (face?.Surface?.GetType().Name ?? "null"));
                face.ReverseOrientation();
                TraceThickStage("Shell.ReverseOrientation face[" + i.ToString() + "] done surface=" + (face?.Surface?.GetType().Name ?? "null"));
                if (edgeSnapshots != null)
                {
                    foreach (KeyValuePair<Edge, Tuple<GeoPoint, GeoPoint>> snapshot in edgeSnapshots)
                    {
                        Edge edge = snapshot.Key;
                        if (edge?.Curve3D == null)
                            continue;
                        GeoPoint start = edge.Curve3D.StartPoint;
                        GeoPoint end = edge.Curve3D.EndPoint;
                        // The | operator gives the distance between two points. The test is
                        // written as "not <= eps", so a NaN distance also counts as a change.
                        if (!((start | snapshot.Value.Item1) <= Precision.eps) || !((end | snapshot.Value.Item2) <= Precision.eps))
                        {
                            System.Console.Error.WriteLine("[ShellIdentity] ReverseOrientation face[" + i.ToString() + "] mutated edge=" + edge.GetHashCode().ToString() + " curve=" + edge.Curve3D.GetHashCode().ToString() + " type=" + edge.Curve3D.GetType().Name + " old=" + snapshot.Value.Item1.ToString() + " -> " + snapshot.Value.Item2.ToString() + " new=" + start.ToString() + " -> " + end.ToString());
                            // The snapshot is updated to the new endpoints, so a later face
                            // reversal reports only further changes to this edge, not the same
                            // change again.
                            edgeSnapshots[edge] = Tuple.Create(start, end);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Asserts that all faces are oriented outwards of the shell. The first oriented face is determined by casting
        /// a ray from a point inside a face along its normal, or else from the corners of the enlarged extent of the shell.
        /// Starting from this face all neighbouring faces are oriented accordingly.
        /// </summary>
        public void AssertOutwardOrientation()
        {
            Vertex[] dbgvertices = Vertices;
            foreach (Face f in faces)
            {
                if (f != null)
                {
                    // Every non-null face is brought to its topological orientation and its loop
                    // winding is normalized before the edges are oriented. The ray tests and the
                    // propagation below work on this normalized state.
                    f.MakeTopologicalOrientation();
                    f.NormalizeAnalyticPlanarLoopWinding(false);
                }
            }
            Face oriented = null;
            Edge[] edges = Edges;
            foreach (Edge edge in edges)
            {
                edge.Orient();
            }

            // The flag becomes true as soon as any face's extent center lies inside its area, even
            // if that face's ray test then fails. So the inner-point loop below runs only when no
            // face had a usable center.
            bool foundValidCenterPoint = false;
            // Try to find the first oriented face by testing points inside the area of a face.
            foreach (Face face in faces)
            {
                if (face != null && face.Surface != null)
                {
                    RalveLin.Shapes.SimpleShape area = face.Area;
                    if (area != null && !area.Empty)
                    {
                        // Test with the center
                        GeoPoint2D p2d = area.GetExtent().GetCenter();
                        if (area.Contains(p2d, false))
                        {
                            foundValidCenterPoint = true;
                            GeoVector normal = face.Surface.GetNormal(p2d);
                            GeoPoint p = face.Surface.PointAt(p2d);
                            // The ray starts at the face point and follows the normal through the
                            // whole shell. Hits with a line parameter above 1e-10 lie ahead, and
                            // the start point itself, at parameter 0, is excluded. No hit ahead
                            // means the normal points out of the shell. Example: for a unit cube,
                            // the top face with normal +z hits nothing ahead, so anz is 0 and it
                            // becomes the seed. With normal -z it hits the bottom face at
                            // parameter 1, so anz is 1 and the face is rejected.
                            GeoPoint[] ips = GetLineIntersection(p, normal);
                            int anz = 0;
                            for (int i = 0; i < ips.Length; ++i)
                            {
                                if (Geometry.LinePar(p, normal, ips[i]) > 1e-10) ++anz;
                            }
                            if (anz == 0)
                            {
                                oriented = face;
                                break;
                            }
                        }
                    }
                }
            }
            if (!foundValidCenterPoint)
            {
                // If the center is not valid, try to find valid points
                foreach (Face face in faces)
                {
                    if (face != null && face.Surface != null)
                    {
                        RalveLin.Shapes.SimpleShape area = face.Area;
                        if (area != null && !area.Empty)
                        {
                            // GetSomeInnerPoint is used when no extent center lay inside its area.
                            // The Contains check is repeated before the point is used.
                            GeoPoint2D p2d = area.GetSomeInnerPoint();
                            if (area.Contains(p2d, false))
                            {
                                GeoVector normal = face.Surface.GetNormal(p2d);
                                GeoPoint p = face.Surface.PointAt(p2d);
                                GeoPoint[] ips = GetLineIntersection(p, normal);
                                int anz = 0;
                                for (int i = 0; i < ips.Length; ++i)
                                {
                                    if (Geometry.LinePar(p, normal, ips[i]) > 1e-10) ++anz;
                                }
                                if (anz == 0)
                                {
                                    oriented = face;
                                    break;
                                }
                            }
                        }
                    }
                }
            }
            // Third strategy: rays are cast from the corners of the enlarged bounding cube toward
            // its center. The nearest hit then has to face the ray's origin.
            if (oriented == null)
            {
                // if we did not find an oriented face, we try to find one
                BoundingCube ext = GetExtent(0.0);
                // Growing the cube by 10% of its size puts the corners outside the shell, so the
                // first face that a corner ray hits is entered from outside.
                ext.Expand(ext.Size * 0.1);
                GeoPoint[] points = ext.Points;
                GeoPoint center = ext.GetCenter();
                for (int k = 0; k < points.Length; ++k)
                {
                    GeoPoint p = points[k];
                    GeoVector dir = center - p;
                    // smpar holds the smallest line parameter over all faces for this corner.
                    // multipleSmpar records that another hit lies within 0.0001 of it, as when the
                    // ray passes through an edge where two faces meet and the normal is ambiguous.
                    double smpar = double.MaxValue;
                    bool multipleSmpar = false;
                    GeoPoint2D smp2d = new GeoPoint2D();
                    Face smpface = null;
                    foreach (Face fc in faces)
                    {
                        GeoPoint2D[] p2ds = fc.GetLineIntersection2D(p, dir);
                        int smps = -1;
                        for (int i = 0; i < p2ds.Length; ++i)
                        {
                            GeoPoint p3d = fc.Surface.PointAt(p2ds[i]);
                            double par = Geometry.LinePar(p, dir, p3d);
                            // Trace: hits at 2.0 and then 2.00005 set multipleSmpar, because they
                            // differ by less than 0.0001. A later hit at 1.5 is smaller by 0.5, so
                            // it clears the flag and becomes the new minimum.
                            if (System.Math.Abs(smpar - par) < 0.0001)
                            {   // two points close to each other
                                multipleSmpar = true;
                            }
                            if (par < smpar) // <= deactivated to avoid problems when to points are far from each other but close to the edge
                            {
                                if (smpar - par > 0.0001)
                                {   // two points far from each other
                                    multipleSmpar = false;
                                }
                                smpar = par;
                                smps = i;
                            }
                        }
                        // smps is set only when this face lowered the running minimum, so smpface
                        // ends as the face of the nearest hit over all faces.
                        if (smps >= 0)
                        {
                            smp2d = p2ds[smps];
                            smpface = fc;
                        }
                    }
                    if (smpface != null)
                    {
                        if (!multipleSmpar)
                        {
                            GeoVector nv = smpface.Surface.GetNormal(smp2d);
                            // Seen from outside, an outward normal points against the ray, so
                            // their dot product is negative. A positive product means the face
                            // points inward: it is inverted and used as the seed. A product within
                            // eps of zero is a grazing hit and leaves this corner undecided, so
                            // the next corner is tried.
                            if (nv * dir > Precision.eps)
                            {
                                smpface.MakeInverseOrientation();
                                oriented = smpface;
                            }
                            else if (nv * dir < -Precision.eps)
                            {
                                oriented = smpface;
                            }
                        }
                    }
                    if (oriented != null) break;
                }
            }
            if (oriented == null)
            {
                // This last resort only runs when none of the ray strategies produced a seed. It
                // takes the first non-null face.
                foreach (Face face in faces)
                {
                    if (face != null)
                    {
                        oriented = face;
                        break;
                    }
                }
                if (oriented != null)
                {   // if normal is not found try to orient the first face inverse
                    oriented.MakeInverseOrientation();
                }
            }
            if (oriented != null)
            {
                Wintellect.PowerCollections.Set<Face> ready = new Wintellect.PowerCollections.Set<Face>();
                ready.Add(oriented);
                // Maps each pending edge to the face across it, ordered by EdgeLengthComparer.
                // Periodic and singular edges are skipped. An edge that compares equal to an
                // existing key overwrites that entry through the indexer. Each OrientFaces call
                // has to shrink edgeFaces, or this loop does not end.
                SortedDictionary<Edge, Face> edgeFaces = new SortedDictionary<Edge, Face>(new EdgeLengthComparer());
                foreach (Edge edge in oriented.AllEdges)
                {
                    if (!edge.IsPeriodicEdge && !edge.IsSingular())
                    {
                        edgeFaces[edge] = edge.OtherFace(oriented);
                    }
                }
                while (edgeFaces.Count > 0)
                {
                    OrientFaces(ready, edgeFaces);
                }
            }
            // OrientedOutward is set on every non-null face whichever strategy chose the seed,
            // including the fallback that just inverted the first face.
            foreach (Face face in faces)
            {
                if (face != null)
                    face.OrientedOutward = true;
            }
        }

        /// <summary>
        /// Returns false without changing anything when the known face is null or is not an element
        /// of faces. Otherwise it normalizes the faces, makes sure every edge has an orientation,
        /// and walks breadth-first from the known face, inverting each neighbour whose shared edge
        /// is not an oriented connection. It returns true only if the walk reached as many faces as
        /// there are non-null entries. OrientedOutward is set on all faces even when it returns
        /// false.
        /// </summary>
        internal bool AssertOutwardOrientationFromKnownFace(
            Face knownOutwardFace, Action<string> trace = null)
        {
            if (knownOutwardFace == null || Array.IndexOf(faces, knownOutwardFace) < 0)
                return false;
            if (trace != null) trace("known-face orientation vertices begin");
            Vertex[] dbgvertices = Vertices;
            if (trace != null) trace("known-face orientation vertices completed");

            for (int i = 0; i < faces.Length; i++)
            {
                Face face = faces[i];
                if (trace != null) trace("known-face orientation topology begin index=" + i.ToString() + " surface=" + (face?.Surface?.GetType().Name ?? "null"));
                if (face != null)
                {
                    face.MakeTopologicalOrientation();
                    face.NormalizeAnalyticPlanarLoopWinding(false);
                }
                if (trace != null) trace("known-face orientation topology completed index=" + i.ToString());
            }
            if (trace != null) trace("known-face orientation edges begin");
            Edge[] edges = Edges;
            // Counts the edges whose EnsureOrientation returned true. The trace reports the rest
            // as retained.
            int computedOrientations = 0;
            for (int i = 0; i < edges.Length; i++)
            {
                Edge edge = edges[i];
                long started = Stopwatch.GetTimestamp();
                bool computes = edge.EnsureOrientation();
                if (computes)
                    computedOrientations++;
                long ended = Stopwatch.GetTimestamp();
                // Converts timestamp ticks to milliseconds. Example: 25,000 ticks at a frequency
                // of 10,000,000 gives 2.5 ms. Only edges that took at least 1 ms are traced.
                double ms = (ended - started) * 1000.0 / Stopwatch.Frequency;
                if (ms >= 1.0 && trace != null)
                    trace("known-face orientation edge timing index=" + i.ToString() + " curve=" + (edge?.Curve3D?.GetType().Name ?? "null") + " primarySurface=" + (edge?.PrimaryFace?.Surface?.GetType().Name ?? "null") + " secondarySurface=" + (edge?.SecondaryFace?.Surface?.GetType().Name ?? "null") + " computed=" + computes.ToString() + " ms=" + ms.ToString("F3"));
            }
            if (trace != null) trace("known-face orientation edges completed computed=" + computedOrientations.ToString() + " retained=" + (edges.Length - computedOrientations).ToString());

            Wintellect.PowerCollections.Set<Face> ready = new Wintellect.PowerCollections.Set<Face>();
            ready.Add(knownOutwardFace);
            // Each entry pairs a shared edge with the face on its far side. A face may be queued
            // several times through different edges. The ready check at dequeue handles it once,
            // with the first edge that reaches it.
            Queue<KeyValuePair<Edge, Face>> queue = new Queue<KeyValuePair<Edge, Face>>();
            foreach (Edge edge in knownOutwardFace.AllEdges)
            {
                if (!edge.IsPeriodicEdge && !edge.IsSingular())
                    queue.Enqueue(new KeyValuePair<Edge, Face>(edge, edge.OtherFace(knownOutwardFace)));
            }
            if (trace != null) trace("known-face orientation propagation begin");
            while (queue.Count > 0)
            {
                KeyValuePair<Edge, Face> item = queue.Dequeue();
                Face face = item.Value;
                if (face == null || ready.Contains(face))
                    continue;
                if (trace != null) trace("known-face orientation propagation face=" + (face.Surface?.GetType().Name ?? "null") + " edge=" + (item.Key?.Curve3D?.GetType().Name ?? "null"));
                // The face is marked ready before any inversion, so a later entry for it cannot
                // invert it a second time.
                ready.Add(face);
                // The edge joins this face to a face that is already oriented. When the connection
                // is not oriented, the faces disagree, so this face is inverted. Its edges are
                // then re-oriented so that the connection checks on its other edges see the new
                // state.
                bool connected = item.Key.IsOrientedConnection;
                if (trace != null) trace("known-face orientation propagation connection=" + connected.ToString());
                if (!connected)
                {
                    if (trace != null) trace("known-face orientation propagation reverse begin surface=" + (face.Surface?.GetType().Name ?? "null"));
                    face.MakeInverseOrientationFromValidatedTopology();
                    if (trace != null) trace("known-face orientation propagation reverse completed surface=" + (face.Surface?.GetType().Name ?? "null"));
                    foreach (Edge edge in face.AllEdges)
                        edge.EnsureOrientation();
                }
                foreach (Edge edge in face.AllEdges)
                {
                    // Edges without a 3D curve do not carry the walk to another face.
                    if (edge.Curve3D == null)
                        continue;
                    Face next = edge.OtherFace(face);
                    if (next != null && !ready.Contains(next))
                        queue.Enqueue(new KeyValuePair<Edge, Face>(edge, next));
                }
            }
            if (trace != null) trace("known-face orientation propagation completed count=" + ready.Count.ToString());
            int oriented = 0;
            foreach (Face face in faces)
            {
                if (face == null)
                    continue;
                oriented++;
                face.OrientedOutward = true;
            }
            // ready includes the known face. oriented counts non-null entries of faces. If they
            // differ, part of the shell was not reachable from the known face.
            return ready.Count == oriented;
        }
        /// <summary>
        /// Returns true if the provided point is inside this shell.
        /// </summary>
        /// <param name="toTest">the point to test</param>
        /// <returns>true if inside</returns>
        public bool IsInside(GeoPoint toTest)
        {
            return Contains(toTest);
        }
        /// <summary>
        /// Returns true if the provided point is inside this shell. A ray is cast from the point towards
        /// an inner point of a face and the orientation of the nearest hit faces decides.
        /// </summary>
        /// <param name="toTest">the point to test</param>
        /// <returns>true if inside</returns>
        public bool Contains(GeoPoint toTest)
        {
            // For each face, a ray is aimed from the point at the 3D point of the center of the
            // face's parameter extent. A face is skipped when that center lies outside its area,
            // or when it coincides with the tested point, because then no direction exists.
            foreach (Face face in faces)
            {
                SimpleShape area = face.Area;
                GeoPoint2D center2d = area.GetExtent().GetCenter();
                if (!area.Contains(center2d, false))
                    continue;
                GeoPoint target = face.Surface.PointAt(center2d);
                GeoVector dir = target - toTest;
                if (dir.Length <= Precision.eps)
                    continue;
                dir.Norm();
                // Collects every hit at the smallest positive distance, within Precision.eps. A
                // strictly closer hit clears the list.
                double closest = double.MaxValue;
                List<Tuple<Face, GeoPoint>> hits = new List<Tuple<Face, GeoPoint>>();
                foreach (Face other in faces)
                {
                    foreach (GeoPoint ip in other.GetLineIntersection(toTest, dir))
                    {
                        // dir has been normalized, so this dot product is the distance along the
                        // ray.
                        double par = (ip - toTest) * dir;
                        // Hits at or behind the point, and non-finite values, are ignored, so a
                        // face that passes through the point itself does not count as the nearest
                        // hit.
                        if (par <= Precision.eps || !double.IsFinite(par))
                            continue;
                        if (par < closest - Precision.eps)
                        {
                            closest = par;
                            hits.Clear();
                        }
                        if (Math.Abs(par - closest) <= Precision.eps)
                            hits.Add(Tuple.Create(other, ip));
                    }
                }
                bool? inside = null;
                bool ambiguous = false;
                foreach (Tuple<Face, GeoPoint> hit in hits)
                {
                    Face hitFace = hit.Item1;
                    GeoVector normal = hitFace.Surface.GetNormal(hitFace.PositionOf(hit.Item2));
                    // Relies on the face normals pointing outward. Positive cos means the ray
                    // leaves the shell at its nearest hit, so the point is inside. Example: for a
                    // unit cube, the center point's ray toward the top face has direction +z and
                    // normal +z, so cos is 1 and the point is inside. A point at z = 2 aims -z at
                    // the same top face, so cos is -1 and the point is outside.
                    double cos = normal * dir / normal.Length;
                    // A near-tangent hit, or several equally near hits that disagree, as at an
                    // edge, makes this ray unusable. The next face's ray is tried instead.
                    if (!double.IsFinite(cos) || Math.Abs(cos) <= 1e-8 || (inside.HasValue && inside.Value != cos > 0.0))
                    {   // tangential or contradicting hits: try another ray
                        ambiguous = true;
                        break;
                    }
                    inside = cos > 0.0;
                }
                if (!ambiguous && inside.HasValue)
                    return inside.Value;
            }
            // Reached when every ray was skipped, ambiguous or hit nothing, including the case of
            // an empty faces array.
            return false;
        }
        /// <summary>
        /// Passes the same precision to each face's triangulation precalculation.
        /// </summary>
        internal void PreCalcTriangulation(double precision)
        {
            for (int i = 0; i < faces.Length; ++i)
            {
                faces[i].PreCalcTriangulation(precision);
            }
        }

        /// <summary>
        /// The environment variable is read again on every call. Any exception from reading it or
        /// from writing is swallowed, so tracing does not disturb the caller.
        /// </summary>
        private static void TraceThick(string message)
        {
            try
            {
                if (IsTraceThickEnabled())
                    Console.Error.WriteLine("[Shell.MakeThick] " + message);
            }
            catch
            {
            }
        }
        private static bool IsTraceThickEnabled()
        {
            try
            {
                string env = Environment.GetEnvironmentVariable("IXVITO_TRACE_SHELL_THICK");
                return env == "1" || string.Equals(env, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Uses its own environment variable, independent of TraceThick, and writes with a
        /// different prefix.
        /// </summary>
        private static void TraceThickStage(string message)
        {
            try
            {
                string env = Environment.GetEnvironmentVariable("IXVITO_TRACE_THICK_STAGE");
                if (env == "1" || string.Equals(env, "true", StringComparison.OrdinalIgnoreCase))
                    Console.Error.WriteLine("[Shell.MakeThickStage] " + message);
            }
            catch
            {
            }
        }
        /// <summary>
        /// Gates the open-edge and rim-map traces. Those write through TraceThick, so output
        /// appears only when this variable and TraceThick's variable are both set.
        /// </summary>
        private static bool TraceThickOpenEdgesEnabled()
        {
            try
            {
                string env = Environment.GetEnvironmentVariable("IXVITO_TRACE_SHELL_OPEN");
                return env == "1" || string.Equals(env, "true", StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Dumps at most 80 open edges of the shell, each as a CSV line and as a readable line. Any
        /// exception is caught and reported as one trace line.
        /// </summary>
        private static void TraceOpenEdgesForThick(Shell shell)
        {
            if (!TraceThickOpenEdgesEnabled() || shell == null)
                return;
            try
            {
                Edge[] open = shell.OpenEdges;
                // Maps each face to its first index in Faces. A repeated face keeps its lowest
                // index.
                Dictionary<Face, int> faceIndex = new Dictionary<Face, int>();
                if (shell.Faces != null)
                {
                    for (int i = 0; i < shell.Faces.Length; ++i)
                    {
                        if (shell.Faces[i] != null && !faceIndex.ContainsKey(shell.Faces[i]))
                            faceIndex[shell.Faces[i]] = i;
                    }
                }
                int n = Math.Min(open.Length, 80);
                for (int i = 0; i < n; ++i)
                {
                    Edge edge = open[i];
                    if (edge?.Curve3D == null)
                    {
                        TraceThick("open[" + i.ToString() + "] null");
                        continue;
                    }
                    GeoPoint sp = edge.Curve3D.StartPoint;
                    GeoPoint ep = edge.Curve3D.EndPoint;
                    // The midpoint is the curve point at parameter 0.5.
                    GeoPoint mid = edge.Curve3D.PointAt(0.5);
                    string pidx;
                    int idx;
                    pidx = (edge.PrimaryFace != null && faceIndex.TryGetValue(edge.PrimaryFace, out idx)) ? idx.ToString() : "?";
                    // CSV fields: edge index, primary face index or "?", surface type, curve type,
                    // then start, mid and end coordinates. Coordinates use the "R" round-trip
                    // format so they can be read back without loss.
                    TraceThick("openCsv," + i.ToString() + "," + pidx + "," + (edge.PrimaryFace?.Surface?.GetType().Name ?? "null") + "," +
                        edge.Curve3D.GetType().Name + "," +
                        sp.x.ToString("R") + "," + sp.y.ToString("R") + "," + sp.z.ToString("R") + "," +
                        mid.x.ToString("R") + "," + mid.y.ToString("R") + "," + mid.z.ToString("R") + "," +
                        ep.x.ToString("R") + "," + ep.y.ToString("R") + "," + ep.z.ToString("R"));
                    TraceThick("open[" + i.ToString() + "] " + edge.Curve3D.GetType().Name +
                        " sp=" + sp.ToString() + " mp=" + mid.ToString() + " ep=" + ep.ToString() +
                        " face=" + (edge.PrimaryFace?.Surface?.GetType().Name ?? "null") +
                        " faceIndex=" + ((edge.PrimaryFace != null && faceIndex.TryGetValue(edge.PrimaryFace, out idx)) ? idx.ToString() : "?") +
                        TraceMatchingClosedEdge(shell, edge, faceIndex));
                }
            }
            catch (Exception exc)
            {
                TraceThick("open trace failed=" + exc.GetType().Name + ": " + exc.Message);
            }
        }
        /// <summary>
        /// For each source open edge, logs the source and the outer and inner edges it maps to. A
        /// missing dictionary or a missing key logs that role as null.
        /// </summary>
        private static void TraceMappedThickRimEdges(string context, Edge[] sourceOpenEdges, Dictionary<Edge, Edge> outerEdges, Dictionary<Edge, Edge> innerEdges)
        {
            if (!TraceThickOpenEdgesEnabled() || sourceOpenEdges == null)
                return;
            for (int i = 0; i < sourceOpenEdges.Length; ++i)
            {
                Edge source = sourceOpenEdges[i];
                TraceMappedThickRimEdgeCsv(i, "source", source);
                TraceMappedThickRimEdge(context + "[" + i.ToString() + "].source", source);
                Edge outer = null;
                Edge inner = null;
                outerEdges?.TryGetValue(source, out outer);
                innerEdges?.TryGetValue(source, out inner);
                TraceMappedThickRimEdgeCsv(i, "outer", outer);
                TraceMappedThickRimEdge(context + "[" + i.ToString() + "].outer", outer);
                TraceMappedThickRimEdgeCsv(i, "inner", inner);
                TraceMappedThickRimEdge(context + "[" + i.ToString() + "].inner", inner);
            }
        }

        /// <summary>
        /// The rimMap line holds the index, the role, the curve type, its length, both surface
        /// types, and 1 or 0 for whether each face's AllEdges still holds this exact edge object.
        /// Three rimPt lines follow, for the start (s), mid (m) and end (e) points.
        /// </summary>
        private static void TraceMappedThickRimEdgeCsv(int index, string role, Edge edge)
        {
            if (!TraceThickOpenEdgesEnabled())
                return;
            try
            {
                if (edge?.Curve3D == null)
                {
                    TraceThick("rimMap," + index.ToString() + "," + role + ",null");
                    return;
                }
                TraceThick("rimMap," + index.ToString() + "," + role + "," +
                    edge.Curve3D.GetType().Name + "," +
                    edge.Curve3D.Length.ToString("R") + "," +
                    (edge.PrimaryFace?.Surface?.GetType().Name ?? "null") + "," +
                    (edge.SecondaryFace?.Surface?.GetType().Name ?? "null") + "," +
                    (FaceBoundaryContainsEdge(edge.PrimaryFace, edge) ? "1" : "0") + "," +
                    (FaceBoundaryContainsEdge(edge.SecondaryFace, edge) ? "1" : "0"));
                TraceMappedThickRimPointCsv(index, role, "s", edge.Curve3D.StartPoint);
                TraceMappedThickRimPointCsv(index, role, "m", edge.Curve3D.PointAt(0.5));
                TraceMappedThickRimPointCsv(index, role, "e", edge.Curve3D.EndPoint);
            }
            catch (Exception exc)
            {
                TraceThick("rimMap," + index.ToString() + "," + role + ",exception," + exc.GetType().Name);
            }
        }

        private static void TraceMappedThickRimPointCsv(int index, string role, string pointRole, GeoPoint point)
        {
            TraceThick("rimPt," + index.ToString() + "," + role + "," + pointRole + "," +
                point.x.ToString("R") + "," + point.y.ToString("R") + "," + point.z.ToString("R"));
        }

        private static void TraceMappedThickRimEdge(string label, Edge edge)
        {
            if (!TraceThickOpenEdgesEnabled())
                return;
            try
            {
                if (edge?.Curve3D == null)
                {
                    TraceThick(label + " null");
                    return;
                }
                GeoPoint sp = edge.Curve3D.StartPoint;
                GeoPoint mid = edge.Curve3D.PointAt(0.5);
                GeoPoint ep = edge.Curve3D.EndPoint;
                TraceThick(label +
                    " curve=" + edge.Curve3D.GetType().Name +
                    " len=" + edge.Curve3D.Length.ToString("R") +
                    " primary=" + (edge.PrimaryFace?.Surface?.GetType().Name ?? "null") +
                    " secondary=" + (edge.SecondaryFace?.Surface?.GetType().Name ?? "null") +
                    " primaryHas=" + FaceBoundaryContainsEdge(edge.PrimaryFace, edge).ToString() +
                    " secondaryHas=" + FaceBoundaryContainsEdge(edge.SecondaryFace, edge).ToString() +
                    " start=" + sp.x.ToString("R") + "," + sp.y.ToString("R") + "," + sp.z.ToString("R") +
                    " mid=" + mid.x.ToString("R") + "," + mid.y.ToString("R") + "," + mid.z.ToString("R") +
                    " end=" + ep.x.ToString("R") + "," + ep.y.ToString("R") + "," + ep.z.ToString("R"));
            }
            catch (Exception exc)
            {
                TraceThick(label + " exception=" + exc.GetType().Name + ": " + exc.Message);
            }
        }

        /// <summary>
        /// Compares by reference, so an equal but distinct Edge object counts as absent. A null
        /// face, a null edge, a null AllEdges or an exception all give false.
        /// </summary>
        private static bool FaceBoundaryContainsEdge(Face face, Edge edge)
        {
            if (face == null || edge == null)
                return false;
            try
            {
                Edge[] allEdges = face.AllEdges;
                if (allEdges == null)
                    return false;
                for (int j = 0; j < allEdges.Length; ++j)
                {
                    if ((object)allEdges[j] == (object)edge)
                        return true;
                }
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// An edge is still part of the current boundary when either of its faces still lists it.
        /// </summary>
        private static bool MappedThickRimEdgeIsCurrentBoundary(Edge edge)
        {
            if (edge == null)
                return false;
            return FaceBoundaryContainsEdge(edge.PrimaryFace, edge) || FaceBoundaryContainsEdge(edge.SecondaryFace, edge);
        }

        /// <summary>
        /// Returns mappedEdge unchanged when an input is missing, when the expected curve cannot be
        /// built, when the shell has no open edges, when no candidate can be scored, or when the
        /// best score exceeds the acceptance threshold. Otherwise it returns the best-scoring open
        /// edge. The mappedScore comparison only decides whether a remap message is traced.
        /// </summary>
        private static Edge ResolveCurrentMappedThickRimEdge(Edge sourceEdge, Edge mappedEdge, Shell offsetShell, double offsetDistance, double precision, string context)
        {
            TraceThick(context + " rim resolve enter sourceNull=" + (sourceEdge == null).ToString() +
                " shellNull=" + (offsetShell == null).ToString());
            if (sourceEdge == null || offsetShell == null)
                return mappedEdge;

            ICurve expectedCurve;
            if (!TryBuildExpectedOffsetRimCurve(sourceEdge, offsetDistance, out expectedCurve))
            {
                TraceThick(context + " rim resolve skipped: expected offset curve failed source=" +
                    (sourceEdge.Curve3D?.GetType().Name ?? "null") +
                    " primary=" + (sourceEdge.PrimaryFace?.Surface?.GetType().Name ?? "null") +
                    " secondary=" + (sourceEdge.SecondaryFace?.Surface?.GetType().Name ?? "null"));
                return mappedEdge;
            }
            TraceThick(context + " rim resolve expected built curve=" + (expectedCurve?.GetType().Name ?? "null"));

            Edge[] openEdges = null;
            try
            {
                openEdges = offsetShell.OpenEdges;
            }
            catch
            {
                openEdges = null;
            }
            if (openEdges == null || openEdges.Length == 0)
            {
                TraceThick(context + " rim resolve skipped: no open edges");
                return mappedEdge;
            }
            TraceThick(context + " rim resolve openEdges=" + openEdges.Length.ToString());

            Edge bestEdge;
            double bestScore;
            TryFindBestRimOpenEdge(expectedCurve, openEdges, context, out bestEdge, out bestScore);
            if (bestEdge == null)
            {
                TraceThick(context + " rim resolve skipped: no candidate edge with curve");
                return mappedEdge;
            }
            double accept = GetRimResolveAccept(expectedCurve, precision);
            // When the best match fails the threshold, the curve built from the negated offset is
            // tried. It replaces the first result only if it passes its own threshold and scores
            // strictly lower. A zero offset is not retried, since negating it gives the same
            // curve.
            if (bestScore > accept && Math.Abs(offsetDistance) > Precision.eps)
            {
                ICurve alternateExpected;
                if (TryBuildExpectedOffsetRimCurve(sourceEdge, -offsetDistance, out alternateExpected))
                {
                    Edge alternateEdge;
                    double alternateScore;
                    if (TryFindBestRimOpenEdge(alternateExpected, openEdges, context + " alternate", out alternateEdge, out alternateScore))
                    {
                        double alternateAccept = GetRimResolveAccept(alternateExpected, precision);
                        TraceThick(context + " rim resolve alternate score=" + alternateScore.ToString("R") +
                            " accept=" + alternateAccept.ToString("R") +
                            " best=" + (alternateEdge?.Curve3D?.GetType().Name ?? "null") +
                            " bestEdge=" + FormatCurveEndpointsForTrace(alternateEdge?.Curve3D) +
                            " expected=" + alternateExpected.StartPoint.x.ToString("R") + "," + alternateExpected.StartPoint.y.ToString("R") + "," + alternateExpected.StartPoint.z.ToString("R") +
                            "->" + alternateExpected.EndPoint.x.ToString("R") + "," + alternateExpected.EndPoint.y.ToString("R") + "," + alternateExpected.EndPoint.z.ToString("R"));
                        if (alternateScore <= alternateAccept && alternateScore < bestScore)
                        {
                            TraceThick(context + " rim resolve using alternate offset sign bestScore=" + alternateScore.ToString("R") +
                                " originalScore=" + bestScore.ToString("R") + " accept=" + alternateAccept.ToString("R"));
                            expectedCurve = alternateExpected;
                            bestEdge = alternateEdge;
                            bestScore = alternateScore;
                            accept = alternateAccept;
                        }
                    }
                }
            }
            if (bestScore > accept)
            {
                TraceThick(context + " rim resolve rejected bestScore=" + bestScore.ToString("R") +
                    " accept=" + accept.ToString("R") +
                    " best=" + (bestEdge.Curve3D?.GetType().Name ?? "null") +
                    " bestEdge=" + FormatCurveEndpointsForTrace(bestEdge.Curve3D) +
                    " expected=" + expectedCurve.StartPoint.x.ToString("R") + "," + expectedCurve.StartPoint.y.ToString("R") + "," + expectedCurve.StartPoint.z.ToString("R") +
                    "->" + expectedCurve.EndPoint.x.ToString("R") + "," + expectedCurve.EndPoint.y.ToString("R") + "," + expectedCurve.EndPoint.z.ToString("R"));
                return mappedEdge;
            }
            double mappedScore = double.MaxValue;
            if (mappedEdge?.Curve3D != null)
            {
                try
                {
                    mappedScore = SymmetricSampleDistance(expectedCurve, mappedEdge.Curve3D);
                    // The mapped edge's score is its symmetric sample distance plus half of the
                    // better endpoint pairing sum. This scale differs from the candidate score,
                    // which weights the samples by 1e-3.
                    mappedScore += 0.5 * Math.Min((expectedCurve.StartPoint | mappedEdge.Curve3D.StartPoint) + (expectedCurve.EndPoint | mappedEdge.Curve3D.EndPoint),
                        (expectedCurve.StartPoint | mappedEdge.Curve3D.EndPoint) + (expectedCurve.EndPoint | mappedEdge.Curve3D.StartPoint));
                }
                catch
                {
                    mappedScore = double.MaxValue;
                }
            }
            TraceThick(context + " rim resolve bestScore=" + bestScore.ToString("R") +
                " mappedScore=" + mappedScore.ToString("R") +
                " accept=" + accept.ToString("R") +
                " expected=" + expectedCurve.StartPoint.x.ToString("R") + "," + expectedCurve.StartPoint.y.ToString("R") + "," + expectedCurve.StartPoint.z.ToString("R") +
                "->" + expectedCurve.EndPoint.x.ToString("R") + "," + expectedCurve.EndPoint.y.ToString("R") + "," + expectedCurve.EndPoint.z.ToString("R"));
            if (!ReferenceEquals(bestEdge, mappedEdge) && bestScore + Precision.eps < mappedScore)
            {
                TraceThick(context + " remapped current boundary score=" + bestScore.ToString("R") +
                    " mappedScore=" + mappedScore.ToString("R") +
                    " edge=" + (bestEdge.Curve3D?.GetType().Name ?? "null"));
            }
            return bestEdge;
        }

        private static bool TryFindBestRimOpenEdge(ICurve expectedCurve, Edge[] openEdges, string context, out Edge bestEdge, out double bestScore)
        {
            bestEdge = null;
            bestScore = double.MaxValue;
            if (expectedCurve == null || openEdges == null)
                return false;
            for (int j = 0; j < openEdges.Length; ++j)
            {
                Edge candidateEdge = openEdges[j];
                if (candidateEdge?.Curve3D == null)
                    continue;
                try
                {
                    // Takes the smaller of the same-direction and reversed endpoint pairings, so
                    // curve direction does not matter. Example: for expected A→B, a candidate B→A
                    // lying on the same points scores 2|AB| paired directly and 0 reversed, so its
                    // score is 0.
                    double candidateScore = Math.Min(
                        (expectedCurve.StartPoint | candidateEdge.Curve3D.StartPoint) + (expectedCurve.EndPoint | candidateEdge.Curve3D.EndPoint),
                        (expectedCurve.StartPoint | candidateEdge.Curve3D.EndPoint) + (expectedCurve.EndPoint | candidateEdge.Curve3D.StartPoint));
                    // interior samples only break near ties of the endpoint score
                    double interiorScore = SymmetricSampleDistance(expectedCurve, candidateEdge.Curve3D);
                    // Example: endpoint scores 0.001 and 0.0012 with interior distances 5 and 0
                    // give 0.006 and 0.0012, so the second candidate wins despite its worse
                    // endpoints.
                    candidateScore += interiorScore * 1.0E-3;
                    if (candidateScore < bestScore)
                    {
                        bestScore = candidateScore;
                        bestEdge = candidateEdge;
                    }
                }
                catch (Exception candidateExc)
                {
                    // A candidate whose evaluation throws is logged and skipped, and the remaining
                    // candidates are still scored.
                    TraceThick(context + " rim resolve candidate[" + j.ToString() + "] skipped " +
                        candidateExc.GetType().Name + ": " + candidateExc.Message);
                }
            }
            // A NaN score never compares below bestScore, so such a candidate is never chosen. The
            // result is true only if some candidate scored.
            return bestEdge != null;
        }

        /// <summary>
        /// Renders the endpoints as round-trip coordinates. Returns "unavailable" if reading the
        /// curve throws.
        /// </summary>
        private static string FormatCurveEndpointsForTrace(ICurve curve)
        {
            if (curve == null)
                return "null";
            try
            {
                GeoPoint sp = curve.StartPoint;
                GeoPoint ep = curve.EndPoint;
                return sp.x.ToString("R") + "," + sp.y.ToString("R") + "," + sp.z.ToString("R") +
                    "->" + ep.x.ToString("R") + "," + ep.y.ToString("R") + "," + ep.z.ToString("R");
            }
            catch
            {
                return "unavailable";
            }
        }
        private static double GetRimResolveAccept(ICurve expectedCurve, double precision)
        {
            double curveLen = 1.0;
            try
            {
                curveLen = Math.Max(expectedCurve.Length, 1.0);
            }
            catch
            {
            }
            // The threshold is the largest of twice the precision, a thousandth of the curve
            // length (with the length raised to at least 1), and 1000·Precision.eps. Example:
            // precision 0.01 and length 50 give max(0.02, 0.05) = 0.05. Length 0.3 is raised to 1,
            // giving 0.001, so 0.02 wins, unless 1000·Precision.eps is larger. If reading Length
            // throws, the length stays 1.
            return Math.Max(Math.Max(precision * 2.0, curveLen * 1.0E-3), Precision.eps * 1000.0);
        }
    }
}
