using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// The result of preparing a join of curves: the joined curves, the curves they replace and
    /// the objects to select afterwards.
    /// </summary>
    public class CurveJoinResult
    {
        public CurveJoinResult(GeoObjectList replacements, GeoObjectList sources, GeoObjectList selectedObjects)
        {
            Replacements = replacements;
            Sources = sources;
            SelectedObjects = selectedObjects;
        }

        public GeoObjectList Replacements { get; }
        public GeoObjectList Sources { get; }
        public GeoObjectList SelectedObjects { get; }
    }
}
