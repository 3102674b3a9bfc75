using System.Drawing;
using Point = System.Drawing.Point;
using System.Windows.Forms;
using CyneVia.Api;
using CyneVia.Automation;
using RalveLin;
using RalveLin.GeoObject;
using RalveLin.UserInterface;
using RalveLin.Tests;

namespace CyneVia.Automation.Tests
{
    /// <summary>The form thread that CadApiService dispatches to (as fmMain is in the program), with its message loop.</summary>
    public sealed class UiThread : IDisposable
    {
        private readonly Thread thread;
        public Control Dispatcher { get; private set; }

        public UiThread()
        {
            using var ready = new ManualResetEventSlim();
            thread = new Thread(() =>
            {
                Dispatcher = new Control();
                _ = Dispatcher.Handle;
                ready.Set();
                Application.Run();
            });
            thread.SetApartmentState(ApartmentState.STA);
            thread.IsBackground = true;
            thread.Start();
            ready.Wait();
        }

        public T Invoke<T>(Func<T> work) => (T)Dispatcher.Invoke(work);

        public void Dispose()
        {
            Dispatcher.BeginInvoke(new Action(Application.ExitThread));
            thread.Join(5000);
        }
    }

    sealed class FrameWithControlCenter : FrameImpl
    {
        public readonly ScreenlessControlCenter Explorer = new();
        public FrameWithControlCenter(Project project) : base(project) { }
        public override IControlCenter ControlCenter => Explorer;
    }

    /// <summary>
    /// One CAD session without a window: a project with two overlapping 10 mm boxes in a FrameImpl with a
    /// model view, CadApiService wired as fmMain.InitializeCustomization wires it for the Free plan (an
    /// inactive licence session), the LocalCadServer on its pipe, and a LocalCadClient of that session.
    /// </summary>
    public sealed class Session : IDisposable
    {
        // fmMain.AnalysisAndAutoSave.vb FreeRestrictedExportFormats
        private static readonly HashSet<string> FreeRestrictedExportFormats = new(StringComparer.OrdinalIgnoreCase)
            { "dxf", "dwg", "jww", "step", "stp", "obj", "svg", "p21", "sfc", "ifc" };
        private readonly string sessions = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "t-sessions-" + Guid.NewGuid().ToString("N"));

        public FrameImpl Frame { get; }
        public ScreenlessControlCenter Explorer => ((FrameWithControlCenter)Frame).Explorer;
        public CadApiService Service { get; }
        public LocalCadServer Server { get; }
        public LocalCadClient Client { get; }

        public Session(UiThread ui)
        {
            Frame = ui.Invoke(() =>
            {
                Project project = Project.CreateSimpleProject();
                project.GetActiveModel().Add(Make3D.MakeBox(GeoPoint.Origin, 10 * GeoVector.XAxis, 10 * GeoVector.YAxis, 10 * GeoVector.ZAxis));
                project.GetActiveModel().Add(Make3D.MakeBox(new GeoPoint(5, 5, 5), 10 * GeoVector.XAxis, 10 * GeoVector.YAxis, 10 * GeoVector.ZAxis));
                var frame = new FrameWithControlCenter(project);
                Projection projection = new Projection(Projection.StandardProjection.FromTop);
                projection.SetPlacement(1.0, 100.0, 100.0);
                var view = new ModelView(project, new ProjectedModel(project.GetActiveModel(), projection));
                view.Connect(new ScreenlessCanvas(frame));
                frame.AddView(view);
                return frame;
            });
            Service = new CadApiService(ui.Dispatcher, () => Frame, () => true, () => true)
            {
                // an inactive licence session: the plan is "Free" and every licensed feature is denied
                PermissionEvaluator = feature => false,
                CurrentPlanProvider = () => "Free",
                FileExportPermissionEvaluator = IsExportFormatAllowed,
            };
            Project.ExportFormatPermissionEvaluator = IsExportFormatAllowed;
            Server = new LocalCadServer(Service, sessions);
            Client = new LocalCadClient(Server.Session);
        }

        // fmMain.DrawingScreenAndStartup.vb IsExportFormatAllowed with an inactive session
        private static bool IsExportFormatAllowed(string format) => !FreeRestrictedExportFormats.Contains(Project.NormalizeExportFormat(format));

        public void Dispose()
        {
            Server.Dispose();
            Service.Dispose();
            try { Directory.Delete(sessions, true); } catch (IOException) { }
        }
    }
}
