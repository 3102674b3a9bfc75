using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using RalveLin.Actions;
using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace RalveLin
{
    /// <summary>
    /// The frame without a user interface: the project, the views, the stack of actions with a
    /// select action at the bottom, the selection, the snap modes and the settings. The forms
    /// library derives its frame from it and adds the UI service and the properties explorer.
    /// </summary>
    public class FrameImpl : IFrame, ICommandHandler
    {
        /// <summary>The frame of the main window (the one the application shows).</summary>
        public static IFrame MainFrame { get; set; }

        private Project project;
        private readonly List<IView> views = new List<IView>();
        private readonly List<Actions.Action> actionStack = new List<Actions.Action>();
        private IView activeView;
        private GeoObjectList selectedObjects = new GeoObjectList();

        /// <summary>The actions that menu ids start. Actions that work on the selection get it when they start.</summary>
        private static readonly Dictionary<string, Func<IFrame, Actions.Action>> commandActions = new Dictionary<string, Func<IFrame, Actions.Action>>
        {
            { "MenuId.Select", frame => new SelectObjectsAction(frame) },
            // construction (draft) lines
            { "MenuId.Constr.DraftLine.Cross", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.Cross) },
            { "MenuId.Constr.DraftLine.Horizontal", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.Horizontal) },
            { "MenuId.Constr.DraftLine.Vertical", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.Vertical) },
            { "MenuId.Constr.DraftLine.TwoPointAngle", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.TwoPointAngle) },
            { "MenuId.Constr.DraftLine.Angle", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.Angle) },
            { "MenuId.Constr.DraftLine.RelativeAngle", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.RelativeAngle) },
            { "MenuId.Constr.DraftLine.PointTangent", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.PointTangent) },
            { "MenuId.Constr.DraftLine.TwoTangents", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.TwoTangents) },
            { "MenuId.Constr.DraftLine.FixedReferenceParallel", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.FixedReferenceParallel) },
            { "MenuId.Constr.DraftLine.MovingReferenceParallel", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.MovingReferenceParallel) },
            // curves
            { "MenuId.Constr.Line.TwoPoints", frame => new ConstrLine2Points() },
            { "MenuId.Constr.Line.RPoint", frame => new ConstrPolyline(false) },
            { "MenuId.Constr.Polyline", frame => new ConstrPolyline(true) },
            { "MenuId.Constr.Point", frame => new ConstrPoint() },
            { "MenuId.Constr.Circle.CenterRadius", frame => new ConstrCircleCenterRadius() },
            { "MenuId.Constr.Circle.CenterPoint", frame => new ConstrCircleCenterRadius() },
            { "MenuId.Constr.Rect.2DiagonalPoints", frame => new ConstrRect2Points() },
            // measuring
            { "MenuId.Measure.Calculate.Distance3D", frame => new CalculateDistance3D() },
            { "MenuId.Measure.Calculate.UcsAngle", frame => new CalculateUcsAngle() },
            { "MenuId.Measure.Calculate.FaceAngle", frame => new CalculateFaceAngle() },
            { "MenuId.Measure.Calculate.Perimeter", frame => new CalculateClosedCurvePerimeter() },
            { "MenuId.Measure.Calculate.SectionProperties", frame => new CalculateSectionProperties() },
            { "MenuId.Measure.Calculate.FaceDistance", frame => new CalculateFaceDistance() },
            { "MenuId.Measure.Calculate.SolidMassProperties", frame => new CalculateSolidMassProperties(frame.SelectedObjects) },
            // editing
            { "MenuId.IxviTo.Modify.Move", frame => new IxviToMoveAction(frame.SelectedObjects) },
            { "MenuId.IxviTo.Modify.Copy", frame => new IxviToCopyAction(frame.SelectedObjects) },
            { "MenuId.IxviTo.Modify.Stretch", frame => new IxviToStretchAction(frame.SelectedObjects) },
            { "MenuId.IxviTo.Modify.Envelope", frame => new IxviToEnvelopeAction() },
            { "MenuId.IxviTo.ClipCopy.Circle", frame => new ClipCopy2DAction(ClipCopy2DBoundaryMode.Circle, frame.SelectedObjects) },
            { "MenuId.IxviTo.ClipCopy.Rectangle", frame => new ClipCopy2DAction(ClipCopy2DBoundaryMode.Rectangle, frame.SelectedObjects) },
            // solids, faces and surfaces
            { "MenuId.Face.Remove", frame => new Constr3DRemoveFaces(SelectedFaces(frame)) },
            { "MenuId.Face.Move", frame => new Constr3DMoveFaces(SelectedFaces(frame)) },
            { "MenuId.Face.Rotate", frame => new Constr3DRotateFaces(SelectedFaces(frame)) },
            { "MenuId.Face.Copy", frame => new Constr3DCopyFaces(SelectedFaces(frame)) },
            { "MenuId.Face.Offset", frame => new Constr3DOffsetFaces(SelectedFaces(frame)) },
            { "MenuId.Face.Taper", frame => new Constr3DTaperFaces(SelectedFaces(frame)) },
            { "MenuId.Face.MoveFeature", frame => new Constr3DMoveSurfaceFeatures(SelectedFaces(frame)) },
            { "MenuId.Fillet.Remove", frame => new Constr3DRemoveFillet(SelectedFaces(frame)) },
            { "MenuId.Constr.Solid.Shell", frame => new Constr3DShell() },
            { "MenuId.Constr.Face.SurfaceTrim", frame => new Constr3DSurfaceTrim(frame.SelectedObjects) },
            { "MenuId.Constr.Face.NetworkSurface", frame => new Constr3DNetworkSurface(frame.SelectedObjects) },
            { "MenuId.Constr.Face.Loft", frame => new Constr3DLoft(frame.SelectedObjects, frame, false) },
            { "MenuId.Constr.Face.PathLoft", frame => new Constr3DLoft(frame.SelectedObjects, frame, false, true) },
            { "MenuId.Constr.Solid.Loft", frame => new Constr3DLoft(frame.SelectedObjects, frame, true) },
            { "MenuId.Constr.Solid.PathLoft", frame => new Constr3DLoft(frame.SelectedObjects, frame, true, true) },
            // annotation and blocks
            { "MenuId.Constr.Labeling.Balloon", frame => new ConstrDimensionCallout(true) },
            { "MenuId.Constr.Labeling.Marker", frame => new ConstrDimensionCallout(false) },
            { "MenuId.Constr.Chamfer.Dimension", frame => new ConstrDimensionChamfer() },
            { "MenuId.Constr.DatumIdentifier", frame => new ConstrDimensionDatumIdentifier() },
            { "MenuId.Constr.Block.AttributeDefinition", frame => new ConstructBlockAttributeDefinition() },
            { "MenuId.Block", frame => new ConstructNamedBlock(ActiveModel(frame), frame.SelectedObjects) },
            { "MenuId.WBlock", frame => new ConstructWriteBlock(ActiveModel(frame), frame.SelectedObjects) },
            { "MenuId.Insert", frame => new ConstructInsertBlock(frame.Project) },
        };

        public FrameImpl()
        {
            if (MainFrame == null) MainFrame = this;
            SnapMode = SnapPointFinder.SnapModes.SNAP_POINT;
        }

        public FrameImpl(Project project) : this()
        {
            Project = project;
        }

        public event ProjectClosedDelegate ProjectClosedEvent;
        public event ProjectOpenedDelegate ProjectOpenedEvent;
        public event ViewsChangedDelegate ViewsChangedEvent;
        public event ActiveViewChangedDelegate ActiveViewChangedEvent;
        public event ActionStartedDelegate ActionStartedEvent;
        public event ActionTerminatedDelegate ActionTerminatedEvent;
        public event SettingChangedDelegate SettingChangedEvent;

        /// <summary>The open project; setting another one closes the old one and starts the select action.</summary>
        public virtual Project Project
        {
            get { return project; }
            set
            {
                if (ReferenceEquals(project, value)) return;
                Project old = project;
                while (actionStack.Count > 0) RemoveAction(actionStack[actionStack.Count - 1]);
                if (old != null) ProjectClosedEvent?.Invoke(old, this);
                project = value;
                selectedObjects = new GeoObjectList();
                if (project != null)
                {
                    ProjectOpenedEvent?.Invoke(project, this);
                    SetAction(new SelectObjectsAction(this));
                }
            }
        }

        public virtual IView ActiveView
        {
            get { return activeView; }
            set
            {
                if (ReferenceEquals(activeView, value)) return;
                activeView = value;
                ActiveViewChangedEvent?.Invoke(value);
            }
        }

        public IView[] AllViews => views.ToArray();

        public virtual void AddView(IView view)
        {
            if (view == null || views.Contains(view)) return;
            views.Add(view);
            if (activeView == null) ActiveView = view;
            ViewsChangedEvent?.Invoke(this);
        }

        public virtual void RemoveView(IView view)
        {
            if (!views.Remove(view)) return;
            if (ReferenceEquals(activeView, view)) ActiveView = views.FirstOrDefault();
            ViewsChangedEvent?.Invoke(this);
        }

        /// <summary>The topmost action (null if none runs).</summary>
        public Actions.Action ActiveAction => actionStack.Count > 0 ? actionStack[actionStack.Count - 1] : null;

        /// <summary>The running actions, bottom first.</summary>
        public Actions.Action[] Actions => actionStack.ToArray();

        /// <summary>Starts <paramref name="action"/> on top of the running ones. A construct action replaces
        /// other construct actions (an intermediate construction goes on top of them).</summary>
        public virtual void SetAction(Actions.Action action)
        {
            if (action == null) return;
            if (!(action is SelectObjectsAction) && !(action is IIntermediateConstruction))
            {
                while (actionStack.Count > 0 && !(ActiveAction is SelectObjectsAction)) RemoveAction(ActiveAction);
            }
            if (action is SelectObjectsAction)
            {
                while (actionStack.Count > 0) RemoveAction(ActiveAction);
            }
            Actions.Action old = ActiveAction;
            old?.OnInactivate(action, false);
            action.Frame = this;
            action.PreviousAction = old;
            actionStack.Add(action);
            action.OnSetAction();
            action.OnActivate(old, true);
            ActionStartedEvent?.Invoke(action);
        }

        public virtual void RemoveActiveAction()
        {
            if (ActiveAction != null && !(ActiveAction is SelectObjectsAction && actionStack.Count == 1)) RemoveAction(ActiveAction);
        }

        /// <summary>Removes <paramref name="action"/> from the stack; the action below becomes active again.</summary>
        public virtual void RemoveAction(Actions.Action action)
        {
            int index = actionStack.IndexOf(action);
            if (index < 0) return;
            bool wasActive = index == actionStack.Count - 1;
            actionStack.RemoveAt(index);
            if (index < actionStack.Count) actionStack[index].PreviousAction = index > 0 ? actionStack[index - 1] : null;
            Actions.Action next = ActiveAction;
            if (wasActive) action.OnInactivate(next, true);
            action.OnRemoveAction();
            ActionTerminatedEvent?.Invoke(action);
            if (wasActive && next != null) next.OnActivate(action, false);
            if (actionStack.Count == 0 && project != null && !(action is SelectObjectsAction)) SetAction(new SelectObjectsAction(this));
        }

        public virtual GeoObjectList SelectedObjects
        {
            get
            {
                if (actionStack.FirstOrDefault() is SelectObjectsAction select) return select.GetSelectedObjects();
                return selectedObjects;
            }
            set
            {
                selectedObjects = value ?? new GeoObjectList();
                if (actionStack.FirstOrDefault() is SelectObjectsAction select) select.SetSelectedObjects(selectedObjects);
            }
        }

        public SnapPointFinder.SnapModes SnapMode { get; set; }

        public Make3D.SolidModellingMode SolidModellingMode { get; set; }

        /// <summary>The user interface services; the frame of the forms library supplies them.</summary>
        public virtual IUIService UIService => null;

        /// <summary>The properties explorer; the frame of the forms library supplies it.</summary>
        public virtual IControlCenter ControlCenter => null;

        /// <summary>A menu command: first the active action, then the frame's own commands, then the action the id starts.</summary>
        public virtual bool OnCommand(string MenuId)
        {
            if (MenuId == null) return false;
            if (ActiveAction != null && ActiveAction.OnCommand(MenuId)) return true;
            if (OnFrameCommand(MenuId)) return true;
            if (project != null && commandActions.TryGetValue(MenuId, out Func<IFrame, Actions.Action> create))
            {
                lastCommandId = MenuId;
                lastCommandAction = create(this);
                SetAction(lastCommandAction);
                return true;
            }
            return false;
        }

        public virtual bool OnUpdateCommand(string MenuId, CommandState CommandState)
        {
            if (MenuId == null) return false;
            if (ActiveAction != null && ActiveAction.OnUpdateCommand(MenuId, CommandState)) return true;
            switch (MenuId)
            {
                case "MenuId.Edit.Undo": CommandState.Enabled = project != null && project.Undo.CanUndo(); return true;
                case "MenuId.Edit.Redo": CommandState.Enabled = project != null && project.Undo.CanRedo(); return true;
                case "MenuId.Object.Delete":
                case "MenuId.SelectedObjects.Decompose":
                    CommandState.Enabled = SelectedObjects.Count > 0; return true;
            }
            if (commandActions.ContainsKey(MenuId) || IsFrameCommand(MenuId))
            {
                CommandState.Enabled = project != null;
                CommandState.Checked = ActiveAction != null && commandActions.ContainsKey(MenuId) && lastCommandAction == ActiveAction && lastCommandId == MenuId;
                return true;
            }
            return false;
        }

        private string lastCommandId;
        private Actions.Action lastCommandAction;

        private static IEnumerable<Face> SelectedFaces(IFrame frame)
        {
            return frame.SelectedObjects.OfType<Face>().ToArray();
        }

        private static Model ActiveModel(IFrame frame)
        {
            return frame.ActiveView?.Model ?? frame.Project?.GetActiveModel();
        }

        private static bool IsFrameCommand(string menuId)
        {
            return menuId.StartsWith("MenuId.Zoom.", StringComparison.Ordinal) || menuId.StartsWith("MenuId.Projection.Direction.", StringComparison.Ordinal)
                || menuId == "MenuId.Edit.SelectAll" || menuId == "MenuId.Constr.DraftLine.DeleteAll" || menuId == "MenuId.Constr.DraftLine.ToggleVisible"
                || menuId == "MenuId.DrawingPlane.StandardXY" || menuId == "MenuId.DrawingPlane.StandardXZ" || menuId == "MenuId.DrawingPlane.StandardYZ";
        }

        /// <summary>The commands the frame carries out itself (undo, selection, zoom, view directions, drawing planes).</summary>
        private bool OnFrameCommand(string menuId)
        {
            if (project == null) return false;
            IView view = ActiveView;
            switch (menuId)
            {
                case "MenuId.Edit.Undo":
                    if (!(ActiveAction is SelectObjectsAction)) RemoveActiveAction();
                    SelectedObjects = new GeoObjectList();
                    project.Undo.UndoLastStep();
                    InvalidateViews();
                    return true;
                case "MenuId.Edit.Redo":
                    SelectedObjects = new GeoObjectList();
                    project.Undo.RedoLastStep();
                    InvalidateViews();
                    return true;
                case "MenuId.Edit.SelectAll":
                    if (view?.Model == null) return false;
                    SetAction(new SelectObjectsAction(this));
                    SelectedObjects = new GeoObjectList(view.Model.Where(go => go.IsVisible && (go.Layer == null || view.IsLayerVisible(go.Layer))));
                    return true;
                case "MenuId.Object.Delete":
                    {
                        GeoObjectList toDelete = SelectedObjects;
                        if (toDelete.Count == 0) return true;
                        SelectedObjects = new GeoObjectList();
                        using (project.Undo.UndoFrame)
                        {
                            foreach (IGeoObject go in toDelete) (go.Owner as Model)?.Remove(go);
                        }
                        InvalidateViews();
                        return true;
                    }
                case "MenuId.SelectedObjects.Decompose":
                    {
                        GeoObjectList toDecompose = SelectedObjects;
                        GeoObjectList result = new GeoObjectList();
                        using (project.Undo.UndoFrame)
                        {
                            foreach (IGeoObject go in toDecompose)
                            {
                                GeoObjectList parts = go.Decompose();
                                if (!(go.Owner is Model model) || parts == null || parts.Count == 0) continue;
                                model.Remove(go);
                                model.Add(parts);
                                result.AddRange(parts);
                            }
                        }
                        SelectedObjects = result;
                        return true;
                    }
                case "MenuId.Constr.DraftLine.DeleteAll":
                    return ConstrDraftLine.DeleteAllDraftLines(this) || true;
                case "MenuId.Constr.DraftLine.ToggleVisible":
                    return ConstrDraftLine.ToggleDraftLineVisibility(this) || true;
                case "MenuId.Zoom.Total":
                    view?.ZoomTotal(1.1);
                    return true;
                case "MenuId.Zoom.DetailPlus":
                    Zoom(view, 1.25);
                    return true;
                case "MenuId.Zoom.DetailMinus":
                    Zoom(view, 0.8);
                    return true;
                case "MenuId.DrawingPlane.StandardXY":
                    return SetDrawingPlane(view, new Plane(GeoPoint.Origin, GeoVector.XAxis, GeoVector.YAxis));
                case "MenuId.DrawingPlane.StandardXZ":
                    return SetDrawingPlane(view, new Plane(GeoPoint.Origin, GeoVector.XAxis, GeoVector.ZAxis));
                case "MenuId.DrawingPlane.StandardYZ":
                    return SetDrawingPlane(view, new Plane(GeoPoint.Origin, GeoVector.YAxis, GeoVector.ZAxis));
            }
            const string direction = "MenuId.Projection.Direction.";
            if (menuId.StartsWith(direction, StringComparison.Ordinal) && view != null)
            {
                GeoVector dir, up = GeoVector.ZAxis;
                switch (menuId.Substring(direction.Length))
                {
                    case "FromTop": dir = new GeoVector(0, 0, -1); up = GeoVector.YAxis; break;
                    case "FromFront": dir = new GeoVector(0, 1, 0); break;
                    case "FromRight": dir = new GeoVector(-1, 0, 0); break;
                    case "FromLeft": dir = new GeoVector(1, 0, 0); break;
                    case "Isometric": dir = new GeoVector(-1, 1, -1); break;
                    case "Isometric2": dir = new GeoVector(-1, -1, -1); break;
                    case "Isometric3": dir = new GeoVector(1, -1, -1); break;
                    case "Isometric4": dir = new GeoVector(1, 1, -1); break;
                    case "FromDrawingPlane": dir = -view.Projection.DrawingPlane.Normal; up = view.Projection.DrawingPlane.DirectionY; break;
                    default: return false;
                }
                view.Projection.SetDirection(dir, up);
                view.ZoomTotal(1.1);
                view.InvalidateAll();
                return true;
            }
            return false;
        }

        /// <summary>Enlarges the view by <paramref name="factor"/> around the centre of its window.</summary>
        private static void Zoom(IView view, double factor)
        {
            if (view == null) return;
            Rectangle r = view.DisplayRectangle;
            view.Projection.GetPlacement(out double f, out double dx, out double dy);
            double cx = r.Left + r.Width / 2.0, cy = r.Top + r.Height / 2.0;
            view.Projection.SetPlacement(f * factor, cx - (cx - dx) * factor, cy - (cy - dy) * factor);
            view.InvalidateAll();
        }

        private static bool SetDrawingPlane(IView view, Plane plane)
        {
            if (view == null) return false;
            view.Projection.DrawingPlane = plane;
            view.InvalidateAll();
            return true;
        }

        private void InvalidateViews()
        {
            foreach (IView view in views) view.InvalidateAll();
        }

        public virtual void OnSelected(MenuWithHandler selectedMenuItem, bool selected) { }

        /// <summary>Keys before the canvas handles them: Escape and Enter go to the active action.</summary>
        public virtual bool PreProcessKeyDown(Substitutes.KeyEventArgs e)
        {
            Actions.Action active = ActiveAction;
            if (active == null) return false;
            switch (e.KeyCode)
            {
                case Substitutes.Keys.Escape: e.Handled = active.OnEscape(); break;
                case Substitutes.Keys.Enter: e.Handled = active.OnEnter(); break;
                case Substitutes.Keys.Tab: e.Handled = active.OnTab(this); break;
                case Substitutes.Keys.Delete: e.Handled = active.OnDelete(this); break;
            }
            return e.Handled;
        }

        public virtual object GetSetting(string name)
        {
            return Settings.GlobalSettings.GetValue(name);
        }

        public virtual void SetSetting(string name, object value)
        {
            Settings.GlobalSettings.SetValue(name, value);
            SettingChangedEvent?.Invoke(name, value);
        }

        public Color GetColorSetting(string name, Color defaultValue)
        {
            object val = GetSetting(name);
            if (val is ColorSetting cs) return cs.Color;
            if (val is Color c) return c;
            return defaultValue;
        }

        public int GetIntSetting(string name, int defaultValue)
        {
            return Settings.GlobalSettings.GetIntValue(name, defaultValue);
        }

        public bool GetBooleanSetting(string name, bool defaultValue)
        {
            return Settings.GlobalSettings.GetBoolValue(name, defaultValue);
        }

        public double GetDoubleSetting(string name, double defaultValue)
        {
            return Settings.GlobalSettings.GetDoubleValue(name, defaultValue);
        }

        public string GetStringSetting(string name, string defaultValue)
        {
            return Settings.GlobalSettings.GetStringValue(name, defaultValue);
        }

        public virtual void Dispose(bool disposing)
        {
            while (actionStack.Count > 0) RemoveAction(actionStack[actionStack.Count - 1]);
            views.Clear();
            if (ReferenceEquals(MainFrame, this)) MainFrame = null;
        }
    }
}
