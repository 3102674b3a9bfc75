using System;
using System.Globalization;

namespace RalveLin.Attribute
{
    /// <summary>
    /// The project's line widths.
    /// </summary>
    [Serializable]
    public class LineWidthList : ByLayerAttributeList<LineWidth>
    {
        /// <summary>
        /// The line widths of a new drawing: the default width "細線" (zero: the program shows it as 規定値 and
        /// draws it with the default width), current, then the widths of drawings in mm on paper.
        /// </summary>
        public static LineWidthList CreateDefault()
        {
            LineWidthList res = new LineWidthList();
            res.Current = res.CreateOrModify("細線", 0.0);
            foreach (double width in new[] { 0.13, 0.18, 0.25, 0.35, 0.5, 0.7, 1.0 }) res.CreateOrFind(width, LineWidth.Scaling.Layout);
            return res;
        }

        /// <summary>The line width with this name set to the given width; added when there is none.</summary>
        public LineWidth CreateOrModify(string name, double width)
        {
            LineWidth found = Find(name);
            if (found == null)
            {
                found = new LineWidth(name, width);
                Add(found);
            }
            found.Width = width;
            return found;
        }

        /// <summary>The first line width with this width and scaling; a new one (named after the width) when there is none.</summary>
        public LineWidth CreateOrFind(double width, LineWidth.Scaling scaling)
        {
            LineWidth found = items.Find(item => item.Scale == scaling && Math.Abs(item.Width - width) < 1e-9);
            if (found == null)
            {
                found = new LineWidth(width.ToString("0.###", CultureInfo.InvariantCulture) + " mm", width) { Scale = scaling };
                Add(found);
            }
            return found;
        }
    }
}
