/*
 * Builds a double line as two parallel curves on either side of a centre polyline through the
 * chained points. The point handler remembers the mouse point and previews the chain with it
 * appended; a button release commits that point to the inherited list and reopens the input.
 * Changing the spacing rebuilds from the committed points only. Build holds the current pair in
 * result, and OnDone adds that pair to the model as one undo step.
 */
using System.Collections.Generic;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Two parallel polylines (a double line) at a spacing on both sides of the points clicked one after the
    /// other in the drawing plane, finished by Enter (or Escape, or the finish command) once there are two
    /// points. A point on the previous one is refused; the spacing is remembered.
    /// </summary>
    internal class ConstrMultiLine : ConstructPointChain
    {
        /// <summary>
        /// Static, so the last accepted spacing is the starting value the next time this action is
        /// started.
        /// </summary>
        private static double lastSpacing = 10.0;
        private GeoPoint mousePoint;
        private double spacing;
        private GeoObjectList result = new GeoObjectList();

        public override string GetID()
        {
            return "Constr.MultiLine";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            points.Clear();
            spacing = lastSpacing;
            pointInput = new GeoPointInput("MultiLine.Point");
            pointInput.SetGeoPointExEvent += (p, didSnap) =>
            {
                // Refusing a repeat of the last point keeps every segment of the centre polyline
                // longer than zero.
                if (points.Count > 0 && Precision.IsEqual(p, points[points.Count - 1])) return false;
                mousePoint = p;
                NoteTyped(didSnap);
                // A copy is built so that the uncommitted mouse point never enters the points
                // list.
                Build(new List<GeoPoint>(points) { p });
                return true;
            };
            pointInput.MouseClickEvent += (up, p, view) =>
            {
                // Acts only on button release and only while the input is fixed; setting Fixed
                // back to false reopens the input for the next point.
                if (!up || !pointInput.Fixed) return;
                points.Add(mousePoint);
                BasePoint = mousePoint;
                pointInput.Fixed = false;
            };
            LengthInput spacingInput = new LengthInput("MultiLine.Spacing") { Optional = true };
            spacingInput.SetLengthEvent += l =>
            {
                // Zero and negative spacings are refused, and the previous spacing stays.
                if (l <= Precision.eps) return false;
                spacing = lastSpacing = l;
                // The preview is rebuilt from the committed points, so the mouse point is left out
                // until the mouse moves again.
                Build(points);
                return true;
            };
            spacingInput.GetLengthEvent += () => spacing;
            SetInput(pointInput, spacingInput);
            base.OnSetAction();
        }

        /// <summary>
        /// Feedback and result are emptied first, so a failed build shows nothing and leaves no
        /// stale pair. With spacing 10, the two sides are offset by +5 and -5, so the lines are 10
        /// apart.
        /// </summary>
        private bool Build(List<GeoPoint> through)
        {
            FeedBack.ClearAll();
            result = new GeoObjectList();
            if (through.Count < 2) return false;
            Plane plane = ActiveDrawingPlane;
            Polyline centre = Polyline.Construct();
            if (!centre.TrySetPoints(through.ToArray(), false)) return false;
            ICurve2D c2d = centre.GetProjectedCurve(plane);
            foreach (double side in new[] { 0.5, -0.5 })
            {
                // The null checks let a failed projection or a failed parallel skip that side, and
                // Build then returns false.
                IGeoObject line = c2d?.Parallel(side * spacing, false, Precision.eps, 0.0)?.MakeGeoObject(plane);
                if (line == null) continue;
                Frame.Project?.SetDefaults(line);
                result.Add(line);
                FeedBack.Add(line);
            }
            return result.Count == 2;
        }

        public override void OnDone()
        {
            // If AddTypedPoint reports that it took the point, the action stays open.
            if (AddTypedPoint(mousePoint)) return;
            if (!Build(points)) return;
            // Clears the preview, so it is not shown on top of the objects just added.
            FeedBack.ClearAll();
            Model model = (CurrentMouseView ?? Frame.ActiveView)?.Model;
            if (model == null) return;
            using (Frame.Project.Undo.UndoFrame) model.Add(result);
        }
    }
}
