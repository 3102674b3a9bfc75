using RalveLin.Attribute;
using RalveLin.Curve2D;
using RalveLin.Shapes;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using Wintellect.PowerCollections;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// The members of Face that its callers use and the first-commit parts do not write:
    /// the accessors of surface, outline and holes, the make methods and the edge bookkeeping.
    /// </summary>
    public partial class Face : IOctTreeInsertable
    {
        /// <summary>
        /// The (infinite) surface of this face.
        /// </summary>
        public ISurface Surface
        {
            get { return surface; }
            set
            {
                surface = value;
                InvalidateSecondaryData();
            }
        }
        /// <summary>
        /// A copy of the outline edges (counterclockwise in the uv system of the surface).
        /// </summary>
        public Edge[] OutlineEdges
        {
            get { return outline == null ? new Edge[0] : (Edge[])outline.Clone(); }
        }
        /// <summary>
        /// The number of holes of this face.
        /// </summary>
        public int HoleCount
        {
            get { return holes == null ? 0 : holes.Length; }
        }
        /// <summary>
        /// A copy of the edges of the hole with the given index.
        /// </summary>
        public Edge[] HoleEdges(int index)
        {
            return (Edge[])holes[index].Clone();
        }
        /// <summary>
        /// The outline array itself (no copy): changes go into the face.
        /// </summary>
        internal Edge[] GetOutlineEdgesReference()
        {
            return outline;
        }
        /// <summary>
        /// The hole array itself (no copy): changes go into the face.
        /// </summary>
        internal Edge[] GetHoleEdgesReference(int index)
        {
            return holes[index];
        }
        /// <summary>
        /// All edges of outline and holes.
        /// </summary>
        public Edge[] AllEdges
        {
            get
            {
                List<Edge> res = new List<Edge>();
                if (outline != null) res.AddRange(outline);
                if (holes != null)
                {
                    for (int i = 0; i < holes.Length; i++) res.AddRange(holes[i]);
                }
                return res.ToArray();
            }
        }
        /// <summary>
        /// All edges of outline and holes (same as <see cref="AllEdges"/>).
        /// </summary>
        public Edge[] Edges
        {
            get { return AllEdges; }
        }
        /// <summary>
        /// All edges of outline and holes as a set.
        /// </summary>
        public Set<Edge> AllEdgesSet
        {
            get { return new Set<Edge>(AllEdges); }
        }
        /// <summary>
        /// The vertices of the edges of this face.
        /// </summary>
        public Vertex[] Vertices
        {
            get
            {
                if (vertices == null)
                {
                    List<Vertex> res = new List<Vertex>();
                    HashSet<Vertex> found = new HashSet<Vertex>();
                    foreach (Edge edge in AllEdges)
                    {
                        if (edge.Vertex1 != null && found.Add(edge.Vertex1)) res.Add(edge.Vertex1);
                        if (edge.Vertex2 != null && found.Add(edge.Vertex2)) res.Add(edge.Vertex2);
                    }
                    vertices = res.ToArray();
                }
                return vertices;
            }
        }
        /// <summary>
        /// The area of the face in the uv system of the surface.
        /// </summary>
        public SimpleShape Area
        {
            get
            {
                if (area == null) area = CalculateArea();
                return area;
            }
        }
        /// <summary>
        /// The area in the uv system: the outline and the holes made of the 2d curves of the edges.
        /// </summary>
        private SimpleShape CalculateArea()
        {
            Border outer = new Border(Get2DCurves(new List<Edge>(outline)), true, false);
            Border[] inner = new Border[HoleCount];
            for (int i = 0; i < inner.Length; i++) inner[i] = new Border(Get2DCurves(new List<Edge>(holes[i])), true, false);
            return new SimpleShape(outer, inner);
        }
        /// <summary>
        /// The uv extent of the face.
        /// </summary>
        public BoundingRect Domain
        {
            get { return Area.GetExtent(); }
        }
        /// <summary>
        /// Whether the surface normal points to the outside of the solid.
        /// </summary>
        public bool OrientedOutward
        {
            get { return orientedOutward; }
            set { orientedOutward = value; }
        }
        /// <summary>
        /// The uv extent of the face.
        /// </summary>
        public BoundingRect GetUVBounds()
        {
            return Domain;
        }
        public GeoPoint2D PositionOf(GeoPoint p)
        {
            return surface.PositionOf(p);
        }
        public void ClearVertices()
        {
            vertices = null;
        }
        public void InvalidateArea()
        {
            area = null;
        }
        public void ForceAreaRecalc()
        {
            area = null;
            area = Area;
        }
        public void FreeCachedMemory()
        {
            lock (lockTriangulationData)
            {
                trianglePoint = null;
                triangleUVPoint = null;
                triangleIndex = null;
                triangleDisplayIndex = null;
                triangleNormal = null;
                trianglePrecision = 0.0;
                triangleExtent = BoundingCube.EmptyBoundingCube;
            }
        }
        public void InvalidateSecondaryData()
        {
            area = null;
            vertices = null;
            extent = BoundingCube.EmptyBoundingCube;
            modelOctTreeExtentHint = null;
            FreeCachedMemory();
        }
        /// <summary>
        /// The edge that follows the given edge in its loop (outline or hole).
        /// </summary>
        public Edge GetNextEdge(Edge edge)
        {
            Edge[][] loops = new Edge[][] { outline }.Concat(holes ?? new Edge[0][]).ToArray();
            foreach (Edge[] loop in loops)
            {
                if (loop == null) continue;
                int ind = Array.IndexOf(loop, edge);
                if (ind >= 0) return loop[(ind + 1) % loop.Length];
            }
            return null;
        }
        public bool UseEdge(Edge edge)
        {
            return Array.IndexOf(AllEdges, edge) >= 0;
        }
        internal bool IxviToOwnsLoopReference(Edge[] loop)
        {
            if (ReferenceEquals(outline, loop)) return true;
            return holes != null && holes.Any(h => ReferenceEquals(h, loop));
        }
        internal bool IxviToReplaceLoopReference(Edge[] oldLoop, Edge[] newLoop)
        {
            if (ReferenceEquals(outline, oldLoop))
            {
                outline = newLoop;
            }
            else
            {
                int ind = holes == null ? -1 : Array.FindIndex(holes, h => ReferenceEquals(h, oldLoop));
                if (ind < 0) return false;
                holes[ind] = newLoop;
            }
            InvalidateSecondaryData();
            return true;
        }
        public void RemoveHole(int index)
        {
            List<Edge[]> h = new List<Edge[]>(holes);
            h.RemoveAt(index);
            holes = h.ToArray();
            InvalidateSecondaryData();
        }
        public override IGeoObject Clone()
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// True if the uv point is inside the face (or on its border, if <paramref name="acceptOnCurve"/>);
        /// a periodic uv may be moved into the domain of the face.
        /// </summary>
        public bool Contains(ref GeoPoint2D uv, bool acceptOnCurve)
        {
            if (surface.IsUPeriodic || surface.IsVPeriodic) SurfaceHelper.AdjustPeriodic(surface, Domain, ref uv);
            return Area.Contains(uv, acceptOnCurve);
        }
        /// <summary>
        /// True if the point, taken to the surface, is inside the face (or on its border).
        /// </summary>
        public bool Contains(GeoPoint p, bool acceptOnCurve)
        {
            GeoPoint2D uv = surface.PositionOf(p);
            return Contains(ref uv, acceptOnCurve);
        }
        /// <summary>
        /// The points where the line meets the face.
        /// </summary>
        public GeoPoint[] GetLineIntersection(GeoPoint location, GeoVector direction)
        {
            List<GeoPoint> res = new List<GeoPoint>();
            foreach (GeoPoint2D found in surface.GetLineIntersection(location, direction))
            {
                GeoPoint2D uv = found;
                if (Contains(ref uv, true)) res.Add(surface.PointAt(uv));
            }
            return res.ToArray();
        }
        /// <summary>
        /// Replaces the outline by the given edges.
        /// </summary>
        internal void SetOutline(Edge[] edges)
        {
            outline = edges;
            InvalidateSecondaryData();
        }
        /// <summary>
        /// A clone that uses the already cloned edges and vertices of the maps and adds its new ones to them.
        /// </summary>
        public Face Clone(Dictionary<Edge, Edge> clonedEdges, Dictionary<Vertex, Vertex> clonedVertices)
        {
            throw new NotImplementedException();
        }
        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            throw new NotImplementedException();
        }
        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            throw new NotImplementedException();
        }
        public void OnDeserialization(object sender)
        {
            if (lockTriangulationRecalc == null) lockTriangulationRecalc = new object();
            if (lockTriangulationData == null) lockTriangulationData = new object();
        }
        public void SerializationDone(JsonSerialize jsonSerialize)
        {
            OnDeserialization(jsonSerialize);
        }
        public int Export(ExportStep export, bool topLevel)
        {
            throw new NotImplementedException();
        }
        public Face CloneWithVertices()
        {
            throw new NotImplementedException();
        }
        public override void Modify(ModOp m)
        {
            throw new NotImplementedException();
        }
        public override BoundingCube GetBoundingCube()
        {
            throw new NotImplementedException();
        }
        public bool CheckConsistency()
        {
            throw new NotImplementedException();
        }
        public bool CheckTopologicalConsistency(out string failure)
        {
            throw new NotImplementedException();
        }
        internal static void CheckOutlineDirection(Face face, Edge[] outline, double uPeriod, double vPeriod, Edge[] holes)
        {
            throw new NotImplementedException();
        }
        public void CombineConnectedSameSurfaceEdges()
        {
            throw new NotImplementedException();
        }
        internal bool IxviToCombineAdjacentCollinearPlanarEdges(double tolerance)
        {
            throw new NotImplementedException();
        }
        public void DisconnectAllEdges()
        {
            throw new NotImplementedException();
        }
        public List<Edge> FindEdges(GeoPoint2D uv)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// The 2d curves of the edges on this face (in the direction the face uses them).
        /// </summary>
        public ICurve2D[] Get2DCurves(List<Edge> edges)
        {
            return edges.Select(e => e.Curve2D(this)).ToArray();
        }
        /// <summary>
        /// The uv positions where the line meets the face.
        /// </summary>
        public GeoPoint2D[] GetLineIntersection2D(GeoPoint location, GeoVector direction)
        {
            List<GeoPoint2D> res = new List<GeoPoint2D>();
            foreach (GeoPoint2D found in surface.GetLineIntersection(location, direction))
            {
                GeoPoint2D uv = found;
                if (Contains(ref uv, true)) res.Add(uv);
            }
            return res.ToArray();
        }
        public Face GetOffset(double dist, IReadOnlyDictionary<Vertex, Vertex> vertices)
        {
            throw new NotImplementedException();
        }
        public ICurve[] GetPlaneIntersection(PlaneSurface pl)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// The curve projected into the uv system of the surface, reversed if the face uses it backwards.
        /// </summary>
        public ICurve2D GetProjectedCurve(ICurve curve, bool forward)
        {
            ICurve2D res = surface.GetProjectedCurve(curve, Precision.eps);
            if (res != null && !forward) res.Reverse();
            return res;
        }
        /// <summary>
        /// The triangulation of the face with the given precision (computed if needed).
        /// </summary>
        public void GetTriangulation(double precision, out GeoPoint[] trianglePoint, out GeoPoint2D[] triangleUVPoint, out int[] triangleIndex, out BoundingCube triangleExtent)
        {
            TryAssureTriangles(precision);
            lock (lockTriangulationData)
            {
                trianglePoint = this.trianglePoint;
                triangleUVPoint = this.triangleUVPoint;
                triangleIndex = this.triangleIndex;
                triangleExtent = this.triangleExtent;
            }
        }
        public GeoPoint2D[][] GetUVOutline(double precision)
        {
            throw new NotImplementedException();
        }
        public bool IsFillet()
        {
            throw new NotImplementedException();
        }
        internal bool IxviToFindBoundaryEdgeChain(GeoPoint start, GeoPoint end, double tolerance, int minimumEdgeCount, int maximumEdgeCount, out Edge[] edges, out bool isForward)
        {
            throw new NotImplementedException();
        }
        internal bool IxviToNormalizePeriodicBoundaryPCurves(double tolerance, out string failure)
        {
            throw new NotImplementedException();
        }
        internal bool IxviToReplaceBoundaryEdgeChain(Edge[] chain, Edge replacement)
        {
            throw new NotImplementedException();
        }
        internal bool IxviToReplaceBoundaryEdgeReference(Edge oldEdge, Edge newEdge)
        {
            throw new NotImplementedException();
        }
        internal bool IxviToReverseSurfaceNormalKeepingValidatedTopology(out string reason)
        {
            throw new NotImplementedException();
        }
        public static Face MakeFace(ISurface surface, SimpleShape shape)
        {
            throw new NotImplementedException();
        }
        public static Face MakeFace(ISurface surface, BoundingRect domain)
        {
            return MakeFace(surface, new SimpleShape(Border.MakeRectangle(domain.Left, domain.Right, domain.Bottom, domain.Top)));
        }
        /// <summary>
        /// Makes a face on the surface bounded by the closed loop of 3d curves (which lie on the surface).
        /// </summary>
        public static Face MakeFace(ISurface surface, ICurve[] outline)
        {
            throw new NotImplementedException();
        }
        public static Face MakeFace(ISurface surface, List<List<ICurve2D>> loops)
        {
            throw new NotImplementedException();
        }
        internal static Face[] MakeFacesFromStepAdvancedFace(ISurface surface, List<List<StepEdgeDescriptor>> loops, bool sameSense, double precision)
        {
            throw new NotImplementedException();
        }
        public static Face FromEdges(ISurface surface, ICurve[][] loops)
        {
            throw new NotImplementedException();
        }
        public void MakeInverseOrientation()
        {
            throw new NotImplementedException();
        }
        internal void MakeInverseOrientationFromValidatedTopology()
        {
            throw new NotImplementedException();
        }
        internal void MakeTopologicalOrientation()
        {
            throw new NotImplementedException();
        }
        public void ReverseOrientation()
        {
            throw new NotImplementedException();
        }
        internal void ReverseOrientationFromValidatedTopology()
        {
            throw new NotImplementedException();
        }
        internal void ModifySurface(ISurface surface, ModOp2D m)
        {
            throw new NotImplementedException();
        }
        internal void NormalizeAnalyticPlanarLoopWinding(bool outward)
        {
            throw new NotImplementedException();
        }
        public void PreCalcTriangulation(double precision)
        {
            TryAssureTriangles(precision);
        }
        public void RemoveEdge(Edge edge, bool connect)
        {
            throw new NotImplementedException();
        }
        public bool ReplaceEdge(Edge toReplace, Edge replaceWith)
        {
            throw new NotImplementedException();
        }
        public bool ReplaceEdge(Edge toReplace, Edge replaceWith, double precision)
        {
            throw new NotImplementedException();
        }
        public void ReplaceEdge(Edge toReplace, Edge[] replaceWith, bool forward)
        {
            throw new NotImplementedException();
        }
        internal bool ReplaceEdgeKnownDirection(Edge toReplace, Edge replaceWith, bool forward, bool checkEndpoints, double tolerance, bool adjustCurve = false, ICurve2D pcurve = null, bool keepTopology = false)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// True if the other face lies on the same surface (same geometry, not necessarily the same object).
        /// </summary>
        public bool SameSurface(Face other)
        {
            if (other == null || other.surface == null || surface == null) return false;
            if (ReferenceEquals(surface, other.surface)) return true;
            return surface.SameGeometry(Domain, other.surface, other.Domain, Precision.eps, out ModOp2D _);
        }
        public void Set(ISurface surface, Edge[] outline, Edge[][] holes, bool orientedOutward, bool checkOrientation)
        {
            throw new NotImplementedException();
        }
        public void Set(ISurface surface, Edge[][] loops, bool checkOrientation)
        {
            throw new NotImplementedException();
        }
        internal void SetSurfaceAndEdges(ISurface surface, Edge[] edges)
        {
            throw new NotImplementedException();
        }
        public bool Simplify(double precision)
        {
            throw new NotImplementedException();
        }
        public void SubstitudeEdge(Edge toReplace, Edge replaceWith)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// The plane of the face, if its surface is a plane or is planar within <paramref name="precision"/>.
        /// </summary>
        public bool TryGetPlanarPlane(double precision, out Plane plane)
        {
            PlaneSurface ps = surface as PlaneSurface;
            if (ps == null && surface != null) ps = surface.GetCanonicalForm(precision, Domain) as PlaneSurface;
            plane = ps != null ? ps.Plane : default(Plane);
            return ps != null;
        }
        internal bool TryReuseShadedDisplayCache(Face source, ShadedDisplayCache cache, double precision)
        {
            throw new NotImplementedException();
        }
        public ColorDef ColorDef
        {
            get { return colorDef; }
            set { colorDef = value; }
        }
        public void SetTopLevel(ColorDef newValue, bool overwriteChildNullColor = false)
        {
            colorDef = newValue;
        }
        public int Transparency
        {
            get { return transparency; }
            set { transparency = value; }
        }
        private int GetPaintTransparency()
        {
            return transparency;
        }
        private double DisplayTriangulationPrecision(double precision)
        {
            if (surface is IDisplayTriangulationPrecision dtp) return Math.Max(precision, dtp.MinimumDisplayTriangulationPrecision);
            return precision;
        }
        private bool HasDrawableTriangulationNoLock()
        {
            return trianglePoint != null && triangleIndex != null && triangleIndex.Length > 0;
        }
        private void TryAssureTriangles(double precision)
        {
            throw new NotImplementedException();
        }
        private IStructuredTriangulationEvaluator CreateDisplayNormalEvaluator()
        {
            throw new NotImplementedException();
        }
        private void AssureDisplayNormalsNoLock(IStructuredTriangulationEvaluator evaluator)
        {
            throw new NotImplementedException();
        }
        private int[] GetDisplayTriangleIndexNoLock(IStructuredTriangulationEvaluator evaluator)
        {
            throw new NotImplementedException();
        }
        private void PaintFaceTo3D(IPaintTo3D paintTo3D, bool withLabels)
        {
            throw new NotImplementedException();
        }
    }
}
