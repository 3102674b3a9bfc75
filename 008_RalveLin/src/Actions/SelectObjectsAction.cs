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
            Up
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
            ShowSelectedObjectsProperties();
            SelectedObjectListChangedEvent?.Invoke(this, selectedObjects);
        }

        /// <summary>While this action is the active one, the action page of the properties explorer shows the entries
        /// of the selected objects (of one object opened), in front when there are any; a construct action shows its
        /// inputs there instead.</summary>
        private void ShowSelectedObjectsProperties()
        {
            if (!IsActive || Frame.ControlCenter == null) return;
            UserInterface.IPropertyPage page = Frame.ControlCenter.AddPropertyPage(ConstructAction.InputPageTitle, 0);
            page.Clear();
            bool shown = false;
            foreach (IGeoObject go in selectedObjects)
            {
                UserInterface.IPropertyEntry entry = go.GetShowProperties(Frame);
                if (entry == null) continue;
                page.Add(entry, selectedObjects.Count == 1);
                shown = true;
            }
            if (shown) Frame.ControlCenter.ShowPropertyPage(ConstructAction.InputPageTitle);
        }

        /// <summary>Becoming the active action again (after a construct action) shows the selection's entries again.</summary>
        public override void OnActivate(Action OldActiveAction, bool SettingAction)
        {
            base.OnActivate(OldActiveAction, SettingAction);
            ShowSelectedObjectsProperties();
        }

        public void ClearSelectedObjects()
        {
            SetSelectedObjects(new GeoObjectList());
        }

        private Model[] watchedModels = new Model[0];

        public override void OnSetAction()
        {
            base.OnSetAction();
            // objects that leave a model (a solid replaced by a hole edit, deleted, taken back by undo) leave the selection
            watchedModels = Frame?.Project?.ToArray() ?? new Model[0];
            foreach (Model model in watchedModels) model.GeoObjectRemovedEvent += ObjectRemoved;
        }

        public override void OnRemoveAction()
        {
            foreach (Model model in watchedModels) model.GeoObjectRemovedEvent -= ObjectRemoved;
            base.OnRemoveAction();
        }

        private void ObjectRemoved(IGeoObject removed)
        {
            // a selected face or edge belongs to the removed object through its owners
            bool Gone(IGeoObject go)
            {
                for (IGeoObject owner = go; owner != null; owner = owner.Owner as IGeoObject) if (ReferenceEquals(owner, removed)) return true;
                return false;
            }
            if (selectedObjects.Any(Gone)) SetSelectedObjects(new GeoObjectList(selectedObjects.Where(go => !Gone(go)).ToArray()));
        }

        private System.Drawing.Point? dragStart;

        /// <summary>Dragging with the left button selects by a rectangle (see <see cref="OnMouseUp"/>).</summary>
        public override void OnMouseDown(Substitutes.MouseEventArgs e, IView vw)
        {
            if (Filter(MouseAction.Down, e, vw)) return;
            // a double click on a multiline text (selected by its first click) opens it in its editor: OK changes it as one undo step
            if (e.Clicks == 2 && selectedObjects.Count == 1 && selectedObjects[0] is GeoObject.MText mText && Frame?.UIService != null)
            {
                Frame.UIService.ShowMTextEditor(vw, mText, raw => { using (Frame.Project.Undo.UndoFrame) mText.RawContent = raw; }, null);
                return;
            }
            if (e.Button == Substitutes.MouseButtons.Left) dragStart = new System.Drawing.Point(e.X, e.Y);
        }

        public override void OnMouseMove(Substitutes.MouseEventArgs e, IView vw)
        {
            if (Filter(MouseAction.Move, e, vw)) return;
            if (dragStart.HasValue && IsDrag(e)) vw.Canvas?.SetRubberBand(DragRectangle(e), e.X < dragStart.Value.X);
        }

        private bool IsDrag(Substitutes.MouseEventArgs e) => dragStart.HasValue && (Math.Abs(e.X - dragStart.Value.X) > 3 || Math.Abs(e.Y - dragStart.Value.Y) > 3);

        private Rectangle DragRectangle(Substitutes.MouseEventArgs e)
        {
            return Rectangle.FromLTRB(Math.Min(dragStart.Value.X, e.X), Math.Min(dragStart.Value.Y, e.Y), Math.Max(dragStart.Value.X, e.X), Math.Max(dragStart.Value.Y, e.Y));
        }

        /// <summary>A click selects the object under the mouse; a rectangle dragged to the right selects what lies inside it,
        /// dragged to the left what it touches. Shift or Control add to (or toggle in) the selection.</summary>
        public override void OnMouseUp(Substitutes.MouseEventArgs e, IView vw)
        {
            bool drag = IsDrag(e);
            Rectangle band = drag ? DragRectangle(e) : Rectangle.Empty;
            bool crossing = drag && e.X < dragStart.Value.X;
            dragStart = null;
            if (drag) vw.Canvas?.ClearRubberBand();
            if (Filter(MouseAction.Up, e, vw) || e.Button != Substitutes.MouseButtons.Left) return;
            GeoObjectList picked = drag ? InRectangle(vw, band, crossing) : vw.PickObjects(new System.Drawing.Point(e.X, e.Y), PickMode);
            Substitutes.Keys modifiers = Frame?.UIService != null ? Frame.UIService.ModifierKeys : Substitutes.Keys.None;
            if (!drag && picked.Count > 1) picked = new GeoObjectList(picked[0]);
            if ((modifiers & (Substitutes.Keys.Shift | Substitutes.Keys.Control)) == 0)
            {
                SetSelectedObjects(picked);
                return;
            }
            if (picked.Count == 0) return;
            GeoObjectList res = new GeoObjectList();
            foreach (IGeoObject go in selectedObjects) res.Add(go);
            foreach (IGeoObject go in picked)
            {
                if (res.Contains(go)) res.Remove(go);
                else res.Add(go);
            }
            SetSelectedObjects(res);
        }

        /// <summary>The shown objects of the view's model inside (or, crossing, touching) the window rectangle.</summary>
        private static GeoObjectList InRectangle(IView vw, Rectangle band, bool crossing)
        {
            GeoObjectList res = new GeoObjectList();
            if (vw.Model == null) return res;
            Projection.PickArea area = vw.Projection.GetPickSpace(band);
            foreach (IGeoObject go in vw.Model)
            {
                if (!go.IsVisible || (go.Layer != null && !vw.IsLayerVisible(go.Layer))) continue;
                if (go.HitTest(area, !crossing)) res.Add(go);
            }
            return res;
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
