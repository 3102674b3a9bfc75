using System.Drawing;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    public abstract partial class ConstructAction
    {
        /// <summary>
        /// Input of faces or edges of solids and shells, picked with the mouse (or by a rectangle).
        /// </summary>
        public class BRepObjectInput : InputObject
        {
            public delegate bool MouseOverBRepObjectsDelegate(BRepObjectInput sender, object[] bRepObjects, bool up);
            public delegate void BRepObjectSelectionChangedDelegate(BRepObjectInput sender, object selectedBRepObject);

            public event MouseOverBRepObjectsDelegate MouseOverBRepObjectsEvent;
            public event BRepObjectSelectionChangedDelegate BRepObjectSelectionChangedEvent;

            private object[] bRepObjects = new object[0];
            private object selected;

            public BRepObjectInput(string resourceId) : base(resourceId)
            {
            }

            public bool MultipleInput { get; set; }
            public bool EnableFaceRectangleSelection { get; set; }
            /// <summary>True while the objects passed to the mouse-over event come from a finished rectangle selection.</summary>
            public bool IsRectangleSelectionCommit { get; internal set; }
            public bool SelectionOutlineOnly { get; set; }
            public Color SelectionColor { get; set; } = Color.Empty;

            public object[] GetBRepObjects()
            {
                return bRepObjects;
            }

            public object SelectedObject => selected;

            /// <summary>Sets the faces/edges the input offers and the selected one.</summary>
            public void SetBRepObject(object[] objects, object selectedObject)
            {
                bRepObjects = objects ?? new object[0];
                selected = selectedObject;
                BRepObjectSelectionChangedEvent?.Invoke(this, selectedObject);
            }

            internal override void OnMouse(Substitutes.MouseEventArgs e, bool up, IView vw)
            {
                // the faces under the mouse, then the edges (the owners of the picked edge curves) for inputs that ask for edges
                System.Drawing.Point point = new System.Drawing.Point(e.X, e.Y);
                object[] picked = vw.PickObjects(point, PickMode.onlyFaces).Cast<object>().Concat(vw.PickObjects(point, PickMode.onlyEdges).Select(c => c.Owner).OfType<Edge>()).ToArray();
                if (MouseOverBRepObjectsEvent != null)
                {
                    if (MouseOverBRepObjectsEvent(this, picked, up) && up && !MultipleInput) Fixed = true;
                }
                else if (picked.Length > 0)
                {
                    SetBRepObject(MultipleInput ? picked : new[] { picked[0] }, picked[0]);
                    if (up && !MultipleInput) Fixed = true;
                }
            }

            internal override string ValueText => bRepObjects.Length.ToString();
        }
    }
}
