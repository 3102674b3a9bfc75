/*
 * Keeps the working state of a B-rep boolean operation and supplies three groups of helpers for
 * it: markers on curves, diagnostic tracing and fillet clipping. The markers are flags and strings
 * stored in a curve's UserData under fixed keys. They take effect only on curves that are also
 * IGeoObject, and a curve of any other type passes through every marker method unchanged. Each
 * trace method reads its environment variable on every call and writes to standard error. The
 * fillet helpers clone two faces, clip each one with a nested BRepOperation, and then make the two
 * results share the section edges whose geometry matches.
 */
using System;
using System.Collections.Generic;
using RalveLin.GeoObject;
using Wintellect.PowerCollections;
using static System.Math;
using System.Linq;


using MathNet.Numerics.LinearAlgebra;

using System.Text.Json;


namespace RalveLin
{
    public partial class BRepOperation : OctTree<BRepItem>
    {
        private string ixvitoRejectedIntersectionRepair;
        /// <summary>
        /// UserData keys for the rail markers. The marker methods below read and write only these
        /// entries, and the presence of a key is what the checks test.
        /// </summary>
        private const string IxviToConstructionOnlyRailKey = "IxviTo.RoundEdges.ConstructionOnlyRail";
        private const string IxviToCalculationRailKey = "IxviTo.RoundEdges.CalculationRail";
        private const string IxviToCalculationRailFamilyKey = "IxviTo.RoundEdges.CalculationRailFamily";
        private const string IxviToRailOriginKey = "IxviTo.RoundEdges.RailOrigin";
        private const string IxviToPhysicalCurvedJunctionRailKey = "IxviTo.RoundEdges.CurvedJunctionSupportRail";
        private const string IxviToExistingFilletOverrunTransitionFaceKey = "IxviTo.RoundEdges.ExistingFilletOverrunTransitionFace";
        /// <summary>
        /// The two operands. IxviToConfigureSmallSweptPairOctTree and the planar-vertex trace read
        /// their faces and edges.
        /// </summary>
        private Shell shell1;
        private Shell shell2;
        private Shell ixvitoReferenceShell1;
        private Shell ixvitoReferenceShell2;
        private bool ixvitoExpectedUnionVolumeEvaluated;
        private bool ixvitoExpectedUnionVolumeAvailable;
        private double ixvitoExpectedUnionVolume;
        private bool ixvitoResultUsedUnionRepair;
        private Shell ixvitoExactDifferenceCylinderSeamRepairShell;
        private bool ixvitoUsedDirectClosedSweptDifferenceResult;
        /// <summary>
        /// ThreadStatic gives each thread its own counter. Each one starts at zero on every thread
        /// because no initializer runs per thread.
        /// </summary>
        [ThreadStatic]
        private static int ixvitoExpectedUnionVolumeDepth;
        [ThreadStatic]
        private static int ixvitoUnionViaDifferenceFallbackDepth;
        private Shell ixvitoUnionReferenceShell1;
        private Shell ixvitoUnionReferenceShell2;
        private List<Face> multipleFaces;
        private PlaneSurface splittingOnplane;
        private bool allowOpenEdges;
        private OperandContract operandContract;
        private bool dontCombineConnectedFaces;
        private bool shellsAreUnchanged;
        private bool ixvitoUseFlatOctTreeForSmallSweptPair;
        private List<Face> unusedFaces;
        private Dictionary<DoubleFaceKey, ModOp2D> overlappingFaces;
        private Dictionary<DoubleFaceKey, Set<Edge>> overlappingEdges;
        private Dictionary<DoubleFaceKey, ModOp2D> oppositeFaces;
        private Dictionary<Face, Set<Face>> faceToOverlappingFaces;
        private Set<Face> cancelledfaces;
        private Dictionary<Face, Set<Edge>> faceToIntersectionEdges;
        private Dictionary<Face, Set<Face>> faceToCommonFaces;
        private Dictionary<Edge, List<Vertex>> edgesToSplit;
        private Dictionary<Edge, Dictionary<Vertex, double>> edgeSplitParameters;
        private Set<Edge> edgesNotToUse;
        private HashSet<IntersectionVertex> intersectionVertices;
        private Dictionary<DoubleFaceKey, List<IntersectionVertex>> facesToIntersectionVertices;
        private Dictionary<Edge, Tuple<Face, Face>> knownIntersections;
        private Dictionary<Edge, Edge> intsEdgeToEdgeShell1;
        private Dictionary<Edge, Edge> intsEdgeToEdgeShell2;
        private Dictionary<Edge, Edge> intsEdgeToIntsEdge;
        private const string IxviToBRepPartKey = "BRepIntersection.IsPartOf";
        private const string IxviToBRepSourceFaceKey = "BRepIntersection.SourceFace";
        private const string IxviToBRepSourceSurfaceKey = "BRepIntersection.SourceSurface";
        private const string IxviToBRepSourceAreaKey = "BRepIntersection.SourceArea";
        private const string IxviToBRepUnionBoundaryComplementKey = "BRepIntersection.UnionBoundaryComplement";
        private const string IxviToBRepPlanarSameDomainUnionKey = "BRepIntersection.PlanarSameDomainUnion";
        private const string IxviToBRepDifferenceToolBoundaryKey = "BRepIntersection.DifferenceToolBoundary";
        private HashSet<Face> ixvitoCompleteContactFaces;
        private Operation operation;

