using System;

namespace RalveLin.Attribute
{
    /// <summary>
    /// The project's line patterns.
    /// </summary>
    [Serializable]
    public class LinePatternList : ByLayerAttributeList<LinePattern>
    {
        /// <summary>
        /// The line patterns of a new drawing, in mm on paper: the solid line "細線" (the program shows it as 実線),
        /// current, then the dashed, chain, two-dot chain and dotted lines (a zero stroke is a dot).
        /// </summary>
        public static LinePatternList CreateDefault()
        {
            LinePatternList res = new LinePatternList();
            res.Current = res.CreateOrFind("細線");
            res.CreateOrFind("破線", 4.0, 1.0);
            res.CreateOrFind("一点鎖線", 12.0, 1.5, 0.0, 1.5);
            res.CreateOrFind("二点鎖線", 12.0, 1.5, 0.0, 1.5, 0.0, 1.5);
            res.CreateOrFind("点線", 0.0, 1.0);
            foreach (LinePattern pattern in res) pattern.Scale = LinePattern.Scaling.Layout;
            return res;
        }

        /// <summary>The pattern with this name; a new one with the given strokes when there is none.</summary>
        public LinePattern CreateOrFind(string name, params double[] pattern)
        {
            LinePattern found = Find(name);
            if (found == null)
            {
                found = new LinePattern(name, pattern);
                Add(found);
            }
            return found;
        }
    }
}
