using System.Linq;
using System.Drawing;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    public abstract partial class ConstructAction
    {
        /// <summary>
        /// Input of one or more curves, picked with the mouse.
        /// </summary>
        public class CurveInput : InputObject
        {
            public delegate bool MouseOverCurvesDelegate(CurveInput sender, ICurve[] TheCurves, bool up);
            public delegate void CurveSelectionChangedDelegate(CurveInput sender, ICurve SelectedCurve);

            public event MouseOverCurvesDelegate MouseOverCurvesEvent;
            public event CurveSelectionChangedDelegate CurveSelectionChangedEvent;

            private ICurve[] curves = new ICurve[0];
            private ICurve selected;

            public CurveInput(string resourceId) : base(resourceId)
            {
                ObjectPickMode = PickMode.normal;
            }

            public bool MultipleInput { get; set; }
            /// <summary>Paths and polylines are offered as their single segments.</summary>
            public bool Decomposed { get; set; }
            /// <summary>Paths are offered as a whole before their segments.</summary>
            public bool PreferPath { get; set; }
            public bool ExcludeDraftLines { get; set; }
            public bool FallbackToBlockChildrenPickOnClick { get; set; }
            /// <summary>The picked curve is only a reference: it is not changed by the action.</summary>
            public bool ReadOnlyReference { get; set; }
            public PickMode ObjectPickMode { get; set; }

            public ICurve[] GetCurves()
            {
                return curves;
            }

            public ICurve SelectedCurve => selected;

            /// <summary>Sets the curves the input offers and the selected one.</summary>
            public void SetCurves(ICurve[] theCurves, ICurve selectedCurve)
            {
                curves = theCurves ?? new ICurve[0];
                selected = selectedCurve;
                CurveSelectionChangedEvent?.Invoke(this, selectedCurve);
            }

            internal override void OnMouse(Substitutes.MouseEventArgs e, bool up, IView vw)
            {
                ICurve[] picked = vw.PickObjects(new System.Drawing.Point(e.X, e.Y), ObjectPickMode).OfType<ICurve>().ToArray();
                if (MouseOverCurvesEvent != null)
                {
                    if (MouseOverCurvesEvent(this, picked, up) && up && !MultipleInput) Fixed = true;
                }
                else if (picked.Length > 0)
                {
                    SetCurves(picked, picked[0]);
                    if (up && !MultipleInput) Fixed = true;
                }
            }

            internal override string ValueText => curves.Length.ToString();
        }
    }
}
