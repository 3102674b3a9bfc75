/*
 * Gives a face its boundary loops and all the data derived from them. A face is a surface plus an
 * outline loop and optional hole loops, each an array of shared Edge objects. The area, domain,
 * vertex list, extent and triangulation are caches: every change to the surface or the loops ends
 * in InvalidateSecondaryData, which drops them all. Most edits go through a handful of helpers.
 * LoopCurves picks each edge's 2D curve, OrientLoop chains and winds the loops,
 * ConnectLoopVertices makes neighbouring edges share vertices, and IxviToReplaceLoopReference
 * swaps a loop array. Triangulation runs LoopPolygon, MergeHoles, EarClip, DelaunayFlips and
 * RefineTriangles; it is built under lockTriangulationRecalc and published under
 * lockTriangulationData, and painting and hit tests read it from there.
 */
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
                // Only the derived data are dropped. The edges' 2D curves are kept unchanged, so
                // the new surface must use the same (u,v) system as the old one, or the caller
                // must remap the curves (as ModifySurface does).
                InvalidateSecondaryData();
            }
        }
        /// <summary>
        /// A copy of the outline edges (counterclockwise in the uv system of the surface).
        /// </summary>
        public Edge[] OutlineEdges
        {
            // A null outline gives an empty array. The array is cloned, so reordering the result
            // does not touch the face's loop, but the Edge objects in it are the face's own.
            get { return outline == null ? new Edge[0] : (Edge[])outline.Clone(); }
        }
        /// <summary>
        /// The number of holes of this face.
        /// </summary>
        public int HoleCount
        {
            // A face whose holes array is null counts as having no holes.
            get { return holes == null ? 0 : holes.Length; }
        }
        /// <summary>
        /// A copy of the edges of the hole with the given index.
        /// </summary>
        public Edge[] HoleEdges(int index)
        {
            // The index must lie in 0..HoleCount-1; the array access throws otherwise, including
            // when holes is null.
            return (Edge[])holes[index].Clone();
        }
        /// <summary>
        /// The outline array itself (no copy): changes go into the face.
        /// </summary>
        internal Edge[] GetOutlineEdgesReference()
        {
            // Writing into this array changes the loop without calling InvalidateSecondaryData, so
            // the caller must invalidate afterwards.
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
                // The outline comes first and then the holes in index order. An edge used twice,
                // such as a seam, appears twice, because duplicates are not removed here.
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
            // Each call builds a new array, so repeated access in a loop rebuilds it every time.
            get { return AllEdges; }
        }
        /// <summary>
        /// All edges of outline and holes as a set.
        /// </summary>
        public Set<Edge> AllEdgesSet
        {
            // The set removes the duplicates that AllEdges can contain, for example a seam edge
            // listed once for each of its uses.
            get { return new Set<Edge>(AllEdges); }
        }
        /// <summary>
        /// The vertices of the edges of this face.
        /// </summary>
        public Vertex[] Vertices
        {
            get
            {
                // Cached until InvalidateSecondaryData or ClearVertices clears the field.
                if (vertices == null)
                {
                    List<Vertex> res = new List<Vertex>();
                    // The HashSet skips a vertex already seen while the list keeps first-seen
                    // order: outline edges first, Vertex1 before Vertex2. Null vertices are left
                    // out.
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
                // Built lazily. Any invalidation sets area to null, so the next access recomputes
                // it from the current 2D curves.
                if (area == null) area = CalculateArea();
                return area;
            }
        }
        /// <summary>
        /// The area in the uv system: the outline and the holes made of the 2d curves of the edges.
        /// </summary>
        private SimpleShape CalculateArea()
        {
            // The outline and each hole become a Border made from the edges' 2D curves on this
            // face, in loop order. A null outline makes the List constructor throw, so Area needs
            // an outline.
            Border outer = new Border(Get2DCurves(new List<Edge>(outline)), true, false);
            // HoleCount is 0 for a null holes array, so no hole is read then.
            Border[] inner = new Border[HoleCount];
            for (int i = 0; i < inner.Length; i++) inner[i] = new Border(Get2DCurves(new List<Edge>(holes[i])), true, false);
            return new SimpleShape(outer, inner);
        }
        /// <summary>
        /// The uv extent of the face.
        /// </summary>
        public BoundingRect Domain
        {
            // Derived from Area on every call, so it always follows the current loops, and it
            // costs an area computation after each invalidation.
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
            // Projects onto the infinite surface; whether the result lies inside the face is not
            // checked (see Contains).
            return surface.PositionOf(p);
        }
        public void ClearVertices()
        {
            // Drops only the vertex cache; area, extent and triangulation stay.
            vertices = null;
        }
        public void InvalidateArea()
        {
            area = null;
        }
        public void ForceAreaRecalc()
        {
            // Clearing first makes the getter compute the area at once instead of returning the
            // old value.
            area = null;
            area = Area;
        }
        public void FreeCachedMemory()
        {
            // The data lock is the same one painting and hit tests hold while reading, so none of
            // them sees a half-cleared set. Setting trianglePrecision to 0 also makes
            // TryAssureTriangles treat the cache as absent.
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
        /// <summary>
        /// The central invalidation: area, vertices, 3D extent, the octree hint and the whole
        /// triangulation. Every method that changes the surface or a loop ends here.
        /// </summary>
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
            // The outline is searched first, then each hole. The successor wraps, so the last edge
            // of a loop is followed by its first. An edge used twice in a loop gets the successor
            // of its first use. The result is null if no loop holds the edge.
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
            // an open edge of a neighbouring face along an open edge of this face takes that edge's place, as
            // Shell.ConnectFaces joins them; true if this face uses the edge
            if (edge?.PrimaryFace != null && edge.SecondaryFace == null && edge.PrimaryFace != this) Shell.ConnectFaces(new[] { edge.PrimaryFace, this }, Precision.eps);
            // The membership test runs after the possible ConnectFaces call, against the edges the
            // face holds now.
            return Array.IndexOf(AllEdges, edge) >= 0;
        }
        internal bool IxviToOwnsLoopReference(Edge[] loop)
        {
            // Compares by reference, so a different array holding the same edges does not count.
            if (ReferenceEquals(outline, loop)) return true;
            return holes != null && holes.Any(h => ReferenceEquals(h, loop));
        }
        internal bool IxviToReplaceLoopReference(Edge[] oldLoop, Edge[] newLoop)
        {
            // The outline is checked before the holes. The new loop is taken as given, without
            // orientation or vertex connection, so the caller must supply a loop already chained
            // on this face.
            if (ReferenceEquals(outline, oldLoop))
            {
                outline = newLoop;
            }
            else
            {
                int ind = holes == null ? -1 : Array.FindIndex(holes, h => ReferenceEquals(h, oldLoop));
                // False leaves the face unchanged and does not invalidate.
                if (ind < 0) return false;
                holes[ind] = newLoop;
            }
            InvalidateSecondaryData();
            return true;
        }
        public void RemoveHole(int index)
        {
            // Requires a non-null holes array and a valid index. The hole's edges are not detached
            // from the face here; only the loop array is removed.
            List<Edge[]> h = new List<Edge[]>(holes);
            h.RemoveAt(index);
            holes = h.ToArray();
            InvalidateSecondaryData();
        }
        public override IGeoObject Clone()
        {
            // Fresh maps mean every edge and vertex of the clone is new; nothing is shared with
            // this face or its neighbours.
            Face res = Clone(new Dictionary<Edge, Edge>(), new Dictionary<Vertex, Vertex>());
            foreach (Edge edge in res.AllEdges)
            {
                // An edge for which this face was only the secondary face gets only the clone as
                // its secondary face during cloning. RemovePrimaryFace is called on exactly those
                // edges, where the primary slot is empty and the secondary one is filled.
                if (edge.PrimaryFace == null && edge.SecondaryFace != null) edge.RemovePrimaryFace();
            }
            return res;
        }
        /// <summary>
        /// True if the uv point is inside the face (or on its border, if <paramref name="acceptOnCurve"/>);
        /// a periodic uv may be moved into the domain of the face.
        /// </summary>
        public bool Contains(ref GeoPoint2D uv, bool acceptOnCurve)
        {
            // With a periodic surface, uv is adjusted against the face's domain before the test.
            // Because it is passed by ref, the caller gets the moved position back.
            if (surface.IsUPeriodic || surface.IsVPeriodic) SurfaceHelper.AdjustPeriodic(surface, Domain, ref uv);
            return Area.Contains(uv, acceptOnCurve);
        }
        /// <summary>
        /// True if the point, taken to the surface, is inside the face (or on its border).
        /// </summary>
        public bool Contains(GeoPoint p, bool acceptOnCurve)
        {
            // A point off the surface is tested by its projection; its distance from the surface
            // is not checked.
            GeoPoint2D uv = surface.PositionOf(p);
            return Contains(ref uv, acceptOnCurve);
        }
        /// <summary>
        /// The points where the line meets the face.
        /// </summary>
        public GeoPoint[] GetLineIntersection(GeoPoint location, GeoVector direction)
        {
            List<GeoPoint> res = new List<GeoPoint>();
            // The surface intersections lie on the infinite surface. Only those inside the face or
            // on its border are kept, and each is re-evaluated in 3D from its (possibly moved) uv.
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
            // Unlike Set, this neither orients the loop nor connects its vertices; the edges must
            // already be chained on this face.
            outline = edges;
            InvalidateSecondaryData();
        }
        /// <summary>
        /// A clone that uses the already cloned edges and vertices of the maps and adds its new ones to them.
        /// </summary>
        public Face Clone(Dictionary<Edge, Edge> clonedEdges, Dictionary<Vertex, Vertex> clonedVertices)
        {
            // Passing the same maps while cloning several faces of one shell gives edges and
            // vertices that were shared among them a single shared clone. Null maps make this a
            // standalone clone.
            if (clonedEdges == null) clonedEdges = new Dictionary<Edge, Edge>();
            if (clonedVertices == null) clonedVertices = new Dictionary<Vertex, Vertex>();
            Face res = Construct();
            res.surface = surface?.Clone();
            res.orientedOutward = orientedOutward;
            res.name = name;
            res.CopyAttributes(this);
            res.colorDef = colorDef;
            res.transparency = transparency;
            // Vertices are cloned by position only and once per source vertex, so every edge that
            // met at a vertex meets at its clone.
            Vertex MapVertex(Vertex v)
            {
                if (v == null) return null;
                if (!clonedVertices.TryGetValue(v, out Vertex nv)) clonedVertices[v] = nv = new Vertex(v.Position);
                return nv;
            }
            Edge[] CloneLoop(Edge[] loop)
            {
                if (loop == null) return null;
                Edge[] cloned = new Edge[loop.Length];
                for (int i = 0; i < loop.Length; i++)
                {
                    Edge e = loop[i];
                    // The clone of a shared edge is made by whichever face is cloned first. A
                    // later face finds it in the map and only adds itself below.
                    if (!clonedEdges.TryGetValue(e, out Edge ce))
                    {
                        ce = new Edge(res, e.Curve3D?.Clone());
                        ce.DrawingId = e.DrawingId;
                        ce.SetVertices(MapVertex(e.Vertex1), MapVertex(e.Vertex2));
                        clonedEdges[e] = ce;
                    }
                    // A side is filled only if this face held that side in the source and the
                    // clone's side is still free, so a clone made by a neighbour keeps that
                    // neighbour's side.
                    if (e.PrimaryFace == this && ce.PrimaryFace == null) ce.SetPrimary(res, e.PrimaryCurve2D?.Clone(), e.Forward(this));
                    // Passing the secondary curve to Forward reads the direction of that
                    // particular use, which matters for a seam where both sides belong to this
                    // face.
                    if (e.SecondaryFace == this && ce.SecondaryFace == null) ce.SetSecondary(res, e.SecondaryCurve2D?.Clone(), e.Forward(this, e.SecondaryCurve2D));
                    cloned[i] = ce;
                }
                return cloned;
            }
            res.outline = CloneLoop(outline);
            // A null holes array in the source becomes an empty array in the clone.
            res.holes = holes == null ? new Edge[0][] : holes.Select(h => CloneLoop(h)).ToArray();
            return res;
        }
        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            // Cloning the source first gives this face edges and vertices of its own, not shared
            // with the source face.
            Face copy = (Face)((Face)toCopyFrom).Clone();
            using (new Changing(this))
            {
                surface = copy.surface;
                outline = copy.outline;
                holes = copy.holes;
                orientedOutward = copy.orientedOutward;
                foreach (Edge edge in AllEdges)
                {
                    // The cloned edges still point at the temporary copy; each is moved to this
                    // face and given this face as owner.
                    edge.ReplaceFace(copy, this);
                    edge.Owner = this;
                }
                InvalidateSecondaryData();
            }
        }
        /// <summary>
        /// Fields that the info does not contain keep the values set by the default constructor.
        /// </summary>
        protected Face(SerializationInfo info, StreamingContext context) : this()
        {
            foreach (SerializationEntry entry in info)
            {   // drawings written before this constructor hold all fields under their own names (surface, colorDef, ...)
                // Names are compared in lower case, so the capitalised names written by
                // GetObjectData and lower-case names both match. Unknown entries are ignored.
                switch (entry.Name.ToLowerInvariant())
                {
                    case "surface": surface = (ISurface)entry.Value; break;
                    case "outline": outline = (Edge[])entry.Value; break;
                    case "holes": holes = (Edge[][])entry.Value; break;
                    case "orientedoutward": orientedOutward = (bool)entry.Value; break;
                    case "name": name = (string)entry.Value; break;
                    case "colordef": colorDef = (ColorDef)entry.Value; break;
                    case "transparency": transparency = (int)entry.Value; break;
                }
            }
        }
        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            // The names must stay in step with the lower-cased cases of the serialization
            // constructor.
            info.AddValue("Surface", surface);
            info.AddValue("Outline", outline);
            info.AddValue("Holes", holes);
            info.AddValue("OrientedOutward", orientedOutward);
            info.AddValue("Name", name);
            info.AddValue("ColorDef", colorDef);
            info.AddValue("Transparency", transparency);
        }
        public void OnDeserialization(object sender)
        {
            // Both triangulation methods and FreeCachedMemory lock these objects, and a lock on
            // null throws, so a deserialized face must have them before it is drawn or cleared.
            if (lockTriangulationRecalc == null) lockTriangulationRecalc = new object();
            if (lockTriangulationData == null) lockTriangulationData = new object();
        }
        public void SerializationDone(JsonSerialize jsonSerialize)
        {
            // The JSON path reuses the same repair of the lock objects.
            OnDeserialization(jsonSerialize);
        }
        public int Export(ExportStep export, bool topLevel)
        {
            // A face exported on its own goes through ExportSingleFace; a face inside a larger
            // object goes through ExportFace.
            return topLevel ? export.ExportSingleFace(this) : export.ExportFace(this);
        }
        public Face CloneWithVertices()
        {
            // Fresh maps make the vertices new objects as well, the same as Clone.
            return (Face)Clone();
        }
        public override void Modify(ModOp m)
        {
            using (new Changing(this))
            {
                // Edges shared with a neighbouring face are shared objects, so the neighbour sees
                // the changed 3D curves too.
                foreach (Edge edge in AllEdges) edge.Curve3D?.Modify(m);
                // Vertices is deduplicated, so a vertex used by several edges is moved once.
                foreach (Vertex v in Vertices) v.Position = m * v.Position;
                // The surface is changed last; on a mirroring ModOp, ModifySurfaceOnly also turns
                // the face so its normal keeps its side.
                ModifySurfaceOnly(m);
            }
        }
        public override BoundingCube GetBoundingCube()
        {
            // Starts from the extents of the edge curves. Edges without a 3D curve add nothing.
            BoundingCube res = BoundingCube.EmptyBoundingCube;
            foreach (Edge edge in AllEdges)
            {
                if (edge.Curve3D != null) res.MinMax(edge.Curve3D.GetExtent());
            }
            // A planar face never leaves the box of its boundary: every line through an inner
            // point meets the boundary on both sides. A curved face can bulge out, so it is
            // sampled.
            if (!(surface is PlaneSurface) && surface != null && outline != null)
            {   // the inner of a curved face may bulge out of the extent of its edges
                BoundingRect dom = Domain;
                for (int i = 0; i <= 8; i++)
                {
                    for (int j = 0; j <= 8; j++)
                    {
                        // A 9 by 9 grid over the uv domain. Example: domain [0,2]×[0,1] gives u
                        // steps of 0.25 and v steps of 0.125, 81 samples, of which only those
                        // inside the area are added.
                        GeoPoint2D uv = new GeoPoint2D(dom.Left + i * dom.Width / 8.0, dom.Bottom + j * dom.Height / 8.0);
                        if (Area.Contains(uv, true)) res.MinMax(surface.PointAt(uv));
                    }
                }
            }
            return res;
        }
        public bool CheckConsistency()
        {
            // The failure text is thrown away.
            return CheckTopologicalConsistency(out string _);
        }
        public bool CheckTopologicalConsistency(out string failure)
        {
            failure = null;
            // Without a surface or outline nothing can be checked, so the face is reported
            // inconsistent with this reason.
            if (surface == null || outline == null || outline.Length == 0)
            {
                failure = "no surface or no outline";
                return false;
            }
            BoundingRect dom = Domain;
            // The tolerance scales with the domain. Example: a 200 × 50 domain gives max(eps,
            // 2e-4).
            double tol = Math.Max(Precision.eps, Math.Max(dom.Width, dom.Height) * 1e-6);
            foreach (Edge[] loop in new Edge[][] { outline }.Concat(holes ?? new Edge[0][]))
            {
                // LoopCurves gives each use of a seam its own curve, so the closure test compares
                // the curves the loop really uses.
                ICurve2D[] c = LoopCurves(loop);
                for (int i = 0; i < loop.Length; i++)
                {
                    if (c[i] == null || Array.IndexOf(loop[i].Faces, this) < 0)
                    {
                        failure = "edge " + i + " does not belong to the face";
                        return false;
                    }
                    // The last curve is compared with the first, so the loop must also close
                    // around.
                    if ((c[i].EndPoint | c[(i + 1) % c.Length].StartPoint) > tol)
                    {
                        failure = "loop is not closed after edge " + i;
                        return false;
                    }
                    // An edge's end in loop direction is Vertex2 when the face uses it forward and
                    // Vertex1 otherwise; the next edge's start is chosen the same way.
                    Vertex end = loop[i].Forward(this, c[i]) ? loop[i].Vertex2 : loop[i].Vertex1;
                    Edge next = loop[(i + 1) % loop.Length];
                    Vertex start = next.Forward(this, c[(i + 1) % c.Length]) ? next.Vertex1 : next.Vertex2;
                    // A missing vertex on either side skips the vertex test; only two different,
                    // non-null vertices fail.
                    if (end != null && start != null && end != start)
                    {
                        failure = "edges " + i + " and " + (i + 1) % loop.Length + " do not share a vertex";
                        return false;
                    }
                }
            }
            return true;
        }
        internal static void CheckOutlineDirection(Face face, Edge[] outline, double uPeriod, double vPeriod, Edge[] holes)
        {
            // The given arrays are oriented in place: the outline counterclockwise, and all the
            // given hole edges together as one clockwise loop. The face's own loop fields are not
            // set here.
            face.OrientLoop(outline, true);
            if (holes != null && holes.Length > 0) face.OrientLoop(holes, false);
            face.InvalidateSecondaryData();
        }
        /// <summary>
        /// Joins the consecutive edges of the loops that continue each other between this face and the same other face
        /// (collinear lines, arcs of one circle), where no other edge meets them.
        /// </summary>
        public void CombineConnectedSameSurfaceEdges()
        {
            // Each call joins at most one pair and then returns, because the join replaced the
            // loop arrays; the loop stops when a full scan finds nothing to join.
            while (JoinFirstContinuingEdges(Precision.eps, false)) { }
        }
        /// <summary>
        /// On a planar face: joins the first two consecutive collinear line edges (within <paramref name="tolerance"/>) that
        /// no other edge meets; true if two edges were joined.
        /// </summary>
        internal bool IxviToCombineAdjacentCollinearPlanarEdges(double tolerance)
        {
            // Checking the surface type first skips the scan entirely for curved faces.
            return surface is PlaneSurface && JoinFirstContinuingEdges(tolerance, true);
        }
        /// <summary>
        /// Joins the first two consecutive edges of a loop which meet at a vertex used by no other edge, lie between this
        /// face and the same other face and continue each other (only lines, if <paramref name="linesOnly"/>). The first
        /// edge keeps its direction and takes the far vertex of the second one, which leaves both faces.
        /// </summary>
        internal bool JoinFirstContinuingEdges(double precision, bool linesOnly)
        {
            foreach (Edge[] loop in new Edge[][] { outline }.Concat(holes ?? new Edge[0][]))
            {
                // A loop of two edges is left alone, so no loop is reduced to a single edge.
                for (int i = 0; loop != null && i < loop.Length && loop.Length > 2; i++)
                {
                    Edge a = loop[i], b = loop[(i + 1) % loop.Length];
                    Vertex v = a.EndVertex(this);
                    Face other = a.OtherFace(this);
                    // The pair is joined only if: the edges differ; neither is a seam; both have
                    // 3D curves; a's end on this face is b's start; no third edge uses that
                    // vertex; and both edges border the same other face, which may be null for
                    // open edges.
                    if (a == b || a.IsSeam() || b.IsSeam() || a.Curve3D == null || b.Curve3D == null || v == null || b.StartVertex(this) != v || v.AllEdges.Length != 2 || b.OtherFace(this) != other) continue;
                    if (linesOnly && !(a.Curve3D is Line && b.Curve3D is Line)) continue;
                    // Clones turned into this face's direction run head to tail, which Combine
                    // needs; the originals stay untouched until the join is known to succeed.
                    ICurve ca = a.Curve3D.Clone(), cb = b.Curve3D.Clone();
                    if (!a.Forward(this)) ca.Reverse();
                    if (!b.Forward(this)) cb.Reverse();
                    ICurve joined = Curves.Combine(ca, cb, precision);
                    // Null means the curves do not continue each other. A Path means they could
                    // only be chained, not merged into one curve. Either way this pair is skipped.
                    if (joined == null || joined is Path) continue;
                    // The joined curve is turned back to a's own direction, so a's direction flags
                    // on both faces stay valid.
                    if (!a.Forward(this)) joined.Reverse();
                    Vertex far = b.EndVertex(this);
                    foreach (Face f in a.Faces)
                    {
                        ICurve2D old = a.Curve2D(f);
                        // Each face of a gets a fresh 2D curve for the longer curve. On periodic
                        // surfaces it is moved to start where a's old curve started, keeping it in
                        // the same period as the rest of that face's loop.
                        ICurve2D c2d = f.GetProjectedCurve(joined, a.Forward(f));
                        if (f.surface.IsUPeriodic || f.surface.IsVPeriodic) SurfaceHelper.AdjustPeriodicStartPoint(f.surface, old.StartPoint, c2d);
                        a.RemapFacePreservingCurve3D(f, f, c2d, a.Forward(f));
                    }
                    a.Curve3D = joined;
                    // a now ends where b ended; the middle vertex is no longer used by a.
                    a.ReplaceVertex(v, far);
                    // b leaves the loops of both faces without reorienting them; RemoveEdge also
                    // invalidates the caches.
                    RemoveEdge(b, false);
                    other?.RemoveEdge(b, false);
                    b.DisconnectFromVertices();
                    // Returns at once, because the loops just enumerated have been replaced.
                    return true;
                }
            }
            return false;
        }
        public void DisconnectAllEdges()
        {
            // Each edge drops this face. An edge left without a primary face is also cut from its
            // vertices, so no vertex keeps pointing at it.
            foreach (Edge edge in AllEdges)
            {
                edge.RemoveFace(this);
                if (edge.PrimaryFace == null) edge.DisconnectFromVertices();
            }
        }
        public List<Edge> FindEdges(GeoPoint2D uv)
        {
            // Same tolerance as CheckTopologicalConsistency: the larger side of the domain times
            // 1e-6, at least eps.
            BoundingRect dom = Domain;
            double tol = Math.Max(Precision.eps, Math.Max(dom.Width, dom.Height) * 1e-6);
            List<Edge> res = new List<Edge>();
            foreach (Edge edge in AllEdges)
            {
                ICurve2D c = edge.Curve2D(this);
                // The Contains check keeps an edge from being listed twice; AllEdges lists a seam
                // once for each use.
                if (c != null && c.MinDistance(uv) < tol && !res.Contains(edge)) res.Add(edge);
                // A seam's second curve lies elsewhere in (u,v), so it is tested as well.
                if (edge.IsSeam() && edge.SecondaryCurve2D != null && edge.SecondaryCurve2D.MinDistance(uv) < tol && !res.Contains(edge)) res.Add(edge);
            }
            return res;
        }
        /// <summary>
        /// The 2d curves of the edges on this face (in the direction the face uses them).
        /// </summary>
        public ICurve2D[] Get2DCurves(List<Edge> edges)
        {
            // Each edge gives its single curve on this face in the given order; the seam
            // assignment of LoopCurves is not applied here.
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
                // Returns the uv after Contains has moved it into the face's domain, not the
                // surface's raw value.
                if (Contains(ref uv, true)) res.Add(uv);
            }
            return res.ToArray();
        }
        /// <summary>
        /// The face on the surface offset by <paramref name="dist"/> (along the surface normal) with the same (u,v) loops:
        /// edge for edge in the same order, the new edges between the new vertices of the map (vertices not in the map
        /// are moved along the normal).
        /// </summary>
        public Face GetOffset(double dist, IReadOnlyDictionary<Vertex, Vertex> vertices)
        {
            ISurface offsetSurface = surface?.GetOffsetSurface(dist);
            // Null if the surface has no offset surface or the face has no outline.
            if (offsetSurface == null || outline == null) return null;
            Face res = Construct();
            res.surface = offsetSurface;
            res.orientedOutward = orientedOutward;
            res.name = name;
            res.CopyAttributes(this);
            res.colorDef = colorDef;
            res.transparency = transparency;
            Dictionary<Vertex, Vertex> moved = new Dictionary<Vertex, Vertex>();
            Dictionary<Edge, Edge> offsetEdges = new Dictionary<Edge, Edge>();
            // A vertex found in the caller's map is used as it is. Any other vertex is projected
            // to (u,v) and evaluated on the offset surface, once, because the moved map remembers
            // it for every edge that shares it.
            Vertex MapVertex(Vertex v)
            {
                if (v == null) return null;
                if (vertices != null && vertices.TryGetValue(v, out Vertex nv)) return nv;
                if (!moved.TryGetValue(v, out nv)) moved[v] = nv = new Vertex(offsetSurface.PointAt(surface.PositionOf(v.Position)));
                return nv;
            }
            Edge[] OffsetLoop(Edge[] loop)
            {
                Edge[] offsetLoop = new Edge[loop.Length];
                for (int i = 0; i < loop.Length; i++)
                {
                    Edge e = loop[i];
                    if (!offsetEdges.TryGetValue(e, out Edge oe))
                    {
                        // the 3D curve on the offset surface follows the 2D curve in the direction of the old 3D curve
                        bool onPrimary = e.PrimaryFace == this;
                        // The 2D curves are taken over unchanged, so this relies on the offset
                        // surface using the same (u,v) system as the original.
                        ICurve2D c2d = onPrimary ? e.PrimaryCurve2D : e.SecondaryCurve2D;
                        ICurve2D along = c2d?.Clone();
                        // The 2D curve is turned into the direction of the old 3D curve, so the
                        // new 3D curve runs the same way and the copied direction flags stay
                        // valid.
                        if (along != null && !e.Forward(this, c2d)) along.Reverse();
                        oe = new Edge(res, e.Curve3D == null || along == null ? null : Make3dCurveOn(offsetSurface, along));
                        // Both sides are copied when both belong to this face (a seam), each with
                        // its own curve and direction.
                        if (e.PrimaryFace == this) oe.SetFace(res, e.PrimaryCurve2D?.Clone(), e.Forward(this, e.PrimaryCurve2D));
                        if (e.SecondaryFace == this) oe.SetFace(res, e.SecondaryCurve2D?.Clone(), e.Forward(this, e.SecondaryCurve2D));
                        oe.SetVertices(MapVertex(e.Vertex1), MapVertex(e.Vertex2));
                        // The map makes an edge used twice in the face, such as a seam, become one
                        // offset edge.
                        offsetEdges[e] = oe;
                    }
                    offsetLoop[i] = oe;
                }
                return offsetLoop;
            }
            res.outline = OffsetLoop(outline);
            res.holes = holes == null ? new Edge[0][] : holes.Select(h => OffsetLoop(h)).ToArray();
            return res;
        }
        public ICurve[] GetPlaneIntersection(PlaneSurface pl)
        {
            List<ICurve> res = new List<ICurve>();
            BoundingRect dom = Domain;
            // Intersects over the whole rectangle of the domain; cutting to the actual area
            // happens below.
            IDualSurfaceCurve[] dsc = surface.GetPlaneIntersection(pl, dom.Left, dom.Right, dom.Bottom, dom.Top, Precision.eps);
            if (dsc == null) return res.ToArray();
            foreach (IDualSurfaceCurve c in dsc)
            {
                ICurve2D c2d = c.Curve2D1;
                if (c2d == null || c.Curve3D == null) continue;
                // Clip returns pairs of normalized curve parameters for the parts inside the area.
                // Example: {0, 0.4, 0.7, 1} gives two pieces, 0–0.4 and 0.7–1.
                double[] parts = Area.Clip(c2d, true);
                for (int i = 0; i + 1 < parts.Length; i += 2)
                {
                    // Pieces shorter than 1e-9 in parameter are dropped as touch points.
                    if (parts[i + 1] - parts[i] < 1e-9) continue;
                    ICurve2D piece = c2d.Trim(parts[i], parts[i + 1]);
                    ICurve c3 = c.Curve3D.Clone();
                    // 2D and 3D parameters differ, so the 3D parameters are found by projecting
                    // the piece's end points. Min and max are taken because the two curves may run
                    // in opposite directions.
                    double p0 = c3.PositionOf(surface.PointAt(piece.StartPoint)), p1 = c3.PositionOf(surface.PointAt(piece.EndPoint));
                    // A piece that covers the whole 2D curve keeps the untrimmed 3D curve.
                    if (parts[i] > 0.0 || parts[i + 1] < 1.0) c3.Trim(Math.Min(p0, p1), Math.Max(p0, p1));
                    res.Add(c3);
                }
            }
            return res.ToArray();
        }
        /// <summary>
        /// The curve projected into the uv system of the surface, reversed if the face uses it backwards.
        /// </summary>
        public ICurve2D GetProjectedCurve(ICurve curve, bool forward)
        {
            // The surface projects in its own direction; reversing afterwards makes the curve
            // follow the face's use of the edge.
            ICurve2D res = surface.GetProjectedCurve(curve, Precision.eps);
            if (res != null && !forward) res.Reverse();
            return res;
        }
        /// <summary>
        /// The triangulation of the face with the given precision (computed if needed).
        /// </summary>
        public void GetTriangulation(double precision, out GeoPoint[] trianglePoint, out GeoPoint2D[] triangleUVPoint, out int[] triangleIndex, out BoundingCube triangleExtent)
        {
            // May compute the triangulation. Without a surface or outline nothing is computed and
            // the outputs may be null.
            TryAssureTriangles(precision);
            lock (lockTriangulationData)
            {
                // Read under the data lock so all four arrays come from the same triangulation.
                // These are the cached arrays themselves, not copies.
                trianglePoint = this.trianglePoint;
                triangleUVPoint = this.triangleUVPoint;
                triangleIndex = this.triangleIndex;
                triangleExtent = this.triangleExtent;
            }
        }
        public GeoPoint2D[][] GetUVOutline(double precision)
        {
            List<GeoPoint2D[]> res = new List<GeoPoint2D[]>();
            // The outline polygon comes first, followed by one polygon for each hole in index
            // order.
            foreach (Edge[] loop in new Edge[][] { outline }.Concat(holes ?? new Edge[0][])) res.Add(LoopPolygon(loop, precision).ToArray());
            return res.ToArray();
        }
        public bool IsFillet()
        {
            // Only cylinder, torus and sphere faces qualify, and only with at least two tangential
            // edges.
            if (!(surface is CylindricalSurface || surface is ToroidalSurface || surface is SphericalSurface)) return false;
            return AllEdges.Count(e => e.IsTangentialEdge()) >= 2;
        }
        internal bool IxviToFindBoundaryEdgeChain(GeoPoint start, GeoPoint end, double tolerance, int minimumEdgeCount, int maximumEdgeCount, out Edge[] edges, out bool isForward)
        {
            edges = null;
            isForward = true;
            // The first loop holding a match decides, outline before holes.
            foreach (Edge[] loop in new Edge[][] { outline }.Concat(holes ?? new Edge[0][]))
            {
                if (loop == null || loop.Length == 0) continue;
                ICurve2D[] c = LoopCurves(loop);
                int n = loop.Length;
                GeoPoint LoopStart(int i) => loop[i].Forward(this, c[i]) ? loop[i].Curve3D.StartPoint : loop[i].Curve3D.EndPoint;
                GeoPoint LoopEnd(int i) => loop[i].Forward(this, c[i]) ? loop[i].Curve3D.EndPoint : loop[i].Curve3D.StartPoint;
                // Loops with an edge lacking a 3D curve are skipped, because LoopStart and LoopEnd
                // read 3D end points.
                if (loop.Any(e => e.Curve3D == null)) continue;
                for (int i = 0; i < n; i++)
                {
                    for (int dir = 0; dir < 2; dir++)
                    {
                        bool forward = dir == 0;
                        // Forward, the run starts at edge i's start in loop direction; backward,
                        // it starts at edge i's end and walks against the loop.
                        if (((forward ? LoopStart(i) : LoopEnd(i)) | start) > tolerance) continue;
                        List<Edge> run = new List<Edge>();
                        // At most maximumEdgeCount edges (at least one, never more than the loop).
                        // Example: 6 edges, maximum 3, i = 4: forward visits 4, 5, 0; backward
                        // visits 4, 3, 2.
                        for (int k = 0; k < Math.Min(n, Math.Max(1, maximumEdgeCount)); k++)
                        {
                            int ind = forward ? (i + k) % n : (i - k + n) % n;
                            run.Add(loop[ind]);
                            // The first run whose far end reaches end within tolerance and holds
                            // at least minimumEdgeCount edges wins. The edges are in walk order,
                            // and isForward tells which way was walked.
                            if (((forward ? LoopEnd(ind) : LoopStart(ind)) | end) <= tolerance && run.Count >= minimumEdgeCount)
                            {
                                edges = run.ToArray();
                                isForward = forward;
                                return true;
                            }
                        }
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// On a periodic surface: moves the 2D curves of each loop by whole periods so that each one starts where the one
        /// before ends, and each hole into the periods of the outline. False (with the reason) if a curve is missing or a
        /// loop runs round a period instead of closing.
        /// </summary>
        internal bool IxviToNormalizePeriodicBoundaryPCurves(double tolerance, out string failure)
        {
            failure = null;
            if (surface == null || outline == null)
            {
                failure = "no surface or no outline";
                return false;
            }
            // Nothing to do on a non-periodic surface, which counts as success.
            if (!surface.IsUPeriodic && !surface.IsVPeriodic) return true;
            BoundingRect outlineExtent = BoundingRect.EmptyBoundingRect;
            foreach (Edge[] loop in new Edge[][] { outline }.Concat(holes ?? new Edge[0][]))
            {
                if (loop == null || loop.Length == 0) continue;
                ICurve2D[] c = LoopCurves(loop);
                if (c.Any(x => x == null))
                {
                    failure = "an edge has no 2d curve on the face";
                    return false;
                }
                // Each curve is moved by whole periods to start where the one before it ends,
                // chaining the loop within one period sheet.
                for (int i = 1; i < c.Length; i++) SurfaceHelper.AdjustPeriodicStartPoint(surface, c[i - 1].EndPoint, c[i]);
                GeoVector2D gap = c[c.Length - 1].EndPoint - c[0].StartPoint;
                // After chaining, a closing gap larger than half a period means the loop winds
                // around the surface. Example: u period 2π and gap.x ≈ 6.28 > π, so the loop is
                // rejected.
                if ((surface.IsUPeriodic && Math.Abs(gap.x) > surface.UPeriod / 2.0) || (surface.IsVPeriodic && Math.Abs(gap.y) > surface.VPeriod / 2.0))
                {
                    failure = "loop of " + c.Length + " curves runs round the period (gap " + gap.x + ", " + gap.y + ")";
                    return false;
                }
                BoundingRect ext = BoundingRect.EmptyBoundingRect;
                foreach (ICurve2D curve in c) ext.MinMax(curve.GetExtent());
                // The first non-empty loop, normally the outline, becomes the reference extent for
                // the holes that follow.
                if (outlineExtent.IsEmpty()) outlineExtent = ext;
                else
                {
                    GeoPoint2D center = ext.GetCenter(), target = center;
                    // The hole's center is moved by whole periods toward the outline's center. If
                    // it moved, all the hole's curves shift by the same amount, so the hole stays
                    // closed.
                    SurfaceHelper.AdjustPeriodicStartPoint(surface, outlineExtent.GetCenter(), ref target);
                    if (target != center) foreach (ICurve2D curve in c) curve.Move(target.x - center.x, target.y - center.y);
                }
            }
            // The 2D curves moved, so the (u,v) positions cached on the vertices for this face are
            // dropped.
            foreach (Vertex v in Vertices) v.RemovePositionOnFace(this);
            InvalidateSecondaryData();
            return true;
        }
        internal bool IxviToReplaceBoundaryEdgeChain(Edge[] chain, Edge replacement)
        {
            // Fails without a chain or without a 3D curve on the replacement.
            if (chain == null || chain.Length == 0 || replacement?.Curve3D == null) return false;
            foreach (Edge[] loop in new Edge[][] { outline }.Concat(holes ?? new Edge[0][]).ToArray())
            {
                // Only a loop that holds every edge of the chain is used. The chain is taken to be
                // consecutive in that loop.
                if (loop == null || !chain.All(e => Array.IndexOf(loop, e) >= 0)) continue;
                ICurve2D[] c = LoopCurves(loop);
                int n = loop.Length;
                // the chain in the order of the loop
                int first = -1;
                // The chain begins at the edge whose predecessor in the loop is not in the chain.
                // If the chain is the whole loop, none qualifies and the method returns false.
                for (int i = 0; i < n && first < 0; i++)
                {
                    if (Array.IndexOf(chain, loop[i]) >= 0 && Array.IndexOf(chain, loop[(i - 1 + n) % n]) < 0) first = i;
                }
                if (first < 0) return false;
                GeoPoint chainStart = loop[first].Forward(this, c[first]) ? loop[first].Curve3D.StartPoint : loop[first].Curve3D.EndPoint;
                // The replacement runs forward on this face when its start point is at least as
                // near to the chain's start as its end point is.
                bool forward = (replacement.Curve3D.StartPoint | chainStart) <= (replacement.Curve3D.EndPoint | chainStart);
                Vertex startVertex = loop[first].Forward(this, c[first]) ? loop[first].Vertex1 : loop[first].Vertex2;
                int last = (first + chain.Length - 1) % n;
                Vertex endVertex = loop[last].Forward(this, c[last]) ? loop[last].Vertex2 : loop[last].Vertex1;
                List<Edge> newLoop = new List<Edge>();
                // The new loop starts with the replacement and then continues after the chain.
                // Example: n = 6, chain at 2 and 3: first = 2, so k = 1 (index 3) is skipped and
                // the loop is replacement, 4, 5, 0, 1.
                for (int k = 0; k < n; k++)
                {
                    int ind = (first + k) % n;
                    if (k == 0) newLoop.Add(replacement);
                    else if (k < chain.Length) continue;
                    else newLoop.Add(loop[ind]);
                }
                ICurve2D c2d = GetProjectedCurve(replacement.Curve3D, forward);
                // On periodic surfaces the new 2D curve is moved into the period of the chain's
                // first curve, so it joins the neighbours in (u,v).
                if (surface.IsUPeriodic || surface.IsVPeriodic) SurfaceHelper.AdjustPeriodic(surface, c[first].GetExtent(), c2d);
                if (Array.IndexOf(replacement.Faces, this) < 0) replacement.SetFace(this, c2d, forward);
                // A replacement without vertices takes the chain's outer vertices, ordered by its
                // own direction.
                if (replacement.Vertex1 == null && replacement.Vertex2 == null) replacement.SetVertices(forward ? startVertex : endVertex, forward ? endVertex : startVertex);
                foreach (Edge e in chain) e.RemoveFace(this);
                IxviToReplaceLoopReference(loop, newLoop.ToArray());
                return true;
            }
            return false;
        }
        internal bool IxviToReplaceBoundaryEdgeReference(Edge oldEdge, Edge newEdge)
        {
            // Every use is replaced in place, for example both uses of a seam. The edges' face
            // links are not changed here; only the loop arrays are.
            bool found = false;
            foreach (Edge[] loop in new Edge[][] { outline }.Concat(holes ?? new Edge[0][]))
            {
                if (loop == null) continue;
                for (int i = 0; i < loop.Length; i++)
                {
                    if (loop[i] == oldEdge)
                    {
                        loop[i] = newEdge;
                        found = true;
                    }
                }
            }
            if (found) InvalidateSecondaryData();
            return found;
        }
        /// <summary>
        /// Reverses the normal of the surface: edges, vertices and loops stay, their 2D curves are mapped into the new (u,v)
        /// system. False (with the reason) if the face is not consistent afterwards.
        /// </summary>
        internal bool IxviToReverseSurfaceNormalKeepingValidatedTopology(out string reason)
        {
            reason = null;
            if (surface == null)
            {
                reason = "no surface";
                return false;
            }
            // The reversal itself does not fail; the consistency check afterwards decides the
            // result and supplies the reason.
            MakeInverseOrientation();
            return CheckTopologicalConsistency(out reason);
        }
        public static Face MakeFace(ISurface surface, SimpleShape shape)
        {
            // The outline becomes loop 0 and the holes follow, which is the order MakeFace with
            // loops expects.
            List<List<ICurve2D>> loops = new List<List<ICurve2D>> { new List<ICurve2D>(shape.Outline.Segments) };
            for (int i = 0; i < shape.NumHoles; i++) loops.Add(new List<ICurve2D>(shape.Hole(i).Segments));
            return MakeFace(surface, loops);
        }
        public static Face MakeFace(ISurface surface, BoundingRect domain)
        {
            // A rectangle in (u,v) becomes a face with four edges.
            return MakeFace(surface, new SimpleShape(Border.MakeRectangle(domain.Left, domain.Right, domain.Bottom, domain.Top)));
        }
        /// <summary>
        /// Makes a face on the surface bounded by the closed loop of 3d curves (which lie on the surface).
        /// </summary>
        public static Face MakeFace(ISurface surface, ICurve[] outline)
        {
            // A single loop, so the face has no holes.
            return FromEdges(surface, new ICurve[][] { outline });
        }
        public static Face MakeFace(ISurface surface, List<List<ICurve2D>> loops)
        {
            // Loop 0 is taken as the outline without comparing areas, so loops must hold at least
            // one entry with the outline first.
            Face res = Construct();
            Edge[][] edges = new Edge[loops.Count][];
            for (int i = 0; i < loops.Count; i++)
            {
                edges[i] = new Edge[loops[i].Count];
                for (int j = 0; j < loops[i].Count; j++)
                {
                    // Cloned so that the face owns its 2D curve while the caller's list stays
                    // unchanged.
                    ICurve2D c2d = loops[i][j].Clone();
                    // The 3D curve is made from the 2D curve, so the edge is exact on the surface.
                    // Each edge starts with this face as its only face, forward.
                    edges[i][j] = new Edge(res, Make3dCurveOn(surface, c2d), res, c2d, true);
                }
            }
            // checkOrientation true makes Set chain the loops, wind them, and connect their
            // vertices.
            res.Set(surface, edges[0], edges.Skip(1).ToArray(), false, true);
            return res;
        }
        internal static Face[] MakeFacesFromStepAdvancedFace(ISurface surface, List<List<StepEdgeDescriptor>> loops, bool sameSense, double precision)
        {
            // Delegates to the STEP import, which may return several faces for one advanced face.
            return ImportStep.MakeFace(surface, loops, sameSense, precision);
        }
        public static Face FromEdges(ISurface surface, ICurve[][] loops)
        {
            Face res = Construct();
            Edge[][] edges = new Edge[loops.Length][];
            BoundingRect reference = BoundingRect.EmptyBoundingRect;
            for (int i = 0; i < loops.Length; i++)
            {
                edges[i] = new Edge[loops[i].Length];
                for (int j = 0; j < loops[i].Length; j++)
                {
                    // Each 3D curve is projected onto the surface with precision eps.
                    ICurve2D c2d = surface.GetProjectedCurve(loops[i][j], Precision.eps);
                    if (surface.IsUPeriodic || surface.IsVPeriodic)
                    {
                        // near the curves so far: a seam at half a period from the first curve is taken on the face's side
                        SurfaceHelper.AdjustPeriodic(surface, reference, c2d);
                        // The reference rectangle grows with each curve, so every later curve is
                        // placed near the ones before it, even across loops.
                        reference.MinMax(c2d.GetExtent());
                    }
                    edges[i][j] = new Edge(res, loops[i][j].Clone(), res, c2d, true);
                }
                // a curve that is a point in 3d (a sphere's pole) runs in (u,v) from the end of the curve before it to the start of the one after it
                int n = loops[i].Length;
                // The 3D length decides. Example: a loop of three curves on a sphere, one of them
                // the pole with length 0: its 2D curve becomes a line from the previous curve's
                // end to the next curve's start.
                for (int j = 0; j < n; j++) if (loops[i][j].Length < Precision.eps) edges[i][j].PrimaryCurve2D = new Line2D(edges[i][(j + n - 1) % n].PrimaryCurve2D.EndPoint, edges[i][(j + 1) % n].PrimaryCurve2D.StartPoint);
            }
            res.Set(surface, edges[0], edges.Skip(1).ToArray(), false, true);
            return res;
        }
        public void MakeInverseOrientation()
        {
            // The surface returns the map from its old (u,v) to its new (u,v); the 2D curves are
            // taken through that same map.
            ModOp2D m = surface.ReverseOrientation();
            MapCurves2D(m);
            InvalidateSecondaryData();
        }
        internal void MakeInverseOrientationFromValidatedTopology()
        {
            MakeInverseOrientation();
        }
        internal void MakeTopologicalOrientation()
        {
            // Orients on the current surface without changing it: outline counterclockwise, holes
            // clockwise.
            OrientLoop(outline, true);
            if (holes != null) foreach (Edge[] hole in holes) OrientLoop(hole, false);
            InvalidateSecondaryData();
        }
        public void ReverseOrientation()
        {
            MakeInverseOrientation();
        }
        internal void ReverseOrientationFromValidatedTopology()
        {
            MakeInverseOrientation();
        }
        internal void ModifySurface(ISurface surface, ModOp2D m)
        {
            // m must map the old surface's (u,v) onto the new one's, or the curves no longer lie
            // on the face.
            this.surface = surface;
            MapCurves2D(m);
            InvalidateSecondaryData();
        }
        internal void NormalizeAnalyticPlanarLoopWinding(bool outward)
        {
            // Only planar faces are rewound; for other surfaces the call does nothing.
            if (!(surface is PlaneSurface)) return;
            OrientLoop(outline, true);
            if (holes != null) foreach (Edge[] hole in holes) OrientLoop(hole, false);
            InvalidateSecondaryData();
        }
        public void PreCalcTriangulation(double precision)
        {
            TryAssureTriangles(precision);
        }
        public void RemoveEdge(Edge edge, bool connect)
        {
            // ToArray takes a snapshot of the loops, because replacing a loop changes the outline
            // field or the holes array while they are being walked.
            foreach (Edge[] loop in new Edge[][] { outline }.Concat(holes ?? new Edge[0][]).ToArray())
            {
                // Every use of the edge in a loop is removed, both uses of a seam included. No new
                // geometry closes the gap.
                if (Array.IndexOf(loop, edge) >= 0) IxviToReplaceLoopReference(loop, loop.Where(e => e != edge).ToArray());
            }
            edge.RemoveFace(this);
            // With connect, the remaining loops are oriented again.
            if (connect) MakeTopologicalOrientation();
            InvalidateSecondaryData();
        }
        public bool ReplaceEdge(Edge toReplace, Edge replaceWith)
        {
            // Uses eps as the precision.
            return ReplaceEdge(toReplace, replaceWith, Precision.eps);
        }
        public bool ReplaceEdge(Edge toReplace, Edge replaceWith, double precision)
        {
            if (!UseEdge(toReplace)) return false;
            bool forward = toReplace.Forward(this);
            // The direction starts from the old edge's flag and flips when the new start lies
            // farther from the old start than from the old end, by more than precision. Example:
            // old edge A→B and new start at B: |B−A| > 0 + precision, so it flips.
            if (replaceWith.Curve3D != null && toReplace.Curve3D != null && (replaceWith.Curve3D.StartPoint | toReplace.Curve3D.StartPoint) > (replaceWith.Curve3D.StartPoint | toReplace.Curve3D.EndPoint) + precision) forward = !forward;
            return ReplaceEdgeKnownDirection(toReplace, replaceWith, forward, false, precision);
        }
        public void ReplaceEdge(Edge toReplace, Edge[] replaceWith, bool forward)
        {
            foreach (Edge[] loop in new Edge[][] { outline }.Concat(holes ?? new Edge[0][]).ToArray())
            {
                // Only the first use in each loop is replaced.
                int ind = Array.IndexOf(loop, toReplace);
                if (ind < 0) continue;
                List<Edge> newLoop = new List<Edge>(loop);
                newLoop.RemoveAt(ind);
                // The new edges go in at the old position, in the order given; all of them take
                // the same direction on the face.
                newLoop.InsertRange(ind, replaceWith);
                foreach (Edge e in replaceWith)
                {
                    // An edge not yet on the face gets the projection of its 3D curve, turned by
                    // forward.
                    if (Array.IndexOf(e.Faces, this) < 0) e.SetFace(this, GetProjectedCurve(e.Curve3D, forward), forward);
                }
                IxviToReplaceLoopReference(loop, newLoop.ToArray());
            }
            toReplace.RemoveFace(this);
            InvalidateSecondaryData();
        }
        internal bool ReplaceEdgeKnownDirection(Edge toReplace, Edge replaceWith, bool forward, bool checkEndpoints, double tolerance, bool adjustCurve = false, ICurve2D pcurve = null, bool keepTopology = false)
        {
            // Fails when this face does not use the old edge or the new one has no 3D curve.
            // UseEdge may also connect an open neighbour first.
            if (!UseEdge(toReplace) || replaceWith?.Curve3D == null) return false;
            if (checkEndpoints && toReplace.Curve3D != null)
            {
                // With checkEndpoints, the new edge's ends, in face direction, must each lie
                // within tolerance of the old edge's ends.
                GeoPoint s = forward ? replaceWith.Curve3D.StartPoint : replaceWith.Curve3D.EndPoint;
                GeoPoint e = forward ? replaceWith.Curve3D.EndPoint : replaceWith.Curve3D.StartPoint;
                GeoPoint os = toReplace.Forward(this) ? toReplace.Curve3D.StartPoint : toReplace.Curve3D.EndPoint;
                GeoPoint oe = toReplace.Forward(this) ? toReplace.Curve3D.EndPoint : toReplace.Curve3D.StartPoint;
                if ((s | os) > tolerance || (e | oe) > tolerance) return false;
            }
            // A given pcurve is used as it is; otherwise the 3D curve is projected.
            ICurve2D c2d = pcurve ?? GetProjectedCurve(replaceWith.Curve3D, forward);
            ICurve2D old = toReplace.Curve2D(this);
            // On periodic surfaces the new curve is moved into the period of the old one, so the
            // loop stays chained.
            if (old != null && (surface.IsUPeriodic || surface.IsVPeriodic)) SurfaceHelper.AdjustPeriodic(surface, old.GetExtent(), c2d);
            // An edge already on this face keeps its existing 2D curve.
            if (Array.IndexOf(replaceWith.Faces, this) < 0) replaceWith.SetFace(this, c2d, forward);
            foreach (Edge[] loop in new Edge[][] { outline }.Concat(holes ?? new Edge[0][]))
            {
                int ind = Array.IndexOf(loop, toReplace);
                // The old edge is swapped out in place, at its first position in each loop, so the
                // loop order stays intact.
                if (ind >= 0) loop[ind] = replaceWith;
            }
            if (!keepTopology)
            {
                if (replaceWith.Vertex1 == null && replaceWith.Vertex2 == null && toReplace.Vertex1 != null)
                {
                    // If the new edge runs the same way as the old one on this face, it takes the
                    // vertices in the same order; otherwise they are swapped.
                    bool same = toReplace.Forward(this) == forward;
                    replaceWith.SetVertices(same ? toReplace.Vertex1 : toReplace.Vertex2, same ? toReplace.Vertex2 : toReplace.Vertex1);
                }
            }
            // the old edge's direction on this face is read above, so it leaves the face only now
            toReplace.RemoveFace(this);
            // The loops changed, so the caches are dropped.
            InvalidateSecondaryData();
            return true;
        }
        /// <summary>
        /// True if the other face lies on the same surface (same geometry, not necessarily the same object).
        /// </summary>
        public bool SameSurface(Face other)
        {
            if (other == null || other.surface == null || surface == null) return false;
            // The same surface object is the same geometry; otherwise SameGeometry compares the
            // surfaces over both domains, and the map it finds is not used.
            if (ReferenceEquals(surface, other.surface)) return true;
            return surface.SameGeometry(Domain, other.surface, other.Domain, Precision.eps, out ModOp2D _);
        }
        public void Set(ISurface surface, Edge[] outline, Edge[][] holes, bool orientedOutward, bool checkOrientation)
        {
            this.surface = surface;
            this.outline = outline;
            // A null holes array is stored as an empty one.
            this.holes = holes ?? new Edge[0][];
            this.orientedOutward = orientedOutward;
            foreach (Edge edge in AllEdges)
            {
                // Edges that already have an owner keep it.
                if (edge.Owner == null) edge.Owner = this;
            }
            // Without checkOrientation, every edge must already carry a 2D curve on this face;
            // otherwise LoopCurves yields nulls and those joints are skipped when connecting
            // vertices.
            if (checkOrientation)
            {
                OrientLoop(this.outline, true);
                foreach (Edge[] hole in this.holes) OrientLoop(hole, false);
            }
            // Each neighbouring pair in every loop ends up sharing one vertex.
            foreach (Edge[] loop in new Edge[][] { this.outline }.Concat(this.holes)) ConnectLoopVertices(loop);
            InvalidateSecondaryData();
        }
        public void Set(ISurface surface, Edge[][] loops, bool checkOrientation)
        {
            // The surface is set first because OrientLoop and LoopCurves below project onto it.
            this.surface = surface;
            int outer = 0;
            double maxArea = -1.0;
            for (int i = 0; i < loops.Length; i++)
            {
                // Each loop is wound counterclockwise first, so every loop's area has the same
                // sign before they are compared.
                OrientLoop(loops[i], true);
                double a = Math.Abs(Border.SignedArea(LoopCurves(loops[i])));
                // Strict comparison keeps the first loop on a tie. Example: areas 4, 1 and 0.5
                // make loop 0 the outline, and the other two become holes.
                if (a > maxArea)
                {
                    maxArea = a;
                    outer = i;
                }
            }
            // The face's current orientedOutward is kept. An empty loops array makes loops[0]
            // throw.
            Set(surface, loops[outer], loops.Where((l, i) => i != outer).ToArray(), orientedOutward, checkOrientation);
        }
        internal void SetSurfaceAndEdges(ISurface surface, Edge[] edges)
        {
            // One loop, no holes, with orientation checked.
            Set(surface, edges, null, orientedOutward, true);
        }
        /// <summary>
        /// Replaces the surface by its simpler (canonical) form, if it has one within <paramref name="precision"/>, turned
        /// to the same side; the 2D curves of the edges are projected onto it. True if the face was changed.
        /// </summary>
        public bool Simplify(double precision)
        {
            if (surface == null || outline == null) return false;
            // The canonical form is looked for over the face's domain only.
            ISurface canonical = surface.GetCanonicalForm(precision, Domain);
            // A canonical form of the same type is no simplification, so the face is left as it
            // is.
            if (canonical == null || canonical.GetType() == surface.GetType()) return false;
            GeoPoint2D inner = Area.GetSomeInnerPoint();
            GeoPoint p = surface.PointAt(inner);
            // Compared at one inner point: if the normals point to opposite sides, the canonical
            // surface is reversed before any projection, so the new curves are made in the
            // reversed (u,v) system.
            if (surface.GetNormal(inner) * canonical.GetNormal(canonical.PositionOf(p)) < 0.0) canonical.ReverseOrientation();
            // all new 2D curves first, so that a failure leaves the face as it is
            List<(Edge edge, ICurve2D old, ICurve2D c2d, bool forward)> replace = new List<(Edge, ICurve2D, ICurve2D, bool)>();
            foreach (Edge[] loop in new Edge[][] { outline }.Concat(holes ?? new Edge[0][]))
            {
                ICurve2D[] c = LoopCurves(loop);
                ICurve2D previous = null;
                for (int i = 0; i < loop.Length; i++)
                {
                    if (loop[i].Curve3D == null || c[i] == null) return false;
                    bool forward = loop[i].Forward(this, c[i]);
                    // Each 3D curve is projected onto the canonical surface with the caller's
                    // precision.
                    ICurve2D c2d = canonical.GetProjectedCurve(loop[i].Curve3D, precision);
                    if (c2d == null) return false;
                    if (!forward) c2d.Reverse();
                    // On periodic canonical surfaces each curve is chained to the end of the one
                    // before it in its loop.
                    if (previous != null && (canonical.IsUPeriodic || canonical.IsVPeriodic)) SurfaceHelper.AdjustPeriodicStartPoint(canonical, previous.EndPoint, c2d);
                    replace.Add((loop[i], c[i], c2d, forward));
                    previous = c2d;
                }
            }
            // Written only after every loop has been projected, so an early return leaves the face
            // unchanged.
            foreach ((Edge edge, ICurve2D old, ICurve2D c2d, bool forward) in replace) edge.ReplaceCurve2D(this, old, c2d, forward);
            surface = canonical;
            // The 2D curves changed, so the vertices' cached positions on this face are dropped.
            foreach (Vertex v in Vertices) v.RemovePositionOnFace(this);
            InvalidateSecondaryData();
            return true;
        }
        public void SubstitudeEdge(Edge toReplace, Edge replaceWith)
        {
            // Uses the single-edge ReplaceEdge with its direction test.
            ReplaceEdge(toReplace, replaceWith);
        }
        /// <summary>
        /// The plane of the face, if its surface is a plane or is planar within <paramref name="precision"/>.
        /// </summary>
        public bool TryGetPlanarPlane(double precision, out Plane plane)
        {
            PlaneSurface ps = surface as PlaneSurface;
            // A non-plane surface is checked for a planar canonical form over the domain.
            if (ps == null && surface != null) ps = surface.GetCanonicalForm(precision, Domain) as PlaneSurface;
            // On false, plane is the default Plane.
            plane = ps != null ? ps.Plane : default(Plane);
            return ps != null;
        }
        /// <summary>
        /// Takes over the display data of <paramref name="source"/> (captured in <paramref name="cache"/>), if this face has
        /// the same geometry (the same surface with the same (u,v) system and the same edges) and the data are as fine as
        /// <paramref name="precision"/> asks.
        /// </summary>
        internal bool TryReuseShadedDisplayCache(Face source, ShadedDisplayCache cache, double precision)
        {
            if (cache?.Points == null || source?.surface == null || surface == null || outline == null) return false;
            // A positive precision accepts only a cache at least as fine. A precision of 0 or less
            // accepts any cache.
            if (precision > 0.0 && cache.Precision > precision) return false;
            BoundingRect dom = Domain;
            // toSource maps this face's (u,v) to the source's.
            if (!surface.SameGeometry(dom, source.surface, source.Domain, Precision.eps, out ModOp2D toSource)) return false;
            // A tolerance of 1e-9 of the larger domain side, at least eps. Example: a 100 × 20
            // domain gives max(eps, 1e-7).
            double tol = Math.Max(Precision.eps, Math.Max(dom.Width, dom.Height) * 1e-9);
            // A 2D affine map is fixed by three non-collinear points. If all three corners map
            // onto themselves within the tolerance, the two (u,v) systems are the same.
            foreach (GeoPoint2D corner in new GeoPoint2D[] { new GeoPoint2D(dom.Left, dom.Bottom), new GeoPoint2D(dom.Right, dom.Bottom), new GeoPoint2D(dom.Left, dom.Top) })
            {
                if ((toSource * corner | corner) > tol) return false;
            }
            Edge[] mine = AllEdges, theirs = source.AllEdges;
            // Edge counts must match. Then every edge must find some edge of the source with the
            // same geometry; edges without a 3D curve match edges without one.
            if (mine.Length != theirs.Length) return false;
            foreach (Edge e in mine)
            {
                if (e.Curve3D == null ? !theirs.Any(t => t.Curve3D == null) : !theirs.Any(t => t.Curve3D != null && Shell.SameEdgeGeometry(e.Curve3D, t.Curve3D, Precision.eps, out bool _))) return false;
            }
            // Only reached when every check passed.
            ApplyShadedDisplayCache(cache);
            return true;
        }
        public ColorDef ColorDef
        {
            get { return colorDef; }
            set { colorDef = value; }
        }
        public void SetTopLevel(ColorDef newValue, bool overwriteChildNullColor = false)
        {
            // Only the face's own colour is set.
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
            // A surface may require a coarser minimum; the larger of the two values wins.
            if (surface is IDisplayTriangulationPrecision dtp) return Math.Max(precision, dtp.MinimumDisplayTriangulationPrecision);
            return precision;
        }
        private bool HasDrawableTriangulationNoLock()
        {
            // Points alone are not enough; an empty index list gives nothing to draw.
            return trianglePoint != null && triangleIndex != null && triangleIndex.Length > 0;
        }
        private void TryAssureTriangles(double precision)
        {
            // Without a surface or outline nothing is computed and the old data stay.
            if (surface == null || outline == null) return;
            if (precision <= 0.0)
            {
                BoundingCube ext = GetBoundingCube();
                // A precision of 0 or less is derived from the face's size: 1/1000 of it, at least
                // 10·eps, and 0.01 for an empty extent. Example: a face of size 250 gets 0.25.
                precision = ext.IsEmpty ? 0.01 : Math.Max(ext.Size * 1e-3, Precision.eps * 10);
            }
            // The outer lock lets only one thread triangulate at a time. Computing outside the
            // data lock keeps painters and hit tests from waiting on the computation itself.
            lock (lockTriangulationRecalc)
            {
                lock (lockTriangulationData)
                {
                    // A cached triangulation at least as fine as requested is reused; a smaller
                    // trianglePrecision means finer.
                    if (trianglePoint != null && trianglePrecision > 0.0 && trianglePrecision <= precision) return;
                }
                Triangulate(precision, out GeoPoint2D[] uv, out GeoPoint[] points, out int[] indices);
                BoundingCube extent = BoundingCube.EmptyBoundingCube;
                foreach (GeoPoint p in points) extent.MinMax(p);
                lock (lockTriangulationData)
                {
                    // Everything is published together under the data lock. Display index and
                    // normals are cleared because they belonged to the old points.
                    triangleUVPoint = uv;
                    trianglePoint = points;
                    triangleIndex = indices;
                    triangleDisplayIndex = null;
                    triangleNormal = null;
                    trianglePrecision = precision;
                    triangleExtent = extent;
                }
            }
        }
        private IStructuredTriangulationEvaluator CreateDisplayNormalEvaluator()
        {
            // Null when the surface offers no structured evaluator; normals then come from the
            // surface itself.
            return (surface as IStructuredTriangulationSurface)?.CreateStructuredTriangulationEvaluator();
        }
        private void AssureDisplayNormalsNoLock(IStructuredTriangulationEvaluator evaluator)
        {
            // The caller must hold the data lock. Normals are kept while their count matches the
            // points.
            if (triangleNormal != null && triangleNormal.Length == trianglePoint.Length) return;
            GeoVector[] normals = new GeoVector[triangleUVPoint.Length];
            for (int i = 0; i < normals.Length; i++)
            {
                GeoVector n = evaluator != null ? evaluator.NormalAt(triangleUVPoint[i]) : surface.GetNormal(triangleUVPoint[i]);
                // A zero-length normal stays zero instead of being divided by its length.
                normals[i] = n.Length > 0.0 ? n.Normalized : n;
            }
            triangleNormal = normals;
        }
        private int[] GetDisplayTriangleIndexNoLock(IStructuredTriangulationEvaluator evaluator)
        {
            // The display index is the triangle index itself.
            if (triangleDisplayIndex == null) triangleDisplayIndex = triangleIndex;
            return triangleDisplayIndex;
        }
        private void PaintFaceTo3D(IPaintTo3D paintTo3D, bool withLabels)
        {
            // A triangulation is computed only when none exists, with the pixel size as precision
            // (at least the surface's minimum). A negative pixel size becomes 0, and
            // TryAssureTriangles then derives the precision from the face's size.
            if (trianglePoint == null) TryAssureTriangles(DisplayTriangulationPrecision(Math.Max(paintTo3D.PixelToWorld, 0.0)));
            lock (lockTriangulationData)
            {
                // Without triangles nothing is drawn, silently.
                if (!HasDrawableTriangulationNoLock()) return;
                IStructuredTriangulationEvaluator evaluator = CreateDisplayNormalEvaluator();
                AssureDisplayNormalsNoLock(evaluator);
                // No colour is set in select mode. The layer-resolved colour is preferred, with
                // the face's own colour as fallback.
                if (colorDef != null && !paintTo3D.SelectMode) paintTo3D.SetColor((LayerAttributeResolver.ResolveColor(this, colorDef) ?? colorDef).Color);
                paintTo3D.Triangle(trianglePoint, triangleNormal, GetDisplayTriangleIndexNoLock(evaluator));
                // Labels get the (u,v) points as well as the 3D points.
                if (withLabels) SurfaceLabels?.Paint(this, paintTo3D, trianglePoint, triangleUVPoint, triangleIndex);
            }
        }
            /// <summary>
        /// The 2D curves of the loop on this face in the order and direction of the loop (for a seam, which is used
        /// twice in a loop, each of its two curves once).
        /// </summary>
        private ICurve2D[] LoopCurves(Edge[] loop)
        {
            // Non-seam edges get their single curve on this face. A seam is handled below only
            // when both of its curves exist.
            ICurve2D[] c = new ICurve2D[loop.Length];
            List<Edge> seams = new List<Edge>();
            for (int i = 0; i < loop.Length; i++)
            {
                Edge e = loop[i];
                if (e.IsSeam() && e.SecondaryCurve2D != null && e.PrimaryCurve2D != null)
                {
                    // Each seam is listed once even though it appears twice in the loop.
                    if (!seams.Contains(e)) seams.Add(e);
                }
                else c[i] = e.Curve2D(this);
            }
            if (seams.Count == 0) return c;
            // a seam is used twice: try both assignments of its two curves to its two uses and take the one
            // that closes the loop best
            int combinations = 1 << Math.Min(seams.Count, 8);
            // At most 2^8 = 256 assignments are tried; seams beyond the eighth keep the default
            // assignment. Example: one seam gives two tries, primary first or secondary first.
            double bestGap = double.MaxValue;
            ICurve2D[] best = null;
            for (int mask = 0; mask < combinations; mask++)
            {
                ICurve2D[] t = (ICurve2D[])c.Clone();
                for (int k = 0; k < seams.Count; k++)
                {
                    bool swap = k < 8 && (mask & (1 << k)) != 0;
                    int occurrence = 0;
                    for (int i = 0; i < loop.Length; i++)
                    {
                        if (loop[i] != seams[k]) continue;
                        // Without swap the first use gets the primary curve and the second use the
                        // secondary; swap exchanges them.
                        t[i] = (occurrence == 0) != swap ? seams[k].PrimaryCurve2D : seams[k].SecondaryCurve2D;
                        occurrence++;
                    }
                }
                double gap = 0.0;
                for (int i = 0; i < t.Length; i++)
                {
                    ICurve2D a = t[i], b = t[(i + 1) % t.Length];
                    // The sum of end-to-start distances around the loop, including the wrap from
                    // the last curve to the first; null curves are skipped.
                    if (a != null && b != null) gap += a.EndPoint | b.StartPoint;
                }
                // Strict comparison keeps the earlier mask on ties, so mask 0 (first use primary)
                // wins when both assignments close equally well.
                if (gap < bestGap)
                {
                    bestGap = gap;
                    best = t;
                }
            }
            return best;
        }
        /// <summary>
        /// Makes the first use of each seam in its loop the primary 2D curve of the seam (as the loop walkers expect).
        /// </summary>
        internal void NormalizeSeamOrder()
        {
            // Seams are detected through the assignment LoopCurves picks.
            foreach (Edge[] loop in new Edge[][] { outline }.Concat(holes ?? new Edge[0][]))
            {
                if (loop == null) continue;
                ICurve2D[] c = LoopCurves(loop);
                HashSet<Edge> seen = new HashSet<Edge>();
                for (int i = 0; i < loop.Length; i++)
                {
                    Edge e = loop[i];
                    // Only the first use of each seam in a loop is checked.
                    if (!e.IsSeam() || !seen.Add(e)) continue;
                    // If the first use got the secondary curve, the two curves are swapped, so the
                    // primary curve always belongs to the first use.
                    if (ReferenceEquals(c[i], e.SecondaryCurve2D) && !ReferenceEquals(c[i], e.PrimaryCurve2D)) e.SwapSeamCurves();
                }
            }
        }
        /// <summary>
        /// Brings the loop into a chain (each 2D curve starts where the previous one ends), sets the direction flags of
        /// the edges from the geometry and makes the loop run counterclockwise (or clockwise for holes) in (u,v).
        /// </summary>
        internal void OrientLoop(Edge[] loop, bool counterClockwise)
        {
            // Null or empty loops are left unchanged.
            if (loop == null || loop.Length == 0) return;
            int n = loop.Length;
            foreach (Edge e in loop)
            {
                // An edge not yet on this face gets the projection of its 3D curve, forward, so
                // every edge has a curve to compare.
                if (Array.IndexOf(e.Faces, this) < 0 && e.Curve3D != null) e.SetFace(this, GetProjectedCurve(e.Curve3D, true), true);
            }
            ICurve2D[] c = LoopCurves(loop);
            // If any edge still lacks a 2D curve, the loop is left as it is.
            if (c.Any(x => x == null)) return;
            if (n > 1)
            {
                // Edge 0 is reversed when its start, rather than its end, lies nearer to edge 1.
                // Example: c0 (1,0)→(0,0) and c1 (1,0)→(1,1): dEnd = 1 and dStart = 0, so c0 is
                // reversed.
                double dEnd = Math.Min(c[0].EndPoint | c[1].StartPoint, c[0].EndPoint | c[1].EndPoint);
                double dStart = Math.Min(c[0].StartPoint | c[1].StartPoint, c[0].StartPoint | c[1].EndPoint);
                if (dStart < dEnd) loop[0].Reverse(this, c[0]);
                for (int i = 1; i < n; i++)
                {
                    // Each following edge is reversed when its end lies nearer than its start to
                    // the previous edge's end.
                    if ((c[i].EndPoint | c[i - 1].EndPoint) < (c[i].StartPoint | c[i - 1].EndPoint)) loop[i].Reverse(this, c[i]);
                }
            }
            // After the flags are chained, each edge's stored orientation on the face is made to
            // match its curve.
            for (int i = 0; i < n; i++) loop[i].OrientOnFace(this, c[i]);
            double a = Border.SignedArea(c);
            // A zero area, for a degenerate loop, leaves the winding as it is. Otherwise a wrong
            // sign reverses every edge and the order of the array, so the loop still chains.
            if (a != 0.0 && (a > 0.0) != counterClockwise)
            {
                for (int i = 0; i < n; i++) loop[i].Reverse(this, c[i]);
                Array.Reverse(loop);
            }
            // Reversal can move which use of a seam comes first, so the seam order is fixed again.
            if (loop.Any(e => e.IsSeam())) NormalizeSeamOrder();
        }
        /// <summary>
        /// Gives neighbouring edges of the loop a common vertex (creating or merging vertices as needed).
        /// </summary>
        private void ConnectLoopVertices(Edge[] loop)
        {
            if (loop == null || loop.Length == 0) return;
            // LoopCurves gives each seam use the curve that chains, so the joint vertex is read
            // from the correct end.
            ICurve2D[] c = LoopCurves(loop);
            int n = loop.Length;
            for (int i = 0; i < n; i++)
            {
                Edge a = loop[i], b = loop[(i + 1) % n];
                // Joints without a 3D curve on the first edge or a 2D curve on either side are
                // skipped.
                if (a.Curve3D == null || c[i] == null || c[(i + 1) % n] == null) continue;
                bool fa = a.Forward(this, c[i]), fb = b.Forward(this, c[(i + 1) % n]);
                Vertex va = fa ? a.Vertex2 : a.Vertex1;
                Vertex vb = fb ? b.Vertex1 : b.Vertex2;
                // Reuses a's end vertex, else b's start vertex, else makes a new vertex at a's end
                // point in face direction.
                Vertex v = va ?? vb ?? new Vertex(fa ? a.Curve3D.EndPoint : a.Curve3D.StartPoint);
                // Two different vertices at one joint are merged into a's vertex, which then
                // serves both edges.
                if (va != null && vb != null && va != vb) va.MergeWith(vb);
                if (fa) a.Vertex2 = v;
                else a.Vertex1 = v;
                // b's start in face direction is Vertex1 when it runs forward, Vertex2 otherwise.
                if (fb) b.Vertex1 = v;
                else b.Vertex2 = v;
            }
        }
        /// <summary>
        /// Maps all 2D curves of the edges on this face with m (after the surface was changed accordingly); a mirroring
        /// m reverses the loops so that the outline stays counterclockwise.
        /// </summary>
        private void MapCurves2D(ModOp2D m)
        {
            // A negative determinant mirrors (u,v), which turns every loop's winding around.
            bool mirror = m.Determinant < 0.0;
            foreach (Edge[] loop in new Edge[][] { outline }.Concat(holes ?? new Edge[0][]))
            {
                if (loop == null) continue;
                ICurve2D[] c = LoopCurves(loop);
                for (int i = 0; i < loop.Length; i++)
                {
                    if (c[i] == null) continue;
                    // A modified copy is built, so the old curve still identifies the slot that
                    // ReplaceCurve2D fills.
                    ICurve2D nc = c[i].GetModified(m);
                    bool fw = loop[i].Forward(this, c[i]);
                    if (mirror)
                    {
                        // Reversing the mirrored curve and flipping its flag keeps the outline
                        // counterclockwise in the new system.
                        nc.Reverse();
                        fw = !fw;
                    }
                    loop[i].ReplaceCurve2D(this, c[i], nc, fw);
                }
                // The edges now run the other way, so the loop order is reversed as well to keep
                // it chained.
                if (mirror) Array.Reverse(loop);
            }
            // Callers invalidate the caches themselves; this only fixes the seam order and drops
            // the vertices' cached (u,v) positions.
            NormalizeSeamOrder();
            foreach (Vertex v in Vertices) v.RemovePositionOnFace(this);
        }
        /// <summary>
        /// Modifies the surface only (the edges and vertices are modified by the caller); a mirroring modification
        /// turns the face so that its normal keeps pointing to the same side.
        /// </summary>
        internal void ModifySurfaceOnly(ModOp m)
        {
            surface.Modify(m);
            // A mirroring ModOp flips the surface's normal, so the face is turned back to keep its
            // side.
            if (m.Determinant < 0.0) MakeInverseOrientation();
            foreach (Vertex v in Vertices) v.RemovePositionOnFace(this);
            InvalidateSecondaryData();
        }
        /// <summary>
        /// The 3D curve of the 2D curve on the surface: a line, circle or ellipse on an orthonormal plane, otherwise
        /// the curve the surface makes.
        /// </summary>
        internal static ICurve Make3dCurveOn(ISurface surface, ICurve2D c2d)
        {
            // Only a plane whose axes are unit length and perpendicular (within 1e-12) matches a
            // Plane, so the 2D object can be placed in it directly.
            if (surface is PlaneSurface ps && Math.Abs(ps.DirectionX.Length - 1.0) < 1e-12 && Math.Abs(ps.DirectionY.Length - 1.0) < 1e-12 && Math.Abs(ps.DirectionX * ps.DirectionY) < 1e-12)
            {
                if (c2d.MakeGeoObject(new Plane(ps.Location, ps.DirectionX, ps.DirectionY)) is ICurve c) return c;
            }
            // A plane maps straight lines to straight lines whatever its axes, so the two end
            // points are enough.
            if (surface is PlaneSurface && c2d is Line2D) return Line.TwoPoints(surface.PointAt(c2d.StartPoint), surface.PointAt(c2d.EndPoint)); // a plane maps lines to lines, whatever its axes
            // All other cases are left to the surface.
            return surface.Make3dCurve(c2d);
        }
        /// <summary>
        /// The polygon of the loop in (u,v), the points dense enough for the precision.
        /// </summary>
        private List<GeoPoint2D> LoopPolygon(Edge[] loop, double precision)
        {
            List<GeoPoint2D> res = new List<GeoPoint2D>();
            // A null loop gives an empty polygon.
            if (loop == null) return res;
            ICurve2D[] c = LoopCurves(loop);
            for (int i = 0; i < loop.Length; i++)
            {
                if (c[i] == null) continue;
                // Points along each edge in loop direction, spaced for the given precision.
                List<GeoPoint2D> pts = loop[i].GetTriangulationBasis(this, precision, c[i]).ToList();
                // The last point of each edge is dropped because the next edge starts there.
                // Points within 1e-12 of the previous one are skipped. Example: a square whose
                // edges give two points each yields its four corners.
                for (int j = 0; j < pts.Count - 1; j++)
                {
                    if (res.Count == 0 || (res[res.Count - 1] | pts[j]) > 1e-12) res.Add(pts[j]);
                }
            }
            while (res.Count > 1 && (res[0] | res[res.Count - 1]) <= 1e-12) res.RemoveAt(res.Count - 1);
            return res;
        }
        private static double PolygonArea(List<GeoPoint2D> p)
        {
            // Shoelace formula: positive for a counterclockwise polygon. Example: the unit square
            // counterclockwise gives 1.
            double a = 0.0;
            for (int i = 0; i < p.Count; i++)
            {
                GeoPoint2D q = p[i], r = p[(i + 1) % p.Count];
                a += q.x * r.y - r.x * q.y;
            }
            return a / 2.0;
        }
        private static double Cross(GeoPoint2D a, GeoPoint2D b, GeoPoint2D c)
        {
            // Twice the signed area of a, b, c: positive when c lies left of a→b.
            return (b.x - a.x) * (c.y - a.y) - (b.y - a.y) * (c.x - a.x);
        }
        private static bool SegmentsCross(GeoPoint2D a, GeoPoint2D b, GeoPoint2D c, GeoPoint2D d)
        {
            // Strict signs: segments that only touch or are collinear do not count as crossing.
            double d1 = Cross(a, b, c), d2 = Cross(a, b, d), d3 = Cross(c, d, a), d4 = Cross(c, d, b);
            return ((d1 > 0 && d2 < 0) || (d1 < 0 && d2 > 0)) && ((d3 > 0 && d4 < 0) || (d3 < 0 && d4 > 0));
        }
        /// <summary>
        /// Joins the (clockwise) holes to the (counterclockwise) outer polygon by bridges to one polygon.
        /// </summary>
        private static List<GeoPoint2D> MergeHoles(List<GeoPoint2D> outer, List<List<GeoPoint2D>> holes)
        {
            List<GeoPoint2D> poly = new List<GeoPoint2D>(outer);
            // Holes are handled by their rightmost x, largest first, so each bridge reaches the
            // polygon, which then includes the holes merged before.
            List<List<GeoPoint2D>> pending = holes.OrderByDescending(h => h.Max(p => p.x)).ToList();
            while (pending.Count > 0)
            {
                List<GeoPoint2D> hole = pending[0];
                pending.RemoveAt(0);
                int hm = 0;
                // The bridge starts at the hole's rightmost point.
                for (int i = 1; i < hole.Count; i++) if (hole[i].x > hole[hm].x) hm = i;
                GeoPoint2D m = hole[hm];
                int best = -1;
                // Polygon vertices are tried from nearest to farthest; the first whose bridge is
                // not blocked is taken.
                foreach (int pi in Enumerable.Range(0, poly.Count).OrderBy(i => poly[i] | m))
                {
                    GeoPoint2D p = poly[pi];
                    bool blocked = false;
                    for (int i = 0; i < poly.Count && !blocked; i++) blocked = SegmentsCross(m, p, poly[i], poly[(i + 1) % poly.Count]);
                    // a bridge through another vertex of its hole runs inside the hole (or along its border) up to there
                    for (int i = 0; i < hole.Count && !blocked; i++) blocked = SegmentsCross(m, p, hole[i], hole[(i + 1) % hole.Count])
                        || i != hm && Math.Abs(Cross(m, p, hole[i])) <= 1e-12 * ((p - m) * (p - m)) && (hole[i] - m) * (p - m) > 0.0 && (hole[i] - p) * (m - p) > 0.0;
                    // Holes not yet merged also block the bridge.
                    foreach (List<GeoPoint2D> other in pending)
                    {
                        for (int i = 0; i < other.Count && !blocked; i++) blocked = SegmentsCross(m, p, other[i], other[(i + 1) % other.Count]);
                    }
                    if (!blocked)
                    {
                        best = pi;
                        break;
                    }
                }
                // If every bridge is blocked, the nearest vertex is used anyway.
                if (best < 0) best = Enumerable.Range(0, poly.Count).OrderBy(i => poly[i] | m).First();
                List<GeoPoint2D> merged = new List<GeoPoint2D>();
                merged.AddRange(poly.Take(best + 1));
                // The hole is walked from its bridge point once around and back to that point,
                // then the bridge returns to the polygon vertex. Example: poly p0..p3, best = 1,
                // hole h0..h2 with hm = 0 gives p0,p1,h0,h1,h2,h0,p1,p2,p3.
                for (int i = 0; i <= hole.Count; i++) merged.Add(hole[(hm + i) % hole.Count]);
                merged.Add(poly[best]);
                merged.AddRange(poly.Skip(best + 1));
                poly = merged;
            }
            return poly;
        }
        /// <summary>
        /// Triangulates the simple (counterclockwise) polygon by clipping ears; returns index triples.
        /// </summary>
        private static List<int> EarClip(List<GeoPoint2D> pts)
        {
            List<int> res = new List<int>();
            List<int> idx = Enumerable.Range(0, pts.Count).ToList();
            BoundingRect ext = BoundingRect.EmptyBoundingRect;
            foreach (GeoPoint2D p in pts) ext.MinMax(p);
            // The tolerance scales with the squared size. Example: an extent of 10 gives eps =
            // 1e-12.
            double eps = Math.Max(ext.Width, ext.Height);
            eps = eps * eps * 1e-14;
            int k = 0;
            int failures = 0;
            while (idx.Count > 3)
            {
                int m = idx.Count;
                k %= m;
                int ia = idx[(k + m - 1) % m], ib = idx[k], ic = idx[(k + 1) % m];
                GeoPoint2D a = pts[ia], b = pts[ib], c = pts[ic];
                double cr = Cross(a, b, c);
                // Only a strictly convex corner (turning left beyond eps) can be an ear.
                bool ear = cr > eps;
                if (ear)
                {
                    foreach (int j in idx)
                    {
                        if (j == ia || j == ib || j == ic) continue;
                        GeoPoint2D p = pts[j];
                        // Points within 1e-12 of a corner, such as the doubled bridge points, are
                        // ignored.
                        if ((p | a) < 1e-12 || (p | b) < 1e-12 || (p | c) < 1e-12) continue;
                        // A remaining point inside the triangle or on its border, within eps,
                        // prevents the clip.
                        if (Cross(a, b, p) >= -eps && Cross(b, c, p) >= -eps && Cross(c, a, p) >= -eps)
                        {
                            ear = false;
                            break;
                        }
                    }
                }
                // After more than m failures in a row, a vertex with a flat corner is removed
                // without a triangle. After more than 2m failures, any vertex is clipped so that
                // the loop always ends.
                if (ear || (failures > m && Math.Abs(cr) <= eps) || failures > 2 * m)
                {
                    if (cr > eps || failures > 2 * m) res.AddRange(new int[] { ia, ib, ic });
                    // k is not advanced, because after the removal it already points at the next
                    // vertex.
                    idx.RemoveAt(k);
                    failures = 0;
                }
                else
                {
                    k++;
                    failures++;
                }
            }
            // The last three points form a triangle only if it turns counterclockwise.
            if (idx.Count == 3 && Cross(pts[idx[0]], pts[idx[1]], pts[idx[2]]) > eps) res.AddRange(idx);
            return res;
        }
        /// <summary>
        /// Triangulates the face in (u,v): the polygon of the outline with the holes bridged in is cut into ears, on
        /// curved surfaces the triangles are then split (conformingly, at edge midpoints) until they follow the surface
        /// within precision.
        /// </summary>
        private void Triangulate(double precision, out GeoPoint2D[] uvPoints, out GeoPoint[] points, out int[] indices)
        {
            List<GeoPoint2D> outer = LoopPolygon(outline, precision);
            // The outer polygon is made counterclockwise whatever the loop's stored winding.
            if (PolygonArea(outer) < 0.0) outer.Reverse();
            List<List<GeoPoint2D>> holePolygons = new List<List<GeoPoint2D>>();
            foreach (Edge[] hole in holes ?? new Edge[0][])
            {
                List<GeoPoint2D> h = LoopPolygon(hole, precision);
                // Holes with fewer than three points are skipped; the others are made clockwise,
                // as MergeHoles expects.
                if (h.Count < 3) continue;
                if (PolygonArea(h) > 0.0) h.Reverse();
                holePolygons.Add(h);
            }
            List<GeoPoint2D> poly = outer.Count >= 3 ? MergeHoles(outer, holePolygons) : outer;
            List<int> tri = poly.Count >= 3 ? EarClip(poly) : new List<int>();
            // the bridges duplicate points: use one index per position
            List<GeoPoint2D> uv = new List<GeoPoint2D>();
            // The bridge copies are exact copies of their points, so exact key equality finds them
            // and each position gets one index.
            Dictionary<GeoPoint2D, int> unique = new Dictionary<GeoPoint2D, int>();
            int[] map = new int[poly.Count];
            for (int i = 0; i < poly.Count; i++)
            {
                if (!unique.TryGetValue(poly[i], out int ind))
                {
                    unique[poly[i]] = ind = uv.Count;
                    uv.Add(poly[i]);
                }
                map[i] = ind;
            }
            // The triangles are rewritten to the deduplicated indices.
            List<int> triangles = tri.Select(i => map[i]).ToList();
            List<GeoPoint> p3d = uv.Select(x => surface.PointAt(x)).ToList();
            // the Delaunay flips use the (u,v) system scaled to the mean lengths of the derivatives
            BoundingRect dom = BoundingRect.EmptyBoundingRect;
            foreach (GeoPoint2D p in uv) dom.MinMax(p);
            double su = 0.0, sv = 0.0;
            // Derivative lengths at the centers of a 3 by 3 grid over the points' box. The sums
            // are not divided by nine, because scaling both by one factor leaves the flip test
            // unchanged; only the ratio matters.
            for (int i = 0; i < 3; i++)
            {
                for (int j = 0; j < 3; j++)
                {
                    GeoPoint2D s = new GeoPoint2D(dom.Left + (i + 0.5) * dom.Width / 3.0, dom.Bottom + (j + 0.5) * dom.Height / 3.0);
                    su += surface.UDirection(s).Length;
                    sv += surface.VDirection(s).Length;
                }
            }
            // A zero, NaN or infinite sum falls back to an unscaled (u,v) system.
            if (!(su > 0.0) || !(sv > 0.0) || double.IsInfinity(su) || double.IsInfinity(sv)) su = sv = 1.0;
            DelaunayFlips(uv, triangles, su, sv);
            // Flat triangles on a plane are exact, so only curved surfaces are refined.
            if (!(surface is PlaneSurface)) RefineTriangles(uv, p3d, triangles, precision, su, sv);
            uvPoints = uv.ToArray();
            points = p3d.ToArray();
            indices = triangles.ToArray();
        }
        /// <summary>
        /// Splits the triangles at the midpoints of the edges that deviate from the surface by more than precision
        /// (and at the longest edge of triangles whose center deviates), keeping neighbouring triangles connected.
        /// </summary>
        private void RefineTriangles(List<GeoPoint2D> uv, List<GeoPoint> p3d, List<int> triangles, double precision, double su, double sv)
        {
            // At most 16 passes, and no new pass once there are 600000 indices (200000 triangles).
            for (int pass = 0; pass < 16 && triangles.Count < 600000; pass++)
            {
                Dictionary<long, int> midpoints = new Dictionary<long, int>(Analysis.AnalysisSparseSystem.EntryComparer);
                // One key per undirected edge: the smaller index in the high 32 bits.
                long Key(int a, int b) => a < b ? ((long)a << 32) | (uint)b : ((long)b << 32) | (uint)a;
                void Mark(int a, int b)
                {
                    long key = Key(a, b);
                    // A midpoint is made once per edge, so both triangles on that edge use the
                    // same new point and the mesh stays connected.
                    if (midpoints.ContainsKey(key)) return;
                    GeoPoint2D m = new GeoPoint2D(uv[a], uv[b]);
                    midpoints[key] = uv.Count;
                    uv.Add(m);
                    p3d.Add(surface.PointAt(m));
                }
                for (int t = 0; t < triangles.Count; t += 3)
                {
                    int a = triangles[t], b = triangles[t + 1], c = triangles[t + 2];
                    bool any = false;
                    foreach (int[] e in new int[][] { new int[] { a, b }, new int[] { b, c }, new int[] { c, a } })
                    {
                        // An edge already marked by a neighbour counts as split, and its deviation
                        // is not measured again.
                        if (midpoints.ContainsKey(Key(e[0], e[1])))
                        {
                            any = true;
                            continue;
                        }
                        GeoPoint sm = surface.PointAt(new GeoPoint2D(uv[e[0]], uv[e[1]]));
                        // The surface point at the (u,v) midpoint is compared with the 3D chord's
                        // midpoint; a gap above precision marks the edge.
                        if ((sm | new GeoPoint(p3d[e[0]], p3d[e[1]])) > precision)
                        {
                            Mark(e[0], e[1]);
                            any = true;
                        }
                    }
                    // Only a triangle with no marked edge gets the centroid test. If the centroid
                    // deviates, its longest 3D edge is split.
                    if (!any)
                    {
                        GeoPoint2D cuv = new GeoPoint2D((uv[a].x + uv[b].x + uv[c].x) / 3.0, (uv[a].y + uv[b].y + uv[c].y) / 3.0);
                        GeoPoint cp = new GeoPoint((p3d[a].x + p3d[b].x + p3d[c].x) / 3.0, (p3d[a].y + p3d[b].y + p3d[c].y) / 3.0, (p3d[a].z + p3d[b].z + p3d[c].z) / 3.0);
                        if ((surface.PointAt(cuv) | cp) > precision)
                        {
                            double lab = p3d[a] | p3d[b], lbc = p3d[b] | p3d[c], lca = p3d[c] | p3d[a];
                            if (lab >= lbc && lab >= lca) Mark(a, b);
                            else if (lbc >= lca) Mark(b, c);
                            else Mark(c, a);
                        }
                    }
                }
                // No marks means the surface is followed within precision, and refinement stops.
                if (midpoints.Count == 0) return;
                List<int> refined = new List<int>(triangles.Count * 2);
                for (int t = 0; t < triangles.Count; t += 3)
                {
                    int[] v = { triangles[t], triangles[t + 1], triangles[t + 2] };
                    int[] m = new int[3];
                    int count = 0;
                    for (int i = 0; i < 3; i++)
                    {
                        m[i] = midpoints.TryGetValue(Key(v[i], v[(i + 1) % 3]), out int mi) ? mi : -1;
                        if (m[i] >= 0) count++;
                    }
                    if (count == 0)
                    {
                        refined.AddRange(v);
                        continue;
                    }
                    if (count == 3)
                    {
                        // All three edges split: four triangles, three at the corners and one in
                        // the middle, all with the same winding.
                        refined.AddRange(new int[] { v[0], m[0], m[2], m[0], v[1], m[1], m[2], m[1], v[2], m[0], m[1], m[2] });
                        continue;
                    }
                    int r = 0;
                    // r is the marked edge for one split, and the edge after the unmarked one for
                    // two splits. Example: m[2] unmarked gives r = 0, m0 = mid(v0,v1), m1 =
                    // mid(v1,v2), and triangles (m0,v1,m1), (v0,m0,m1), (v0,m1,v2).
                    if (count == 1) r = m[0] >= 0 ? 0 : (m[1] >= 0 ? 1 : 2);
                    else r = ((m[0] < 0 ? 0 : (m[1] < 0 ? 1 : 2)) + 1) % 3;
                    int v0 = v[r], v1 = v[(r + 1) % 3], v2 = v[(r + 2) % 3];
                    int m0 = m[r], m1 = m[(r + 1) % 3];
                    // One split edge v0–v1 gives (v0,m0,v2) and (m0,v1,v2).
                    if (count == 1) refined.AddRange(new int[] { v0, m0, v2, m0, v1, v2 });
                    else refined.AddRange(new int[] { m0, v1, m1, v0, m0, m1, v0, m1, v2 });
                }
                triangles.Clear();
                triangles.AddRange(refined);
                // The split triangles are flipped again, so thin triangles from the splits do not
                // carry over into the next pass.
                DelaunayFlips(uv, triangles, su, sv);
            }
        }
        /// <summary>
        /// Flips the inner edges of the triangulation until every pair of neighbouring triangles is Delaunay in the
        /// (u,v) system scaled by su and sv (removes the long thin triangles that misrepresent curved surfaces).
        /// </summary>
        private static void DelaunayFlips(List<GeoPoint2D> uv, List<int> triangles, double su, double sv)
        {
            long Key(int a, int b) => a < b ? ((long)a << 32) | (uint)b : ((long)b << 32) | (uint)a;
            // Maps each undirected edge to the triangles that use it; only edges with exactly two
            // are interior and can flip.
            Dictionary<long, List<int>> edgeTriangles = new Dictionary<long, List<int>>(Analysis.AnalysisSparseSystem.EntryComparer);
            void AddEdge(int a, int b, int t)
            {
                long k = Key(a, b);
                if (!edgeTriangles.TryGetValue(k, out List<int> l)) edgeTriangles[k] = l = new List<int>(2);
                l.Add(t);
            }
            void RemoveEdge(int a, int b, int t)
            {
                if (edgeTriangles.TryGetValue(Key(a, b), out List<int> l)) l.Remove(t);
            }
            int count = triangles.Count / 3;
            for (int t = 0; t < count; t++)
            {
                AddEdge(triangles[3 * t], triangles[3 * t + 1], t);
                AddEdge(triangles[3 * t + 1], triangles[3 * t + 2], t);
                AddEdge(triangles[3 * t + 2], triangles[3 * t], t);
            }
            GeoPoint2D S(int i) => new GeoPoint2D(uv[i].x * su, uv[i].y * sv);
            Queue<long> queue = new Queue<long>(edgeTriangles.Keys);
            HashSet<long> queued = new HashSet<long>(edgeTriangles.Keys, Analysis.AnalysisSparseSystem.EntryComparer);
            // A cap on the number of flips. Example: 100 triangles gives 2000 + 5000 + 1000 =
            // 8000.
            long guard = Math.Min(20L * count + (long)count * count / 2 + 1000, 2000000L);
            while (queue.Count > 0 && guard-- > 0)
            {
                long k = queue.Dequeue();
                queued.Remove(k);
                // Boundary edges, and keys removed by a flip, are skipped.
                if (!edgeTriangles.TryGetValue(k, out List<int> l) || l.Count != 2) continue;
                int t1 = l[0], t2 = l[1];
                int ea = (int)(k >> 32), eb = (int)(k & 0xffffffff);
                // orient: t1 = (a,b,c) contains the directed edge a->b
                int a = -1, b = -1, c = -1;
                // a, b, c follow t1's own order, so t1 = (a,b,c) winds the same way as the
                // triangle.
                for (int i = 0; i < 3; i++)
                {
                    int p = triangles[3 * t1 + i], q = triangles[3 * t1 + (i + 1) % 3];
                    if ((p == ea && q == eb) || (p == eb && q == ea))
                    {
                        a = p;
                        b = q;
                        c = triangles[3 * t1 + (i + 2) % 3];
                    }
                }
                int d = -1;
                for (int i = 0; i < 3; i++)
                {
                    int p = triangles[3 * t2 + i];
                    if (p != a && p != b) d = p;
                }
                // No shared edge found, or a fourth point equal to c, means there is nothing to
                // flip.
                if (a < 0 || d < 0 || d == c) continue;
                GeoPoint2D pa = S(a), pb = S(b), pc = S(c), pd = S(d);
                // d inside the circumcircle of (a,b,c)?
                double adx = pa.x - pd.x, ady = pa.y - pd.y, bdx = pb.x - pd.x, bdy = pb.y - pd.y, cdx = pc.x - pd.x, cdy = pc.y - pd.y;
                // Positive when d lies inside the circumcircle of the counterclockwise triangle a,
                // b, c, in the scaled system.
                double det = (adx * adx + ady * ady) * (bdx * cdy - cdx * bdy) - (bdx * bdx + bdy * bdy) * (adx * cdy - cdx * ady) + (cdx * cdx + cdy * cdy) * (adx * bdy - bdx * ady);
                double scale = (adx * adx + ady * ady + bdx * bdx + bdy * bdy + cdx * cdx + cdy * cdy);
                // The threshold is relative to the squared size, so nearly cocircular quads are
                // not flipped back and forth.
                if (det <= 1e-12 * scale * scale) continue;
                // Both new triangles must turn counterclockwise in the unscaled (u,v); otherwise
                // the quad is not convex and the flip would fold the mesh.
                if (Cross(uv[a], uv[d], uv[c]) <= 0.0 || Cross(uv[d], uv[b], uv[c]) <= 0.0) continue;
                // After the flip t1 = (a,d,c) and t2 = (d,b,c). Edge bc moves from t1 to t2, ad
                // moves from t2 to t1, ca and db stay, and the new edge dc belongs to both.
                RemoveEdge(a, b, t1);
                RemoveEdge(a, b, t2);
                RemoveEdge(b, c, t1);
                RemoveEdge(a, d, t2);
                edgeTriangles.Remove(Key(a, b));
                triangles[3 * t1] = a;
                triangles[3 * t1 + 1] = d;
                triangles[3 * t1 + 2] = c;
                triangles[3 * t2] = d;
                triangles[3 * t2 + 1] = b;
                triangles[3 * t2 + 2] = c;
                AddEdge(a, d, t1);
                AddEdge(b, c, t2);
                AddEdge(d, c, t1);
                AddEdge(d, c, t2);
                // The four outer edges of the quad may now fail the test, so they are queued again
                // unless already waiting.
                foreach (long e in new long[] { Key(a, d), Key(d, b), Key(b, c), Key(c, a) })
                {
                    if (queued.Add(e)) queue.Enqueue(e);
                }
            }
        }
            /// <summary>
        /// True if a triangle of the face touches the cube.
        /// </summary>
        public override bool HitTest(ref BoundingCube cube, double precision)
        {
            // triangles within a thousandth of the face's size, the cube widened by their deviation (an octree's tiny precision would split a curved face into millions)
            TryAssureTriangles(Math.Max(precision, GetBoundingCube().Size * 1e-3));
            // A cached triangulation may be finer than requested; the cube is widened by the
            // precision actually used.
            BoundingCube c = cube;
            lock (lockTriangulationData)
            {
                c.Expand(trianglePrecision);
                GeoPoint[] corners = c.Points;
                // No triangles, or triangles whose extent misses the widened cube, give no hit.
                if (!HasDrawableTriangulationNoLock() || !triangleExtent.IsEmpty && BoundingCube.Disjoint(triangleExtent, c)) return false;
                for (int i = 0; i + 2 < triangleIndex.Length; i += 3)
                {
                    GeoPoint p0 = trianglePoint[triangleIndex[i]], p1 = trianglePoint[triangleIndex[i + 1]], p2 = trianglePoint[triangleIndex[i + 2]];
                    BoundingCube tc = BoundingCube.EmptyBoundingCube;
                    tc.MinMax(p0);
                    tc.MinMax(p1);
                    tc.MinMax(p2);
                    // Triangles whose box misses the cube are skipped.
                    if (BoundingCube.Disjoint(tc, c)) continue;
                    GeoVector n = (p1 - p0) ^ (p2 - p0);
                    bool above = false, below = false;
                    foreach (GeoPoint corner in corners)
                    {
                        // The widened cube's corners are tested against the triangle's plane. A
                        // degenerate triangle has a zero normal, so every d is 0 and it counts as
                        // a hit once its box overlaps.
                        double d = (corner - p0) * n;
                        above |= d >= 0.0;
                        below |= d <= 0.0;
                    }
                    if (above && below) return true;
                }
            }
            return false;
        }
        /// <summary>
        /// True if the projected face lies in the rectangle (<paramref name="onlyInside"/>) or touches it.
        /// </summary>
        public override bool HitTest(Projection projection, BoundingRect rect, bool onlyInside)
        {
            // Precision 0 lets TryAssureTriangles derive it from the face's size.
            TryAssureTriangles(0.0);
            lock (lockTriangulationData)
            {
                if (!HasDrawableTriangulationNoLock()) return false;
                GeoPoint2D[] p = trianglePoint.Select(x => projection.ProjectUnscaled(x)).ToArray();
                // Inside means every triangulation point projects into the rectangle.
                if (onlyInside) return p.All(x => rect.Contains(x));
                GeoPoint2D[] rc = { new GeoPoint2D(rect.Left, rect.Bottom), new GeoPoint2D(rect.Right, rect.Bottom), new GeoPoint2D(rect.Right, rect.Top), new GeoPoint2D(rect.Left, rect.Top) };
                for (int i = 0; i + 2 < triangleIndex.Length; i += 3)
                {
                    GeoPoint2D a = p[triangleIndex[i]], b = p[triangleIndex[i + 1]], c = p[triangleIndex[i + 2]];
                    if (rect.Contains(a) || rect.Contains(b) || rect.Contains(c)) return true;
                    // The sign of the winding normalizes the inside test for both orientations.
                    // Degenerate triangles skip the corner test.
                    double s = Math.Sign(Cross(a, b, c));
                    if (s != 0.0 && rc.Any(q => Cross(a, b, q) * s >= 0 && Cross(b, c, q) * s >= 0 && Cross(c, a, q) * s >= 0)) return true;
                    for (int k = 0; k < 4; k++)
                    {
                        GeoPoint2D q0 = rc[k], q1 = rc[(k + 1) % 4];
                        // Touching alone does not count, because SegmentsCross needs strict
                        // crossings.
                        if (SegmentsCross(a, b, q0, q1) || SegmentsCross(b, c, q0, q1) || SegmentsCross(c, a, q0, q1)) return true;
                    }
                }
            }
            return false;
        }
        public override bool HitTest(Projection.PickArea area, bool onlyInside)
        {
            return HitTest(area.Projection, area.Area, onlyInside);
        }
        /// <summary>
        /// The ray parameter of the nearest point where the ray meets the face, double.MaxValue if it misses.
        /// </summary>
        public override double Position(GeoPoint fromHere, GeoVector direction, double precision)
        {
            double res = double.MaxValue;
            double l2 = direction * direction;
            // A zero direction has no parameter, so it returns double.MaxValue.
            if (l2 == 0.0) return res;
            // The parameter t with p = fromHere + t·direction comes from the projection divided by
            // |direction|². Every intersection of the whole line is considered and the smallest t
            // wins. Example: direction (0,0,2) and p = fromHere + (0,0,6) give 12/4 = 3.
            foreach (GeoPoint p in GetLineIntersection(fromHere, direction)) res = Math.Min(res, ((p - fromHere) * direction) / l2);
            return res;
        }
    }
}
