using System;
using System.Collections.Generic;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Extruding a face of a solid.
    /// </summary>
    public class Constr3DFaceExtrude
    {
        /// <summary>Indices (in the shell) of the faces that touch <paramref name="face"/> tangentially
        /// and must be kept when the extrusion by <paramref name="offset"/> is subtracted.</summary>
        /// <remarks>The neighbours of <paramref name="face"/> (across one of its edges) whose surface at the middle of that
        /// edge is parallel to the offset: the side walls of the extrusion run along them.</remarks>
        public static int[] CaptureTangentialContactFaceIndices(Shell shell, Face face, GeoVector offset)
        {
            List<int> res = new List<int>();
            if (shell == null || face == null || offset.IsNullVector()) return res.ToArray();
            Face[] faces = shell.Faces;
            GeoVector direction = offset.Normalized;
            foreach (Edge edge in face.AllEdges)
            {
                Face other = edge.OtherFace(face);
                int index = Array.IndexOf(faces, other);
                if (index < 0 || ReferenceEquals(other, face) || res.Contains(index) || edge.Curve3D == null) continue;
                GeoPoint middle = edge.Curve3D.PointAt(0.5);
                GeoVector normal = other.Surface.GetNormal(other.Surface.PositionOf(middle));
                if (normal.IsNullVector()) continue;
                if (Math.Abs(normal.Normalized * direction) < 1e-6) res.Add(index);
            }
            res.Sort();
            return res.ToArray();
        }
    }
}
