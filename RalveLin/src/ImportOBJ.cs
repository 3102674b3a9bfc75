/*
 * Reads OBJ text line by line, drops everything after '#', and handles only "v" and "f" records.
 * Vertices go into a list in file order, and each face is fan-triangulated into the triangle list
 * as soon as it is read. Because of this, a face can only refer to vertices that appear earlier in
 * the file. After the whole file is read, BuildShells merges coincident corner points into shared
 * Vertex objects and builds one planar Face per triangle. Adjacent triangles reuse the Edge
 * between them, and connected faces are grouped into shells.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using Wintellect.PowerCollections;

namespace RalveLin
{
    /// <summary>
    /// Reads the polygon subset of Wavefront OBJ files into shells.
    /// </summary>
    public class ImportOBJ
    {
        /// <summary>
        /// Positions in file order. Both absolute and relative face indices are resolved against
        /// the count at the moment the face is read.
        /// </summary>
        private readonly List<GeoPoint> vertices = new List<GeoPoint>();
        /// <summary>
        /// Fan triangles from every face read so far; BuildShells turns these into faces.
        /// </summary>
        private readonly List<Triangle> triangles = new List<Triangle>();

        /// <summary>
        /// Gets the number of vertices read from the OBJ file.
        /// </summary>
        public int VertexCount => vertices.Count;

        /// <summary>
        /// Gets the number of faces read from the OBJ file.
        /// </summary>
        public int FaceCount { get; private set; } = 0;

        /// <summary>
        /// Gets the number of triangles produced from the polygon faces.
        /// </summary>
        public int TriangleCount => triangles.Count;

        /// <summary>
        /// Reads an OBJ file containing vertices, faces and basic polygons.
        /// Polygons are triangulated by a fan around their first vertex.
        /// </summary>
        public GeoObject.Shell[] Read(string fileName)
        {
            if (fileName == null)
                throw new ArgumentNullException(nameof(fileName));

            // Each Read starts from empty state, so the counts describe only the most recent file.
            vertices.Clear();
            triangles.Clear();
            FaceCount = 0;

            // The true argument lets the reader detect the encoding from a byte order mark.
            using (StreamReader reader = new StreamReader(fileName, true))
            {
                string? line;
                int lineNumber = 0;
                while ((line = reader.ReadLine()) != null)
                {
                    ++lineNumber;
                    int commentIndex = line.IndexOf('#');
                    if (commentIndex >= 0)
                        line = line.Substring(0, commentIndex);
                    line = line.Trim();
                    if (line.Length == 0)
                        continue;

                    // A null separator array splits on any whitespace, and RemoveEmptyEntries
                    // collapses runs of spaces or tabs.
                    string[] fields = line.Split((char[]?)null, StringSplitOptions.RemoveEmptyEntries);
                    if (fields.Length == 0)
                        continue;

                    // Matching is case-sensitive, and every other keyword, such as vn, vt, g or
                    // usemtl, falls through and is ignored.
                    switch (fields[0])
                    {
                        case "v":
                            ReadVertex(fields, lineNumber);
                            break;
                        case "f":
                            ReadFace(fields, lineNumber);
                            break;
                    }
                }
            }
            return BuildShells();
        }

        private void ReadVertex(string[] fields, int lineNumber)
        {
            // Fields after the third coordinate are not read.
            if (fields.Length < 4)
                throw InvalidLine(lineNumber, "vertex requires X, Y and Z coordinates");
            double x = ParseDouble(fields[1], lineNumber);
            double y = ParseDouble(fields[2], lineNumber);
            double z = ParseDouble(fields[3], lineNumber);
            vertices.Add(new GeoPoint(x, y, z));
        }

        private void ReadFace(string[] fields, int lineNumber)
        {
            if (fields.Length < 4)
                throw InvalidLine(lineNumber, "face requires at least three vertices");

            List<int> indices = new List<int>(fields.Length - 1);
            for (int i = 1; i < fields.Length; ++i)
            {
                string text = fields[i];
                // Only the position index before the first slash is used, so "7/3/2" yields "7"
                // and the texture and normal indices are discarded.
                int slashIndex = text.IndexOf('/');
                if (slashIndex >= 0)
                    text = text.Substring(0, slashIndex);

                if (!int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out int objectIndex) || objectIndex == 0)
                    throw InvalidLine(lineNumber, "invalid face vertex index");

                // Positive indices are 1-based. Negative ones count back from the last vertex:
                // with 10 vertices, -1 gives 9 and -10 gives 0, while -11 gives -1 and is rejected
                // below.
                int index = objectIndex > 0 ? objectIndex - 1 : vertices.Count + objectIndex;
                if (index < 0 || index >= vertices.Count)
                    throw InvalidLine(lineNumber, "face vertex index is outside the vertex list");
                indices.Add(index);
            }

            // A closing repeat of the first vertex is dropped, so "f 1 2 3 1" becomes [0,1,2].
            // Other repeated indices are kept.
            if (indices.Count > 3 && indices[0] == indices[indices.Count - 1])
                indices.RemoveAt(indices.Count - 1);
            if (indices.Count < 3)
                throw InvalidLine(lineNumber, "face has fewer than three distinct entries");

            // The fan uses the first index as the shared corner, so n indices give n-2 triangles;
            // a quad a,b,c,d yields (a,b,c) and (a,c,d).
            GeoPoint p1 = vertices[indices[0]];
            for (int i = 1; i + 1 < indices.Count; ++i)
                triangles.Add(new Triangle(p1, vertices[indices[i]], vertices[indices[i + 1]]));
            // Counts OBJ faces, not the triangles produced from them.
            ++FaceCount;
        }

        private static double ParseDouble(string text, int lineNumber)
        {
            // Invariant culture means '.' is the decimal point, and exponents are accepted. NaN
            // and infinities are rejected even when they parse.
            if (!double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out double value) || !double.IsFinite(value))
                throw InvalidLine(lineNumber, "invalid vertex coordinate");
            return value;
        }

        /// <summary>
        /// Returns the exception rather than throwing it, so callers write throw InvalidLine(...);
        /// the message carries the 1-based line number.
        /// </summary>
        private static InvalidDataException InvalidLine(int lineNumber, string message)
        {
            return new InvalidDataException($"Invalid OBJ data at line {lineNumber}: {message}.");
        }

        private readonly struct Triangle
        {
            internal Triangle(GeoPoint p1, GeoPoint p2, GeoPoint p3)
            {
                P1 = p1;
                P2 = p2;
                P3 = p3;
            }

            internal GeoPoint P1 { get; }
            internal GeoPoint P2 { get; }
            internal GeoPoint P3 { get; }
        }

        private GeoObject.Shell[] BuildShells()
        {
            List<GeoObject.Shell> shells = new List<GeoObject.Shell>();
            // A file without faces yields an empty array.
            if (triangles.Count == 0)
                return shells.ToArray();

            OctTree<Vertex>? vertexTree = null;
            Set<GeoObject.Face> faceSet = new Set<GeoObject.Face>();

            foreach (Triangle triangle in triangles)
            {
                // The tree is created once, around the first triangle's corners.
                if (vertexTree == null)
                {
                    vertexTree = new OctTree<Vertex>(
                        new BoundingCube(new GeoPoint[] { triangle.P1, triangle.P2, triangle.P3 }),
                        1e-06,
                        null,
                        null);
                }

                // Any triangle whose construction throws ModOpException is left out and
                // contributes no face. The surface is built first, so a failure there adds no
                // vertices to the tree.
                try
                {
                    GeoObject.PlaneSurface surface = new GeoObject.PlaneSurface(triangle.P1, triangle.P2, triangle.P3);
                    Vertex v1 = VertexFromPoint(vertexTree, triangle.P1);
                    Vertex v2 = VertexFromPoint(vertexTree, triangle.P2);
                    Vertex v3 = VertexFromPoint(vertexTree, triangle.P3);

                    // Reusing an edge already created by a neighbouring triangle makes the two
                    // faces share it, which is what lets CollectConnected join them.
                    Edge e12 = ConnectingEdge(v1, v2);
                    Edge e23 = ConnectingEdge(v2, v3);
                    Edge e31 = ConnectingEdge(v3, v1);

                    GeoObject.Face face = GeoObject.Face.Construct();
                    face.Surface = surface;
                    // The flag is true when the edge runs in this triangle's v1→v2→v3 direction;
                    // an edge created by a neighbour in the opposite direction gets false.
                    e12.SetFace(face, e12.Vertex1 == v1);
                    e23.SetFace(face, e23.Vertex1 == v2);
                    e31.SetFace(face, e31.Vertex1 == v3);
                    face.Set(surface, new Edge[][] { new Edge[] { e12, e23, e31 } }, false);
                    faceSet.Add(face);
                }
                catch (ModOpException)
                {
                }
            }

            // Each pass adds one shell. The loop ends only when faceSet is empty, so it depends on
            // CollectConnected taking out the faces it gathers.
            while (!faceSet.IsEmpty())
                shells.Add(GeoObject.Shell.CollectConnected(faceSet));

            return shells.ToArray();
        }

        private static Edge ConnectingEdge(Vertex from, Vertex to)
        {
            // An existing edge is reused only while its secondary face slot is free. Otherwise a
            // new edge is made, so a reused edge never takes a third face.
            Edge edge = Vertex.SingleConnectingEdge(from, to);
            if (edge == null || edge.SecondaryFace != null)
                edge = new Edge(GeoObject.Line.TwoPoints(from.Position, to.Position), from, to);
            return edge;
        }

        private static Vertex VertexFromPoint(OctTree<Vertex> vertexTree, GeoPoint point)
        {
            // Candidates come from the octree, but a vertex is reused only when the | of its
            // position with the point is exactly 0.0; otherwise a new vertex is added to the tree.
            Vertex[] near = vertexTree.GetObjectsFromPoint(point);
            for (int i = 0; i < near.Length; ++i)
                if ((near[i].Position | point) == 0.0)
                    return near[i];
            Vertex vertex = new Vertex(point);
            vertexTree.AddObject(vertex);
            return vertex;
        }
    }
}
