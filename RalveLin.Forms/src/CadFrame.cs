using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using RalveLin.Attribute;
using RalveLin.UserInterface;

namespace RalveLin.Forms
{
	/// <summary>
	/// The Windows Forms frame: the kernel frame with a canvas that shows the active view, a
	/// properties explorer as control center, the UI service and the window that owns them. Commands go
	/// first to the owner (the main window or an editor form), then to the dialogs of this library,
	/// then to the actions.
	/// </summary>
	public class CadFrame : FrameImpl
	{
		public delegate void FileNameChangedDelegate(string newProjectName);

		private readonly PropertiesExplorer propertiesExplorer;
		private readonly CadCanvas canvas;
		private readonly ICommandHandler owner;
		private readonly UIService uiService;
		private readonly List<IView> projectViews = new List<IView>();

		public CadFrame(PropertiesExplorer propertiesExplorer, CadCanvas cadCanvas, ICommandHandler owner)
		{
			this.propertiesExplorer = propertiesExplorer;
			canvas = cadCanvas;
			this.owner = owner;
			uiService = new UIService(this);
			// The project asks through the main frame whether to save changes; a sub-frame (block editor, its test
			// window) is the main frame while open, and its opener gives the previous one back when it closes.
			MainFrame = this;
			ActionStack = new ActionStack(this);
			if (propertiesExplorer != null)
			{
				propertiesExplorer.Frame = this;
				// the settings pages, then the action page, which is in front
				foreach (string title in new[] { "Project", "Global", "View", RalveLin.Actions.ConstructAction.InputPageTitle }) propertiesExplorer.AddPropertyPage(title, 0);
				propertiesExplorer.ShowPropertyPage(RalveLin.Actions.ConstructAction.InputPageTitle);
				propertiesExplorer.PropertyPageSelected += FillPropertyPage;
				FillPropertyPage(propertiesExplorer.GetPropertyPage("Global"));
			}
			if (canvas != null) canvas.Frame = this;
		}

		/// <summary>Fills the "Project", "Global" or "View" page anew, from the drawing's own settings, the global settings
		/// or the active view; done when the page comes to the front and when the project or the active view changes.</summary>
		private void FillPropertyPage(IPropertyPage page)
		{
			IPropertyEntry[] entries;
			switch ((page as PropertyPage)?.TitleId)
			{
				case "Project": entries = Project?.GetShowProperties(); break;
				case "Global": entries = Settings.GlobalSettings.GetShowProperties(); break;
				case "View": entries = GetViewProperties(ActiveView as ModelView); break;
				default: return;
			}
			page.Clear();
			foreach (IPropertyEntry entry in entries ?? new IPropertyEntry[0]) page.Add(entry, true);
		}

		/// <summary>The entries of the "View" page: which layers the model view shows.</summary>
		private static IPropertyEntry[] GetViewProperties(ModelView view)
		{
			if (view?.Project?.LayerList == null) return null;
			ShowPropertyGroup layers = new ShowPropertyGroup("View.Layers");
			foreach (Layer layer in view.Project.LayerList)
			{
				BooleanProperty visible = new BooleanProperty("View.Layer", "YesNo.Values") { LabelText = layer.Name };
				visible.GetBooleanEvent += () => view.IsLayerVisible(layer);
				visible.SetBooleanEvent += value => view.SetLayerVisibility(layer, value);
				layers.AddSubEntry(visible);
			}
			return new IPropertyEntry[] { layers };
		}

		/// <summary>Raised when the project was read from or saved to another file.</summary>
		public event FileNameChangedDelegate FileNameChangedEvent;

		/// <summary>Shows the progress of long operations in the owner's status bar instead of a progress window.</summary>
		public Action<bool, double, string> ProgressAction { get; set; }

		public ActionStack ActionStack { get; }

		/// <summary>The window the dialogs of this frame belong to.</summary>
		internal IWin32Window OwnerWindow => (owner as IWin32Window) ?? canvas?.FindForm();

		public override IUIService UIService => uiService;

		public override IControlCenter ControlCenter => propertiesExplorer;

