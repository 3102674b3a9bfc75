/*
 * Keeps a length that is typed into a LengthProperty entry or derived from the snapped mouse
 * position by CalculateLengthEvent. Every new value goes through SetLength: a read-only input
 * refuses it, SetLengthEvent can veto it, and an accepted value is stored and copied into
 * DefaultLength. An accepted mouse-up or typed value fixes the input. A typed value then hands
 * over to KeyboardInputDone, which refreshes the entries and advances the action. Value reads
 * GetLengthEvent when one is attached, so the action can own the value.
 */
using System.Globalization;

namespace RalveLin.Actions
{
    public abstract partial class ConstructAction
    {
        /// <summary>
        /// Input of a length: typed in, or calculated from the mouse position by the action.
        /// </summary>
        public class LengthInput : InputObject
        {
            public delegate bool SetLengthDelegate(double Length);
            public delegate double GetLengthDelegate();
            public delegate double CalculateLengthDelegate(GeoPoint MousePosition);

            public event SetLengthDelegate SetLengthEvent;
            public event GetLengthDelegate GetLengthEvent;
            public event CalculateLengthDelegate CalculateLengthEvent;

            private double length;

            public LengthInput(string resourceId) : base(resourceId)
            {
            }

            public LengthInput(string resourceId, double startValue) : base(resourceId)
            {
                length = startValue;
            }

            /// <summary>
            /// Receives every accepted length, so it holds the last value given here.
            /// </summary>
            public DefaultLength DefaultLength { get; set; }
            /// <summary>The value is passed on only when the editing ends, not on every key.</summary>
            public bool DeferUpdate { get; set; }

            public double Value => GetLengthEvent != null ? GetLengthEvent() : length;

            /// <summary>Sets the length as if the user had typed it, and fixes it.</summary>
            public void ForceValue(double val)
            {
                if (SetLength(val)) Fixed = true;
            }

            public void RefreshValueFromSource()
            {
                // Without GetLengthEvent the stored length is left unchanged.
                if (GetLengthEvent != null) length = GetLengthEvent();
            }

            /// <summary>
            /// Without a calculation the mouse cannot give a length, so this input is only typed
            /// and MouseInputTarget moves on to the next input.
            /// </summary>
            internal override bool AcceptsMouseInput => base.AcceptsMouseInput && CalculateLengthEvent != null;

            internal override void OnMouse(Substitutes.MouseEventArgs e, bool up, IView vw)
            {
                if (CalculateLengthEvent == null) return;
                if (SetLength(CalculateLengthEvent(constructAction.CurrentMousePosition)) && up) Fixed = true;
            }

            private bool SetLength(double val)
            {
                if (ReadOnly) return false;
                if (SetLengthEvent != null && !SetLengthEvent(val)) return false;
                length = val;
                if (DefaultLength != null) DefaultLength.Length = val;
                return true;
            }

            /// <summary>
            /// Uses the current culture, so 2.5 shows as "2,5" under a culture with a decimal
            /// comma.
            /// </summary>
            internal override string ValueText => Value.ToString(CultureInfo.CurrentCulture);

            /// <summary>A typed length fixes the input like a click.</summary>
            internal override UserInterface.IPropertyEntry GetPropertyEntry()
            {
                return new UserInterface.LengthProperty(constructAction?.Frame, resourceId)
                {
                    LabelText = LabelText,
                    ReadOnly = ReadOnly,
                    DeferUpdate = DeferUpdate,
                    OnGetValue = () => Value,
                    OnSetValue = l =>
                    {
                        if (SetLength(l)) Fixed = true;
                        // Called even when the value was refused, so the entries are refreshed.
                        // The action only advances if the input is fixed.
                        constructAction?.KeyboardInputDone(this);
                    }
                };
            }
        }
    }
}
