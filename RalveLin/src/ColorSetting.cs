/*
 * Holds a named colour; the name is fixed at construction, while the colour can be replaced
 * afterwards.
 */
using System;
using System.Drawing;

namespace RalveLin
{
    /// <summary>
    /// A colour valued setting.
    /// </summary>
    [Serializable]
    public class ColorSetting
    {
        public ColorSetting(string name, Color color)
        {
            Name = name;
            Color = color;
        }

        public string Name { get; }

        public Color Color { get; set; }
    }
}
