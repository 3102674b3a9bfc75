using System;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Lines at a picked clothoid: the normal (or the tangent) at a station, or, with an interval, cross sections every
    /// interval from the station to the end (ClothoidConstruction). Left and right are seen from the drawing plane's side
    /// of the clothoid's plane. The values are typed first; picking the clothoid adds the lines, and the action repeats.
    /// </summary>
    internal class ConstrClothoidLines : ConstructAction
    {
        private Clothoid clothoid;
        private double station, interval, left, right;
        private bool tangent;

        public override string GetID()
        {
            return "Constr.Clothoid.Lines";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            if (left + right <= 0.0) left = right = WorldViewSize > 0.0 ? WorldViewSize / 10.0 : 10.0;
            clothoid = null;
            CurveInput curveInput = new CurveInput("Clothoid.Lines.Clothoid") { ReadOnlyReference = true };
            curveInput.MouseOverCurvesEvent += (sender, curves, up) =>
            {
                clothoid = curves.OfType<Clothoid>().FirstOrDefault();
                if (clothoid == null || Lines() == null) return false;
                sender.SetCurves(new ICurve[] { clothoid }, clothoid);
                return true;
            };
            LengthInput stationInput = new LengthInput("Clothoid.Lines.Station") { Optional = true };
            stationInput.SetLengthEvent += s => Try(() => station = s);
            stationInput.GetLengthEvent += () => station;
            LengthInput intervalInput = new LengthInput("Clothoid.Lines.Interval") { Optional = true };
            intervalInput.SetLengthEvent += i => Try(() => interval = i);
            intervalInput.GetLengthEvent += () => interval;
            LengthInput leftInput = new LengthInput("Clothoid.Lines.Left") { Optional = true };
            leftInput.SetLengthEvent += l => Try(() => left = l);
            leftInput.GetLengthEvent += () => left;
            LengthInput rightInput = new LengthInput("Clothoid.Lines.Right") { Optional = true };
            rightInput.SetLengthEvent += r => Try(() => right = r);
            rightInput.GetLengthEvent += () => right;
            BooleanInput tangentInput = new BooleanInput("Clothoid.Lines.Tangent", "Clothoid.Lines.Tangent.Values", false);
            tangentInput.SetBooleanEvent += b => tangent = b;
            tangentInput.GetBooleanEvent += () => tangent;
            SetInput(curveInput, stationInput, intervalInput, leftInput, rightInput, tangentInput);
            base.OnSetAction();
        }

        /// <summary>Takes a value if the lines allow it (a tangent only at a single station).</summary>
        private bool Try(System.Action change)
        {
            double oldStation = station, oldInterval = interval, oldLeft = left, oldRight = right;
            change();
            if (station >= 0.0 && interval >= 0.0 && left >= 0.0 && right >= 0.0 && left + right > Precision.eps && (clothoid == null || Lines() != null)) return true;
            station = oldStation; interval = oldInterval; left = oldLeft; right = oldRight;
            return false;
        }

        /// <summary>The lines for the current values, or null where the clothoid refuses them.</summary>
        private ICurve[] Lines()
        {
            if (station > clothoid.Length + Precision.eps || (tangent && interval > 0.0)) return null;
            GeoVector normal = clothoid.GetPlane().Normal;
            if (normal * ActiveDrawingPlane.Normal < 0.0) normal = -normal;
            try
            {
                if (interval > 0.0) return ClothoidConstruction.CrossSections(clothoid, station, interval, left, right, normal);
                return new ICurve[] { ClothoidConstruction.StationLine(clothoid, station, left, right, tangent, normal) };
            }
            catch (ArgumentException)
            {
                return null;
            }
        }

        public override void OnDone()
        {
            ICurve[] lines = clothoid == null ? null : Lines();
            Model model = (CurrentMouseView ?? Frame?.ActiveView)?.Model;
            if (lines == null || model == null) return;
            using (Frame.Project.Undo.UndoFrame)
            {
                foreach (IGeoObject line in lines.OfType<IGeoObject>())
                {
                    Frame.Project.SetDefaults(line);
                    model.Add(line);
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
