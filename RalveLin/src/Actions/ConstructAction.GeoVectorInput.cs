/*
 * Holds a vector from the action's base point to the snapped mouse position. Mouse moves update it
 * and an accepted button-up fixes it. SetGeoVectorEvent can refuse a value, and reads prefer
 * GetGeoVectorEvent over the stored field. Read-only inputs ignore every set.
 */
namespace RalveLin.Actions
{
    public abstract partial class ConstructAction
    {
        /// <summary>
        /// Input of a vector: from the base point to the (snapped) mouse position.
        /// </summary>
        public class GeoVectorInput : InputObject
        {
            public delegate bool SetGeoVectorDelegate(GeoVector vector);
            public delegate GeoVector GetGeoVectorDelegate();

            public event SetGeoVectorDelegate SetGeoVectorEvent;
            public event GetGeoVectorDelegate GetGeoVectorEvent;

            private GeoVector vector;

            public GeoVectorInput(string resourceId) : base(resourceId)
            {
            }

            public GeoVectorInput(string resourceId, GeoVector startValue) : base(resourceId)
            {
                vector = startValue;
            }

            public GeoVector Value => GetGeoVectorEvent != null ? GetGeoVectorEvent() : vector;

            public void ForceValue(GeoVector val)
            {
                if (SetVector(val)) Fixed = true;
            }

            /// <summary>
            /// Until some input has set BasePoint, MouseInputTarget passes this input over, since
            /// the vector is measured from that point.
            /// </summary>
            internal override bool AcceptsMouseInput => base.AcceptsMouseInput && constructAction != null && constructAction.BasePointValid;

            internal override void OnMouse(Substitutes.MouseEventArgs e, bool up, IView vw)
            {
                // For example, base point (1,2,0) and mouse at (4,6,0) give (3,4,0).
                if (SetVector(constructAction.CurrentMousePosition - constructAction.BasePoint) && up) Fixed = true;
            }

            private bool SetVector(GeoVector val)
            {
                if (ReadOnly) return false;
                // A handler returning false keeps the old vector and returns false, so neither
                // ForceValue nor OnMouse fixes the input.
                if (SetGeoVectorEvent != null && !SetGeoVectorEvent(val)) return false;
                vector = val;
                return true;
            }

            internal override string ValueText => Value.ToString();
        }
    }
}
