using System;
using System.Collections.Generic;
using System.Linq;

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

        /// <summary>
        /// The reduced curves: collinear lines that overlap or touch become one line, a curve that lies on another
        /// (within Precision) is dropped; in Paths mode the results are chained at their end points.
        /// </summary>
        public ICurve2D[] Reduced
        {
            get
            {
                List<ICurve2D> input = new List<ICurve2D>();
                foreach (ICurve2D curve in curves)
                {
                    if (curve == null) continue;
                    if (BreakPolylines && curve is Polyline2D polyline) input.AddRange(polyline.GetSubCurves());
                    else input.Add(curve);
                }
                List<Line2D> lines = new List<Line2D>();
                List<ICurve2D> others = new List<ICurve2D>();
                foreach (ICurve2D curve in input)
                {
                    if (curve.Length <= Precision) continue;
                    if (curve is Line2D line) lines.Add(line);
                    else others.Add(curve);
                }
                List<ICurve2D> result = new List<ICurve2D>(MergeLines(lines));
                foreach (ICurve2D curve in others)
                {
                    if (!result.Any(kept => Covers(kept, curve))) result.Add(curve);
                }
                return OutputMode == Mode.Paths ? Chain(result) : result.ToArray();
            }
        }

        /// <summary>Collinear lines are united where they overlap or touch.</summary>
        private List<ICurve2D> MergeLines(List<Line2D> lines)
        {
            List<ICurve2D> result = new List<ICurve2D>();
            bool[] used = new bool[lines.Count];
            for (int i = 0; i < lines.Count; i++)
            {
                if (used[i]) continue;
                used[i] = true;
                GeoPoint2D origin = lines[i].StartPoint;
                GeoVector2D dir = (lines[i].EndPoint - origin).Normalized;
                // the intervals along dir of the lines on the same carrier
                List<double[]> intervals = new List<double[]> { new[] { 0.0, lines[i].Length } };
                for (int j = i + 1; j < lines.Count; j++)
                {
                    if (used[j]) continue;
                    if (Math.Abs(dir ^ (lines[j].StartPoint - origin)) > Precision || Math.Abs(dir ^ (lines[j].EndPoint - origin)) > Precision) continue;
                    double a = (lines[j].StartPoint - origin) * dir, b = (lines[j].EndPoint - origin) * dir;
                    intervals.Add(new[] { Math.Min(a, b), Math.Max(a, b) });
                    used[j] = true;
                }
                intervals.Sort((x, y) => x[0].CompareTo(y[0]));
                double start = intervals[0][0], end = intervals[0][1];
                for (int k = 1; k <= intervals.Count; k++)
                {
                    if (k < intervals.Count && intervals[k][0] <= end + Precision)
                    {
                        end = Math.Max(end, intervals[k][1]);
                        continue;
                    }
                    result.Add(new Line2D(origin + start * dir, origin + end * dir));
                    if (k < intervals.Count) { start = intervals[k][0]; end = intervals[k][1]; }
                }
            }
            return result;
        }

        /// <summary>Whether every point of <paramref name="covered"/> lies on <paramref name="curve"/> (nine samples).</summary>
        private bool Covers(ICurve2D curve, ICurve2D covered)
        {
            for (int i = 0; i <= 8; i++)
            {
                GeoPoint2D p = covered.PointAt(i / 8.0);
                double position = Math.Max(0.0, Math.Min(1.0, curve.PositionOf(p)));
                if ((curve.PointAt(position) | p) > Precision) return false;
            }
            return true;
        }

        /// <summary>Joins the curves to paths where their end points meet.</summary>
        private ICurve2D[] Chain(List<ICurve2D> reduced)
        {
            List<ICurve2D> rest = new List<ICurve2D>(reduced);
            List<ICurve2D> result = new List<ICurve2D>();
            while (rest.Count > 0)
            {
                List<ICurve2D> chain = new List<ICurve2D> { rest[0] };
                rest.RemoveAt(0);
                bool found = true;
                while (found)
                {
                    found = false;
                    for (int i = 0; i < rest.Count && !found; i++)
                    {
                        if ((rest[i].StartPoint | chain[chain.Count - 1].EndPoint) <= Precision) chain.Add(rest[i]);
                        else if ((rest[i].EndPoint | chain[chain.Count - 1].EndPoint) <= Precision) chain.Add(rest[i].CloneReverse(true));
                        else if ((rest[i].EndPoint | chain[0].StartPoint) <= Precision) chain.Insert(0, rest[i]);
                        else if ((rest[i].StartPoint | chain[0].StartPoint) <= Precision) chain.Insert(0, rest[i].CloneReverse(true));
                        else continue;
                        rest.RemoveAt(i);
                        found = true;
                    }
                }
                result.Add(chain.Count == 1 ? chain[0] : new Path2D(chain.ToArray()));
            }
            return result.ToArray();
        }
    }
}
