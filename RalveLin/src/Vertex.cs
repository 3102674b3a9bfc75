using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    /// <summary>
    /// A vertex of the B-rep topology: a point in space, the edges that start or end there and
    /// the (u,v) positions of the point on the faces around it.
    /// </summary>
    [Serializable]
    public class Vertex : IOctTreeInsertable
    {
        private GeoPoint position;
        private readonly List<Edge> edges = new List<Edge>();
        private readonly Dictionary<Face, GeoPoint2D> positionOnFace = new Dictionary<Face, GeoPoint2D>();

        public Vertex(GeoPoint position)
        {
            this.position = position;
        }

        public GeoPoint Position
        {
            get { return position; }
            set
            {
                position = value;
                positionOnFace.Clear();
            }
        }

        /// <summary>
        /// The edges that start or end at this vertex.
        /// </summary>
        public Edge[] Edges
        {
            get { return edges.ToArray(); }
        }

        /// <summary>
        /// All edges connected to this vertex (each once).
        /// </summary>
        public Edge[] AllEdges
        {
            get { return edges.Distinct().ToArray(); }
        }

        /// <summary>
        /// The faces of the edges at this vertex.
        /// </summary>
        public Face[] Faces
        {
            get { return InvolvedFaces.ToArray(); }
        }

        public HashSet<Face> InvolvedFaces
        {
            get
            {
                HashSet<Face> res = new HashSet<Face>();
                foreach (Edge edge in edges)
                {
                    if (edge.PrimaryFace != null) res.Add(edge.PrimaryFace);
                    if (edge.SecondaryFace != null) res.Add(edge.SecondaryFace);
                }
                return res;
            }
        }

        internal void AddEdge(Edge edge)
        {
            if (!edges.Contains(edge)) edges.Add(edge);
        }

        public void RemoveEdge(Edge edge)
        {
            edges.Remove(edge);
        }

        /// <summary>
        /// Moves the vertex to the point (a small correction), forgetting the cached (u,v) positions.
        /// </summary>
        public void AdjustCoordinate(GeoPoint p)
        {
            Position = p;
        }

        /// <summary>
        /// Takes over the edges of the other vertex, which is no longer used afterwards.
        /// </summary>
        public void MergeWith(Vertex other)
        {
            if (other == null || ReferenceEquals(other, this)) return;
            foreach (Edge edge in other.edges.ToArray()) edge.ReplaceVertex(other, this);
            foreach (KeyValuePair<Face, GeoPoint2D> item in other.positionOnFace)
            {
                if (!positionOnFace.ContainsKey(item.Key)) positionOnFace[item.Key] = item.Value;
            }
        }

        public void AddPositionOnFace(Face face, GeoPoint2D uv)
        {
            positionOnFace[face] = uv;
        }

        public void RemovePositionOnFace(Face face)
        {
            positionOnFace.Remove(face);
        }

        public bool TryGetCachedPositionOnFace(Face face, out GeoPoint2D uv)
        {
            return positionOnFace.TryGetValue(face, out uv);
        }

        /// <summary>
        /// The (u,v) position of this vertex on the face's surface.
        /// </summary>
        public GeoPoint2D GetPositionOnFace(Face face)
        {
            if (positionOnFace.TryGetValue(face, out GeoPoint2D uv)) return uv;
            uv = face.Surface.PositionOf(position);
            positionOnFace[face] = uv;
            return uv;
        }

        /// <summary>
        /// The edges that connect the two vertices.
        /// </summary>
        public static Edge[] ConnectingEdges(Vertex v1, Vertex v2)
        {
            return v1.edges.Where(e => (e.Vertex1 == v1 && e.Vertex2 == v2) || (e.Vertex1 == v2 && e.Vertex2 == v1)).Distinct().ToArray();
        }

        /// <summary>
        /// The edge that connects the two vertices, null if there is none or more than one.
        /// </summary>
        public static Edge SingleConnectingEdge(Vertex v1, Vertex v2)
        {
            Edge[] connecting = ConnectingEdges(v1, v2);
            return connecting.Length == 1 ? connecting[0] : null;
        }

        BoundingCube IOctTreeInsertable.GetExtent(double precision)
        {
            return new BoundingCube(position);
        }

        bool IOctTreeInsertable.HitTest(ref BoundingCube cube, double precision)
        {
            return cube.Contains(position, precision);
        }

        bool IOctTreeInsertable.HitTest(Projection.PickArea area, bool onlyInside)
        {
            return area.Area.Contains(area.Projection.ProjectUnscaled(position));
        }

        /// <summary>
        /// The ray parameter of the point of the ray closest to this vertex.
        /// </summary>
        double IOctTreeInsertable.Position(GeoPoint fromHere, GeoVector direction, double precision)
        {
            double l2 = direction * direction;
            if (l2 == 0.0) return double.MaxValue;
            return ((position - fromHere) * direction) / l2;
        }
    }
}
