/*
 * Holds two data types: repaint event arguments with a synchronize flag defaulting to false, and
 * an edge tagged with a kind and an optional 2D curve.
 */
using System;

namespace RalveLin
{
    internal class NeedsRepaintEventArg : EventArgs
    {
        public bool needSynchronize;

        public NeedsRepaintEventArg()
        {
            needSynchronize = false;
        }
    }
    internal class ProjectedEdge
    {
        public enum Kind
        {
            HardEdge = 0,
            SoftEdge = 1,
            ContourEdge = 2,
        }

        public Kind kind;
        public Edge edge;
        /// <summary>
        /// Starts null, so check it before use.
        /// </summary>
        public Curve2D.ICurve2D edge2d = null;
    }
}
