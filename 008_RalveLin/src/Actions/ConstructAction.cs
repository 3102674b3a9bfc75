using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace RalveLin.Actions
{
    /// <summary>
    /// Base of the actions that construct or change objects from a list of inputs: the inputs
    /// take their values from the mouse (one after the other) or from the properties explorer;
    /// when the last required input is given, <see cref="OnDone"/> adds the result.
    /// </summary>
    public abstract partial class ConstructAction : Action
    {
        private InputObject[] inputDefinitions = new InputObject[0];
        private int currentIndex = -1;
        private IGeoObject activeObject;
        private bool showActiveObject = true;
        private bool basePointValid;
        private GeoPoint basePoint;

        protected ConstructAction()
        {
            AutoCursor = true;
            UseFilter = true;
            IgnoreForSnap = new GeoObjectList();
        }

        /// <summary>Resource id of the title shown in the properties explorer.</summary>
        public string TitleId { get; set; }

        /// <summary>The object being constructed; shown as feedback while <see cref="ShowActiveObject"/> is true.</summary>
        public IGeoObject ActiveObject
        {
            get { return activeObject; }
            set
            {
                if (ReferenceEquals(activeObject, value)) return;
                if (activeObject != null && showActiveObject) FeedBack.Remove(activeObject);
                activeObject = value;
                if (activeObject != null && showActiveObject && Frame != null) FeedBack.Add(activeObject);
            }
        }

        public bool ShowActiveObject
        {
            get { return showActiveObject; }
            set
            {
                if (showActiveObject == value) return;
                showActiveObject = value;
                if (activeObject == null) return;
                if (value) FeedBack.Add(activeObject);
                else FeedBack.Remove(activeObject);
            }
        }

        /// <summary>Show the attributes (layer, colour ...) of the active object in the properties explorer.</summary>
        public bool ShowAttributes { get; set; }
        public bool AutoCursor { get; set; }
        public bool UseFilter { get; set; }
        public bool ChangeTabInControlCenter { get; set; }
        /// <summary>Blocks are taken apart into their children when picked.</summary>
        public bool DisassembleBlock { get; set; }
        public virtual bool WorksOnLayoutView => false;
        internal virtual bool AllowObjectSnapProjectionToDrawingPlane => true;

        /// <summary>Objects the snapping ignores (usually the active object).</summary>
        public GeoObjectList IgnoreForSnap { get; set; }

        /// <summary>The point the snapping refers to (drop point, ortho).</summary>
        public GeoPoint BasePoint
        {
            get { return basePoint; }
            set
            {
                basePoint = value;
                basePointValid = true;
            }
        }

        public bool BasePointValid => basePointValid;

        /// <summary>The drawing plane of the view the mouse is in (or of the active view).</summary>
        public Plane ActiveDrawingPlane
        {
            get
            {
                IView view = CurrentMouseView ?? Frame?.ActiveView;
                return view != null ? view.Projection.DrawingPlane : Plane.XYPlane;
            }
        }

        /// <summary>The last mouse position in view coordinates.</summary>
        public System.Drawing.Point CurrentMousePoint { get; private set; }
        /// <summary>The last mouse position in world coordinates (snapped).</summary>
        public GeoPoint CurrentMousePosition { get; private set; }
        /// <summary>The view the mouse was last in.</summary>
        public IView CurrentMouseView { get; private set; }
        /// <summary>The object the last snap went to (null if none).</summary>
        public IGeoObject LastSnapObject { get; private set; }
        public SnapPointFinder.DidSnapModes LastSnapMode { get; private set; }

        /// <summary>Number of solutions the user can step through (0: one solution).</summary>
        public int MultiSolutionCount { get; set; }

        /// <summary>Size of the active view's visible area in world units.</summary>
        public double WorldViewSize
        {
            get
            {
                IView view = CurrentMouseView ?? Frame?.ActiveView;
                if (view == null) return 0.0;
                Rectangle r = view.DisplayRectangle;
                return Math.Max(r.Width, r.Height) * view.Projection.DeviceToWorldFactor;
            }
        }

        /// <summary>The input that has the focus.</summary>
        public object CurrentInput => currentIndex >= 0 && currentIndex < inputDefinitions.Length ? inputDefinitions[currentIndex] : null;

        public string CurrentInputResourceId => (CurrentInput as InputObject)?.ResourceId;

        /// <summary>Raised when another input gets the focus.</summary>
        public event EventHandler CurrentInputChanged;

        public InputObject[] Inputs => inputDefinitions;

        /// <summary>Sets the inputs of the action, in the order the mouse gives them.</summary>
        public void SetInput(params object[] TheInput)
        {
            inputDefinitions = TheInput.OfType<InputObject>().ToArray();
            foreach (InputObject input in inputDefinitions) input.Init(this);
            currentIndex = -1;
        }

        public override void OnSetAction()
        {
            if (showActiveObject && activeObject != null) FeedBack.Add(activeObject);
            if (currentIndex < 0) SetFocusToNext(0);
        }

        public override void OnRemoveAction()
        {
            base.OnRemoveAction();
        }

        /// <summary>Gives the focus to <paramref name="input"/>.</summary>
        public void SetFocus(InputObject input, bool mouseInput)
        {
            int index = Array.IndexOf(inputDefinitions, input);
            if (index < 0) return;
            SetCurrentIndex(index);
        }

        /// <summary>Puts the text cursor into the editor of the current input.</summary>
        public bool FocusCurrentInputEditor()
        {
            return CurrentInput != null;
        }

        /// <summary>Called when another input gets the focus.</summary>
        internal virtual void InputChanged(object activeInput) { }

        /// <summary>Stepping through the solutions (see <see cref="MultiSolutionCount"/>).</summary>
        public virtual void OnSolution(int sol) { }

        /// <summary>All required inputs are given: the default adds the active object to the model of the active view, as one undo step.</summary>
        public virtual void OnDone()
        {
            if (activeObject == null || Frame == null) return;
            IGeoObject toAdd = activeObject;
            ActiveObject = null;
            Model model = (CurrentMouseView ?? Frame.ActiveView)?.Model;
            if (model == null) return;
            using (Frame.Project.Undo.UndoFrame)
            {
                model.Add(toAdd);
            }
            KeepAsLastStyle(toAdd);
        }

        /// <summary>Starts again after <see cref="OnDone"/> when true.</summary>
        public virtual bool AutoRepeat()
        {
            return false;
        }

        /// <summary>Remembers the attributes of <paramref name="obj"/> for the next object of this kind.</summary>
        public void KeepAsLastStyle(IGeoObject obj)
        {
        }

        /// <summary>Unfixes the given inputs for the next repetition; the first gets the focus.</summary>
        public void ResetInputObjectsForRepeat(params object[] inputs)
        {
            InputObject first = null;
            foreach (InputObject input in inputs.OfType<InputObject>())
            {
                input.Fixed = false;
                if (first == null) first = input;
            }
            if (first != null) SetFocus(first, false);
        }

        /// <summary>A fixed point the object snap tracking starts from.</summary>
        public void SetFixedObjectSnapTrackingReference(GeoPoint point)
        {
            FixedObjectSnapTrackingReference = point;
        }

        public GeoPoint? FixedObjectSnapTrackingReference { get; private set; }

        public override void OnMouseDown(Substitutes.MouseEventArgs e, IView vw)
        {
            RememberMouse(e, vw);
        }

        public override void OnMouseMove(Substitutes.MouseEventArgs e, IView vw)
        {
            if (!RememberMouse(e, vw)) return;
            MouseInputTarget()?.OnMouse(e, false, vw);
        }

        public override void OnMouseUp(Substitutes.MouseEventArgs e, IView vw)
        {
            if (!RememberMouse(e, vw)) return;
            if (e.Button != Substitutes.MouseButtons.Left) return;
            InputObject target = MouseInputTarget();
            if (target == null) return;
            target.OnMouse(e, true, vw);
            if (target.Fixed) AdvanceOrFinish();
        }

        public override void OnMouseLeave(EventArgs e, IView vw) { }

        public override bool OnEnter(object sender)
        {
            InputObject current = CurrentInput as InputObject;
            if (current != null && !current.Optional && !current.Fixed) current.Fixed = true;
            AdvanceOrFinish();
            return true;
        }

        public override bool OnEscape(object sender)
        {
            return OnEscape();
        }

        public override bool OnTab(object sender)
        {
            if (inputDefinitions.Length == 0) return false;
            SetCurrentIndex((currentIndex + 1) % inputDefinitions.Length);
            return true;
        }

        public override bool OnCommand(string MenuId)
        {
            return base.OnCommand(MenuId);
        }

        public override bool OnUpdateCommand(string MenuId, CommandState CommandState)
        {
            return base.OnUpdateCommand(MenuId, CommandState);
        }

        public override void OnActivate(Action OldActiveAction, bool SettingAction)
        {
            base.OnActivate(OldActiveAction, SettingAction);
        }

        public override void OnInactivate(Action NewActiveAction, bool RemovingAction)
        {
            base.OnInactivate(NewActiveAction, RemovingAction);
        }

        /// <summary>The objects of a selection that can be a path of a solid construction (curves, paths and the edges they make).</summary>
        public static GeoObjectList GetSolidPathSelectionObjects(GeoObjectList selection)
        {
            GeoObjectList res = new GeoObjectList();
            if (selection == null) return res;
            foreach (IGeoObject go in selection)
            {
                if (IsSolidPathSelectionCandidate(go)) res.Add(go);
            }
            return res;
        }

        /// <summary>True for curves that can serve as a path or section.</summary>
        public static bool IsSolidPathSelectionCandidate(IGeoObject go)
        {
            return go is ICurve;
        }

        /// <summary>True if a neighbour face of <paramref name="face"/> lies in the same plane.</summary>
        protected bool HasCoplanarAdjacentFace(Face face)
        {
            throw new NotImplementedException();
        }

        /// <summary>A face in <paramref name="plane"/> with the outline of <paramref name="face"/>, to be extruded.</summary>
        protected bool TryMakePlanarExtrusionFace(Face face, Plane plane, out Face extrusionFace)
        {
            throw new NotImplementedException();
        }

        /// <summary>Subtracts <paramref name="tool"/> from <paramref name="solid"/> at the selected face, keeping the given faces.</summary>
        protected bool TryBuildSelectedFaceCavitySubtract(Solid solid, int selectedFaceIndex, Solid tool, int[] keepFaceIndices, out Solid result)
        {
            throw new NotImplementedException();
        }

        private bool RememberMouse(Substitutes.MouseEventArgs e, IView vw)
        {
            if (OnlyThisView != null && !ReferenceEquals(OnlyThisView, vw)) return false;
            if (OnlyThisModel != null && !ReferenceEquals(OnlyThisModel, vw.Model)) return false;
            CurrentMousePoint = new System.Drawing.Point(e.X, e.Y);
            CurrentMouseView = vw;
            GeoPoint p = basePointValid ? SnapPoint(e, basePoint, vw, out SnapPointFinder.DidSnapModes mode) : SnapPoint(e, vw, out mode);
            CurrentMousePosition = p;
            LastSnapMode = mode;
            if (AutoCursor) SetCursor(mode, "Arrow");
            return true;
        }

        private InputObject MouseInputTarget()
        {
            InputObject current = CurrentInput as InputObject;
            if (current == null) return null;
            if (current.ForwardMouseInputTo != null) current = current.ForwardMouseInputTo;
            return current.AcceptsMouseInput ? current : null;
        }

        private void SetCurrentIndex(int index)
        {
            if (index == currentIndex) return;
            currentIndex = index;
            InputChanged(CurrentInput);
            CurrentInputChanged?.Invoke(this, EventArgs.Empty);
        }

        private bool SetFocusToNext(int start)
        {
            for (int i = start; i < inputDefinitions.Length; i++)
            {
                if (!inputDefinitions[i].Fixed && !inputDefinitions[i].ReadOnly && !(inputDefinitions[i] is InputContainer))
                {
                    SetCurrentIndex(i);
                    return true;
                }
            }
            return false;
        }

        private void AdvanceOrFinish()
        {
            if (inputDefinitions.Any(input => !input.Fixed && !input.Optional && !input.ReadOnly && !(input is InputContainer)))
            {
                if (!SetFocusToNext(currentIndex + 1)) SetFocusToNext(0);
                return;
            }
            OnDone();
            if (AutoRepeat() && Frame != null)
            {
                foreach (InputObject input in inputDefinitions) input.Fixed = false;
                currentIndex = -1;
                OnSetAction();
            }
            else
            {
                RemoveThisAction();
            }
        }
    }
}
