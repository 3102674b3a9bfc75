using System;
using System.Collections.Generic;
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
            FeedBack.Add(grips);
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
            grips.Set(FindGrips());
            ShowSelectedObjectsProperties();
            SelectedObjectListChangedEvent?.Invoke(this, selectedObjects);
        }

        /// <summary>While this action is the active one, the action page of the properties explorer shows the entries
        /// of the selected objects (of one object opened), in front when there are any; a construct action shows its
        /// inputs there instead. A solid or block reference (a component) shows its parts-list values after its entries.</summary>
        private void ShowSelectedObjectsProperties()
        {
            if (!IsActive || Frame.ControlCenter == null) return;
            UserInterface.IPropertyPage page = Frame.ControlCenter.AddPropertyPage(ConstructAction.InputPageTitle, 0);
            page.Clear();
            shownEntries.Clear();
            foreach (IGeoObject go in selectedObjects)
            {
                UserInterface.IPropertyEntry[] entries = { go.GetShowProperties(Frame), ComponentNumbering.IsComponent(go) ? new PartsListComponentProperty(go, Frame) : null };
                foreach (UserInterface.IPropertyEntry entry in entries.Where(e => e != null))
                {
                    page.Add(entry, selectedObjects.Count == 1);
                    shownEntries.Add(entry);
                }
            }
            if (shownEntries.Count > 0) Frame.ControlCenter.ShowPropertyPage(ConstructAction.InputPageTitle);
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
            foreach (Model model in watchedModels)
            {
                model.GeoObjectRemovedEvent += ObjectRemoved;
                model.GeoObjectDidChangeEvent += ObjectChanged;
            }
        }

        public override void OnRemoveAction()
        {
            foreach (Model model in watchedModels)
            {
                model.GeoObjectRemovedEvent -= ObjectRemoved;
                model.GeoObjectDidChangeEvent -= ObjectChanged;
            }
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

        private readonly List<UserInterface.IPropertyEntry> shownEntries = new List<UserInterface.IPropertyEntry>();

        /// <summary>A selected object that changed (on the page, by a grip, by undo) shows its grips and entries as it is now.</summary>
        private void ObjectChanged(IGeoObject sender, GeoObjectChange change)
        {
            if (!selectedObjects.Contains(sender)) return;
            grips.Set(FindGrips());
            foreach (UserInterface.IPropertyEntry entry in shownEntries) entry.Refresh();
        }

        /// <summary>A grip of a selected dynamic block reference: of a parameter's value, or of a base point or alignment (Placement).</summary>
        private sealed class Grip
        {
            internal BlockRef Reference;
            internal DynamicBlockValue Value;
            internal DynamicPlacementParameter Placement;
            internal GeoPoint Point;
        }

        /// <summary>Paints the grips as squares.</summary>
        private sealed class GripFeedBack : IFeedBack
        {
            internal Grip[] Grips = new Grip[0];
            public event FeedBackChangedDelegate FeedBackChangedEvent;
            internal void Set(Grip[] grips)
            {
                Grips = grips;
                FeedBackChangedEvent?.Invoke(this);
            }
            public void PaintTo3D(IPaintTo3D paintTo3D)
            {
                paintTo3D.SetColor(Color.DodgerBlue);
                paintTo3D.Points(Grips.Select(g => g.Point).ToArray(), 9, PointSymbol.Square);
            }
            public BoundingCube GetExtent() => new BoundingCube(Grips.Select(g => g.Point).ToArray());
        }

        private readonly GripFeedBack grips = new GripFeedBack();

        /// <summary>The grips of the selected dynamic block references where the definition's GripPoint puts them: a value's
        /// whose parameter has a grip (a grip id other than 0) and is not hidden in the current visibility state, and a base
        /// point's or alignment's that shows its grip.</summary>
        private Grip[] FindGrips()
        {
            List<Grip> found = new List<Grip>();
            foreach (BlockRef reference in selectedObjects.OfType<BlockRef>())
            {
                DynamicBlockDefinition definition = reference.DynamicDefinition;
                if (definition == null) continue;
                Dictionary<string, string> state = reference.ReadDynamicState();
                List<DynamicBlockValue> values = definition.Values(state);
                HashSet<int> hidden = definition.HiddenGripParameters(values);
                foreach (DynamicBlockValue value in values)
                {
                    int id = DynamicBlockDefinition.Id(value.Parameter);
                    if (value.ReadOnly || hidden.Contains(id) || !DynamicBlockDefinition.Items(value.Parameter, "GripIds").Append(DynamicBlockDefinition.Get(value.Parameter, "GripId")).Any(g => DynamicBlockDefinition.Number(g) != 0)) continue;
                    found.Add(new Grip { Reference = reference, Value = value, Point = reference.Insertion * definition.GripPoint(value, state, reference.DynamicParameterFrame(id)) });
                }
                foreach (DynamicPlacementParameter placement in reference.DynamicPlacementParameters.Where(p => p.ShowGrip))
                    found.Add(new Grip { Reference = reference, Placement = placement, Point = reference.Insertion * placement.Location });
            }
            return found.ToArray();
        }

        private Grip[] dragged;
        private Dictionary<string, string> dragState;
        private ModOp dragInsertion, dragToLocal;
        private GeoPoint dragBase;
        private IDisposable dragUndo;

        /// <summary>A press on a grip takes it (with the grips of the same parameter standing on it: a polar's distance and angle,
        /// a point's X and Y); what the drag changes is one undo step.</summary>
        private bool PressGrip(Substitutes.MouseEventArgs e, IView vw)
        {
            Grip hit = grips.Grips.FirstOrDefault(g => { PointF p = vw.Projection.ProjectF(g.Point); return Math.Abs(p.X - e.X) <= 5 && Math.Abs(p.Y - e.Y) <= 5; });
            if (hit == null) return false;
            dragged = grips.Grips.Where(g => g.Reference == hit.Reference && g.Placement == hit.Placement && Precision.IsEqual(g.Point, hit.Point)
                && (hit.Value == null || DynamicBlockDefinition.Id(g.Value.Parameter) == DynamicBlockDefinition.Id(hit.Value.Parameter))).ToArray();
            dragState = hit.Reference.ReadDynamicState();
            dragInsertion = hit.Reference.Insertion;
            dragBase = hit.Point;
            dragToLocal = dragInsertion.GetInverse();
            if (hit.Value != null)
            {
                DynamicBlockDefinition definition = hit.Reference.DynamicDefinition;
                ModOp frame = hit.Reference.DynamicParameterFrame(DynamicBlockDefinition.Id(hit.Value.Parameter));
                dragBase = dragInsertion * definition.DragBasePoint(hit.Value, dragState, frame);
                // DragValue measures a chained parameter in the block, another one in its own frame
                if (!definition.UsesParameterLinks || !DynamicBlockDefinition.ChainParameterKinds.Contains(DynamicBlockDefinition.Text(hit.Value.Parameter, "Kind"))) dragToLocal = (dragInsertion * frame).GetInverse();
            }
            dragUndo = Frame.Project.Undo.UndoFrame;
            IsEditingGeometry = true;
            return true;
        }

        /// <summary>The dragged grips' values for the mouse position as DragValue gives them, brought within the limits and onto
        /// the increments; a base point's or alignment's grip moves the whole reference, an alignment's onto a curve under the
        /// mouse along it.</summary>
        private void DragGrips(Substitutes.MouseEventArgs e, IView vw)
        {
            BlockRef reference = dragged[0].Reference;
            vw.AdjustPoint(dragBase, new System.Drawing.Point(e.X, e.Y), out GeoPoint p, new GeoObjectList(reference));
            foreach (Grip grip in dragged)
            {
                if (grip.Value == null)
                {
                    reference.Insertion = ModOp.Translate(p - grip.Point) * dragInsertion;
                    if (grip.Placement.IsAlignment && DynamicAlignmentPicking.TryPick(vw, new System.Drawing.Point(e.X, e.Y), reference, vw.Projection.DrawingPlane, out GeoPoint on, out GeoVector tangent))
                        reference.AlignDynamicBlock(grip.Placement.Id, on, tangent, false);
                }
                else if (!(grip.Value.Component is "Flip" or "Visibility" or "Lookup")) SetValue(reference, grip.Value.Key, reference.DynamicDefinition.DragValue(grip.Value, dragToLocal * p, dragState), true);
            }
        }

        /// <summary>A release ends the drag; a click on a flip grip flips, on a visibility or lookup grip offers its choices.</summary>
        private void ReleaseGrip(Substitutes.MouseEventArgs e, IView vw)
        {
            Grip grip = dragged[0];
            dragged = null;
            dragUndo.Dispose();
            IsEditingGeometry = false;
            if (grip.Value?.Component == "Flip") SetValue(grip.Reference, grip.Value.Key, grip.Value.Choices.First(c => c != grip.Value.Value), false);
            else if (grip.Value?.Component is "Visibility" or "Lookup")
                vw.Canvas?.ShowContextMenu(grip.Value.Choices.Select(c => new UserInterface.MenuWithHandler("DynamicBlock.Grip", c, null)).ToArray(), new System.Drawing.Point(e.X, e.Y),
                    chosen => { if (chosen >= 0) SetValue(grip.Reference, grip.Value.Key, grip.Value.Choices[chosen], false); });
        }

        /// <summary>Sets a value as the property page does: one that the definition refuses leaves the reference as it was.</summary>
        private static void SetValue(BlockRef reference, string key, string value, bool snap)
        {
            try { reference.SetDynamicBlockValue(key, value, snap); } catch (ArgumentException) { } catch (InvalidOperationException) { }
        }

        private System.Drawing.Point? dragStart;

        /// <summary>Dragging with the left button selects by a rectangle (see <see cref="OnMouseUp"/>).</summary>
        public override void OnMouseDown(Substitutes.MouseEventArgs e, IView vw)
        {
            if (Filter(MouseAction.Down, e, vw)) return;
            if (e.Button == Substitutes.MouseButtons.Left && PressGrip(e, vw)) return;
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
            if (dragged != null) DragGrips(e, vw);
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
            if (dragged != null)
            {
                ReleaseGrip(e, vw);
                return;
            }
            bool drag = IsDrag(e);
            Rectangle band = drag ? DragRectangle(e) : Rectangle.Empty;
            bool crossing = drag && e.X < dragStart.Value.X;
            dragStart = null;
            if (drag) vw.Canvas?.ClearRubberBand();
            if (Filter(MouseAction.Up, e, vw) || e.Button != Substitutes.MouseButtons.Left) return;
            GeoObjectList picked = new GeoObjectList((drag ? InRectangle(vw, band, crossing) : vw.PickObjects(new System.Drawing.Point(e.X, e.Y), PickMode)).Where(go => CanSelect(go, vw)));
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
