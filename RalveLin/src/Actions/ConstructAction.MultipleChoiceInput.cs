/*
 * Holds the index of one entry in a fixed list of texts, given as an array or split out of a
 * resource string. It starts optional and selectable only by hand, so the action's automatic focus
 * stepping passes it. A choice made in the MultipleChoiceProperty entry sets the index through
 * ForceValue, fixes the input and lets the action go on. Value prefers GetChoiceEvent over the
 * stored index.
 */
using System;

namespace RalveLin.Actions
{
    public abstract partial class ConstructAction
    {
        /// <summary>
        /// Input of one of several choices (by index).
        /// </summary>
        public class MultipleChoiceInput : InputObject
        {
            public delegate void SetChoiceDelegate(int val);
            public delegate int GetChoiceDelegate();

            public event SetChoiceDelegate SetChoiceEvent;
            public event GetChoiceDelegate GetChoiceEvent;

            private readonly string[] choices;
            private int choice;

            public MultipleChoiceInput(string resourceId, string[] choices, int startValue) : base(resourceId)
            {
                // A null list becomes empty, so ValueText and the entry always have an array to
                // index.
                this.choices = choices ?? new string[0];
                choice = startValue;
                ManualSelectionOnly = true;
                Optional = true;
            }

            /// <summary>The choices come from the resource <paramref name="resourceIdValues"/> ("|first|second|...").</summary>
            public MultipleChoiceInput(string resourceId, string resourceIdValues) : this(resourceId, resourceIdValues, 0)
            {
            }

            public MultipleChoiceInput(string resourceId, string resourceIdValues, int startValue)
                : this(resourceId, SplitValues(StringTable.GetString(resourceIdValues)), startValue)
            {
            }

            public string[] Choices => choices;

            public int Value => GetChoiceEvent != null ? GetChoiceEvent() : choice;

            public void ForceValue(int val)
            {
                // No handler can refuse a choice here, and ForceValue does not fix the input; only
                // the entry's callback does that.
                if (ReadOnly) return;
                choice = val;
                SetChoiceEvent?.Invoke(val);
            }

            /// <summary>
            /// An index out of range, such as -1, or 3 with three choices, shows as empty text.
            /// </summary>
            internal override string ValueText => Value >= 0 && Value < choices.Length ? choices[Value] : string.Empty;

            /// <summary>A chosen value fixes the input like a click.</summary>
            internal override UserInterface.IPropertyEntry GetPropertyEntry()
            {
                UserInterface.MultipleChoiceProperty res = new UserInterface.MultipleChoiceProperty(resourceId, choices, ValueText) { LabelText = LabelText, ReadOnly = ReadOnly };
                res.ValueChangedEvent += (sender, newValue) =>
                {
                    // The chosen text is mapped back to its position in the choices.
                    ForceValue(res.ChoiceIndex(newValue as string));
                    Fixed = true;
                    constructAction?.KeyboardInputDone(this);
                };
                return res;
            }

            private static string[] SplitValues(string values)
            {
                if (string.IsNullOrEmpty(values)) return new string[0];
                // The first character is the separator: ",x,,y" splits on ',' into "x" and "y".
                // Removing empty entries drops the one the leading separator would make.
                return values.Split(new[] { values[0] }, StringSplitOptions.RemoveEmptyEntries);
            }
        }
    }
}