        /// <summary>
        /// Stores true, but IxviToIsConstructionOnlyRail tests only whether the key is present.
        /// </summary>
        private static void IxviToMarkConstructionOnlyRail(ICurve curve)
        {
            IGeoObject candidate = curve as IGeoObject;
            if (candidate != null) candidate.UserData[IxviToConstructionOnlyRailKey] = true;
        }

        // True when this curve carries the construction-only rail marker.
        private static bool IxviToIsConstructionOnlyRail(ICurve curve)
        {
            IGeoObject candidate = curve as IGeoObject;
            return candidate != null && candidate.UserData.ContainsData(IxviToConstructionOnlyRailKey);
        }

        /// <summary>
        /// Removes only the construction-only key. The calculation and origin entries stay.
        /// </summary>
        private static void IxviToUnmarkConstructionOnlyRail(ICurve curve)
        {
            IGeoObject candidate = curve as IGeoObject;
            if (candidate != null) candidate.UserData.RemoveUserData(IxviToConstructionOnlyRailKey);
        }

        /// <summary>
        /// Tests for the key's presence, not its stored value.
        /// </summary>
        private static bool IxviToIsPhysicalCurvedJunctionRail(ICurve curve)
        {
            IGeoObject candidate = curve as IGeoObject;
            return candidate != null && candidate.UserData.ContainsData(IxviToPhysicalCurvedJunctionRailKey);
        }

        /// <summary>
        /// Clears the construction-only and calculation markers before setting the junction flag,
        /// so the curve keeps none of those two roles. An empty origin leaves any earlier origin in
        /// place, because IxviToSetRailOrigin ignores it.
        /// </summary>
        private static void IxviToMarkPhysicalCurvedJunctionRail(ICurve curve, string origin)
        {
            if (curve == null) return;
            IxviToUnmarkConstructionOnlyRail(curve);
            IxviToUnmarkCalculationRail(curve);
            IxviToSetRailOrigin(curve, origin);
            IGeoObject candidate = curve as IGeoObject;
            if (candidate != null) candidate.UserData[IxviToPhysicalCurvedJunctionRailKey] = true;
        }

        /// <summary>
        /// Sets the flag and, only if none exists yet, a new family id. The id is a GUID in "N"
        /// form, which is 32 hex digits without hyphens.
        /// </summary>
        private static void IxviToMarkCalculationRail(ICurve curve)
        {
            IGeoObject candidate = curve as IGeoObject;
            if (candidate != null)
            {
                candidate.UserData[IxviToCalculationRailKey] = true;
                // The family id is assigned only once. Marking the curve again keeps its family,
                // so copies made through IxviToCopyRailLifecycle stay grouped.
                if (!candidate.UserData.ContainsData(IxviToCalculationRailFamilyKey))
                    candidate.UserData[IxviToCalculationRailFamilyKey] = System.Guid.NewGuid().ToString("N");
            }
        }

        /// <summary>
        /// Returns null when the key is missing, when the curve is not an IGeoObject, or when the
        /// stored value is null.
        /// </summary>
        private static string IxviToGetCalculationRailFamily(ICurve curve)
        {
            IGeoObject candidate = curve as IGeoObject;
            return candidate == null || !candidate.UserData.ContainsData(IxviToCalculationRailFamilyKey) ? null : candidate.UserData.GetData(IxviToCalculationRailFamilyKey)?.ToString();
        }

        /// <summary>
        /// A null or empty family is a no-op, so the target keeps whatever family it already has.
        /// </summary>
        private static void IxviToSetCalculationRailFamily(ICurve curve, string family)
        {
            IGeoObject candidate = curve as IGeoObject;
            if (candidate != null && !string.IsNullOrEmpty(family)) candidate.UserData[IxviToCalculationRailFamilyKey] = family;
        }

