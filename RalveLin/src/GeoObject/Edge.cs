using System;
using System.Collections.Generic;
using System.Linq;

using RalveLin.Curve2D;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// An edge of the B-rep topology: a 3D curve between two vertices, bounding one face (open
    /// edge) or two faces (primary and secondary). On each face it has a 2D curve in the (u,v)
    /// system of the face's surface and a direction (forward: the 2D curve runs like the 3D curve).
    /// </summary>
    [Serializable]
    public class Edge : IGeoObjectOwner
    {
        private ICurve curve3d;
        private Face primaryFace;
        private ICurve2D curveOnPrimaryFace;
        private bool forwardOnPrimaryFace;
        private Face secondaryFace;
        private ICurve2D curveOnSecondaryFace;
        private bool forwardOnSecondaryFace;
        private Vertex vertex1;
        private Vertex vertex2;

        /// <summary>
        /// The ids of edges that are not painted (the edges shown otherwise in a drawing view);
        /// set for the whole process by EdgePaintSuppressionScope.
        /// </summary>
        internal static ISet<Guid> suppressedPaintEdgeIds;

        /// <summary>
        /// Working data of a BRepOperation about this edge.
        /// </summary>
        internal BRepOperation.EdgeInfo edgeInfo;

        public Edge(IGeoObject owner, ICurve curve3d)
        {
            Owner = owner;
            Curve3D = curve3d;
        }

        public Edge(IGeoObject owner, ICurve curve3d, Face primaryFace, ICurve2D curveOnPrimaryFace, bool forwardOnPrimaryFace)
            : this(owner, curve3d)
        {
            this.primaryFace = primaryFace;
            this.curveOnPrimaryFace = curveOnPrimaryFace;
            this.forwardOnPrimaryFace = forwardOnPrimaryFace;
        }

        public Edge(IGeoObject owner, ICurve curve3d, Face primaryFace, ICurve2D curveOnPrimaryFace, bool forwardOnPrimaryFace,
            Face secondaryFace, ICurve2D curveOnSecondaryFace = null, bool forwardOnSecondaryFace = false)
            : this(owner, curve3d, primaryFace, curveOnPrimaryFace, forwardOnPrimaryFace)
        {
            this.secondaryFace = secondaryFace;
            this.curveOnSecondaryFace = curveOnSecondaryFace;
            this.forwardOnSecondaryFace = forwardOnSecondaryFace;
        }

        /// <summary>
        /// An edge with the 3D curve only; precision is the tolerance the curve was made with.
        /// </summary>
        public Edge(IGeoObject owner, ICurve curve3d, double precision)
            : this(owner, curve3d)
        {
        }

        /// <summary>
        /// An edge with the curve from v1 to v2 and no faces yet.
        /// </summary>
        public Edge(ICurve curve3d, Vertex v1, Vertex v2)
        {
            Curve3D = curve3d;
            SetVertices(v1, v2);
        }

        /// <summary>
        /// The edge on the face, with the 3D curve made from the 2D curve on the surface.
        /// </summary>
        public static Edge MakeEdge(Face face, ISurface surface, ICurve2D curve2d)
        {
            ICurve curve3d = surface.Make3dCurve(curve2d);
            return new Edge(face, curve3d, face, curve2d, true);
        }

        /// <summary>
        /// The object (face or shell) this edge belongs to.
        /// </summary>
        public IGeoObject Owner { get; set; }

        public ICurve Curve3D
        {
            get { return curve3d; }
            set
            {
                curve3d = value;
                if (curve3d is IGeoObject go) go.Owner = this;
            }
        }

        public Face PrimaryFace
        {
            get { return primaryFace; }
        }

        public Face SecondaryFace
        {
            get { return secondaryFace; }
        }

        public ICurve2D PrimaryCurve2D
        {
            get { return curveOnPrimaryFace; }
            set { curveOnPrimaryFace = value; }
        }

        public ICurve2D SecondaryCurve2D
        {
            get { return curveOnSecondaryFace; }
            set { curveOnSecondaryFace = value; }
        }

        /// <summary>
        /// The faces of this edge (one or two).
        /// </summary>
        public Face[] Faces
        {
            get
            {
                if (primaryFace == null) return secondaryFace == null ? new Face[0] : new Face[] { secondaryFace };
                if (secondaryFace == null || secondaryFace == primaryFace) return new Face[] { primaryFace };
                return new Face[] { primaryFace, secondaryFace };
            }
        }

        /// <summary>
        /// The vertex at the start of the 3D curve.
        /// </summary>
        public Vertex Vertex1
        {
            get { return vertex1; }
            set
            {
                if (ReferenceEquals(vertex1, value)) return;
                if (vertex1 != null && !ReferenceEquals(vertex1, vertex2)) vertex1.RemoveEdge(this);
                vertex1 = value;
                vertex1?.AddEdge(this);
            }
        }

        /// <summary>
        /// The vertex at the end of the 3D curve.
        /// </summary>
        public Vertex Vertex2
        {
            get { return vertex2; }
            set
            {
                if (ReferenceEquals(vertex2, value)) return;
                if (vertex2 != null && !ReferenceEquals(vertex1, vertex2)) vertex2.RemoveEdge(this);
                vertex2 = value;
                vertex2?.AddEdge(this);
            }
        }

        /// <summary>
        /// A persistent id of the edge in drawings (Guid.Empty until EnsureDrawingId gives one).
        /// </summary>
        public Guid DrawingId { get; set; }

        public Guid EnsureDrawingId()
        {
            if (DrawingId == Guid.Empty) DrawingId = Guid.NewGuid();
            return DrawingId;
        }

        public bool IsPeriodicEdge
        {
            get { return primaryFace != null && primaryFace == secondaryFace; }
        }

        /// <summary>
        /// True if the two faces use the edge in opposite directions (as a closed, oriented shell needs).
        /// </summary>
        public bool IsOrientedConnection
        {
            get
            {
                if (primaryFace == null || secondaryFace == null) return true;
                return forwardOnPrimaryFace != forwardOnSecondaryFace;
            }
        }

        public bool Forward(Face onThisFace)
        {
            if (onThisFace == primaryFace) return forwardOnPrimaryFace;
            if (onThisFace == secondaryFace) return forwardOnSecondaryFace;
            throw new ArgumentException("Edge.Forward: the face is not a face of this edge");
        }

        public ICurve2D Curve2D(Face onThisFace)
        {
            if (onThisFace == primaryFace) return curveOnPrimaryFace;
            if (onThisFace == secondaryFace) return curveOnSecondaryFace;
            return null;
        }

        /// <summary>
        /// The 2D curve on the face; for a seam (both sides on the same face) the one that is not
        /// already in alreadyUsed (the curves of the loop collected so far).
        /// </summary>
        public ICurve2D Curve2D(Face onThisFace, ICurve2D[] alreadyUsed)
        {
            if (onThisFace == primaryFace && onThisFace == secondaryFace && alreadyUsed != null && Array.IndexOf(alreadyUsed, curveOnPrimaryFace) >= 0)
                return curveOnSecondaryFace;
            return Curve2D(onThisFace);
        }

        /// <summary>
        /// The direction of the given 2D curve of this edge on the face (needed for seams, where
        /// both 2D curves lie on the same face).
        /// </summary>
        public bool Forward(Face onThisFace, ICurve2D curve2d)
        {
            if (curve2d != null && ReferenceEquals(curve2d, curveOnSecondaryFace) && onThisFace == secondaryFace) return forwardOnSecondaryFace;
            if (curve2d != null && ReferenceEquals(curve2d, curveOnPrimaryFace) && onThisFace == primaryFace) return forwardOnPrimaryFace;
            return Forward(onThisFace);
        }

        public Face OtherFace(Face thisFace)
        {
            if (thisFace == primaryFace) return secondaryFace;
            if (thisFace == secondaryFace) return primaryFace;
            return null;
        }

        public Vertex OtherVertex(Vertex thisVertex)
        {
            if (thisVertex == vertex1) return vertex2;
            if (thisVertex == vertex2) return vertex1;
            return null;
        }

        /// <summary>
        /// The vertex where the edge starts when the face's loop runs through it.
        /// </summary>
        public Vertex StartVertex(Face onThisFace)
        {
            return Forward(onThisFace) ? vertex1 : vertex2;
        }

        public Vertex EndVertex(Face onThisFace)
        {
            return Forward(onThisFace) ? vertex2 : vertex1;
        }

        /// <summary>
        /// True if the two edges share a vertex.
        /// </summary>
        public bool IsConnected(Edge other)
        {
            return other != null && (vertex1 == other.vertex1 || vertex1 == other.vertex2 || vertex2 == other.vertex1 || vertex2 == other.vertex2);
        }

        /// <summary>
        /// True if both faces of the edge lie on the same surface.
        /// </summary>
        public bool ConnectsSameSurfaces()
        {
            if (primaryFace == null || secondaryFace == null) return false;
            return primaryFace.Surface.SameGeometry(primaryFace.Domain, secondaryFace.Surface, secondaryFace.Domain, Precision.eps, out ModOp2D _);
        }

        public bool IsSingular()
        {
            return curve3d == null || curve3d.Length < Precision.eps;
        }

        public bool IsSeam()
        {
            return primaryFace != null && primaryFace == secondaryFace;
        }

        /// <summary>
        /// True if the two faces meet tangentially along this edge.
        /// </summary>
        public bool IsTangentialEdge()
        {
            if (primaryFace == null || secondaryFace == null || curveOnPrimaryFace == null || curveOnSecondaryFace == null) return false;
            GeoVector n1 = primaryFace.Surface.GetNormal(curveOnPrimaryFace.PointAt(0.5));
            GeoVector n2 = secondaryFace.Surface.GetNormal(curveOnSecondaryFace.PointAt(0.5));
            return Precision.SameDirection(n1, n2, true);
        }

        public void SetVertices(Vertex v1, Vertex v2)
        {
            Vertex1 = v1;
            Vertex2 = v2;
        }

        /// <summary>
        /// Sets the vertices without any checks (the caller knows they fit the curve).
        /// </summary>
        public void SetVerticesFast(Vertex v1, Vertex v2)
        {
            SetVertices(v1, v2);
        }

        /// <summary>
        /// Uses the vertex of the list that is closest to each end of the 3D curve.
        /// </summary>
        public void UseVerticesForce(Vertex[] vertices)
        {
            if (vertices == null || vertices.Length == 0) return;
            if (curve3d == null)
            {
                SetVertices(vertices[0], vertices[vertices.Length - 1]);
                return;
            }
            GeoPoint sp = curve3d.StartPoint, ep = curve3d.EndPoint;
            Vertex v1 = vertices.OrderBy(v => v.Position | sp).First();
            Vertex v2 = vertices.OrderBy(v => v.Position | ep).First();
            SetVertices(v1, v2);
        }

        public void ReplaceVertex(Vertex toReplace, Vertex replaceWith)
        {
            if (vertex1 == toReplace) Vertex1 = replaceWith;
            if (vertex2 == toReplace) Vertex2 = replaceWith;
        }

        /// <summary>
        /// Removes the edge from its vertices and faces.
        /// </summary>
        public void Disconnect()
        {
            DisconnectFromVertices();
            RemoveSecondaryFace();
            RemovePrimaryFace();
        }

        public void DisconnectFromVertices()
        {
            vertex1?.RemoveEdge(this);
            vertex2?.RemoveEdge(this);
            vertex1 = null;
            vertex2 = null;
        }

        /// <summary>
        /// Removes the face from this edge; the edge stays with the other face (if any).
        /// </summary>
        public void DisconnectFromFace(Face face)
        {
            RemoveFace(face);
        }

        public void RemoveFace(Face face)
        {
            if (face == primaryFace) RemovePrimaryFace();
            else if (face == secondaryFace) RemoveSecondaryFace();
        }

        /// <summary>
        /// Removes the primary face: the secondary face becomes the primary one.
        /// </summary>
        public void RemovePrimaryFace()
        {
            primaryFace = secondaryFace;
            curveOnPrimaryFace = curveOnSecondaryFace;
            forwardOnPrimaryFace = forwardOnSecondaryFace;
            RemoveSecondaryFace();
        }

        public void RemoveSecondaryFace()
        {
            secondaryFace = null;
            curveOnSecondaryFace = null;
            forwardOnSecondaryFace = false;
        }

        public void SetPrimary(Face face, ICurve2D curve2d, bool forward)
        {
            primaryFace = face;
            curveOnPrimaryFace = curve2d;
            forwardOnPrimaryFace = forward;
        }

        public void SetSecondary(Face face, ICurve2D curve2d, bool forward)
        {
            secondaryFace = face;
            curveOnSecondaryFace = curve2d;
            forwardOnSecondaryFace = forward;
        }

        /// <summary>
        /// The 2D curve of the 3D curve on the face's surface, in the direction of the face's loop.
        /// </summary>
        private ICurve2D ProjectedCurve2D(Face face, bool forward)
        {
            ICurve2D curve2d = face.Surface.GetProjectedCurve(curve3d, 0.0);
            if (!forward) curve2d.Reverse();
            return curve2d;
        }

        public void SetPrimary(Face face, bool forward)
        {
            SetPrimary(face, ProjectedCurve2D(face, forward), forward);
        }

        public void SetSecondary(Face face, bool forward)
        {
            SetSecondary(face, ProjectedCurve2D(face, forward), forward);
        }

        public void SetFace(Face face, bool forward)
        {
            SetFace(face, ProjectedCurve2D(face, forward), forward);
        }

        /// <summary>
        /// Connects the face: as primary face if the edge has none, else as secondary face.
        /// </summary>
        public void SetFace(Face face, ICurve2D curve2d, bool forward)
        {
            if (primaryFace == null) SetPrimary(face, curve2d, forward);
            else SetSecondary(face, curve2d, forward);
        }

        /// <summary>
        /// Puts newFace in the place of oldFace; the 2D curve is mapped with oldToNew.
        /// Returns false if oldFace is not a face of this edge.
        /// </summary>
        public bool ReplaceFace(Face oldFace, Face newFace, ModOp2D oldToNew)
        {
            if (oldFace == primaryFace)
            {
                primaryFace = newFace;
                if (curveOnPrimaryFace != null) curveOnPrimaryFace = curveOnPrimaryFace.GetModified(oldToNew);
                return true;
            }
            if (oldFace == secondaryFace)
            {
                secondaryFace = newFace;
                if (curveOnSecondaryFace != null) curveOnSecondaryFace = curveOnSecondaryFace.GetModified(oldToNew);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Puts newFace in the place of oldFace, keeping the 2D curve (both faces share the surface).
        /// </summary>
        public bool ReplaceFace(Face oldFace, Face newFace)
        {
            return ReplaceFace(oldFace, newFace, ModOp2D.Identity);
        }

        /// <summary>
        /// Puts newFace in the place of oldFace with the given 2D curve and direction, keeping the 3D curve.
        /// Returns false if oldFace is not a face of this edge.
        /// </summary>
        public bool RemapFacePreservingCurve3D(Face oldFace, Face newFace, ICurve2D curve2d, bool forward)
        {
            if (oldFace == primaryFace)
            {
                SetPrimary(newFace, curve2d, forward);
                return true;
            }
            if (oldFace == secondaryFace)
            {
                SetSecondary(newFace, curve2d, forward);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Reverses the edge's use on the face: the 2D curve is reversed and the direction flag toggled.
        /// </summary>
        public void Reverse(Face onThisFace)
        {
            if (onThisFace == primaryFace)
            {
                curveOnPrimaryFace?.Reverse();
                forwardOnPrimaryFace = !forwardOnPrimaryFace;
            }
            else if (onThisFace == secondaryFace)
            {
                curveOnSecondaryFace?.Reverse();
                forwardOnSecondaryFace = !forwardOnSecondaryFace;
            }
        }

        /// <summary>
        /// Sets the direction flags from the 2D curves: forward when the 2D curve starts where the 3D curve starts.
        /// </summary>
        public void Orient()
        {
            if (primaryFace != null && curveOnPrimaryFace != null) forwardOnPrimaryFace = RunsForward(primaryFace, curveOnPrimaryFace);
            if (secondaryFace != null && curveOnSecondaryFace != null) forwardOnSecondaryFace = RunsForward(secondaryFace, curveOnSecondaryFace);
        }

        /// <summary>
        /// True if the 2D curve on the face starts where the 3D curve starts.
        /// </summary>
        private bool RunsForward(Face face, ICurve2D curve2d)
        {
            GeoPoint start = face.Surface.PointAt(curve2d.StartPoint);
            double toStart = start | curve3d.StartPoint, toEnd = start | curve3d.EndPoint;
            if (Math.Abs(toStart - toEnd) > Precision.eps) return toStart < toEnd;
            // closed 3D curve (both ends at the same point): compare the directions at the start
            GeoVector2D d2 = curve2d.StartDirection;
            GeoVector dir = d2.x * face.Surface.UDirection(curve2d.StartPoint) + d2.y * face.Surface.VDirection(curve2d.StartPoint);
            return dir * curve3d.StartDirection >= 0.0;
        }

        /// <summary>
        /// Reverses the given 2D curve of this edge on the face (for a seam the one of both that is meant)
        /// and toggles its direction flag.
        /// </summary>
        internal void Reverse(Face onThisFace, ICurve2D curve2d)
        {
            if (onThisFace == secondaryFace && ReferenceEquals(curve2d, curveOnSecondaryFace) && !ReferenceEquals(curve2d, curveOnPrimaryFace))
            {
                curveOnSecondaryFace.Reverse();
                forwardOnSecondaryFace = !forwardOnSecondaryFace;
            }
            else Reverse(onThisFace);
        }

        /// <summary>
        /// Puts newCurve with the direction flag in the place of the 2D curve old of this edge on the face.
        /// </summary>
        internal void ReplaceCurve2D(Face onThisFace, ICurve2D old, ICurve2D newCurve, bool forward)
        {
            if (onThisFace == secondaryFace && ReferenceEquals(old, curveOnSecondaryFace) && !(onThisFace == primaryFace && ReferenceEquals(old, curveOnPrimaryFace)))
            {
                curveOnSecondaryFace = newCurve;
                forwardOnSecondaryFace = forward;
            }
            else if (onThisFace == primaryFace)
            {
                curveOnPrimaryFace = newCurve;
                forwardOnPrimaryFace = forward;
            }
        }

        /// <summary>
        /// Exchanges the two 2D curves (and direction flags) of a seam, so that the first use in the loop of the
        /// face is the primary one.
        /// </summary>
        internal void SwapSeamCurves()
        {
            ICurve2D c = curveOnPrimaryFace;
            curveOnPrimaryFace = curveOnSecondaryFace;
            curveOnSecondaryFace = c;
            bool f = forwardOnPrimaryFace;
            forwardOnPrimaryFace = forwardOnSecondaryFace;
            forwardOnSecondaryFace = f;
        }

        /// <summary>
        /// Sets the direction flag of the given 2D curve on the face from the geometry.
        /// </summary>
        internal void OrientOnFace(Face onThisFace, ICurve2D curve2d)
        {
            if (curve3d == null || curve2d == null) return;
            bool fw = RunsForward(onThisFace, curve2d);
            if (onThisFace == secondaryFace && ReferenceEquals(curve2d, curveOnSecondaryFace)) forwardOnSecondaryFace = fw;
            else if (onThisFace == primaryFace && ReferenceEquals(curve2d, curveOnPrimaryFace)) forwardOnPrimaryFace = fw;
        }

        /// <summary>
        /// Checks and repairs the direction flags; true if they were consistent or could be set.
        /// </summary>
        public bool EnsureOrientation()
        {
            if (curve3d == null) return false;
            bool consistent = true;
            if (primaryFace != null && curveOnPrimaryFace != null) consistent &= RunsForward(primaryFace, curveOnPrimaryFace) == forwardOnPrimaryFace;
            if (secondaryFace != null && curveOnSecondaryFace != null) consistent &= RunsForward(secondaryFace, curveOnSecondaryFace) == forwardOnSecondaryFace;
            if (!consistent) Orient();
            return true;
        }

        /// <summary>
        /// Recalculates the 2D curve on the face from the 3D curve.
        /// </summary>
        public void RecalcCurve2D(Face onThisFace)
        {
            if (onThisFace == primaryFace) curveOnPrimaryFace = ProjectedCurve2D(onThisFace, forwardOnPrimaryFace);
            else if (onThisFace == secondaryFace) curveOnSecondaryFace = ProjectedCurve2D(onThisFace, forwardOnSecondaryFace);
        }

        /// <summary>
        /// Makes the 2D curves on both faces fit the (changed) 3D curve again.
        /// </summary>
        public void UpdateInterpolatedDualSurfaceCurve()
        {
            if (curve3d == null) return;
            if (primaryFace != null && !IsSeam()) RecalcCurve2D(primaryFace);
            if (secondaryFace != null && !IsSeam()) RecalcCurve2D(secondaryFace);
        }

        /// <summary>
        /// Splits the edge at the vertices (keyed by the parameter on the 3D curve); returns the pieces in order.
        /// The pieces take the place of this edge in the loops of its faces.
        /// </summary>
        public Edge[] Split(SortedList<double, Vertex> splitVertices, double precision)
        {
            if (curve3d == null || splitVertices == null || splitVertices.Count == 0) return new Edge[] { this };
            List<double> pos = new List<double> { 0.0 };
            List<Vertex> verts = new List<Vertex> { vertex1 ?? new Vertex(curve3d.StartPoint) };
            foreach (KeyValuePair<double, Vertex> item in splitVertices)
            {
                if (item.Key > pos[pos.Count - 1] + 1e-7 && item.Key < 1.0 - 1e-7)
                {
                    pos.Add(item.Key);
                    verts.Add(item.Value ?? new Vertex(curve3d.PointAt(item.Key)));
                }
            }
            if (pos.Count == 1) return new Edge[] { this };
            pos.Add(1.0);
            verts.Add(vertex2 ?? (curve3d.IsClosed ? verts[0] : new Vertex(curve3d.EndPoint)));
            int n = pos.Count - 1;
            Edge[] res = new Edge[n];
            for (int i = 0; i < n; i++)
            {
                ICurve c = curve3d.Clone();
                c.Trim(pos[i], pos[i + 1]);
                res[i] = new Edge(Owner, c);
            }
            for (int side = 0; side < 2; side++)
            {
                Face face = side == 0 ? primaryFace : secondaryFace;
                ICurve2D c2d = side == 0 ? curveOnPrimaryFace : curveOnSecondaryFace;
                bool fw = side == 0 ? forwardOnPrimaryFace : forwardOnSecondaryFace;
                if (face == null || c2d == null) continue;
                double[] q = new double[n + 1];
                q[0] = fw ? 0.0 : 1.0;
                q[n] = fw ? 1.0 : 0.0;
                for (int i = 1; i < n; i++)
                {
                    GeoPoint2D uv = face.Surface.PositionOf(verts[i].Position);
                    if (face.Surface.IsUPeriodic || face.Surface.IsVPeriodic) SurfaceHelper.AdjustPeriodic(face.Surface, c2d.GetExtent(), ref uv);
                    double p = c2d.PositionOf(uv);
                    if (double.IsNaN(p) || p < 0.0 || p > 1.0) p = fw ? pos[i] : 1.0 - pos[i];
                    q[i] = p;
                }
                for (int i = 0; i < n; i++)
                {
                    ICurve2D piece = c2d.Trim(Math.Min(q[i], q[i + 1]), Math.Max(q[i], q[i + 1]));
                    if (side == 0) res[i].SetPrimary(face, piece, fw);
                    else res[i].SetSecondary(face, piece, fw);
                }
            }
            for (int i = 0; i < n; i++) res[i].SetVertices(verts[i], verts[i + 1]);
            foreach (Face face in Faces)
            {
                List<Edge[]> loops = new List<Edge[]> { face.GetOutlineEdgesReference() };
                for (int h = 0; h < face.HoleCount; h++) loops.Add(face.GetHoleEdgesReference(h));
                int occurrence = 0;
                foreach (Edge[] loop in loops)
                {
                    if (loop == null || Array.IndexOf(loop, this) < 0) continue;
                    List<Edge> newLoop = new List<Edge>();
                    foreach (Edge e in loop)
                    {
                        if (e != this)
                        {
                            newLoop.Add(e);
                            continue;
                        }
                        bool fw = (IsSeam() && occurrence > 0) ? forwardOnSecondaryFace : Forward(face);
                        occurrence++;
                        if (fw) newLoop.AddRange(res);
                        else newLoop.AddRange(res.Reverse());
                    }
                    face.IxviToReplaceLoopReference(loop, newLoop.ToArray());
                }
            }
            DisconnectFromVertices();
            return res;
        }

        /// <summary>
        /// The 2D points on the face that triangulation uses along this edge: the points of the 2D curve
        /// from its start to its end, dense enough that the 3D chords stay within precision.
        /// </summary>
        public IEnumerable<GeoPoint2D> GetTriangulationBasis(Face onThisFace, double precision, ICurve2D curve2d)
        {
            if (curve2d == null) curve2d = Curve2D(onThisFace);
            List<GeoPoint2D> res = new List<GeoPoint2D> { curve2d.StartPoint };
            ISurface surface = onThisFace.Surface;
            bool straight = curve2d is Line2D && (surface is PlaneSurface || curve3d is Line);
            int minDepth = straight ? 0 : (curve2d.IsClosed || (curve2d.StartPoint | curve2d.EndPoint) < Precision.eps ? 3 : 2);
            if (precision <= 0.0) precision = Math.Max(curve2d.Length, Precision.eps) * 1e-3;
            AddTriangulationPoints(surface, curve2d, 0.0, 1.0, surface.PointAt(curve2d.StartPoint), surface.PointAt(curve2d.EndPoint), 0, minDepth, precision, res);
            return res;
        }

        private static void AddTriangulationPoints(ISurface surface, ICurve2D curve2d, double a, double b, GeoPoint pa, GeoPoint pb, int depth, int minDepth, double precision, List<GeoPoint2D> res)
        {
            double m = (a + b) / 2.0;
            GeoPoint2D uvm = curve2d.PointAt(m);
            GeoPoint pm = surface.PointAt(uvm);
            bool split = depth < minDepth;
            if (!split && depth < 12)
            {
                GeoPoint mid = new GeoPoint(pa, pb);
                split = (mid | pm) > precision;
                if (!split)
                {   // check the quarter points as well (an s-shaped piece has its middle on the chord)
                    GeoPoint pq = surface.PointAt(curve2d.PointAt((a + m) / 2.0));
                    split = (pq | new GeoPoint(pa, pm)) > precision;
                }
            }
            if (split)
            {
                AddTriangulationPoints(surface, curve2d, a, m, pa, pm, depth + 1, minDepth, precision, res);
                AddTriangulationPoints(surface, curve2d, m, b, pm, pb, depth + 1, minDepth, precision, res);
            }
            else
            {
                res.Add(b == 1.0 ? curve2d.EndPoint : curve2d.PointAt(b));
            }
        }

        /// <summary>
        /// A copy of this edge (curves copied, same faces) without vertices.
        /// </summary>
        public Edge Clone()
        {
            Edge res = new Edge(Owner, curve3d?.Clone(), primaryFace, curveOnPrimaryFace?.Clone(), forwardOnPrimaryFace,
                secondaryFace, curveOnSecondaryFace?.Clone(), forwardOnSecondaryFace);
            res.DrawingId = DrawingId;
            return res;
        }

        /// <summary>
        /// A copy of this edge with its own vertices.
        /// </summary>
        public Edge CloneWithVertices()
        {
            Edge res = new Edge(Owner, curve3d?.Clone(), primaryFace, curveOnPrimaryFace?.Clone(), forwardOnPrimaryFace,
                secondaryFace, curveOnSecondaryFace?.Clone(), forwardOnSecondaryFace);
            if (vertex1 != null) res.Vertex1 = new Vertex(vertex1.Position);
            if (vertex2 != null) res.Vertex2 = vertex2 == vertex1 ? res.Vertex1 : new Vertex(vertex2.Position);
            return res;
        }

        void IGeoObjectOwner.Add(IGeoObject toAdd)
        {
            if (toAdd is ICurve curve) Curve3D = curve;
        }

        void IGeoObjectOwner.Remove(IGeoObject toRemove)
        {
            if (ReferenceEquals(toRemove, curve3d)) curve3d = null;
        }

        public void PaintTo3D(IPaintTo3D paintTo3D)
        {
            if (suppressedPaintEdgeIds != null && DrawingId != Guid.Empty && suppressedPaintEdgeIds.Contains(DrawingId)) return;
            if (curve3d is IGeoObject go) go.PaintTo3D(paintTo3D);
        }
    }
}
