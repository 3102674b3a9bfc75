/*
 * Keeps one point object, which starts at the drawing plane origin with the project defaults. Its
 * location input moves that object directly, so the shown point is always the value that is
 * stored.
 */
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// A point object where the user clicks; the action repeats for the next point.
    /// </summary>
    internal class ConstrPoint : ConstructAction
    {
        private GeoObject.Point point;

        public override string GetID()
        {
            return "Constr.Point";
        }

        public override void OnSetAction()
        {
            TitleId = "Constr.Point";
            point = GeoObject.Point.Construct();
            point.Location = ActiveDrawingPlane.Location;
            Frame.Project?.SetDefaults(point);
            GeoPointInput location = new GeoPointInput("Point.Location");
            location.SetGeoPointEvent += p => point.Location = p;
            location.GetGeoPointEvent += () => point.Location;
            SetInput(location);
            ActiveObject = point;
            base.OnSetAction();
        }

        public override bool AutoRepeat()
        {
            return true;
        }
    }
}