        /// <summary>
        /// Either key counts. A curve that has only a family entry, for example one set through
        /// IxviToSetCalculationRailFamily, is treated as a calculation rail.
        /// </summary>
        private static bool IxviToIsCalculationRail(ICurve curve)
        {
            IGeoObject candidate = curve as IGeoObject;
            return candidate != null && (candidate.UserData.ContainsData(IxviToCalculationRailKey) || candidate.UserData.ContainsData(IxviToCalculationRailFamilyKey));
        }

        /// <summary>
        /// Removes both keys, because IxviToIsCalculationRail accepts either one.
        /// </summary>
        private static void IxviToUnmarkCalculationRail(ICurve curve)
        {
            IGeoObject candidate = curve as IGeoObject;
            if (candidate != null)
            {
                candidate.UserData.RemoveUserData(IxviToCalculationRailKey);
                candidate.UserData.RemoveUserData(IxviToCalculationRailFamilyKey);
            }
        }

        /// <summary>
        /// Copies the construction-only flag, the calculation status with its family, and the
        /// origin from source to target. The physical junction flag is not copied. The order
        /// matters: IxviToMarkCalculationRail may give the target a new id, which the source family
        /// then overwrites. If the source has the flag but no family, the getter returns null, the
        /// set becomes a no-op, and the target keeps its own new id.
        /// </summary>
        private static void IxviToCopyRailLifecycle(ICurve source, ICurve target)
        {
            if (source == null || target == null) return;
            if (IxviToIsConstructionOnlyRail(source)) IxviToMarkConstructionOnlyRail(target);
            if (IxviToIsCalculationRail(source))
            {
                IxviToMarkCalculationRail(target);
                IxviToSetCalculationRailFamily(target, IxviToGetCalculationRailFamily(source));
            }
            string sourceOrigin = IxviToGetRailOrigin(source);
            // "unmarked" is the getter's value for a missing origin, so nothing is written in that
            // case. A source that literally stored "unmarked" is not copied either.
            if (!string.Equals(sourceOrigin, "unmarked")) IxviToSetRailOrigin(target, sourceOrigin);
        }

        private static void IxviToSetRailOrigin(ICurve curve, string origin)
        {
            IGeoObject candidate = curve as IGeoObject;
            if (candidate != null && !string.IsNullOrEmpty(origin)) candidate.UserData[IxviToRailOriginKey] = origin;
        }

        /// <summary>
        /// Falls back to "unmarked" both when the key is absent and when the stored value is null.
        /// </summary>
        private static string IxviToGetRailOrigin(ICurve curve)
        {
            IGeoObject candidate = curve as IGeoObject;
            return candidate != null && candidate.UserData.ContainsData(IxviToRailOriginKey)
                ? candidate.UserData.GetData(IxviToRailOriginKey)?.ToString() ?? "unmarked"
                : "unmarked";
        }


        /// <summary>
        /// Reports true once a repair shell has been stored, whatever that shell contains.
        /// </summary>
        internal bool IxviToUsedExactDifferenceCylinderSeamRepair { get { return ixvitoExactDifferenceCylinderSeamRepairShell != null; } }


        internal bool IxviToUsedDirectClosedSweptDifferenceResult { get { return ixvitoUsedDirectClosedSweptDifferenceResult; } }

        internal bool IxviToUseFlatOctTreeForSmallSweptPair { get { return ixvitoUseFlatOctTreeForSmallSweptPair; } }

        /// <summary>
        /// Requires both shells to be set, since it reads their Faces and Edges. Example: faces
        /// 10+12=22 and edges 30+34=64 with one GeneralSweptCurve face gives true. The same counts
        /// with only a NurbsSurface face also give true, because the NURBS rule allows up to 128
        /// edges.
        /// </summary>
        private void IxviToConfigureSmallSweptPairOctTree()
        {
            int faceCount = shell1.Faces.Length + shell2.Faces.Length;
            int edgeCount = shell1.Edges.Length + shell2.Edges.Length;
            ixvitoUseFlatOctTreeForSmallSweptPair =
                faceCount <= 32
                && edgeCount <= 64
                && (shell1.Faces.Any(face => face != null && face.Surface is GeneralSweptCurve)
                    || shell2.Faces.Any(face => face != null && face.Surface is GeneralSweptCurve));
            // The |= keeps a true result from the swept rule, so either rule alone switches the
            // flag on.
            ixvitoUseFlatOctTreeForSmallSweptPair |=
                faceCount <= 32
                && edgeCount <= 128
                && (shell1.Faces.Any(face => face?.Surface is NurbsSurface)
                    || shell2.Faces.Any(face => face?.Surface is NurbsSurface));
        }

