using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    public abstract partial class ConstructAction
    {
        /// <summary>
        /// Input of a point: follows the (snapped) mouse until a click fixes it.
        /// </summary>
        public class GeoPointInput : InputObject
        {
            public delegate void SetGeoPointDelegate(GeoPoint p);
            public delegate bool SetGeoPointExDelegate(GeoPoint p, SnapPointFinder.DidSnapModes didSnap);
            public delegate GeoPoint GetGeoPointDelegate();

            public event SetGeoPointDelegate SetGeoPointEvent;
            public event SetGeoPointExDelegate SetGeoPointExEvent;
            public event GetGeoPointDelegate GetGeoPointEvent;
            public event MouseClickDelegate MouseClickEvent;

            private GeoPoint point;

            public GeoPointInput(string resourceId) : base(resourceId)
            {
            }

            public GeoPointInput(string resourceId, GeoPoint startValue) : base(resourceId)
            {
                point = startValue;
            }

            /// <summary>The point given to this input also becomes the action's base point.</summary>
            public bool DefinesBasePoint { get; set; }
            /// <summary>The focus stays on this input until it is fixed.</summary>
            public bool KeepFocusUntilFixed { get; set; }
            /// <summary>The value shown before the first mouse input.</summary>
            public DefaultGeoPoint DefaultGeoPoint { get; set; }

            public GeoPoint Value => GetGeoPointEvent != null ? GetGeoPointEvent() : point;

            /// <summary>Sets the point as if the user had given it, and fixes it.</summary>
            public void ForceValue(GeoPoint p)
            {
                if (SetPoint(p, SnapPointFinder.DidSnapModes.DidNotSnap)) Fixed = true;
            }

            /// <summary>Shows the value that the action holds now.</summary>
            public void RefreshValueFromAction()
            {
                if (GetGeoPointEvent != null) point = GetGeoPointEvent();
            }

            internal override void OnMouse(Substitutes.MouseEventArgs e, bool up, IView vw)
            {
                GeoPoint p = constructAction.CurrentMousePosition;
                if (SetPoint(p, constructAction.LastSnapMode) && up) Fixed = true;
                MouseClickEvent?.Invoke(up, p, vw);
            }

            private bool SetPoint(GeoPoint p, SnapPointFinder.DidSnapModes didSnap)
            {
                if (ReadOnly) return false;
                if (SetGeoPointExEvent != null && !SetGeoPointExEvent(p, didSnap)) return false;
                point = p;
                SetGeoPointEvent?.Invoke(p);
                if (DefaultGeoPoint != null) DefaultGeoPoint.Point = p;
                if (DefinesBasePoint && constructAction != null) constructAction.BasePoint = p;
                return true;
            }

            internal override string ValueText => Value.ToString();

            /// <summary>Typed coordinates fix the point like a click.</summary>
            internal override UserInterface.IPropertyEntry GetPropertyEntry()
            {
                return new UserInterface.GeoPointProperty(constructAction?.Frame, resourceId)
                {
                    LabelText = LabelText,
                    ReadOnly = ReadOnly,
                    OnGetValue = () => Value,
                    OnSetValue = p =>
                    {
                        if (SetPoint(p, SnapPointFinder.DidSnapModes.KeyboardInput)) Fixed = true;
                        constructAction?.KeyboardInputDone(this);
                    }
                };
            }
        }
    }
}
