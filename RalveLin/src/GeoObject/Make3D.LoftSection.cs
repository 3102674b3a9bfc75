using System;

namespace RalveLin.GeoObject
{
    public partial class Make3D
    {
        /// <summary>
        /// A section of a loft: its path, and where (as a part of the path, 0..1) and in which direction
        /// the loft starts on it.
        /// </summary>
        private sealed class LoftSection
        {
            public Path Path;
            public bool Reverse;
            public double Shift;
            /// <summary>
            /// The point at the loft parameter <paramref name="u"/> (0..1), after shift and reverse are applied.
            /// </summary>
            public GeoPoint PointAt(double u)
            {
                double su = Reverse ? Shift - u : Shift + u;
                su -= Math.Floor(su);
                return Path.PointAt(su);
            }
        }
    }
}