        /// <summary>
        /// Reads the variable on every access, so a change at runtime applies to the next trace.
        /// Only "1" or "true" in any case enables tracing, and an unset variable gives null, which
        /// means false.
        /// </summary>
        private static bool IxviToTraceUnionEnabled
        {
            get
            {
                string value = System.Environment.GetEnvironmentVariable("IXVITO_TRACE_BREP_UNION");
                return value == "1" || string.Equals(value, "true", System.StringComparison.OrdinalIgnoreCase);
            }
        }

        /// <summary>
        /// Any exception from writing is swallowed, so tracing cannot abort the operation that is
        /// being traced.
        /// </summary>
        private static void IxviToTraceUnion(string message)
        {
            if (!IxviToTraceUnionEnabled) return;
            string line = "[BRepUnion] " + message;
            try { System.Console.Error.WriteLine(line); } catch { }
        }

        /// <summary>
        /// Same gating rule as the union trace, under its own variable.
        /// </summary>
        private static bool IxviToTraceBRepOperationEnabled
        {
            get
            {
                string value = System.Environment.GetEnvironmentVariable("IXVITO_TRACE_BREP_OPERATION");
                return value == "1" || string.Equals(value, "true", System.StringComparison.OrdinalIgnoreCase);
            }
        }

        private static void IxviToTraceBRepOperation(string message)
        {
            if (!IxviToTraceBRepOperationEnabled) return;
            string line = "[BRepOperation] " + message;
            try { System.Console.Error.WriteLine(line); } catch { }
        }

        /// <summary>
        /// Same gating rule. The planar-vertex trace also writes through this stage channel.
        /// </summary>
        private static bool IxviToTraceBRepStagesEnabled
        {
            get
            {
                string value = System.Environment.GetEnvironmentVariable("IXVITO_TRACE_BREP_STAGES");
                return value == "1" || string.Equals(value, "true", System.StringComparison.OrdinalIgnoreCase);
            }
        }

        private static void IxviToTraceBRepStage(string message)
        {
            if (!IxviToTraceBRepStagesEnabled) return;
            string line = "[BRepStage] " + message;
            try { System.Console.Error.WriteLine(line); } catch { }
        }

        /// <summary>
        /// Gated only by an exact "1", unlike the other switches. Its output goes through
        /// IxviToTraceBRepStage, so IXVITO_TRACE_BREP_STAGES must also be enabled or nothing
        /// appears. It gathers face/vertex pairs on planar faces from the shells, the intersection
        /// vertices and the endpoints of intersection edges.
        /// </summary>
        private void IxviToTracePlanarIntersectionVertices(string stage)
        {
            if (System.Environment.GetEnvironmentVariable("IXVITO_TRACE_PLANAR_VERTICES") != "1")
                return;
            List<(Face Face, Vertex Vertex)> candidates = new List<(Face, Vertex)>();
            foreach (Shell shell in new Shell[] { shell1, shell2 })
            {
                if (shell == null) continue;
                foreach (Face face in shell.Faces)
                {
                    if (!(face.Surface is PlaneSurface))
                        continue;
                    foreach (Vertex vertex in face.Vertices)
                        candidates.Add((face, vertex));
                }
            }
            if (intersectionVertices != null)
            {
                foreach (IntersectionVertex item in intersectionVertices)
                {
                    if (!(item.face?.Surface is PlaneSurface))
                        continue;
                    // Intersection vertices whose face is null are dropped by the null-conditional
                    // test above.
                    candidates.Add((item.face, item.v));
                }
            }
            if (faceToIntersectionEdges != null)
            {
                foreach (KeyValuePair<Face, Set<Edge>> item in faceToIntersectionEdges)
                {
                    if (!(item.Key.Surface is PlaneSurface))
                        continue;
                    foreach (Edge edge in item.Value)
                    {
                        candidates.Add((item.Key, edge.Vertex1));
                        candidates.Add((item.Key, edge.Vertex2));
                    }
                }
            }
            // Distinct removes pairs that several sources added more than once. A vertex shared by
            // two planar faces is still reported once per face.
            foreach ((Face face, Vertex vertex) in candidates.Distinct())
            {
                if (vertex == null)
                    continue;
                // The cast holds because every pair collected above was filtered to a PlaneSurface
                // face. The absolute plane distance is the gap reported when it exceeds
                // Precision.eps.
                double distance = Math.Abs(((PlaneSurface)face.Surface).Plane.Distance(vertex.Position));
                if (distance > Precision.eps)
                    IxviToTraceBRepStage(
                        "planar vertex " + stage
                        + " gap=" + distance.ToString("R")
                        + " face=" + face.GetHashCode()
                        + " vertex=" + vertex.GetHashCode()
                        + " point=" + vertex.Position.ToString());
            }
        }

