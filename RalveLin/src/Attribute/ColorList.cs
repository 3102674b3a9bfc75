using System;
using System.Drawing;

namespace RalveLin.Attribute
{
    /// <summary>
    /// The project's colours. Besides the current colour the list knows whether new objects take
    /// their colour "by layer" or "by block".
    /// </summary>
    [Serializable]
    public class ColorList : ByLayerAttributeList<ColorDef>
    {
        /// <summary>The first colour with the same ARGB value, or null.</summary>
        public ColorDef FindColor(Color color) => items.Find(item => item.Color.ToArgb() == color.ToArgb());

        /// <summary>The colour with this name; a new one with the given colour is added when there is none.</summary>
        public ColorDef CreateOrFind(string name, Color color)
        {
            ColorDef found = Find(name);
            if (found == null)
            {
                found = new ColorDef(name, color);
                Add(found);
            }
            return found;
        }

        /// <summary>The colour with this name set to the given colour; added when there is none.</summary>
        public ColorDef CreateOrModify(string name, Color color)
        {
            ColorDef found = CreateOrFind(name, color);
            found.Color = color;
            return found;
        }

        /// <summary>Adds a new colour and returns its index.</summary>
        public int AddColor(string name, Color color)
        {
            Add(new ColorDef(name, color));
            return items.Count - 1;
        }

        /// <summary>The CAD foreground colour (colour 7) of this list, added when missing.</summary>
        public ColorDef GetCadForegroundColor()
        {
            ColorDef found = items.Find(item => item.IsCadForegroundColor);
            if (found == null)
            {
                found = new ColorDef("7 : Black/White", Color.Black) { IsCadForegroundColor = true };
                Add(found);
            }
            return found;
        }
    }
}
