/*
 * Puts the given lines on a center-line layer, creating that layer on first use. To create it, the
 * code picks a concrete color: the dimension line color, then the current color, then the current
 * layer's color, and finally the CAD foreground color when only an inherited source remains. It
 * reuses a color entry with the same ARGB and foreground flag, or adds a new one under an unused
 * name.
 */
using System.Collections.Generic;
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin;

internal static class CenterLineAttributes
{
    internal const string LayerName = "中心線";

    internal static void Apply(Project project, IEnumerable<Line> lines)
    {
        var layer = project.LayerList.Find(LayerName);
        if (layer == null)
        {
            // A missing dimension style or line color, or one taken from its parent, falls back to
            // the project's current color.
            var desired = project.DimensionStyleList.Current?.DimLineColor;
            if (desired == null || desired.Source == ColorDef.ColorSource.fromParent)
                desired = project.ColorList.Current;

            // fromLayer → 現在レイヤー色
            if (desired?.Source == ColorDef.ColorSource.fromLayer)
                desired = project.LayerList.Current?.ColorDef;

            // fromParent / fromLayer / fromStyle は CAD前景色へ解決
            if (desired == null ||
                desired.Source == ColorDef.ColorSource.fromParent ||
                desired.Source == ColorDef.ColorSource.fromLayer ||
                desired.Source == ColorDef.ColorSource.fromStyle)
            {
                desired = project.ColorList.GetCadForegroundColor();
            }

            // 既存色から同じ色・同じ前景色フラグのものを探す
            ColorDef? matched = string.IsNullOrEmpty(desired.Name)
                ? null
                : project.ColorList.Find(desired.Name!);

            // The entry found by name is kept only if both its ARGB value and its foreground flag
            // match; otherwise every color is scanned.
            if (matched?.Color.ToArgb() != desired.Color.ToArgb() ||
                matched?.IsCadForegroundColor != desired.IsCadForegroundColor)
            {
                matched = null;
            }

            for (int i = 0; matched == null && i < project.ColorList.Count; i++)
            {
                var color = project.ColorList[i];
                if (color.Color.ToArgb() == desired.Color.ToArgb() &&
                    color.IsCadForegroundColor == desired.IsCadForegroundColor)
                {
                    matched = color;
                }
            }

            if (matched == null)
            {
                var boundBase = desired.IsCadForegroundColor ? $"7 : {LayerName}" : LayerName;
                var boundColorName = boundBase;
                var n = 2;
                // If the base name and the name with " 2" are both taken, the new color is named
                // with " 3".
                while (project.ColorList.Find(boundColorName) != null)
                {
                    boundColorName = boundBase + " " + n;
                    n++;
                }
                matched = new ColorDef(boundColorName, desired.Color);
                project.ColorList.Add(matched);
            }

            var c = new Layer(LayerName);
            c.ColorDef = matched;
            c.LinePattern = project.LinePatternList.CreateOrFind("CENTER", new[] { 31.75, 6.35, 6.35, 6.35 });
            layer = c;
            project.LayerList.Add(layer);
        }

        // An existing layer is used unchanged, and each line takes its color, pattern and width
        // from that layer.
        foreach (var line in lines)
        {
            line.Layer = layer;
            line.ColorDef = ColorDef.CDfromLayer;
            line.LinePattern = LinePattern.LPfromLayer;
            line.LineWidth = LineWidth.LWfromLayer;
        }
    }
}
