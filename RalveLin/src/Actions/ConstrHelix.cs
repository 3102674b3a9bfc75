/*
 * Builds a helix in the active drawing plane and keeps it as the active object. The inputs only
 * write to the fields; each accepted value calls Update, which makes a new curve from the current
 * field values. Radius and height start at a tenth and a fifth of the view size, or 10 and 20 when
 * the view size is unknown. A curve is shown even before anything is typed, because OnSetAction
 * ends with an Update call.
 */
using System;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// A helix about the normal of the drawing plane: its centre, radius (the mouse's distance from the
    /// centre), height and number of turns; a top radius other than the base radius makes it conical. Zero
    /// sizes are refused.
    /// </summary>
    internal class ConstrHelix : ConstructAction
    {
        private GeoPoint center;
        private double radius, topRadius, height, turns = 5.0;
        /// <summary>
        /// False until a top radius is typed. While it is false, the base radius also serves as the
        /// top radius, so the helix stays cylindrical and follows later radius changes.
        /// </summary>
        private bool topRadiusGiven;

        public override string GetID()
        {
            return "Constr.Helix";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            double size = WorldViewSize > 0.0 ? WorldViewSize / 10.0 : 10.0;
            radius = size;
            height = 2.0 * size;
            topRadiusGiven = false;
            center = ActiveDrawingPlane.Location;
            GeoPointInput centerInput = new GeoPointInput("Helix.Center") { DefinesBasePoint = true };
            centerInput.SetGeoPointEvent += p => { center = p; Update(); };
            centerInput.GetGeoPointEvent += () => center;
            LengthInput radiusInput = new LengthInput("Helix.Radius");
            radiusInput.SetLengthEvent += l => l > Precision.eps && Changed(() => radius = l);
            radiusInput.GetLengthEvent += () => radius;
            radiusInput.CalculateLengthEvent += p => center | p;
            LengthInput heightInput = new LengthInput("Helix.Height");
            // Only a height whose size is at most Precision.eps is refused. A negative height is
            // passed on to the curve as it is.
            heightInput.SetLengthEvent += l => Math.Abs(l) > Precision.eps && Changed(() => height = l);
            heightInput.GetLengthEvent += () => height;
            LengthInput topInput = new LengthInput("Helix.TopRadius") { Optional = true };
            topInput.SetLengthEvent += l => l >= 0.0 && Changed(() => { topRadius = l; topRadiusGiven = true; });
            topInput.GetLengthEvent += () => topRadiusGiven ? topRadius : radius;
            DoubleInput turnsInput = new DoubleInput("Helix.Turns", turns) { Optional = true };
            turnsInput.SetDoubleEvent += d => d > 0.0 && d <= 1000.0 && Changed(() => turns = d);
            turnsInput.GetDoubleEvent += () => turns;
            SetInput(centerInput, radiusInput, heightInput, turnsInput, topInput);
            base.OnSetAction();
            Update();
        }

        /// <summary>
        /// Applies one field change and rebuilds the preview. It always returns true, so the tests
        /// chained in front of it with &amp;&amp; alone decide whether the input accepts the value.
        /// </summary>
        private bool Changed(System.Action change)
        {
            change();
            Update();
            return true;
        }

        private void Update()
        {
            ICurve helix = HelixCurve.Create(center, ActiveDrawingPlane, radius, topRadiusGiven ? topRadius : radius, height, turns, 16, false, true);
            if (helix is IGeoObject go) Frame.Project?.SetDefaults(go);
            ActiveObject = helix as IGeoObject;
        }
    }
}
