using System;
using System.Collections.Generic;

namespace RalveLin.Curve2D
{
    /// <summary>
    /// Reduces a set of 2D curves: overlapping and duplicate pieces are merged, so that each
    /// stretch is covered once (used to build section outlines from projected edges).
    /// </summary>
    public class Reduce2D
    {
        /// <summary>Simple: only the reduced curves; other modes join them to longer paths.</summary>
        public enum Mode
        {
            Simple,
            Paths
        }

        private readonly List<ICurve2D> curves = new List<ICurve2D>();

        /// <summary>The distance below which points count as equal.</summary>
        public double Precision { get; set; } = 1e-6;

        /// <summary>Polylines are split into their segments before reducing.</summary>
        public bool BreakPolylines { get; set; }

        public Mode OutputMode { get; set; } = Mode.Simple;

        public void Add(params ICurve2D[] toAdd)
        {
            if (toAdd != null) curves.AddRange(toAdd);
        }

        /// <summary>The reduced curves.</summary>
        public ICurve2D[] Reduced
        {
            get
            {
                throw new NotImplementedException();
            }
        }
    }
}
