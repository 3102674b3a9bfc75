using Keys = RalveLin.Substitutes.Keys; using System.Drawing;
using RalveLin.Actions;
using RalveLin.GeoObject;
using RalveLin.Substitutes;
using Action = RalveLin.Actions.Action;
using MouseEventArgs = RalveLin.Substitutes.MouseEventArgs;
using PaintBuffer = RalveLin.PaintBuffer;

namespace RalveLin.Forms
{
    /// <summary>Editor-session target selection with an optional stretch-frame display.</summary>
    internal sealed class EditorTargetSelectionAction : Action
    {
        /// <summary>
        /// Set semantics make Add and Remove idempotent, so re-adding a highlighted target never
        /// doubles its feedback entry.
        /// </summary>
        private readonly HashSet<IGeoObject> selected = [];
        private readonly GeoObjectList initial;
        private readonly BoundingRect? stretchFrame;
        private readonly bool allowNoGeometry;
        private readonly Func<GeoObjectList, bool> commit;
        private readonly Action<int> changed;
        private readonly Action<bool> ended;
        private Point start, current;
        private bool down, accepted;

        /// <summary>Creates a target-selection session.</summary>
        /// <param name="initial">Initial target set.</param>
        /// <param name="stretchFrame">Optional current stretch frame.</param>
        /// <param name="allowNoGeometry">Whether an empty target set may be accepted.</param>
        /// <param name="commit">Callback applying the selected target set.</param>
        /// <param name="changed">Callback receiving the current selected count.</param>
        /// <param name="ended">Callback receiving whether selection was accepted.</param>
        internal EditorTargetSelectionAction(GeoObjectList initial,
            BoundingRect? stretchFrame,
            bool allowNoGeometry,
            Func<GeoObjectList, bool> commit,
            Action<int> changed,
            Action<bool> ended)
        { this.initial = initial; this.stretchFrame = stretchFrame; this.allowNoGeometry = allowNoGeometry; this.commit = commit; this.changed = changed; this.ended = ended; }
        /// <summary>The editor selection action identifier.</summary>
        /// <returns>A stable command identifier.</returns>
        public override string GetID() => "DynamicBlock.Editor.TargetSelection";
        /// <summary>Initializes highlighted targets and stretch-frame drawing.</summary>
        public override void OnSetAction()
        {
            base.OnSetAction();
            // Initial targets go through Add, so any that are not owned by the active view's model
            // are dropped rather than highlighted.
            foreach (var g in initial) Add(g);
            // The frame painter is registered on every view and must be removed from each of them
            // in OnRemoveAction, or the orange outline outlives the session.
            foreach (var view in Frame.AllViews) view.SetPaintHandler(PaintBuffer.DrawingAspect.UserInterface, PaintFrame);
        }

        /// <summary>Updates the selected-count display while active.</summary>
        /// <param name="previous">Previous action.</param>
        /// <param name="setting">Whether activation occurs during setup.</param>
        public override void OnActivate(Action? previous, bool setting)
        {
            base.OnActivate(previous, setting);
            // Reports the count on every activation, including a return from a nested action, so
            // the count display never shows a stale value.
            changed(selected.Count);
        }
        private void Add(IGeoObject item)
        {
            // Only objects owned by the active model are accepted; feedback is added only when the
            // set actually grew, keeping highlights and set in step.
            if (item.Owner == Frame.ActiveView.Model && selected.Add(item)) FeedBack.AddSelected(item);
        }

        private void Remove(IGeoObject item)
        {
            if (selected.Remove(item)) FeedBack.RemoveSelected(item);
        }
        /// <summary>Starts rectangle or object selection on primary-button press.</summary>
        /// <param name="e">Mouse event data.</param>
        /// <param name="view">View where the event occurred.</param>
        public override void OnMouseDown(MouseEventArgs e, IView view)
        {
            // Only the primary button starts a gesture; the right button is handled on release as
            // accept.
            if (e.Button != Substitutes.MouseButtons.Left) return;
            start = current = new Point(e.X, e.Y);
            down = true;
        }

