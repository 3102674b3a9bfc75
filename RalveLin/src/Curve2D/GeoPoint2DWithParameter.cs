using System;

namespace RalveLin.Curve2D
{
    /// <summary>
    /// An intersection point of two 2D curves with its position on the first (par1) and the second (par2) curve.
    /// </summary>
    [Serializable]
    public struct GeoPoint2DWithParameter
    {
        public GeoPoint2D p;
        public double par1;
        public double par2;

        public GeoPoint2DWithParameter(GeoPoint2D p, double par1, double par2)
        {
            this.p = p;
            this.par1 = par1;
            this.par2 = par2;
        }
        public override string ToString()
        {
            return p.ToString() + " (" + par1 + ", " + par2 + ")";
        }
    }
}
