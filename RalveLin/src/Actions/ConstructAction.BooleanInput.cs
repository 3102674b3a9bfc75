/*
 * Holds a yes/no choice for a construct action that is set only through its property entry, never
 * by the mouse. Value reads the action's GetBooleanEvent when present, otherwise the stored field.
 */
namespace RalveLin.Actions
{
    public abstract partial class ConstructAction
    {
        /// <summary>
        /// Input of yes/no; the two texts come from the resource "resourceIdValues".
        /// </summary>
        public class BooleanInput : InputObject
        {
            public delegate void SetBooleanDelegate(bool val);
            public delegate bool GetBooleanDelegate();

            public event SetBooleanDelegate SetBooleanEvent;
            public event GetBooleanDelegate GetBooleanEvent;

            private readonly string resourceIdValues;
            private bool value;

            public BooleanInput(string resourceId, string resourceIdValues) : base(resourceId)
            {
                this.resourceIdValues = resourceIdValues;
                ManualSelectionOnly = true;
                Optional = true;
            }

            public BooleanInput(string resourceId, string resourceIdValues, bool startValue) : this(resourceId, resourceIdValues)
            {
                value = startValue;
            }

            public bool Value => GetBooleanEvent != null ? GetBooleanEvent() : value;

            public void ForceValue(bool val)
            {
                // A read-only input ignores the call: neither the field nor SetBooleanEvent
                // changes, and unlike the other inputs the action's handler has no veto.
                if (ReadOnly) return;
                value = val;
                SetBooleanEvent?.Invoke(val);
            }

            /// <summary>A chosen value fixes the input like a click.</summary>
            internal override UserInterface.IPropertyEntry GetPropertyEntry()
            {
                UserInterface.BooleanProperty res = new UserInterface.BooleanProperty(resourceId, resourceIdValues) { LabelText = LabelText, ReadOnly = ReadOnly };
                res.GetBooleanEvent += () => Value;
                res.SetBooleanEvent += val =>
                {
                    ForceValue(val);
                    // Fixed is set even when ForceValue ignored the value because the input is
                    // read-only.
                    Fixed = true;
                    constructAction?.KeyboardInputDone(this);
                };
                return res;
            }

            internal override string ValueText
            {
                get
                {
                    string[] parts = StringTable.GetString(resourceIdValues)?.Split('|');
                    if (parts == null || parts.Length < 2) return Value.ToString();
                    // The resource text is split at '|': the last part names true, the one before
                    // it false, so "No|Yes" with Value true gives "Yes". With fewer than two parts
                    // the plain "True"/"False" is shown.
                    return parts[parts.Length - (Value ? 1 : 2)];
                }
            }
        }
    }
}
