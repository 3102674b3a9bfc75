using System;
using System.Drawing;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// The action that is active when no other runs: clicking selects objects of the model
    /// (Shift/Control add or toggle); the selection is the frame's SelectedObjects.
    /// </summary>
    public class SelectObjectsAction : Action
    {
        /// <summary>What the mouse did.</summary>
        public enum MouseAction
        {
            Down,
            Move,
            Up,
            Leave
        }

        public delegate void SelectedObjectListChanged(SelectObjectsAction sender, GeoObjectList selectedObjects);
        public delegate void FilterMouseMessagesDelegate(MouseAction action, Substitutes.MouseEventArgs e, IView view, ref bool handled);

        /// <summary>Raised when the selection changes.</summary>
        public event SelectedObjectListChanged SelectedObjectListChangedEvent;

        /// <summary>Mouse messages are offered to these handlers first; a handler that sets handled keeps them from the selection.</summary>
        public event FilterMouseMessagesDelegate FilterMouseMessagesEvent;

        private GeoObjectList selectedObjects = new GeoObjectList();

        public SelectObjectsAction(IFrame frame)
        {
            Frame = frame;
            PickMode = PickMode.normal;
        }

        public override string GetID()
        {
            return "SelectObjects";
        }

        public PickMode PickMode { get; set; }

        /// <summary>True while the selected objects are being changed by dragging (a grip or the objects).</summary>
        public bool IsEditingGeometry { get; private set; }

        public GeoObjectList GetSelectedObjects()
        {
            return selectedObjects;
        }

        public void SetSelectedObjects(GeoObjectList selectObjects)
        {
            foreach (IGeoObject go in selectedObjects) FeedBack.RemoveSelected(go);
            selectedObjects = new GeoObjectList();
            if (selectObjects != null)
            {
                foreach (IGeoObject go in selectObjects) selectedObjects.Add(go);
            }
            foreach (IGeoObject go in selectedObjects) FeedBack.AddSelected(go);
            SelectedObjectListChangedEvent?.Invoke(this, selectedObjects);
        }

        public void ClearSelectedObjects()
        {
            SetSelectedObjects(new GeoObjectList());
        }

        public override void OnMouseDown(Substitutes.MouseEventArgs e, IView vw)
        {
            Filter(MouseAction.Down, e, vw);
        }

        public override void OnMouseMove(Substitutes.MouseEventArgs e, IView vw)
        {
            Filter(MouseAction.Move, e, vw);
        }

        public override void OnMouseUp(Substitutes.MouseEventArgs e, IView vw)
        {
            if (Filter(MouseAction.Up, e, vw) || e.Button != Substitutes.MouseButtons.Left) return;
            GeoObjectList picked = vw.PickObjects(new System.Drawing.Point(e.X, e.Y), PickMode);
            Substitutes.Keys modifiers = Frame?.UIService != null ? Frame.UIService.ModifierKeys : Substitutes.Keys.None;
            if ((modifiers & (Substitutes.Keys.Shift | Substitutes.Keys.Control)) == 0)
            {
                SetSelectedObjects(picked.Count > 0 ? new GeoObjectList(picked[0]) : new GeoObjectList());
                return;
            }
            if (picked.Count == 0) return;
            GeoObjectList res = new GeoObjectList();
            foreach (IGeoObject go in selectedObjects) res.Add(go);
            if (res.Contains(picked[0])) res.Remove(picked[0]);
            else res.Add(picked[0]);
            SetSelectedObjects(res);
        }

        public override void OnMouseLeave(EventArgs e, IView vw)
        {
            Filter(MouseAction.Leave, null, vw);
        }

        /// <summary>Escape clears the selection; the select action itself stays.</summary>
        public override bool OnEscape()
        {
            ClearSelectedObjects();
            return true;
        }

        private bool Filter(MouseAction action, Substitutes.MouseEventArgs e, IView vw)
        {
            bool handled = false;
            FilterMouseMessagesEvent?.Invoke(action, e, vw, ref handled);
            return handled;
        }
    }
}
