using System;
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
        public static int[] CaptureTangentialContactFaceIndices(Shell shell, Face face, GeoVector offset)
        {
            throw new NotImplementedException();
        }
    }
}
