/*
 * Takes a picked curve and a division count, then on completion adds a point object at each
 * equally spaced division point. All the points go into the model as one undo step, and the action
 * restarts for the next curve.
 */
using System;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Divides a picked curve into equal lengths and puts a point object at each division point (the ends of an
    /// open curve included); the action repeats for the next curve.
    /// </summary>
    public class ConstrDivide : ConstructAction
    {
        private CurveInput curveInput;
        private DoubleInput countInput;
        private ICurve curve;
        /// <summary>
        /// The count starts at 4 and is kept between repeats.
        /// </summary>
        private int count = 4;

        public override string GetID()
        {
            return "Constr.Point.Divide";
        }

        public override void OnSetAction()
        {
            TitleId = "Constr.Point.Divide";
            curve = null;
            curveInput = new CurveInput("Divide.Curve") { ReadOnlyReference = true };
            curveInput.MouseOverCurvesEvent += (sender, curves, up) =>
            {
                curve = curves.FirstOrDefault();
                if (curve == null) return false;
                // All curves under the mouse are highlighted, but the first one is divided.
                sender.SetCurves(curves, curve);
                return true;
            };
            countInput = new DoubleInput("Divide.Count", count);
            countInput.SetDoubleEvent += value =>
            {
                // Counts below 1, above 10000 or NaN are refused.
                if (double.IsNaN(value) || value < 1 || value > 10000) return false;
                // Rounds to the nearest integer, with halves going to the even integer: 2.6 gives
                // 3 and 2.5 gives 2.
                count = (int)Math.Round(value);
                return true;
            };
            countInput.GetDoubleEvent += () => count;
            countInput.Optional = true;
            SetInput(curveInput, countInput);
            base.OnSetAction();
        }

        /// <summary>
        /// The division points of the curve: count + 1 on an open curve, count on a closed one.
        /// </summary>
        internal static GeoPoint[] DivisionPoints(ICurve curve, int count)
        {
            double length = curve.Length;
            // A closed curve's last point would repeat its first point, so it is omitted.
            int points = curve.IsClosed ? count : count + 1;
            GeoPoint[] res = new GeoPoint[points];
            // An open curve of length 10 with count 4 gives points at lengths 0, 2.5, 5, 7.5 and
            // 10.
            for (int i = 0; i < points; i++) res[i] = curve.PointAt(curve.PositionAtLength(length * i / count));
            return res;
        }

        public override void OnDone()
        {
            if (curve == null || Frame == null || count < 1) return;
            Model model = (CurrentMouseView ?? Frame.ActiveView)?.Model;
            if (model == null) return;
            // All the points form a single undo step.
            using (Frame.Project.Undo.UndoFrame)
            {
                foreach (GeoPoint location in DivisionPoints(curve, count))
                {
                    GeoObject.Point point = GeoObject.Point.Construct();
                    point.Location = location;
                    Frame.Project.SetDefaults(point);
                    model.Add(point);
                }
            }
            (CurrentMouseView ?? Frame.ActiveView)?.InvalidateAll();
        }

        public override bool AutoRepeat()
        {
            return true;
        }
    }
}
