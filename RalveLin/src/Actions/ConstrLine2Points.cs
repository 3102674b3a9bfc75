using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// A line from two points: the start point follows the mouse until it is clicked, then the end
    /// point rubber-bands from it. An end point on the start point (zero length) is refused.
    /// </summary>
    internal class ConstrLine2Points : ConstructAction
    {
        private Line line;
        private GeoPointInput startPointInput;
        private GeoPointInput endPointInput;

        public override string GetID()
        {
            return "Constr.Line.TwoPoints";
        }

        public override void OnSetAction()
        {
            TitleId = "Constr.Line.TwoPoints";
            GeoPoint start = ActiveDrawingPlane.Location;
            line = Line.Construct();
            line.SetTwoPoints(start, start);
            Frame.Project?.SetDefaults(line);
            startPointInput = new GeoPointInput("Line.StartPoint") { DefinesBasePoint = true };
            startPointInput.SetGeoPointEvent += OnSetStartPoint;
            startPointInput.GetGeoPointEvent += () => line.StartPoint;
            endPointInput = new GeoPointInput("Line.EndPoint");
            endPointInput.SetGeoPointExEvent += OnSetEndPoint;
            endPointInput.GetGeoPointEvent += () => line.EndPoint;
            SetInput(startPointInput, endPointInput);
            ActiveObject = line;
            base.OnSetAction();
        }

        private void OnSetStartPoint(GeoPoint p)
        {
            // until the end point is given, the line is only its start point
            line.SetTwoPoints(p, endPointInput.Fixed ? line.EndPoint : p);
        }

        private bool OnSetEndPoint(GeoPoint p, SnapPointFinder.DidSnapModes didSnap)
        {
            if (Precision.IsEqual(p, line.StartPoint)) return false;
            line.EndPoint = p;
            return true;
        }
    }
}
