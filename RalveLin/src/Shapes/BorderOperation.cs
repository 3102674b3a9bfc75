using System;

namespace RalveLin.Shapes
{
    /// <summary>
    /// The boolean operations of two closed borders (the intersection points of both are found once and reused).
    /// </summary>
    internal class BorderOperation
    {
        private Border border1;
        private Border border2;
        private double precision;

        public BorderOperation(Border border1, Border border2)
            : this(border1, border2, Precision.eps)
        {
        }
        public BorderOperation(Border border1, Border border2, double precision)
        {
            this.border1 = border1;
            this.border2 = border2;
            this.precision = precision;
        }
        /// <summary>
        /// Prepares a cached operation to run again. The operation keeps no state between runs (the intersections are
        /// computed by each run), so there is nothing to reset.
        /// </summary>
        internal void MakeUnused()
        {
        }
    }
}
