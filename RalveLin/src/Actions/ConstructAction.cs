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

        /// <summary>The active object the action starts with takes the current attributes (layer, colour, line width and pattern) of the project.</summary>
        public bool ShowAttributes { get; set; }
        public bool AutoCursor { get; set; }
        public bool UseFilter { get; set; }
        public bool ChangeTabInControlCenter { get; set; }
        /// <summary>An active object that is a block is added by <see cref="OnDone"/> as its children, each a separate object.</summary>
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
            // inputs set while the action already shows its page replace the shown ones
            if (inputPage != null) ShowInputs();
        }

        public override void OnSetAction()
        {
            ended = false;
            if (ShowAttributes && activeObject != null) Frame?.Project?.SetDefaults(activeObject);
            if (showActiveObject && activeObject != null) FeedBack.Add(activeObject);
            ShowInputs();
            if (currentIndex < 0) SetFocusToNext(0);
            // a file name input that asks for its file at once shows the file dialog now
            foreach (StringInput input in inputDefinitions.OfType<StringInput>().Where(file => file.InitOpenFile).ToArray()) input.ChooseFile();
        }

        public override void OnRemoveAction()
        {
            HideInputs();
            base.OnRemoveAction();
            RaiseActionDone();
        }

        /// <summary>The page of the properties explorer that shows the inputs of the running construct action.</summary>
        public const string InputPageTitle = "Action";

        private UserInterface.IPropertyPage inputPage;
        private readonly Dictionary<InputObject, IPropertyEntry> inputEntries = new Dictionary<InputObject, IPropertyEntry>();
        /// <summary>Whether each shown input was read-only when its entry was made.</summary>
        private readonly Dictionary<InputObject, bool> shownReadOnly = new Dictionary<InputObject, bool>();

        /// <summary>Puts an entry for every input on the action page of the properties explorer (if the frame has one).</summary>
        private void ShowInputs()
        {
            IControlCenter controlCenter = Frame?.ControlCenter;
            if (controlCenter == null) return;
            HideInputs();
            inputPage = controlCenter.AddPropertyPage(InputPageTitle, 0);
            inputPage.Clear();
            foreach (InputObject input in inputDefinitions)
            {
                IPropertyEntry entry = input.GetPropertyEntry();
                if (entry == null) continue;
                inputEntries[input] = entry;
                shownReadOnly[input] = input.ReadOnly;
                inputPage.Add(entry, input is InputContainer container && container.IsOpen);
                // the error of an input stands right below it
                if (input.ErrorText != null) inputPage.Add(new InputErrorEntry(input.ErrorText), false);
            }
            FocusCurrentInputEditor();
            if (ChangeTabInControlCenter) controlCenter.ShowPropertyPage(InputPageTitle);
        }

        /// <summary>The error that an input got (see <see cref="InputObject.SetError"/>): one highlighted line, the text as its label.</summary>
        private sealed class InputErrorEntry : PropertyEntryImpl
        {
            public InputErrorEntry(string errorText)
            {
                LabelText = errorText;
                ReadOnly = true;
            }

            public override PropertyEntryType Flags => PropertyEntryType.Highlight;
        }

        /// <summary>An input got an error while <see cref="OnDone"/> ran: the action stays for the correction.</summary>
        private bool inputRefused;

        /// <summary>The error of <paramref name="input"/> was set: a changed error is shown with the inputs, and an error
        /// brings the action page to the front, so that a refused input doesn't look as if nothing happened.</summary>
        internal void InputErrorSet(InputObject input, bool changed)
        {
            if (input.ErrorText != null) inputRefused = true;
            if (inputPage == null || !changed) return;
            ShowInputs();
            if (input.ErrorText != null) Frame.ControlCenter.ShowPropertyPage(InputPageTitle);
        }

        private void HideInputs()
        {
            inputPage?.Clear();
            inputPage = null;
            inputEntries.Clear();
            shownReadOnly.Clear();
        }

        /// <summary>Shows the values of the inputs again (after the mouse or a typed value changed one of them: the
        /// others, such as the result rows of a measure, may follow it).</summary>
        private void RefreshInputs()
        {
            // an input that another one's value made editable or read-only is shown anew
            if (inputEntries.Keys.Any(input => input.ReadOnly != shownReadOnly[input])) ShowInputs();
            foreach (IPropertyEntry entry in inputEntries.Values.ToList()) entry.Refresh();
        }

        /// <summary>Called by the frame after the action started: when every required input was already given (from the
        /// selection), nothing is left to ask and the action finishes at once.</summary>
        internal void FinishIfAllInputsGiven()
        {
            bool anyRequired = inputDefinitions.Any(input => !input.Optional && !input.ReadOnly && !(input is InputContainer));
            if (anyRequired && IsActive && inputDefinitions.All(input => input.Fixed || input.Optional || input.ReadOnly || input is InputContainer)) AdvanceOrFinish();
        }

        /// <summary>A value was typed into the entry of <paramref name="input"/>: when that fixed it, the action goes on as after a click.</summary>
        internal void KeyboardInputDone(InputObject input)
        {
            RefreshInputs();
            if (!input.Fixed || !IsActive) return;
            int index = Array.IndexOf(inputDefinitions, input);
            if (index >= 0) SetCurrentIndex(index);
            AdvanceOrFinish();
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
            if (CurrentInput is InputObject input && inputEntries.TryGetValue(input, out IPropertyEntry entry)) entry.SetFocus();
            return CurrentInput != null;
        }

        /// <summary>Called when another input gets the focus.</summary>
        internal virtual void InputChanged(object activeInput) { }

        /// <summary>Stepping through the solutions (see <see cref="MultiSolutionCount"/>).</summary>
        public virtual void OnSolution(int sol) { }

        /// <summary>All required inputs are given: the default adds the active object to the model of the active view, as one undo step,
        /// and ends the action (or starts it again, see <see cref="AutoRepeat"/>). An action that calls it itself (a click or Enter that
        /// finishes) ends there; after the last input the action ends once its OnDone returns (unless it refused an input or runs on asynchronously).</summary>
        public virtual void OnDone()
        {
            IGeoObject toAdd = activeObject;
            Model model = Frame == null ? null : (CurrentMouseView ?? Frame.ActiveView)?.Model;
            if (toAdd != null && model != null)
            {
                ActiveObject = null;
                using (Frame.Project.Undo.UndoFrame)
                {
                    if (DisassembleBlock && toAdd is Block block) model.Add(block.Clear());
                    else model.Add(toAdd);
                }
                KeepAsLastStyle(toAdd);
            }
            if (!finishing) EndOrRepeat();
        }

        /// <summary>True while <see cref="AdvanceOrFinish"/> calls <see cref="OnDone"/>, which then ends the action itself.</summary>
        private bool finishing;
        private bool ended;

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
            // a move to where the mouse already is (Windows Forms raises one after each click) gives no input a value
            if (ReferenceEquals(vw, CurrentMouseView) && CurrentMousePoint == new System.Drawing.Point(e.X, e.Y)) return;
            if (!RememberMouse(e, vw)) return;
            InputObject target = MouseInputTarget();
            target?.OnMouse(e, false, vw);
            RefreshInputs();
        }

        public override void OnMouseUp(Substitutes.MouseEventArgs e, IView vw)
        {
            if (!RememberMouse(e, vw)) return;
            if (e.Button != Substitutes.MouseButtons.Left) return;
            InputObject target = MouseInputTarget();
            if (target == null) return;
            int focused = currentIndex;
            bool required = !target.Optional;
            target.OnMouse(e, true, vw);
            RefreshInputs();
            // an open input that the action gave the focus to on this click keeps it
            if (target.Fixed) AdvanceOrFinish(currentIndex != focused);
            // a pick that made an open input optional (faces chosen) hands the focus on to a value that is only typed, while the
            // mouse still picks for that input
            else if (required && target.Optional)
            {
                InputObject next = inputDefinitions.Skip(Array.IndexOf(inputDefinitions, target) + 1).FirstOrDefault(input => IsOpen(input, true));
                if (next != null && !next.AcceptsMouseInput) SetFocus(next, false);
            }
        }

        public override void OnMouseLeave(EventArgs e, IView vw) { }

        public override bool OnEnter(object sender)
        {
            InputObject current = CurrentInput as InputObject;
            // a required face or edge pick that holds nothing stays open for the click
            if (current is BRepObjectInput picks && !picks.Optional && !picks.Fixed && picks.GetBRepObjects().Length == 0) return true;
            if (current != null && !current.Optional && !current.Fixed) current.Fixed = true;
            AdvanceOrFinish();
            return true;
        }

        private bool inEscape;

        /// <summary>Escape: what <see cref="Action.OnEscape()"/> does (which removes the action unless a derived action
        /// overrides it). An action whose two Escape handlers call each other ends here the second time: it is removed.</summary>
        public override bool OnEscape(object sender)
        {
            if (inEscape)
            {
                RemoveThisAction();
                return true;
            }
            inEscape = true;
            try
            {
                return OnEscape();
            }
            finally
            {
                inEscape = false;
            }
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
            if (face == null || !face.TryGetPlanarPlane(Precision.eps * 100.0, out Plane plane)) return false;
            foreach (Edge edge in face.AllEdges)
            {
                Face other = edge.OtherFace(face);
                if (other == null || ReferenceEquals(other, face) || !other.TryGetPlanarPlane(Precision.eps * 100.0, out Plane otherPlane)) continue;
                if (Precision.SameDirection(plane.Normal, otherPlane.Normal, true) && Math.Abs(plane.Distance(otherPlane.Location)) < Precision.eps * 100.0) return true;
            }
            return false;
        }

        /// <summary>A face in <paramref name="plane"/> with the outline of <paramref name="face"/>, to be extruded.</summary>
        protected bool TryMakePlanarExtrusionFace(Face face, Plane plane, out Face extrusionFace)
        {
            extrusionFace = null;
            if (face == null) return false;
            ICurve[] outline = face.OutlineEdges.Select(edge => edge.Curve3D).Where(curve => curve != null).Select(curve => curve.Clone()).ToArray();
            if (outline.Length == 0) return false;
            extrusionFace = Face.MakeFace(new PlaneSurface(plane), outline);
            return extrusionFace != null;
        }

        /// <summary>Subtracts <paramref name="tool"/> from <paramref name="solid"/> at the selected face, keeping the given faces.</summary>
        /// <remarks>The result must be one solid. The faces of <paramref name="keepFaceIndices"/> only touch the tool
        /// tangentially, so the subtraction leaves them; they need no further work here.</remarks>
        protected bool TryBuildSelectedFaceCavitySubtract(Solid solid, int selectedFaceIndex, Solid tool, int[] keepFaceIndices, out Solid result)
        {
            result = null;
            if (solid == null || tool == null || selectedFaceIndex < 0 || selectedFaceIndex >= solid.Shells[0].Faces.Length) return false;
            Solid[] parts = Solid.Subtract(solid, tool);
            if (parts == null || parts.Length != 1) return false;
            result = parts[0];
            return true;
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
            LastSnapObject = vw.LastSnapObject;
            if (AutoCursor) SetCursor(mode, "Arrow");
            return true;
        }

        /// <summary>The input the mouse gives its value to: the current one (or where it forwards the mouse to) if it takes the
        /// mouse, else the next open input that does (an input that is only typed keeps the focus meanwhile).</summary>
        private InputObject MouseInputTarget()
        {
            InputObject current = CurrentInput as InputObject;
            if (current == null) return null;
            if (current.ForwardMouseInputTo != null) current = current.ForwardMouseInputTo;
            if (current.AcceptsMouseInput) return current;
            for (int i = 0; i < inputDefinitions.Length; i++)
            {
                InputObject next = inputDefinitions[(currentIndex + 1 + i) % inputDefinitions.Length];
                if (!next.Fixed && next.AcceptsMouseInput && !(next is InputContainer)) return next;
            }
            return null;
        }

        private void SetCurrentIndex(int index)
        {
            if (index == currentIndex) return;
            currentIndex = index;
            FocusCurrentInputEditor();
            InputChanged(CurrentInput);
            CurrentInputChanged?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>An input still to be given that can be selected; <paramref name="skipManual"/>: an optional one that is only
        /// selected by hand (a list, a scale) is passed over, as the mouse passes it.</summary>
        private static bool IsOpen(InputObject input, bool skipManual) =>
            !input.Fixed && !input.ReadOnly && !(input is InputContainer) && !(skipManual && input.Optional && input.ManualSelectionOnly);

        /// <summary>Selects the next open input from <paramref name="start"/> (<see cref="IsOpen"/>); a text on the way to a
        /// required input still to be given is typed in turn, not passed over.</summary>
        private bool SetFocusToNext(int start, bool skipManual = false)
        {
            for (int i = start; i < inputDefinitions.Length; i++)
            {
                bool typedInTurn = inputDefinitions[i] is StringInput && inputDefinitions.Skip(i + 1).Any(input => IsOpen(input, false) && !input.Optional);
                if (IsOpen(inputDefinitions[i], skipManual && !typedInTurn))
                {
                    SetCurrentIndex(i);
                    return true;
                }
            }
            return false;
        }

        private void AdvanceOrFinish(bool keepFocus = false)
        {
            // an action that ended in its own OnDone (called from an input's event) is not finished again
            if (ended) return;
            if (inputDefinitions.Any(input => !input.Fixed && !input.Optional && !input.ReadOnly && !(input is InputContainer)))
            {
                if (keepFocus && CurrentInput is InputObject current && !current.Fixed) return;
                if (!SetFocusToNext(currentIndex + 1, true)) SetFocusToNext(0, true);
                return;
            }
            inputRefused = false;
            // an OnDone that goes on asynchronously (the shell keeps the action while its build runs) ends the action by its
            // own base.OnDone, also when that comes before OnDone returns here (the build was done before the await)
            bool goesOn = GetType().GetMethod(nameof(OnDone), Type.EmptyTypes).IsDefined(typeof(System.Runtime.CompilerServices.AsyncStateMachineAttribute), false);
            finishing = !goesOn;
            try
            {
                OnDone();
            }
            finally
            {
                finishing = false;
            }
            // OnDone refused an input (it shows the error), opened one again for the next value (ResetInputObjectsForRepeat: after
            // the base view the projected views follow), or it goes on asynchronously: the action stays, as the actions expect
            if (goesOn || inputRefused || inputDefinitions.Any(input => !input.Fixed && !input.Optional && !input.ReadOnly && !(input is InputContainer))) return;
            EndOrRepeat();
        }

        private void EndOrRepeat()
        {
            if (ended) return;
            if (AutoRepeat() && Frame != null)
            {
                foreach (InputObject input in inputDefinitions) input.Fixed = false;
                currentIndex = -1;
                OnSetAction();
            }
            else
            {
                ended = true;
                RemoveThisAction();
            }
        }
    }
}