        /// <summary>Updates rectangle-selection drawing.</summary>
        /// <param name="e">Mouse event data.</param>
        /// <param name="view">View where the event occurred.</param>
        public override void OnMouseMove(MouseEventArgs e, IView view)
        {
            view.SetCursor("Arrow");
            if (!down) return;
            current = new Point(e.X, e.Y);
            // The second argument marks a right-to-left drag, matching the crossing flag computed
            // on release.
            if (IsRectangle) view.Canvas.SetRubberBand(SelectionRectangle, current.X < start.X);
        }
        /// <summary>
        /// A drag of 4 pixels or less on both axes counts as a click, so hand jitter does not turn
        /// a click into a box pick.
        /// </summary>
        private bool IsRectangle => Math.Abs(current.X - start.X) > 4 || Math.Abs(current.Y - start.Y) > 4;
        /// <summary>
        /// The +1 makes the rectangle inclusive of both corners; a drag from (10,10) to (20,15)
        /// gives a 11 by 6 rectangle.
        /// </summary>
        private Rectangle SelectionRectangle => Rectangle.FromLTRB(Math.Min(start.X, current.X),
            Math.Min(start.Y, current.Y), Math.Max(start.X, current.X) + 1, Math.Max(start.Y, current.Y) + 1);
        /// <summary>Applies target-set changes on mouse release.</summary>
        /// <param name="e">Mouse event data.</param>
        /// <param name="view">View where the event occurred.</param>
        public override void OnMouseUp(MouseEventArgs e, IView view)
        {
            // Right-button release accepts the selection, the same as Enter or the Finish command.
            if (e.Button == Substitutes.MouseButtons.Right) { OnEnter(null); return; }
            if (e.Button != Substitutes.MouseButtons.Left || !down) return;
            down = false; current = new Point(e.X, e.Y); view.Canvas.ClearRubberBand();
            // With Control held, box picks remove hits and click picks toggle; without it, box
            // picks only add.
            bool toggle = (Frame.UIService.ModifierKeys & Keys.Control) != 0;
            if (IsRectangle)
            {
                var rect = SelectionRectangle;
                Projection.PickArea area = view.Projection.GetPickSpace(rect);
                // Non-model views return early with the rubber band already cleared, and the count
                // is not re-reported.
                if (view is not ModelView mv) return;
                var layers = new Wintellect.PowerCollections.Set<Attribute.Layer>(mv.GetVisibleLayers());
                var hits = view.Model.GetObjectsFromRect(area, layers, PickMode.PickMethod, Frame.Project.FilterList, null);
                var box = view.Projection.BoundingRectWorld2d(rect.Left, rect.Right, rect.Bottom, rect.Top);
                // A left-to-right drag passes crossing as true and a right-to-left drag as false
                // to HitTest.
                bool crossing = start.X < current.X;
                foreach (var item in hits)
                    if (item.IsVisible && ((IOctTreeInsertable)item).HitTest(view.Projection, box, crossing))
                    { if (toggle) Remove(item); else Add(item); }
            }
            else
            {
                // The first picked object that belongs to this view's model and passes the project
                // filter is used; others under the cursor are ignored.
                var item = view.PickObjects(current, PickMode.PickOne).Cast<IGeoObject>()
                    .FirstOrDefault(o => o.Owner == view.Model && Frame.Project.FilterList.Accept(o));
                // A plain click on an already selected target deselects it, so clicking toggles
                // even without Control.
                if (item != null) { if (selected.Contains(item)) Remove(item); else Add(item); }
            }
            changed(selected.Count); view.Invalidate(PaintBuffer.DrawingAspect.UserInterface, view.DisplayRectangle);
        }
        /// <summary>Accepts or cancels the target-selection session from menu commands.</summary>
        /// <param name="id">Command identifier.</param>
        /// <returns><see langword="true"/> when the command was handled.</returns>
        public override bool OnCommand(string id)
            => id == "MenuId.Construct.Finish" ? OnEnter(null) : id == "MenuId.Construct.Abort" ? OnEscape() : base.OnCommand(id);
        /// <summary>Accepts the current target set.</summary>
        /// <param name="sender">Command sender.</param>
        /// <returns><see langword="true"/> when the command was handled.</returns>
        public override bool OnEnter(object? sender)
        {
            // Accepting during a drag or after acceptance is swallowed, which prevents a double
            // commit.
            if (down || accepted) return true;
            // An empty set is refused unless allowed; re-sending zero lets the caller show that
            // nothing is selected yet.
            if (selected.Count == 0 && !allowNoGeometry) { changed(0); return true; }
            // A false result from commit keeps the session open with the selection unchanged, so
            // the user can adjust and retry.
            if (!commit(new GeoObjectList([.. selected]))) return true;
            accepted = true; RemoveThisAction(); return true;
        }
        /// <summary>Cancels target selection without changing the selected set.</summary>
        /// <returns><see langword="true"/> after the session is removed.</returns>
        public override bool OnEscape()
        { RemoveThisAction(); return true; }

        /// <summary>Finishes the action when another action replaces it unexpectedly.</summary>
        /// <param name="next">Next active action.</param>
        /// <param name="removing">Whether this action is being removed.</param>
        public override void OnInactivate(Action? next, bool removing)
        {
            base.OnInactivate(next, removing);
            // Being displaced rather than removed ends the session, so it never resumes with stale
            // highlights or handlers.
            if (!removing) RemoveThisAction();
        }

        /// <summary>Cleans target highlights and editor drawing handlers.</summary>
        public override void OnRemoveAction()
        {
            var feedback = FeedBack;
            // Highlights are cleared before views are invalidated, so the repaint no longer shows
            // them.
            feedback.ClearAll();
            foreach (var view in Frame.AllViews)
            {
                view.Canvas?.ClearRubberBand();
                view.RemovePaintHandler(PaintBuffer.DrawingAspect.UserInterface, PaintFrame);
                view.InvalidateAll();
            }
            base.OnRemoveAction();
            // Fires last, after cleanup, with false for escape or displacement and true only after
            // a successful commit.
            ended(accepted);
        }

        private void PaintFrame(Rectangle extent, IView view, IPaintTo3D paint)
        {
            // Without a frame the handler stays registered but draws nothing.
            if (stretchFrame is not { } box) return;
            paint.SetColor(Color.Orange, 0);
            paint.Polyline([new GeoPoint(box.Left, box.Bottom, 0), new GeoPoint(box.Right, box.Bottom, 0),
                new GeoPoint(box.Right, box.Top, 0), new GeoPoint(box.Left, box.Top, 0),
                new GeoPoint(box.Left, box.Bottom, 0)]);
        }
    }
}