        private static bool IxviToTraceFilletEnabled
        {
            get
            {
                string value = System.Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET");
                return value == "1" || string.Equals(value, "true", System.StringComparison.OrdinalIgnoreCase);
            }
        }

        /// <summary>
        /// The file copy is written only when fillet tracing is already enabled, because the method
        /// returns first otherwise. It also needs IXVITO_TRACE_FILLET_FILE set to "1" and appends
        /// to a log file in the temporary directory.
        /// </summary>
        private static void IxviToTraceFillet(string message)
        {
            if (!IxviToTraceFilletEnabled) return;
            string line = "[BRepFillet] " + message;
            try { System.Console.Error.WriteLine(line); } catch { }
            if (string.Equals(System.Environment.GetEnvironmentVariable("IXVITO_TRACE_FILLET_FILE"), "1", System.StringComparison.OrdinalIgnoreCase))
            {
                try
                {
                    string path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "CyneVia_BRepFillet.log");
                    System.IO.File.AppendAllText(path, System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " " + line + System.Environment.NewLine);
                }
                catch { }
            }
        }


        /// <summary>
        /// The curved mixed-wall fillet is on by default. Only "1" or "true" in
        /// IXVITO_DISABLE_CURVED_MIXED_WALL turns it off.
        /// </summary>
        private static bool IxviToUseCurvedMixedWallFillet
        {
            get
            {
                string value = System.Environment.GetEnvironmentVariable("IXVITO_DISABLE_CURVED_MIXED_WALL");
                return value != "1" && !string.Equals(value, "true", System.StringComparison.OrdinalIgnoreCase);
            }
        }

        /// <summary>
        /// Counts edges of the first face whose exact object also appears in the second face. The
        /// break counts each such edge once. Two faces with geometrically equal but separate edge
        /// objects give 0, and one common edge object gives 1.
        /// </summary>
        private static int IxviToCountSharedEdgeReferences(Face first, Face second)
        {
            int count = 0;
            foreach (Edge edgeA in first.Edges)
                foreach (Edge edgeB in second.Edges)
                    if (ReferenceEquals(edgeA, edgeB)) { count++; break; }
            return count;
        }

        /// <summary>
        /// Primary and secondary face hashes show which faces each edge connects, so the trace
        /// reveals whether two faces really share an edge.
        /// </summary>
        private static void IxviToTraceFilletFaceEdges(string label, Face face)
        {
            if (!IxviToTraceFilletEnabled) return;
            int index = 0;
            foreach (Edge edge in face.Edges)
            {
                string curveType = edge.Curve3D == null ? "<null>" : edge.Curve3D.GetType().Name;
                string primaryFace = edge.PrimaryFace == null ? "<null>" : edge.PrimaryFace.GetHashCode().ToString();
                string secondaryFace = edge.SecondaryFace == null ? "<null>" : edge.SecondaryFace.GetHashCode().ToString();
                IxviToTraceFillet(label + " edge[" + index.ToString() + "] hash=" + edge.GetHashCode().ToString() + " curve=" + curveType + " v1=" + edge.Vertex1.Position.ToString() + " v2=" + edge.Vertex2.Position.ToString() + " primary=" + primaryFace + " secondary=" + secondaryFace);
                ++index;
            }
        }

