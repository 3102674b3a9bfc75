using System.Collections.Generic;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// A spline (cubic, or of lower degree for fewer points) through points clicked one after the other,
    /// finished by Enter (or Escape, or the finish command) once it has two points. A typed point is added
    /// as a clicked one is; a point on the previous one is refused.
    /// </summary>
    internal class ConstrBSplinePoints : ConstructPointChain
    {
        private BSpline spline;
        private GeoPoint mousePoint;

        public override string GetID()
        {
            return "Constr.BSpline.Points";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            points.Clear();
            spline = BSpline.Construct();
            Frame.Project?.SetDefaults(spline);
            pointInput = new GeoPointInput("BSpline.Point");
            pointInput.SetGeoPointExEvent += (p, didSnap) =>
            {
                if (points.Count > 0 && Precision.IsEqual(p, points[points.Count - 1])) return false;
                mousePoint = p;
                NoteTyped(didSnap);
                Show(new List<GeoPoint>(points) { p });
                return true;
            };
            pointInput.MouseClickEvent += (up, p, view) =>
            {
                if (up && pointInput.Fixed) AddPoint(mousePoint);
            };
            SetInput(pointInput);
            ActiveObject = spline;
            ShowActiveObject = false;
            base.OnSetAction();
        }

        private bool Show(List<GeoPoint> through)
        {
            ShowActiveObject = through.Count >= 2 && spline.ThroughPoints(through.ToArray(), System.Math.Min(3, through.Count - 1), false);
            return ShowActiveObject;
        }

        public override void OnDone()
        {
            if (AddTypedPoint(mousePoint)) return;
            if (!Show(points)) return;
            base.OnDone();
        }
    }
}
