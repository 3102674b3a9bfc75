namespace RalveLin.GeoObject
{
    public partial class Face
    {
        /// <summary>
        /// The shaded display data of a face (triangulation, normals, display indices) so that it can be
        /// handed to another face with the same geometry.
        /// </summary>
        internal sealed class ShadedDisplayCache
        {
            public GeoPoint[] Points;
            public GeoPoint2D[] UV;
            public int[] Indices;
            public int[] DisplayIndices;
            public GeoVector[] Normals;
            public double Precision;
        }
    }
}
