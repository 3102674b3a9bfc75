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

        /// <summary>The actions that menu ids start.</summary>
        private static readonly Dictionary<string, Func<IFrame, Actions.Action>> commandActions = new Dictionary<string, Func<IFrame, Actions.Action>>
        {
            { "MenuId.Select", frame => new SelectObjectsAction(frame) },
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
        public event ViewsChangedDelegate ActiveViewChangedEvent;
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
                ActiveViewChangedEvent?.Invoke(this);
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

        /// <summary>A menu command: first the active action, then the frame's own commands.</summary>
        public virtual bool OnCommand(string MenuId)
        {
            if (ActiveAction != null && ActiveAction.OnCommand(MenuId)) return true;
            if (commandActions.TryGetValue(MenuId, out Func<IFrame, Actions.Action> create))
            {
                SetAction(create(this));
                return true;
            }
            return false;
        }

        public virtual bool OnUpdateCommand(string MenuId, CommandState CommandState)
        {
            if (ActiveAction != null && ActiveAction.OnUpdateCommand(MenuId, CommandState)) return true;
            return false;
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
