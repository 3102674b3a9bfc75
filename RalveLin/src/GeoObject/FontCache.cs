using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// Caches the advance widths of glyphs per font and style. Widths are relative to the text
    /// size (the height of the glyphs), so they are multiplied by TextSize by the caller.
    /// </summary>
    public class FontCache
    {
        private const float EmSize = 1000.0f;
        /// <summary>The advance of glyphs whose font can't be measured here.</summary>
        private const double FallbackAdvance = 0.6;

        private static FontCache globalFontCache;
        private readonly Dictionary<(string, int, char), double> widths = new Dictionary<(string, int, char), double>();
        private readonly object gate = new object();

        public static FontCache GlobalFontCache => globalFontCache ??= new FontCache();

        /// <summary>
        /// The advance width of a character (relative to the text size); false when the font
        /// couldn't be measured and the fallback width is used.
        /// </summary>
        public bool Get(string font, int attributes, char character, out double width)
        {
            lock (gate)
            {
                var key = (font ?? string.Empty, attributes & 3, character);
                if (widths.TryGetValue(key, out width)) return !double.IsNaN(width);
                double measured = Measure(font, attributes, character.ToString());
                widths[key] = measured;
                width = double.IsNaN(measured) ? FallbackAdvance : measured;
                return !double.IsNaN(measured);
            }
        }

        /// <summary>
        /// The extra advance between two neighbouring characters (relative to the text size); none next to white space,
        /// which the typographic measure of a pair leaves out at its end.
        /// </summary>
        public double GetKerning(string font, int attributes, char first, char second)
        {
            if (char.IsWhiteSpace(first) || char.IsWhiteSpace(second)) return 0.0;
            double pair = Measure(font, attributes, new string(new[] { first, second }));
            if (double.IsNaN(pair)) return 0.0;
            Get(font, attributes, first, out double a);
            Get(font, attributes, second, out double b);
            return pair - a - b;
        }

        private static double Measure(string font, int attributes, string text)
        {
            if (char.IsWhiteSpace(text[0]) && text.Length == 1) return 0.3;
            try
            {
                FontStyle style = FontStyle.Regular;
                if ((attributes & 1) != 0) style |= FontStyle.Bold;
                if ((attributes & 2) != 0) style |= FontStyle.Italic;
                using (FontFamily family = string.IsNullOrEmpty(font) ? new FontFamily(System.Drawing.Text.GenericFontFamilies.SansSerif) : new FontFamily(font))
                using (Font measured = new Font(family, EmSize, style, GraphicsUnit.Pixel))
                using (Bitmap bitmap = new Bitmap(1, 1))
                using (Graphics graphics = Graphics.FromImage(bitmap))
                {
                    SizeF size = graphics.MeasureString(text, measured, PointF.Empty, StringFormat.GenericTypographic);
                    // The advance relative to the cap height, which is about 0.7 of the em size.
                    return size.Width / (EmSize * 0.7);
                }
            }
            catch (Exception)
            {
                return double.NaN;
            }
        }
    }
}
