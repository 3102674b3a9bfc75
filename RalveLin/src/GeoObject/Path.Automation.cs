using System.Collections.Generic;

namespace RalveLin.GeoObject
{
    public partial class Path
    {
        /// <summary>
        /// Sets the path to the curves of <paramref name="curves"/> (copies; paths give their parts). With
        /// <paramref name="ordered"/> they are joined in the given order and direction, otherwise in the order and direction
        /// in which they connect, starting with the first one. Gaps up to <paramref name="tolerance"/> are closed by moving
        /// the start of the following curve. False (and nothing changed) if an object is no curve or the curves do not
        /// form one chain.
        /// </summary>
        public bool Set(GeoObjectList curves, bool ordered, double tolerance)
        {
            if (curves == null || curves.Count == 0) return false;
            if (!(tolerance > Precision.eps)) tolerance = Precision.eps;
            List<ICurve> pool = new List<ICurve>();
            foreach (IGeoObject go in curves)
            {
                if (go is Path path) { foreach (ICurve sub in path.SubCurves) pool.Add(sub.Clone() as ICurve); }
                else if (go is ICurve curve) pool.Add(curve.Clone() as ICurve);
                else return false;
            }
            List<ICurve> chain = new List<ICurve> { pool[0] };
            pool.RemoveAt(0);
            if (ordered)
            {
                chain.AddRange(pool);
                pool.Clear();
            }
            else
            {
                while (pool.Count > 0)
                {
                    GeoPoint start = chain[0].StartPoint, end = chain[chain.Count - 1].EndPoint;
                    // the nearest connection at either end of the chain
                    int best = -1; bool atEnd = true, reverse = false; double dist = double.MaxValue;
                    for (int i = 0; i < pool.Count; i++)
                    {
                        void Try(double d, bool e, bool r) { if (d < dist) { dist = d; best = i; atEnd = e; reverse = r; } }
                        Try(pool[i].StartPoint | end, true, false);
                        Try(pool[i].EndPoint | end, true, true);
                        Try(pool[i].EndPoint | start, false, false);
                        Try(pool[i].StartPoint | start, false, true);
                    }
                    if (dist > tolerance) return false;
                    ICurve c = pool[best];
                    pool.RemoveAt(best);
                    if (reverse) c.Reverse();
                    if (atEnd) chain.Add(c); else chain.Insert(0, c);
                }
            }
            for (int i = 1; i < chain.Count; i++)
            {
                double gap = chain[i - 1].EndPoint | chain[i].StartPoint;
                if (gap > tolerance) return false;
                if (gap > Precision.eps) chain[i].StartPoint = chain[i - 1].EndPoint;
            }
            return Set(chain.ToArray());
        }
    }
}
