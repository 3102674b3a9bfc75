/*
 * Creates a Text or an MText in the drawing plane and lets the user set its location, its content
 * and, in the two-point and box modes, a second point. The text is the action's active object, so
 * changes to it show at once. OnDone hands over to the base OnDone only when the content is not
 * empty.
 */
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Texts in the drawing plane with the project's text defaults: at a point; from a point along the
    /// direction to a second point; or a multi-line text in a box from its corner to the opposite corner
    /// (the box's width wraps the lines). The text itself is typed; an empty text adds nothing.
    /// </summary>
    internal class ConstrText : ConstructAction
    {
        internal enum TextMode
        {
            OnePoint,
            TwoPoints,
            MText
        }

        private readonly TextMode mode;
        private Text text;
        private string content;

        public ConstrText(TextMode mode)
        {
            this.mode = mode;
        }

        public override string GetID()
        {
            switch (mode)
            {
                case TextMode.OnePoint: return "Constr.Text.1Point";
                case TextMode.TwoPoints: return "Constr.Text.2Points";
                default: return "Constr.Text.MText";
            }
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            Plane plane = ActiveDrawingPlane;
            // GeoObject.MText is written out in full because TextMode.MText has the same name.
            text = mode == TextMode.MText ? GeoObject.MText.Construct() : Text.Construct();
            // Lines run along DirectionX and glyphs stand along DirectionY, so the text starts
            // upright in the drawing plane at the plane's origin.
            text.LineDirection = plane.DirectionX;
            text.GlyphDirection = plane.DirectionY;
            text.Location = plane.Location;
            if (Frame.Project != null) Frame.Project.ApplyDefaultTextSettings(text);
            else text.TextSize = ConstrDefaults.DefaultTextSize;
            Frame.Project?.SetDefaults(text);
            // Content typed earlier is kept when the action is set again; only null takes the
            // default string.
            content = content ?? StringTable.GetString("Constr.Text.Default");
            SetContent(content);
            GeoPointInput locationInput = new GeoPointInput("Text.Location") { DefinesBasePoint = true };
            locationInput.SetGeoPointEvent += p => text.Location = p;
            locationInput.GetGeoPointEvent += () => text.Location;
            StringInput contentInput = new StringInput("Text.Content");
            contentInput.SetStringEvent += s => SetContent(s);
            contentInput.GetStringEvent += () => content;
            if (mode == TextMode.OnePoint)
            {
                SetInput(locationInput, contentInput);
            }
            else
            {
                GeoPointInput secondInput = new GeoPointInput(mode == TextMode.TwoPoints ? "Text.DirectionPoint" : "Text.BoxCorner");
                secondInput.SetGeoPointExEvent += (p, didSnap) => SetSecondPoint(p);
                // the box's corner clicked: the multiline text is typed and formatted in its editor, whose OK gives the content
                if (mode == TextMode.MText) secondInput.MouseClickEvent += (up, p, vw) =>
                {
                    // The editor opens only on button release once the corner is fixed. Its result
                    // is forced into the content input and completed as if typed, and cancelling
                    // removes the action.
                    if (up && secondInput.Fixed) Frame.UIService?.ShowMTextEditor(vw, (GeoObject.MText)text, raw => { contentInput.ForceValue(raw); KeyboardInputDone(contentInput); }, RemoveThisAction);
                };
                SetInput(locationInput, secondInput, contentInput);
            }
            ActiveObject = text;
            base.OnSetAction();
        }

        private void SetContent(string s)
        {
            // Null becomes empty, which OnDone treats as nothing to add; an MText keeps the raw
            // formatted content, and a plain text keeps it as its string.
            content = s ?? string.Empty;
            if (text is GeoObject.MText mtext) mtext.RawContent = content;
            else text.TextString = content;
        }

        private bool SetSecondPoint(GeoPoint p)
        {
            Plane plane = ActiveDrawingPlane;
            GeoVector d = p - text.Location;
            if (mode == TextMode.TwoPoints)
            {
                // A second point on top of the first gives no direction and is refused.
                if (d.Length < Precision.eps) return false;
                GeoVector glyph = plane.Normal ^ d;
                if (glyph.IsNullVector()) return false;
                // The glyph direction is the normal crossed with the line direction, so it stays
                // in the drawing plane at right angles to the line. Both vectors keep their
                // previous lengths, so only the turn of the text changes, not its size.
                text.SetDirections(d.Normalized * text.LineDirection.Length, glyph.Normalized * text.GlyphDirection.Length);
                return true;
            }
            // The box width is the distance along DirectionX only, on either side: a corner 40 to
            // the left and 10 above the location gives a width of 40.
            double width = System.Math.Abs(d * plane.DirectionX.Normalized);
            if (width < Precision.eps) return false;
            ((GeoObject.MText)text).RectangleWidth = width;
            return true;
        }

        public override void OnDone()
        {
            // IsNullOrEmpty lets a text made only of spaces through.
            if (string.IsNullOrEmpty(content)) return;
            base.OnDone();
        }
    }
}