        /// <summary>
        /// Uses -1 when a part has no open-edge data or the query throws, and area 0 when the area
        /// query throws, so one bad part does not end the trace.
        /// </summary>
        private static void IxviToTraceFilletClipResult(string label, Shell[] parts)
        {
            if (!IxviToTraceFilletEnabled) return;
            IxviToTraceFillet(label + " parts=" + (parts == null ? "<null>" : parts.Length.ToString()));
            if (parts == null) return;
            for (int index = 0; index < parts.Length; ++index)
            {
                Shell part = parts[index];
                int faces = part?.Faces?.Length ?? 0, open = -1;
                try { open = part?.OpenEdges?.Length ?? -1; } catch { }
                IxviToTraceFillet(label + "[" + index.ToString() + "] faces=" + faces.ToString() + " open=" + open.ToString());
                if (part?.Faces == null) continue;
                for (int faceIndex = 0; faceIndex < part.Faces.Length; ++faceIndex)
                {
                    Face face = part.Faces[faceIndex];
                    double area = 0;
                    try { area = Math.Abs(face.Area.Area); } catch { }
                    IxviToTraceFillet(label + "[" + index.ToString() + "].face[" + faceIndex.ToString() + "] area=" + area.ToString("R"));
                    Edge[] edges = face.OutlineEdges;
                    for (int edgeIndex = 0; edgeIndex < edges.Length; ++edgeIndex)
                    {
                        Edge edge = edges[edgeIndex];
                        GeoPoint start = edge.Curve3D.StartPoint;
                        GeoPoint end = edge.Curve3D.EndPoint;
                        // Sampling at 0.5 assumes the same 0-to-1 parameter range that the edge
                        // matching below uses.
                        GeoPoint middle = edge.Curve3D.PointAt(0.5);
                        IxviToTraceFillet(label + "[" + index.ToString() + "].face[" + faceIndex.ToString() + "].edge[" + edgeIndex.ToString() + "] " + edge.Curve3D.GetType().Name + " start=" + start.ToString() + " end=" + end.ToString() + " mid=" + middle.ToString() + " len=" + edge.Curve3D.Length.ToString("R"));
                    }
                }
            }
        }

        /// <summary>
        /// True for an edge whose curve has no "BrepFillet.OriginalEdge" entry, and for any
        /// non-null curve that cannot carry UserData. False for a null edge or curve. Only these
        /// edges take part in section matching.
        /// </summary>
        private static bool IxviToIsGeneratedFilletSectionEdge(Edge edge)
        {
            IGeoObject generated = edge?.Curve3D as IGeoObject;
            return generated == null ? edge?.Curve3D != null : generated.UserData.GetData("BrepFillet.OriginalEdge") == null;
        }

