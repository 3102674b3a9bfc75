/*
 * Builds a clothoid preview from a start point, a direction point, a length, a parameter and a
 * bend side. Each input's setter stores its value and calls Update, which rebuilds the clothoid
 * and makes it the active object. Length and parameter changes go through Try, which puts both
 * values back when the clothoid refuses them. Nothing is built until the direction point has been
 * given.
 */
using System;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// A clothoid (Euler spiral) in the drawing plane starting straight at a point in the direction of a
    /// second point, with its parameter A and length; it bends to the left, or to the right when the
    /// second point's side says so. Values the clothoid does not allow are refused.
    /// </summary>
    internal class ConstrClothoid : ConstructAction
    {
        private GeoPoint start, direction;
        private bool directionGiven;
        private double parameter, length;
        /// <summary>
        /// +1 bends left and -1 bends right; Update multiplies the side axis by it.
        /// </summary>
        private int bend = 1;

        public override string GetID()
        {
            return "Constr.Clothoid";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            // With a view size of 100, parameter and length both start at 20; 20 is also used when
            // no view size is known.
            double size = WorldViewSize > 0.0 ? WorldViewSize / 5.0 : 20.0;
            parameter = size;
            length = size;
            directionGiven = false;
            GeoPointInput startInput = new GeoPointInput("Clothoid.StartPoint") { DefinesBasePoint = true };
            startInput.SetGeoPointEvent += p => start = p;
            startInput.GetGeoPointEvent += () => start;
            GeoPointInput directionInput = new GeoPointInput("Clothoid.DirectionPoint");
            directionInput.SetGeoPointExEvent += (p, didSnap) =>
            {
                // A direction point on the start point gives no direction, so it is refused.
                if (Precision.IsEqual(p, start)) return false;
                direction = p;
                directionGiven = true;
                // The point is taken even when the current values give no clothoid; Update only
                // refreshes the preview when it can.
                return Update() || true;
            };
            directionInput.GetGeoPointEvent += () => direction;
            LengthInput parameterInput = new LengthInput("Clothoid.Parameter") { Optional = true };
            parameterInput.SetLengthEvent += a => Try(() => parameter = a);
            parameterInput.GetLengthEvent += () => parameter;
            LengthInput lengthInput = new LengthInput("Clothoid.Length");
            lengthInput.SetLengthEvent += l => Try(() => length = l);
            lengthInput.GetLengthEvent += () => length;
            // Dragging sets the length to the mouse's distance from the start point.
            lengthInput.CalculateLengthEvent += p => start | p;
            BooleanInput rightInput = new BooleanInput("Clothoid.BendRight", "Clothoid.BendRight.Values", false);
            rightInput.SetBooleanEvent += b => { bend = b ? -1 : 1; Update(); };
            rightInput.GetBooleanEvent += () => bend < 0;
            SetInput(startInput, directionInput, lengthInput, parameterInput, rightInput);
            base.OnSetAction();
        }

        /// <summary>Takes a value if the clothoid allows it.</summary>
        private bool Try(System.Action change)
        {
            // Both values are saved, because a refused change must leave the last valid pair in
            // place.
            double oldParameter = parameter, oldLength = length;
            change();
            if (Update()) return true;
            parameter = oldParameter;
            length = oldLength;
            // Rebuilds from the restored values so the preview matches them again.
            Update();
            return false;
        }

        private bool Update()
        {
            if (!directionGiven) return false;
            Plane plane = ActiveDrawingPlane;
            GeoVector x = direction - start;
            // Removes the component along the plane normal. With normal (0,0,1) and direction
            // minus start (3,0,4), x becomes (3,0,0).
            x = x - (x * plane.Normal.Normalized) * plane.Normal.Normalized;
            if (x.Length < Precision.eps) return false;
            // With normal +Z and x along +X, normal ^ x is +Y, so the clothoid bends left; bend -1
            // turns it to the right.
            GeoVector y = bend * (plane.Normal ^ x).Normalized;
            Clothoid clothoid = Clothoid.Construct();
            try
            {
                clothoid.SetData(start, x.Normalized, y, parameter, 0.0, length);
            }
            catch (ArgumentException)
            {
                // The previous active object stays, so a refused value leaves the last valid
                // clothoid shown.
                return false;
            }
            Frame.Project?.SetDefaults(clothoid);
            ActiveObject = clothoid;
            return true;
        }
    }
}
