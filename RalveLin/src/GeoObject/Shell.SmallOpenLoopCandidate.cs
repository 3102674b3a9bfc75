namespace RalveLin.GeoObject
{
    public partial class Shell
    {
        /// <summary>
        /// A small loop of open edges (as curves) with its score (the loop length).
        /// </summary>
        internal sealed class SmallOpenLoopCandidate
        {
            public ICurve[] Curves;
            public int[] EdgeIndices;
            public double Score;
            public int EdgeCount
            {
                get { return EdgeIndices.Length; }
            }
            public SmallOpenLoopCandidate(ICurve[] curves, int[] edgeIndices, double score)
            {
                Curves = curves;
                EdgeIndices = edgeIndices;
                Score = score;
            }
        }
    }
}
