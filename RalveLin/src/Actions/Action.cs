using System;
using System.Drawing;
using RalveLin.GeoObject;
using RalveLin.Substitutes;
using RalveLin.UserInterface;

namespace RalveLin.Actions
{
    /// <summary>
    /// Base of everything that handles the mouse in the views: the frame keeps a stack of
    /// actions; the topmost gets the mouse and keyboard input and the menu commands.
    /// </summary>
    public abstract partial class Action : ICommandHandler
    {
        private readonly ActionFeedBack feedBack = new ActionFeedBack();
        private IFrame frame;

        protected Action()
        {
        }

        /// <summary>The frame this action runs in; set when the frame starts the action.</summary>
        public IFrame Frame
        {
            get { return frame; }
            internal set
            {
                frame = value;
                feedBack.SetFrame(value);
            }
        }

        /// <summary>The action below this one in the frame's stack (null at the bottom).</summary>
        public Action PreviousAction { get; internal set; }

        /// <summary>The feedback objects painted while this action is active.</summary>
        public ActionFeedBack FeedBack => feedBack;

        /// <summary>True while this action is the active (topmost) action of its frame.</summary>
        public bool IsActive => frame != null && ReferenceEquals(frame.ActiveAction, this);

        /// <summary>Only mouse input from views of this model reaches the action (null: all).</summary>
        public Model OnlyThisModel { get; set; }
        /// <summary>
        /// True if the object may be picked in the view: its layer is shown there and the
        /// project's filter accepts it.
        /// </summary>
        protected bool CanSelect(IGeoObject go, IView view) => CanSelect(go, view, Frame?.Project);

        /// <summary>The same for the project's own filter, where no action asks (select all).</summary>
        internal static bool CanSelect(IGeoObject go, IView view, Project project)
        {
            if (go == null || (go.Layer != null && view != null && !view.IsLayerVisible(go.Layer))) return false;
            FilterList filter = project?.FilterList;
            return filter == null ? !FilterList.IsOnLockedLayer(go) : filter.Accept(go);
        }

        /// <summary>Only mouse input from this view reaches the action (null: all).</summary>
        public IView OnlyThisView { get; set; }

        /// <summary>A unique id of the action (usually its resource id).</summary>
        public abstract string GetID();

        /// <summary>Called when the frame starts this action.</summary>
        public virtual void OnSetAction() { }

        /// <summary>Called when the action is removed from the frame.</summary>
        public virtual void OnRemoveAction()
        {
            feedBack.ClearAll();
        }

        /// <summary>Called when the action becomes the topmost action.</summary>
        public virtual void OnActivate(Action OldActiveAction, bool SettingAction) { }

        /// <summary>Called when another action goes on top of this one or this one is removed.</summary>
        public virtual void OnInactivate(Action NewActiveAction, bool RemovingAction) { }

        public virtual void OnMouseDown(Substitutes.MouseEventArgs e, IView vw) { }
        public virtual void OnMouseMove(Substitutes.MouseEventArgs e, IView vw) { }
        public virtual void OnMouseUp(Substitutes.MouseEventArgs e, IView vw) { }
        public virtual void OnMouseWheel(Substitutes.MouseEventArgs e, IView vw) { }
        public virtual void OnMouseLeave(EventArgs e, IView vw) { }
        public virtual void OnMouseEnter(EventArgs e, IView vw) { }
        public virtual void OnViewsChanged() { }
        public virtual void OnDisplayChanged(DisplayChangeArg change) { }

        /// <summary>Escape: the default removes the action. Returns true if handled.</summary>
        public virtual bool OnEscape()
        {
            RemoveThisAction();
            return true;
        }

        public virtual bool OnEscape(object sender)
        {
            return OnEscape();
        }

        /// <summary>Enter: returns true if handled.</summary>
        public virtual bool OnEnter()
        {
            return false;
        }

        public virtual bool OnEnter(object sender)
        {
            return OnEnter();
        }

        public virtual bool OnTab(object sender)
        {
            return false;
        }

        public virtual bool OnDelete(object sender)
        {
            return false;
        }

        /// <summary>A menu command while the action is active; returns true if handled.</summary>
        public virtual bool OnCommand(string MenuId)
        {
            return false;
        }

        public virtual bool OnUpdateCommand(string MenuId, CommandState CommandState)
        {
            return false;
        }

        public virtual void OnSelected(MenuWithHandler selectedMenuItem, bool selected) { }

        /// <summary>Removes this action from its frame.</summary>
        public void RemoveThisAction()
        {
            if (frame == null) return;
            if (frame is FrameImpl frameImpl) frameImpl.RemoveAction(this);
            else if (IsActive) frame.RemoveActiveAction();
        }

        /// <summary>Sets the cursor of the active view; the snap mode may pick a snap cursor.</summary>
        public void SetCursor(SnapPointFinder.DidSnapModes DidSnap, string cursorName)
        {
            IView view = frame?.ActiveView;
            if (view == null) return;
            view.SetCursor(DidSnap == SnapPointFinder.DidSnapModes.DidNotSnap ? cursorName : "Snap" + DidSnap.ToString().Replace("DidSnapTo", ""));
        }

        /// <summary>Sets the cursor of <paramref name="view"/> for the snap mode.</summary>
        public void SetCursor(SnapPointFinder.DidSnapModes DidSnap, IView view)
        {
            view?.SetCursor(DidSnap == SnapPointFinder.DidSnapModes.DidNotSnap ? "Arrow" : "Snap" + DidSnap.ToString().Replace("DidSnapTo", ""));
        }

        /// <summary>The world point of the mouse position, snapped as the frame's snap modes say.</summary>
        public virtual GeoPoint SnapPoint(Substitutes.MouseEventArgs e, IView vw, out SnapPointFinder.DidSnapModes DidSnap)
        {
            DidSnap = vw.AdjustPoint(new System.Drawing.Point(e.X, e.Y), out GeoPoint p, null);
            return p;
        }

        /// <summary>Like <see cref="SnapPoint(Substitutes.MouseEventArgs, IView, out SnapPointFinder.DidSnapModes)"/>, relative to a base point (for drop points, ortho).</summary>
        public virtual GeoPoint SnapPoint(Substitutes.MouseEventArgs e, GeoPoint basePointForSnap, IView vw, out SnapPointFinder.DidSnapModes DidSnap)
        {
            DidSnap = vw.AdjustPoint(basePointForSnap, new System.Drawing.Point(e.X, e.Y), out GeoPoint p, null);
            return p;
        }

        /// <summary>World length of <paramref name="pixels"/> pixels in the active view.</summary>
        public double WorldLength(double pixels)
        {
            IView view = frame?.ActiveView;
            if (view == null) return pixels;
            return view.Projection.DeviceToWorldFactor * pixels;
        }
    }
}
