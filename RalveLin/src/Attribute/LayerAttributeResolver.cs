using System;
using RalveLin.GeoObject;

namespace RalveLin.Attribute
{
    /// <summary>
    /// The effective layer, colour, line width and pattern of an object inside blocks: "by layer"
    /// attributes come from the effective layer, "by parent" colours from the enclosing block, and
    /// an object on layer "0" inside a block takes the layer of the block.
    /// </summary>
    public static class LayerAttributeResolver
    {
        /// <summary>The layer of the object, or of the innermost enclosing object whose layer is not "0".</summary>
        public static Layer FindEffectiveLayer(IGeoObject geoObject)
        {
            Layer first = geoObject?.Layer;
            for (IGeoObject current = geoObject; current != null; current = current.Owner as IGeoObject)
            {
                Layer layer = current.Layer;
                if (layer != null && !layer.IsZeroLayer) return layer;
                if (first == null) first = layer;
            }
            return first;
        }

        public static ColorDef ResolveColor(IGeoObject geoObject, ColorDef colorDef)
        {
            if (colorDef == null || colorDef.Source == ColorDef.ColorSource.fromLayer)
                return FindEffectiveLayer(geoObject)?.ColorDef ?? colorDef;
            if (colorDef.Source == ColorDef.ColorSource.fromParent)
            {
                IGeoObject parent = geoObject?.Owner as IGeoObject;
                if (parent == null) return FindEffectiveLayer(geoObject)?.ColorDef ?? colorDef;
                return ResolveColor(parent, (parent as IColorDef)?.ColorDef);
            }
            return colorDef;
        }

        public static LineWidth ResolveLineWidth(IGeoObject geoObject, LineWidth lineWidth)
        {
            if (lineWidth == null || LineWidth.IsByLayer(lineWidth)) return FindEffectiveLayer(geoObject)?.LineWidth ?? lineWidth;
            return lineWidth;
        }

        public static LinePattern ResolveLinePattern(IGeoObject geoObject, LinePattern linePattern)
        {
            if (linePattern == null || LinePattern.IsByLayer(linePattern)) return FindEffectiveLayer(geoObject)?.LinePattern ?? linePattern;
            return linePattern;
        }
    }
}
