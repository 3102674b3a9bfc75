/*
 * Declares the application frame that the kernel talks to: it exposes the open project, the list
 * of views with one active view, the running action, the selection and the snap and solid
 * modelling modes. Menu commands arrive as string ids through OnCommand and OnUpdateCommand,
 * settings are read and written by name, and events report changes to projects, views, actions and
 * settings.
 */
using System.Drawing;
using RalveLin.Actions;
using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace RalveLin
{
    /// <summary>
    /// Both project delegates pass the frame along with the project, so one handler can serve
    /// several frames.
    /// </summary>
    public delegate void ProjectClosedDelegate(Project theProject, IFrame theFrame);
    public delegate void ProjectOpenedDelegate(Project theProject, IFrame theFrame);
    public delegate void ViewsChangedDelegate(IFrame theFrame);
    public delegate void ActiveViewChangedDelegate(IView activeView);

    /// <summary>
    /// The frame of the application: the open project, its views, the running actions, the
    /// selection and the settings.
    /// </summary>
    public interface IFrame
    {
        Project Project { get; }
        IView ActiveView { get; set; }
        IView[] AllViews { get; }
        void AddView(IView view);
        void RemoveView(IView view);
        Actions.Action ActiveAction { get; }
        void SetAction(Actions.Action action);
        void RemoveActiveAction();
        GeoObjectList SelectedObjects { get; set; }
        SnapPointFinder.SnapModes SnapMode { get; set; }
        Make3D.SolidModellingMode SolidModellingMode { get; set; }
        IUIService UIService { get; }
        IControlCenter ControlCenter { get; }
        bool OnCommand(string MenuId);
        bool OnUpdateCommand(string MenuId, CommandState CommandState);
        /// <summary>
        /// Each typed getter is given its own fallback value, while GetSetting returns the untyped
        /// object.
        /// </summary>
        Color GetColorSetting(string name, Color defaultValue);
        int GetIntSetting(string name, int defaultValue);
        bool GetBooleanSetting(string name, bool defaultValue);
        double GetDoubleSetting(string name, double defaultValue);
        string GetStringSetting(string name, string defaultValue);
        object GetSetting(string name);
        void SetSetting(string name, object value);
        bool PreProcessKeyDown(Substitutes.KeyEventArgs e);
        event ProjectClosedDelegate ProjectClosedEvent;
        event ProjectOpenedDelegate ProjectOpenedEvent;
        event ViewsChangedDelegate ViewsChangedEvent;
        event ActiveViewChangedDelegate ActiveViewChangedEvent;
        event ActionStartedDelegate ActionStartedEvent;
        event ActionTerminatedDelegate ActionTerminatedEvent;
        event SettingChangedDelegate SettingChangedEvent;
    }
}