		/// <summary>Setting a project makes a model view of each of its projected models and a layout view of each layout, and shows the first one in the canvas.</summary>
		public override Project Project
		{
			get { return base.Project; }
			set
			{
				if (ReferenceEquals(base.Project, value)) return;
				// the layout views that layout creation attached go with the old project too
				foreach (IView view in projectViews.Union(AllViews.OfType<LayoutView>()).ToList())
				{
					if (view.Canvas != null) view.Disconnect(view.Canvas);
					RemoveView(view);
				}
				projectViews.Clear();
				if (value != null)
				{
					// a project without model views gets a view from the top of its active model
					List<ProjectedModel> projectedModels = Enumerable.Range(0, value.ModelViewCount).Select(value.GetProjectedModel).ToList();
					if (projectedModels.Count == 0 && value.GetActiveModel() != null)
						projectedModels.Add(new ProjectedModel(value.GetActiveModel(), new Projection(Projection.StandardProjection.FromTop)));
					foreach (ProjectedModel projectedModel in projectedModels)
					{
						ModelView view = new ModelView(value, projectedModel) { Name = projectedModel.Name };
						// a view that never had its layers set shows them all (GetVisibleLayers then lists them)
						if (!projectedModel.LayerVisibilityInitialized) foreach (Layer layer in value.LayerList ?? Enumerable.Empty<Layer>()) projectedModel.AddVisibleLayer(layer);
						projectViews.Add(view);
						AddView(view);
					}
					// then a layout view of each of its layouts, which the print page lists and layout.activate shows
					for (int i = 0; i < value.LayoutCount; i++)
					{
						LayoutView layoutView = new LayoutView(value.GetLayout(i), value);
						projectViews.Add(layoutView);
						AddView(layoutView);
					}
					if (projectViews.Count > 0)
					{
						if (canvas != null) ((ICanvas)canvas).ShowView(projectViews[0]);
						ActiveView = projectViews[0];
					}
				}
				base.Project = value;
				if (propertiesExplorer != null) foreach (string title in new[] { "Project", "View" }) FillPropertyPage(propertiesExplorer.GetPropertyPage(title));
			}
		}

		/// <summary>A view that no canvas shows yet is shown in the frame's canvas when it becomes active.</summary>
		public override IView ActiveView
		{
			get { return base.ActiveView; }
			set
			{
				if (value != null && value.Canvas == null && canvas != null) ((ICanvas)canvas).ShowView(value);
				base.ActiveView = value;
				if (propertiesExplorer != null) FillPropertyPage(propertiesExplorer.GetPropertyPage("View"));
			}
		}

		/// <summary>Reads <paramref name="fileName"/> and makes it the project of this frame.</summary>
		public bool OpenProjectFile(string fileName, bool addToRecentFiles, bool showErrors)
		{
			Project read;
			try
			{
				string extension = Path.GetExtension(fileName).ToLowerInvariant();
				// SXF goes through the converter program, with a cancellable progress window
				read = extension == ".sfc" || extension == ".p21" ? SxfImportDialog.Read(OwnerWindow, fileName) : Project.ReadFromFile(fileName);
			}
			catch (Exception ex) when (ex is IOException or UnauthorizedAccessException or InvalidDataException or FormatException or NotSupportedException or ApplicationException or System.Xml.XmlException)
			{
				if (showErrors) MessageBox.Show(OwnerWindow, ex.Message, Path.GetFileName(fileName), MessageBoxButtons.OK, MessageBoxIcon.Error);
				return false;
			}
			if (read == null)
			{
				if (showErrors) MessageBox.Show(OwnerWindow, DialogText.Format("ファイル {0} を開けませんでした。", fileName), Path.GetFileName(fileName), MessageBoxButtons.OK, MessageBoxIcon.Error);
				return false;
			}
			read.FileName = fileName;
			Project = read;
			// a drawing of another format brings no view of its own: it is shown whole, as the program's start shows a drawing
			if (!Project.IsNativeFileName(fileName)) ActiveView?.ZoomTotal(1.1);
			if (addToRecentFiles) MRUFiles.AddPath(fileName, Path.GetExtension(fileName).TrimStart('.'));
			FileNameChangedEvent?.Invoke(fileName);
			return true;
		}

		/// <summary>Adds the view of a viewport pane, which then takes part in the action feedback like the main view.</summary>
		public void RegisterViewportView(IView view)
		{
			AddView(view);
		}

		public void UnregisterViewportView(IView view)
		{
			RemoveView(view);
		}

		public override bool OnCommand(string MenuId)
		{
			if (owner != null && owner.OnCommand(MenuId)) return true;
			if (OnDialogCommand(MenuId)) return true;
			return base.OnCommand(MenuId);
		}

		public override bool OnUpdateCommand(string MenuId, CommandState CommandState)
		{
			if (owner != null && owner.OnUpdateCommand(MenuId, CommandState)) return true;
			return base.OnUpdateCommand(MenuId, CommandState);
		}