        /// <summary>
        /// Compares the endpoint pairs in same and reversed order and keeps the closer pairing. It
        /// succeeds only when that pairing's worst endpoint distance is within the tolerance. A tie
        /// counts as the same direction. On a null curve or an exception it returns false with
        /// endpointError left at MaxValue.
        /// </summary>
        private static bool IxviToTryGetFilletSectionEdgeDirection(Edge first, Edge second, out bool sameDirection, out double endpointError, out double tolerance)
        {
            sameDirection = true;
            endpointError = double.MaxValue;
            tolerance = 0;
            if (first?.Curve3D == null || second?.Curve3D == null) return false;
            try
            {
                GeoPoint firstStart = first.Curve3D.StartPoint;
                GeoPoint firstEnd = first.Curve3D.EndPoint;
                GeoPoint secondStart = second.Curve3D.StartPoint;
                GeoPoint secondEnd = second.Curve3D.EndPoint;
        			// The scale is the longer of the two chords between each curve's endpoints.
        			double scale = Max(firstStart | firstEnd, secondStart | secondEnd);
                // Example: chords of 50 give a tolerance of max(10·eps, 5e-7). For chords shorter
                // than 1 the length factor stays at 1, so the tolerance never falls below 1e-8 or
                // 10·eps.
                tolerance = Max(Precision.eps * 10d, Max(1d, scale) * 1e-8);
                double sameError = Max(firstStart | secondStart, firstEnd | secondEnd);
                double reversedError = Max(firstStart | secondEnd, firstEnd | secondStart);
                sameDirection = sameError <= reversedError;
                endpointError = sameDirection ? sameError : reversedError;
                return endpointError <= tolerance;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Passes only if the endpoints match and three interior samples agree within the same
        /// tolerance. The error output stays at MaxValue whenever the endpoint test fails, because
        /// it is assigned only after sampling.
        /// </summary>
        private static bool IxviToFilletSectionEdgesMatch(Edge first, Edge second, out double error)
        {
            error = double.MaxValue;
            if (first?.Curve3D == null || second?.Curve3D == null) return false;
            try
            {
                ICurve firstCurve = first.Curve3D;
                ICurve secondCurve = second.Curve3D;
                IxviToTraceFillet("edge remap match begin first=" + firstCurve.GetType().Name + " second=" + secondCurve.GetType().Name);
                IxviToTraceFillet("edge remap match endpoints begin");
                bool sameDirection;
                double endpointError;
                double tolerance;
                if (!IxviToTryGetFilletSectionEdgeDirection(first, second, out sameDirection, out endpointError, out tolerance)) return false;
                bool reversed = !sameDirection;
                IxviToTraceFillet("edge remap match endpoints end");
        			double maximum = endpointError;
                double[] parameters = { 0.25, 0.5, 0.75 };
                for (int index = 0; index < parameters.Length; ++index)
                {
                    IxviToTraceFillet("edge remap match sample begin " + index.ToString());
                    double parameter = parameters[index];
                    // For reversed curves, parameter p on the first is compared with 1−p on the
                    // second. For example, 0.25 is paired with 0.75.
                    double secondParameter = reversed ? 1 - parameter : parameter;
                    maximum = Max(maximum, firstCurve.PointAt(parameter) | secondCurve.PointAt(secondParameter));
                    IxviToTraceFillet("edge remap match sample end " + index.ToString());
                }
                error = maximum;
                return maximum <= tolerance;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Diagnostics only. It ranks every candidate edge against the source and traces the best
        /// three. Here a tie in endpoint error counts as same direction, because reversed must be
        /// strictly smaller. The sample error starts from 0, not from the endpoint error.
        /// </summary>
        private static void IxviToTraceFilletEdgeRemapCandidates(Edge source, List<Edge> edges, List<List<Face>> owners)
        {
            if (source?.Curve3D == null || edges == null) return;
            List<Tuple<double, double, int, bool>> candidates = new List<Tuple<double, double, int, bool>>();
            try
            {
                ICurve sourceCurve = source.Curve3D;
                for (int index = 0; index < edges.Count; ++index)
                {
                    ICurve curve = edges[index]?.Curve3D;
                    if (curve == null) continue;
                    double same = Max(sourceCurve.StartPoint | curve.StartPoint, sourceCurve.EndPoint | curve.EndPoint);
                    double reversed = Max(sourceCurve.StartPoint | curve.EndPoint, sourceCurve.EndPoint | curve.StartPoint);
                    bool useReversed = reversed < same;
                    double endpointError = useReversed ? reversed : same;
                    double maximum = 0;
                    double[] parameters = { 0.25, 0.5, 0.75 };
                    for (int sampleIndex = 0; sampleIndex < parameters.Length; ++sampleIndex)
                    {
                        double parameter = parameters[sampleIndex];
                        double candidateParameter = useReversed ? 1 - parameter : parameter;
                        maximum = Max(maximum, sourceCurve.PointAt(parameter) | curve.PointAt(candidateParameter));
                    }
                    candidates.Add(new Tuple<double, double, int, bool>(endpointError, maximum, index, useReversed));
                }
                // Sorts by endpoint error first and breaks ties with the largest sample deviation.
                candidates.Sort((left, right) => left.Item1 == right.Item1 ? left.Item2.CompareTo(right.Item2) : left.Item1.CompareTo(right.Item1));
                IxviToTraceFillet("known intersection source type=" + sourceCurve.GetType().Name + " length=" + sourceCurve.Length.ToString("R") + " start=" + sourceCurve.StartPoint.ToString() + " end=" + sourceCurve.EndPoint.ToString());
                // Traces at most three candidates. The owner count is printed only when the owners
                // list has an entry at that index.
                for (int position = 0; position < Min(3, candidates.Count); ++position)
                {
                    var candidate = candidates[position];
                    ICurve curve = edges[candidate.Item3].Curve3D;
                    IxviToTraceFillet("known intersection candidate index=" + candidate.Item3.ToString() + " type=" + curve.GetType().Name + " length=" + curve.Length.ToString("R") + " endpointError=" + candidate.Item1.ToString("R") + " sampleError=" + candidate.Item2.ToString("R") + " reversed=" + candidate.Item4.ToString() + " owners=" + (owners != null && candidate.Item3 < owners.Count ? owners[candidate.Item3].Count.ToString() : "0"));
                }
            }
            catch (System.Exception ex)
            {
                IxviToTraceFillet("known intersection candidate trace failed: " + ex.GetType().Name);
            }
        }

        /// <summary>
        /// Works on clones, so the caller's faces are never altered by the nested operation or by
        /// reversing the tool. It succeeds only when the nested result is exactly one part with
        /// exactly one face, which is cloned again. Any other result, or an exception, gives false
        /// and a null clip.
        /// </summary>
        private static bool IxviToTryGetSingleFilletClip(Face source, Face tool, string traceLabel, out Face clipped, bool reverseTool = false)
        {
            clipped = null;
            Face sourceCopy = source?.Clone() as Face;
            Face toolCopy = tool?.Clone() as Face;
            if (sourceCopy == null || toolCopy == null) return false;
            try
            {
                if (reverseTool) toolCopy.ReverseOrientation();
                // The tool is wrapped into a one-face shell, and open edges are allowed because
                // neither operand is a closed solid.
                BRepOperation operation = new BRepOperation(sourceCopy, Shell.FromFaces(toolCopy));
                operation.AllowOpenEdges = true;
                Shell[] parts = operation.Result();
                IxviToTraceFilletClipResult(traceLabel, parts);
                clipped = parts != null && parts.Length == 1 && parts[0]?.Faces != null && parts[0].Faces.Length == 1 && parts[0].Faces[0] != null
                    ? parts[0].Faces[0].Clone() as Face
                    : null;
                return clipped != null;
            }
            catch (System.Exception ex)
            {
                IxviToTraceFillet(traceLabel + " failed: " + ex.GetType().Name);
                return false;
            }
        }

        /// <summary>
        /// Clips each fillet face by the other face or, when a miter plane is given, by planar
        /// faces on that plane facing opposite ways. It then makes the second result reuse the
        /// first result's matching section edges. Success requires at least one substitution and a
        /// shared edge object for every one. On failure both outputs are null.
        /// </summary>
        private static bool IxviToTryClipFilletPairBilateral(Face source0, Face source1, out Face clipped0, out Face clipped1, bool reverseTools = false, Plane? miterPlane = null)
        {
            clipped0 = null; clipped1 = null;
            Face tool0 = source1, tool1 = source0;
            if (miterPlane.HasValue)
            {
                Plane plane0 = miterPlane.Value;
                // The extent is twice the longest edge of either face. For a longest edge of 3,
                // the tool is a square from −6 to 6 in plane coordinates. Max throws if neither
                // face has any edges.
                double extent = source0.Edges.Concat(source1.Edges).Max(e => e.Curve3D.Length) * 2;
                BoundingRect bounds = new BoundingRect(-extent, -extent, extent, extent);
                tool0 = Face.MakeFace(new PlaneSurface(plane0), bounds);
                // Plane is a value type here, because it is used as Plane?, so reversing the local
                // copy leaves miterPlane untouched. It gives tool1 the opposite side of the same
                // plane.
                plane0.Reverse();
                tool1 = Face.MakeFace(new PlaneSurface(plane0), bounds);
                // The reversed plane already supplies the opposite orientation, so the tools are
                // not reversed a second time.
                reverseTools = false;
            }
            // If the first clip fails, the second is not attempted.
            if (!IxviToTryGetSingleFilletClip(source0, tool0, "junction bilateral face0 by face1", out clipped0, reverseTools)
                || !IxviToTryGetSingleFilletClip(source1, tool1, "junction bilateral face1 by face0", out clipped1, reverseTools))
            {
                clipped0 = clipped1 = null;
                return false;
            }
            List<Tuple<Edge, Edge, double>> matches = new List<Tuple<Edge, Edge, double>>();
            foreach (Edge edge0 in clipped0.Edges)
                if (IxviToIsGeneratedFilletSectionEdge(edge0))
                    foreach (Edge edge1 in clipped1.Edges)
                    {
                        double error;
                        if (IxviToIsGeneratedFilletSectionEdge(edge1) && IxviToFilletSectionEdgesMatch(edge0, edge1, out error))
                            matches.Add(new Tuple<Edge, Edge, double>(edge0, edge1, error));
                    }
            // A greedy pass from the smallest error uses each edge at most once, so a close pair
            // takes precedence over a looser pair that shares one of its edges.
            matches.Sort((left, right) => left.Item3.CompareTo(right.Item3));
            HashSet<Edge> used0 = new HashSet<Edge>();
            HashSet<Edge> used1 = new HashSet<Edge>();
            int replaced = 0;
            foreach (Tuple<Edge, Edge, double> candidate in matches)
            {
                if (used0.Contains(candidate.Item1) || used1.Contains(candidate.Item2)) continue;
                // The substitution tolerance is max(10·eps, edge length·1e-8). A refused
                // substitution leaves both edges free for later candidates.
                if (!clipped1.ReplaceEdge(candidate.Item2, candidate.Item1, Max(Precision.eps * 10d, candidate.Item1.Curve3D.Length * 1e-8))) continue;
                used0.Add(candidate.Item1);
                used1.Add(candidate.Item2);
                ++replaced;
            }
            int shared = IxviToCountSharedEdgeReferences(clipped0, clipped1);
            IxviToTraceFillet("junction bilateral candidates=" + matches.Count.ToString() + " shared=" + shared.ToString());
            // The shared-reference count confirms the substitutions. For example, 2 substitutions
            // that leave only 1 shared edge fail the whole clip.
            if (replaced == 0 || shared < replaced) { clipped0 = clipped1 = null; return false; }
            return true;
        }

    }
}
