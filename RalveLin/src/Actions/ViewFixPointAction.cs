/*
 * Lets the user pick the point the view turns about with a click (with snapping) and stores it in
 * the frame setting that ViewPointAction reads on each turn.
 */
namespace RalveLin.Actions
{
    /// <summary>
    /// Sets the point the view turns about (see <see cref="ViewPointAction"/>) by a click (with snapping).
    /// </summary>
    internal class ViewFixPointAction : ConstructAction
    {
        private GeoPoint fixPoint;

        public override string GetID()
        {
            return "ViewFixPoint";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            // The input starts from the stored point if the setting holds a GeoPoint, else from
            // the drawing plane's location.
            fixPoint = Frame.GetSetting(ViewPointAction.FixPointSetting) is GeoPoint p ? p : ActiveDrawingPlane.Location;
            GeoPointInput input = new GeoPointInput("View.FixPoint");
            input.SetGeoPointEvent += p => fixPoint = p;
            input.GetGeoPointEvent += () => fixPoint;
            SetInput(input);
            base.OnSetAction();
        }

        public override void OnDone()
        {
            // The setting is written only here; the input's events change only the field.
            Frame.SetSetting(ViewPointAction.FixPointSetting, fixPoint);
        }
    }
}
