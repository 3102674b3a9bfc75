namespace RalveLin.Attribute
{
    public partial class DimensionStyle
    {
        /// <summary>The font of the texts (the same as <see cref="Font"/>).</summary>
        public string TextFont
        {
            get => Font;
            set => Font = value;
        }

        /// <summary>The colour of the texts (the same as <see cref="TextColor"/>).</summary>
        public ColorDef FontColor
        {
            get => TextColor;
            set => TextColor = value;
        }

        /// <summary>The colour of the extension lines (null: as the dimension lines).</summary>
        public ColorDef ExtLineColor { get; set; }

        /// <summary>The colour of filled symbols (arrows, dots; null: as the dimension lines).</summary>
        public ColorDef FillColor { get; set; }

        /// <summary>The gap between the end of a leader (its shoulder line) and the text.</summary>
        public double LeaderTextDist { get; set; } = 1.0;
    }
}
