/*
 * Holds an angle for a construct action, taken either from a mouse position through
 * CalculateAngleEvent or from a typed property entry. Every change passes SetAngle, which refuses
 * it when the input is read-only or when the action's SetAngleEvent returns false, and only an
 * accepted value can fix the input. When the action supplies GetAngleEvent, Value reads from it
 * instead of the stored field.
 */
using System.Globalization;

namespace RalveLin.Actions
{
    public abstract partial class ConstructAction
    {
        /// <summary>
        /// Input of an angle: typed in, or calculated from the mouse position by the action.
        /// </summary>
        public class AngleInput : InputObject
        {
            public delegate bool SetAngleDelegate(Angle angle);
            public delegate Angle GetAngleDelegate();
            public delegate double CalculateAngleDelegate(GeoPoint MousePosition);

            public event SetAngleDelegate SetAngleEvent;
            public event GetAngleDelegate GetAngleEvent;
            public event CalculateAngleDelegate CalculateAngleEvent;
            public event MouseClickDelegate MouseClickEvent;

            private Angle angle;
            private Plane? plane;

            public AngleInput(string resourceId) : base(resourceId)
            {
            }

            public AngleInput(string resourceId, Angle startValue) : base(resourceId)
            {
                angle = startValue;
            }

            /// <summary>
            /// The field only holds the start value or the last accepted angle; a GetAngleEvent
            /// handler always takes precedence over it.
            /// </summary>
            public Angle Value => GetAngleEvent != null ? GetAngleEvent() : angle;

            /// <summary>The plane in which the angle is measured (default: the drawing plane).</summary>
            public void SetAngleFromPlane(Plane plane)
            {
                this.plane = plane;
            }

            public Plane? AnglePlane => plane;

            /// <summary>Sets the angle as if the user had typed it, and fixes it.</summary>
            public void ForceValue(Angle val)
            {
                // A refused value leaves Fixed as it was.
                if (SetAngle(val)) Fixed = true;
            }

            public void RefreshValueFromSource()
            {
                if (GetAngleEvent != null) angle = GetAngleEvent();
            }

            /// <summary>
            /// Mouse input counts only if the action can turn a position into an angle or wants the
            /// click itself.
            /// </summary>
            internal override bool AcceptsMouseInput => base.AcceptsMouseInput && (CalculateAngleEvent != null || MouseClickEvent != null);

            internal override void OnMouse(Substitutes.MouseEventArgs e, bool up, IView vw)
            {
                GeoPoint p = constructAction.CurrentMousePosition;
                // Moving the mouse only updates the angle; the button release with an accepted
                // angle fixes the input. The click event still fires when the angle was refused or
                // nothing calculates one.
                if (CalculateAngleEvent != null && SetAngle(new Angle(CalculateAngleEvent(p))) && up) Fixed = true;
                MouseClickEvent?.Invoke(up, p, vw);
            }

            private bool SetAngle(Angle val)
            {
                if (ReadOnly) return false;
                // On a veto the stored angle keeps its old value.
                if (SetAngleEvent != null && !SetAngleEvent(val)) return false;
                angle = val;
                return true;
            }

            internal override string ValueText => Value.ToString();

            /// <summary>A typed angle fixes the input like a click.</summary>
            internal override UserInterface.IPropertyEntry GetPropertyEntry()
            {
                return new UserInterface.AngleProperty(constructAction?.Frame, resourceId)
                {
                    LabelText = LabelText,
                    ReadOnly = ReadOnly,
                    OnGetValue = () => Value,
                    OnSetValue = a =>
                    {
                        // KeyboardInputDone runs even when the typed angle was refused.
                        if (SetAngle(a)) Fixed = true;
                        constructAction?.KeyboardInputDone(this);
                    }
                };
            }
        }
    }
}
