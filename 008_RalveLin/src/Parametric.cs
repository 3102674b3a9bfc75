using System;
using System.Collections.Generic;

namespace RalveLin
{
    /// <summary>
    /// Parametric modification of a shell: faces are moved, rotated or offset, radii of cylindrical faces
    /// and fillets are changed, and the neighbouring faces are adapted so that the shell stays closed.
    /// The shell is copied; <see cref="Result"/> gives the modified copy and <see cref="GetDictionaries"/>
    /// relates the faces, edges and vertices of the original to those of the copy.
    /// </summary>
    public class Parametric
    {
        private readonly Shell original;
        private readonly Dictionary<Face, Face> faceDict = new Dictionary<Face, Face>();
        private readonly Dictionary<Edge, Edge> edgeDict = new Dictionary<Edge, Edge>();
        private readonly Dictionary<Vertex, Vertex> vertexDict = new Dictionary<Vertex, Vertex>();
        private Shell result;

        public Parametric(Shell shell)
        {
            original = shell;
        }
        /// <summary>
        /// The faces of a periodic surface that belong together (e.g. the halves of a cylinder) are added to
        /// the faces to be offset.
        /// </summary>
        public static List<Face> ExpandPeriodicOffsetFaces(IEnumerable<Face> faces)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Moves the faces by their vectors; <paramref name="moveConnected"/> also moves connected faces
        /// that cannot be adapted.
        /// </summary>
        public void MoveFaces(Dictionary<Face, GeoVector> faces, GeoVector mainMovement, bool moveConnected = false)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Rotates the faces by their transformations about the axis.
        /// </summary>
        public void RotateFaces(Dictionary<Face, ModOp> faces, Axis axis, bool moveConnected = false)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Offsets the faces by <paramref name="offset"/> along their outward normals.
        /// </summary>
        public bool OffsetFacesOriented(IEnumerable<Face> faces, double offset)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Sets the radius of the cylindrical, conical or spherical faces.
        /// </summary>
        public bool ModifyRadius(IEnumerable<Face> faces, double newRadius)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Sets the radius of the rounded edges.
        /// </summary>
        public bool ModifyEdgeRadius(IEnumerable<Edge> edges, double newRadius)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Sets the radius of the fillet faces.
        /// </summary>
        public bool ModifyFilletRadius(IEnumerable<Face> faces, double newRadius)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Applies the collected modifications; false if the shell could not be closed again.
        /// </summary>
        public bool Apply()
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// The modified shell, null before a successful <see cref="Apply"/>.
        /// </summary>
        public Shell Result()
        {
            return result;
        }
        /// <summary>
        /// The maps from the faces, edges and vertices of the original shell to those of the result.
        /// </summary>
        public void GetDictionaries(out Dictionary<Face, Face> faces, out Dictionary<Edge, Edge> edges, out Dictionary<Vertex, Vertex> vertices)
        {
            faces = faceDict;
            edges = edgeDict;
            vertices = vertexDict;
        }
    }
}