		/// <summary>The commands this library answers with its own dialogs.</summary>
		/// <summary>The formats the open command reads.</summary>
		private static string DocumentFilter => DialogText.Get("対応図面 (*.jdc;*.jdc.json;*.dxf;*.dwg;*.jww;*.p21;*.sfc;*.step;*.stp;*.sat;*.stl)|*.jdc;*.jdc.json;*.dxf;*.dwg;*.jww;*.p21;*.sfc;*.step;*.stp;*.sat;*.stl");

		private bool OnDialogCommand(string menuId)
		{
			switch (menuId)
			{
				case "DynamicBlock.Create":
					DynamicBlockEditorForm.Open(this, true);
					return true;
				case "DynamicBlock.EditDefinition":
					DynamicBlockEditorForm.Open(this, false);
					return true;
				case "MenuId.File.New":
					if (Project != null && !Project.SaveModified()) return true;
					Project = Project.CreateSimpleProject();
					FileNameChangedEvent?.Invoke(null);
					return true;
				case "MenuId.File.Open":
				{
					if (Project != null && !Project.SaveModified()) return true;
					int filterIndex = 1;
					if (UIService.ShowOpenFileDlg("MenuId.File.Open", null, DocumentFilter, ref filterIndex, out string fileName) == Substitutes.DialogResult.OK) OpenProjectFile(fileName, true, true);
					return true;
				}
				case "MenuId.File.Save":
				case "MenuId.File.Save.As":
				{
					if (Project == null) return true;
					string fileName = Project.FileName;
					// Only the program's own format is written in place; another format is saved anew.
					bool own = fileName != null && (fileName.EndsWith(".jdc", StringComparison.OrdinalIgnoreCase) || fileName.EndsWith(".jdc.json", StringComparison.OrdinalIgnoreCase));
					if (menuId == "MenuId.File.Save.As" || !own)
					{
						int filterIndex = 1;
						fileName = own ? fileName : null;
						if (UIService.ShowSaveFileDlg("MenuId.File.Save", null, DialogText.Get("図面 (*.jdc)|*.jdc|JSON 図面 (*.jdc.json)|*.jdc.json"), ref filterIndex, ref fileName) != Substitutes.DialogResult.OK) return true;
						// Mono's dialog appends only ".json" of "*.jdc.json" to a bare name.
						if (filterIndex == 2 && !fileName.EndsWith(".jdc.json", StringComparison.OrdinalIgnoreCase)) fileName = Path.ChangeExtension(fileName, ".jdc.json");
					}
					if (!Project.WriteToFile(fileName))
					{
						MessageBox.Show(OwnerWindow, DialogText.Format("ファイル {0} を保存できませんでした。", fileName), Path.GetFileName(fileName), MessageBoxButtons.OK, MessageBoxIcon.Error);
						return true;
					}
					MRUFiles.AddPath(fileName, Path.GetExtension(fileName).TrimStart('.'));
					FileNameChangedEvent?.Invoke(fileName);
					return true;
				}
				case "MenuId.ExternalReference.Manager":
					if (Project == null) return true;
					using (ExternalReferenceManagerForm form = new ExternalReferenceManagerForm(Project))
					{
						if (form.ShowDialog(OwnerWindow) == DialogResult.OK && form.Result != null) Attach(form.Result);
					}
					ActiveView?.InvalidateAll();
					return true;
			}
			return false;
		}

		/// <summary>Attaches the drawing the external reference manager chose and places it once at the origin of the active model.</summary>
		private void Attach(ExternalReferenceManagerResult result)
		{
			ExternalReferenceDefinition definition = new ExternalReferenceDefinition
			{
				Name = Path.GetFileNameWithoutExtension(result.AttachFileName),
				SourcePath = result.AttachFileName,
				AttachmentType = result.AttachmentType,
			};
			try
			{
				ExternalReferenceOperations.Reload(Project, definition);
			}
			catch (Exception ex) when (ex is IOException or UnauthorizedAccessException or InvalidDataException or FormatException or NotSupportedException)
			{
				MessageBox.Show(OwnerWindow, ex.Message, DialogText.Get("外部参照"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				return;
			}
			using (Project.Undo.UndoFrame)
			{
				Project.ExternalReferences.Add(definition);
				Project.AddBlockDefinition(definition);
				(ActiveView?.Model ?? Project.GetActiveModel()).Add(GeoObject.BlockRef.Construct(definition));
			}
		}

		public override void Dispose(bool disposing)
		{
			foreach (IView view in AllViews) if (view.Canvas != null) view.Disconnect(view.Canvas);
			projectViews.Clear();
			base.Dispose(disposing);
		}
	}
}
