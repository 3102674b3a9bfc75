using System;

namespace RalveLin
{
    public partial struct Angle
    {
        /// <summary>
        /// The (unsigned) angle between the two 2D vectors, 0..pi; 0 when one of them has no length.
        /// </summary>
        public Angle(GeoVector2D v1, GeoVector2D v2)
        {
            double lengths = v1.Length * v2.Length;
            a = lengths == 0.0 ? 0.0 : Normalize(Math.Acos(Math.Max(-1.0, Math.Min(1.0, (v1 * v2) / lengths))));
        }
    }
}
