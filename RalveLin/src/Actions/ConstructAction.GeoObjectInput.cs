/*
 * Picks model objects under the mouse for a construct action. Each mouse event records the view
 * point, offers a button release first to EmptyClickBeforeNormalPickEvent, then picks with
 * ObjectPickMode. When the action handles MouseOverGeoObjectsEvent, its answer decides whether the
 * pick counts; otherwise the first picked object becomes the selection, and all picked ones are
 * kept only for MultipleInput. A single-object input is fixed on button release, a multiple one is
 * never fixed by the mouse here.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    public abstract partial class ConstructAction
    {
        /// <summary>
        /// Input of one or more objects of the model, picked with the mouse.
        /// </summary>
        public class GeoObjectInput : InputObject
        {
            public delegate bool MouseOverGeoObjectsDelegate(GeoObjectInput sender, IGeoObject[] TheGeoObjects, bool up);
            public delegate void GeoObjectSelectionChangedDelegate(GeoObjectInput sender, IGeoObject SelectedGeoObject);
            public delegate bool EmptyClickBeforeNormalPickDelegate(GeoObjectInput sender, GeoPoint mousePosition);

            public event MouseOverGeoObjectsDelegate MouseOverGeoObjectsEvent;
            public event GeoObjectSelectionChangedDelegate GeoObjectSelectionChangedEvent;
            /// <summary>A click is offered to the action first; if it returns true, the normal pick is skipped.</summary>
            public event EmptyClickBeforeNormalPickDelegate EmptyClickBeforeNormalPickEvent;

            private IGeoObject[] geoObjects = new IGeoObject[0];
            private IGeoObject selected;

            public GeoObjectInput(string resourceId) : base(resourceId)
            {
                ObjectPickMode = PickMode.normal;
            }

            public bool MultipleInput { get; set; }
            public PickMode ObjectPickMode { get; set; }
            public bool ModifiableOnly { get; set; }
            public bool ExcludeDraftLines { get; set; }
            public bool FallbackToNormalPickOnClick { get; set; }
            public bool IncludeNearestEdge { get; set; }
            public bool FacesOnly { get; set; }
            public bool EdgesOnly { get; set; }
            public bool SelectionOutlineOnly { get; set; }
            public Color SelectionColor { get; set; } = Color.Empty;
            /// <summary>The mouse position (view coordinates) of the last pick.</summary>
            public System.Drawing.Point currentMousePoint;

            public IGeoObject[] GetGeoObjects()
            {
                return geoObjects;
            }

            public IGeoObject SelectedObject => selected;

            /// <summary>Sets the objects the input offers and the selected one.</summary>
            public void SetGeoObject(IGeoObject[] objects, IGeoObject selectedObject)
            {
                // Null becomes an empty array, so GetGeoObjects and ValueText never see null.
                geoObjects = objects ?? new IGeoObject[0];
                selected = selectedObject;
                GeoObjectSelectionChangedEvent?.Invoke(this, selectedObject);
            }

            internal override void OnMouse(Substitutes.MouseEventArgs e, bool up, IView vw)
            {
                // Stored before the early return, so the view point of an intercepted click stays
                // available to the action.
                currentMousePoint = new System.Drawing.Point(e.X, e.Y);
                // Only releases are offered; a true result skips picking, the mouse-over event and
                // fixing.
                if (up && EmptyClickBeforeNormalPickEvent != null && EmptyClickBeforeNormalPickEvent(this, constructAction.CurrentMousePosition)) return;
                IGeoObject[] picked = vw.PickObjects(currentMousePoint, ObjectPickMode).ToArray();
                if (MouseOverGeoObjectsEvent != null)
                {
                    // The stored objects change here only if the handler sets them itself; a false
                    // return leaves the input open.
                    if (MouseOverGeoObjectsEvent(this, picked, up))
                    {
                        if (up && !MultipleInput) Fixed = true;
                    }
                }
                else if (picked.Length > 0)
                {
                    // The fields are set directly, so GeoObjectSelectionChangedEvent is not raised
                    // on this path, unlike with SetGeoObject.
                    geoObjects = MultipleInput ? picked : new[] { picked[0] };
                    selected = picked[0];
                    if (up && !MultipleInput) Fixed = true;
                }
            }

            /// <summary>
            /// Shows only how many objects are held.
            /// </summary>
            internal override string ValueText => geoObjects.Length.ToString();
        }
    }
}
