/*
 * Holds a number for a construct action, computed by CalculateDoubleEvent from the mouse position
 * or typed in the property list. All changes pass SetValue, which refuses them when the input is
 * read-only or when the action's SetDoubleEvent returns false; only an accepted value fixes the
 * input. A GetDoubleEvent handler, when present, supplies Value instead of the stored field.
 */
using System.Globalization;

namespace RalveLin.Actions
{
    public abstract partial class ConstructAction
    {
        /// <summary>
        /// Input of a number: typed in, or calculated from the mouse position by the action.
        /// </summary>
        public class DoubleInput : InputObject
        {
            public delegate bool SetDoubleDelegate(double val);
            public delegate double GetDoubleDelegate();
            public delegate double CalculateDoubleDelegate(GeoPoint MousePosition);

            public event SetDoubleDelegate SetDoubleEvent;
            public event GetDoubleDelegate GetDoubleEvent;
            public event CalculateDoubleDelegate CalculateDoubleEvent;

            private double value;

            public DoubleInput(string resourceId) : base(resourceId)
            {
            }

            public DoubleInput(string resourceId, double startValue) : base(resourceId)
            {
                value = startValue;
            }

            public double Value => GetDoubleEvent != null ? GetDoubleEvent() : value;

            public void ForceValue(double val)
            {
                if (SetValue(val)) Fixed = true;
            }

            internal override bool AcceptsMouseInput => base.AcceptsMouseInput && CalculateDoubleEvent != null;

            internal override void OnMouse(Substitutes.MouseEventArgs e, bool up, IView vw)
            {
                if (CalculateDoubleEvent == null) return;
                // Moving the mouse only updates the value; the button release with an accepted
                // value fixes the input.
                if (SetValue(CalculateDoubleEvent(constructAction.CurrentMousePosition)) && up) Fixed = true;
            }

            private bool SetValue(double val)
            {
                if (ReadOnly) return false;
                // On a veto the stored value keeps its old number.
                if (SetDoubleEvent != null && !SetDoubleEvent(val)) return false;
                value = val;
                return true;
            }

            /// <summary>
            /// The current culture decides the decimal separator, so 2.5 shows as "2,5" under a
            /// German setting.
            /// </summary>
            internal override string ValueText => Value.ToString(CultureInfo.CurrentCulture);

            /// <summary>A typed number fixes the input like a click.</summary>
            internal override UserInterface.IPropertyEntry GetPropertyEntry()
            {
                // The entry shows four decimal digits; KeyboardInputDone runs even when the typed
                // number was refused.
                return new UserInterface.DoubleProperty(() => Value, d =>
                {
                    if (SetValue(d)) Fixed = true;
                    constructAction?.KeyboardInputDone(this);
                }, constructAction?.Frame, resourceId) { LabelText = LabelText, ReadOnly = ReadOnly, DecimalDigits = 4 };
            }
        }
    }
}
