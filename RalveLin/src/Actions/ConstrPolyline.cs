using System.Collections.Generic;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// A chain of points clicked one after the other, finished by Enter (or Escape, or the finish
    /// command) once it has two points: one polyline (closed where the chain ends on its first point), or (for the
    /// line command) one line per segment.
    /// A typed point is added as a clicked one is; a point on the previous one is refused.
    /// </summary>
    internal class ConstrPolyline : ConstructPointChain
    {
        private readonly bool asPolyline;
        private Polyline polyline;
        private GeoPoint mousePoint;

        public ConstrPolyline(bool asPolyline)
        {
            this.asPolyline = asPolyline;
        }

        public override string GetID()
        {
            return asPolyline ? "Constr.Polyline" : "Constr.Line.RPoint";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            points.Clear();
            polyline = Polyline.Construct();
            Frame.Project?.SetDefaults(polyline);
            pointInput = new GeoPointInput("Polyline.Point");
            pointInput.SetGeoPointExEvent += OnSetPoint;
            pointInput.MouseClickEvent += OnMouseClick;
            SetInput(pointInput);
            ActiveObject = polyline;
            ShowActiveObject = false;
            base.OnSetAction();
        }

        private bool OnSetPoint(GeoPoint p, SnapPointFinder.DidSnapModes didSnap)
        {
            if (points.Count > 0 && Precision.IsEqual(p, points[points.Count - 1])) return false;
            mousePoint = p;
            NoteTyped(didSnap);
            if (points.Count > 0)
            {
                List<GeoPoint> shown = new List<GeoPoint>(points) { p };
                polyline.SetPoints(shown.ToArray(), false);
                ShowActiveObject = true;
            }
            return true;
        }

        private void OnMouseClick(bool up, GeoPoint p, IView view)
        {
            // a click adds the point; the input stays open for the next one
            if (up && pointInput.Fixed) AddPoint(mousePoint);
        }

        public override void OnDone()
        {
            if (AddTypedPoint(mousePoint)) return;
            if (points.Count < 2) return;
            bool closed = asPolyline && points.Count > 3 && Precision.IsEqual(points[0], points[points.Count - 1]);
            polyline.SetPoints(points.GetRange(0, closed ? points.Count - 1 : points.Count).ToArray(), closed);
            if (asPolyline)
            {
                base.OnDone();
                return;
            }
            ActiveObject = null;
            Model model = (CurrentMouseView ?? Frame.ActiveView)?.Model;
            if (model == null) return;
            GeoObjectList lines = new GeoObjectList();
            for (int i = 1; i < points.Count; i++)
            {
                Line line = Line.TwoPoints(points[i - 1], points[i]);
                line.CopyAttributes(polyline);
                lines.Add(line);
            }
            using (Frame.Project.Undo.UndoFrame)
            {
                model.Add(lines);
            }
        }
    }
}
