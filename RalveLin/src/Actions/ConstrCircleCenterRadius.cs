/*
 * Builds the circle at once about the drawing plane's location with a default radius, and rebuilds
 * it from the shared center and radius fields whenever either input changes, so a preview is
 * visible from the start.
 */
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// A circle in the drawing plane from its centre and its radius (typed or the distance of the
    /// mouse from the centre). A radius of zero is refused.
    /// </summary>
    internal class ConstrCircleCenterRadius : ConstructAction
    {
        private Ellipse circle;
        private GeoPoint center;
        private double radius;

        public override string GetID()
        {
            return "Constr.Circle.CenterRadius";
        }

        public override void OnSetAction()
        {
            TitleId = "Constr.Circle.CenterRadius";
            center = ActiveDrawingPlane.Location;
            // The default radius is a twentieth of the visible world size, or 10 when that size is
            // unknown.
            radius = WorldViewSize > 0.0 ? WorldViewSize / 20.0 : 10.0;
            circle = Ellipse.Construct();
            // The circle is built before the defaults are applied, so it exists as soon as it
            // becomes the active object.
            circle.SetCirclePlaneCenterRadius(ActiveDrawingPlane, center, radius);
            Frame.Project?.SetDefaults(circle);
            GeoPointInput centerInput = new GeoPointInput("Circle.Center") { DefinesBasePoint = true };
            // Any centre is accepted.
            centerInput.SetGeoPointEvent += p =>
            {
                center = p;
                circle.SetCirclePlaneCenterRadius(ActiveDrawingPlane, center, radius);
            };
            centerInput.GetGeoPointEvent += () => center;
            LengthInput radiusInput = new LengthInput("Circle.Radius");
            radiusInput.SetLengthEvent += r =>
            {
                if (r <= Precision.eps) return false;
                radius = r;
                circle.SetCirclePlaneCenterRadius(ActiveDrawingPlane, center, radius);
                return true;
            };
            radiusInput.GetLengthEvent += () => radius;
            // Moving the mouse proposes its distance from the centre as the radius.
            radiusInput.CalculateLengthEvent += p => Geometry.Dist(center, p);
            SetInput(centerInput, radiusInput);
            ActiveObject = circle;
            base.OnSetAction();
        }
    }
}
