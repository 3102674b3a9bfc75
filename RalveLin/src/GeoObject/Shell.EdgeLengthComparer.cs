using System.Collections.Generic;

namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// Orders edges by the length of their 3d curve (shortest first), equal lengths by their hash code.
        /// </summary>
        internal sealed class EdgeLengthComparer : IComparer<Edge>
        {
            public int Compare(Edge x, Edge y)
            {
                if (ReferenceEquals(x, y)) return 0;
                double lx = x.Curve3D == null ? 0.0 : x.Curve3D.Length;
                double ly = y.Curve3D == null ? 0.0 : y.Curve3D.Length;
                int res = lx.CompareTo(ly);
                if (res != 0) return res;
                return x.GetHashCode().CompareTo(y.GetHashCode());
            }
        }
    }
}
