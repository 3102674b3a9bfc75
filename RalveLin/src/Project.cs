using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing.Text;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.Serialization;
using System.Text;

using RalveLin.Attribute;

namespace RalveLin
{
    /// <summary>
    /// A document: its models, layouts, block definitions, attribute lists (layers, colours, line
    /// widths, line patterns, hatch and dimension styles), undo system and user data.
    /// </summary>
    [Serializable]
    public partial class Project : IEnumerable<Model>, IAttributeListContainer
    {
        public delegate void ProjectModifiedDelegate(Project sender);
        public delegate void ProjectSavedDelegate(Project sender);
        public delegate void ModelsChangedDelegate(Project sender, Model model, bool added);
        public delegate void ViewChangedDelegate(Project sender, IView view);

        /// <summary>
        /// Decides whether export to a (normalized) file format is allowed; null allows every format.
        /// </summary>
        public static Func<string, bool> ExportFormatPermissionEvaluator;
        /// <summary>
        /// Called with the normalized format when an export was refused.
        /// </summary>
        public static Action<string> ExportFormatDenied;

        private readonly List<Model> models = new List<Model>();
        private readonly List<Layout> layouts = new List<Layout>();
        private readonly List<ProjectedModel> projectedModels = new List<ProjectedModel>();
        private int activeModelIndex;
        private bool isModified;
        private PartsListDefaultsSettings partsListDefaults;
        private PartsListComponentData partsListComponentDefaults;
        private TextDefaultsSettings textDefaults;

        [field: NonSerialized]
        public event ProjectModifiedDelegate ProjectModifiedEvent;
        [field: NonSerialized]
        public event ProjectSavedDelegate ProjectSavedEvent;
        /// <summary>
        /// Raised before the project is written to its file.
        /// </summary>
        [field: NonSerialized]
        public event ProjectSavedDelegate ProjectWritingEvent;
        [field: NonSerialized]
        public event ModelsChangedDelegate ModelsChangedEvent;
        [field: NonSerialized]
        public event ViewChangedDelegate ViewChangedEvent;

        private Project()
        {
            Undo = new UndoRedoSystem();
            UserData = new UserData();
            SymbolList = new GeoObjectList();
            ExternalReferences = new List<ExternalReferenceDefinition>();
        }

        /// <summary>
        /// A new project with one empty model seen from the top and the default attribute lists.
        /// </summary>
        public static Project CreateSimpleProject()
        {
            Project res = new Project();
            res.LayerList = new LayerList();
            res.LayerList.Current = res.LayerList.EnsureZeroLayer();
            // New objects are drawn in the foreground colour (black on the white view), with the default width and a solid line.
            res.ColorList = new ColorList();
            res.ColorList.Current = res.ColorList.GetCadForegroundColor();
            res.LineWidthList = LineWidthList.CreateDefault();
            res.LinePatternList = LinePatternList.CreateDefault();
            res.HatchStyleList = new HatchStyleList { Owner = res };
            // The hatch command fills with the current style: a new drawing starts with a solid fill.
            HatchStyleSolid solid = new HatchStyleSolid();
            res.HatchStyleList.Add(solid);
            res.HatchStyleList.Current = solid;
            res.DimensionStyleList = new DimensionStyleList();
            // Dimensions take the current style (its clone on a layout's paper): a new drawing starts with one.
            res.DimensionStyleList.Current = new DimensionStyle { Name = "標準" };
            res.StyleList = new StyleList();
            res.FilterList = new FilterList();
            Model model = new Model();
            res.AddModel(model);
            res.projectedModels.Add(new ProjectedModel(model, new Projection(Projection.StandardProjection.FromTop)));
            res.NoteAttributeChanges();
            res.isModified = false;
            return res;
        }

        [field: NonSerialized]
        public UndoRedoSystem Undo { get; private set; }

        /// <summary>
        /// A project read from a file gets a new undo system; its models and layouts belong to it.
        /// </summary>
        [OnDeserialized]
        private void OnDeserialized(StreamingContext context)
        {
            Undo = new UndoRedoSystem();
            foreach (Model model in models) model.OwnerProject = this;
            foreach (Layout layout in layouts) layout.project = this;
            NoteAttributeChanges();
        }

        /// <summary>The changes of the attribute lists (and of the layers) are undo steps of the project, as those of its models.</summary>
        private void NoteAttributeChanges()
        {
            LayerList?.Undo = Undo;
            ColorList?.Undo = Undo;
            LineWidthList?.Undo = Undo;
            LinePatternList?.Undo = Undo;
            HatchStyleList?.Undo = Undo;
            DimensionStyleList?.Undo = Undo;
            StyleList?.Undo = Undo;
        }

        public UserData UserData { get; set; }

        /// <summary>
        /// The file the project was read from or last written to (null for a new project).
        /// </summary>
        public string FileName { get; set; }

        public bool IsModified
        {
            get { return isModified; }
            set
            {
                isModified = value;
                if (value) ProjectModifiedEvent?.Invoke(this);
            }
        }

        public LayerList LayerList { get; private set; }
        public ColorList ColorList { get; private set; }
        public LineWidthList LineWidthList { get; private set; }
        public LinePatternList LinePatternList { get; private set; }
        public HatchStyleList HatchStyleList { get; private set; }
        public DimensionStyleList DimensionStyleList { get; private set; }
        public StyleList StyleList { get; private set; }
        public FilterList FilterList { get; private set; }

        /// <summary>
        /// The block definitions of the project.
        /// </summary>
        public GeoObjectList SymbolList { get; }

        /// <summary>
        /// The block definitions that refer to other files.
        /// </summary>
        public List<ExternalReferenceDefinition> ExternalReferences { get; }

        /// <summary>
        /// The insertion base point of the drawing when it is inserted as a block into another drawing.
        /// </summary>
        public GeoPoint? DrawingInsertionBase { get; set; }

        public List<PartsListColumnDefinition> PartsListColumns
        {
            get { return PartsListDefaults.Columns; }
            set
            {
                PartsListDefaults.Columns = value;
                IsModified = true;
            }
        }

        public PartsListComponentData PartsListComponentDefaults
        {
            get
            {
                if (partsListComponentDefaults == null) partsListComponentDefaults = new PartsListComponentData();
                return partsListComponentDefaults;
            }
            set
            {
                partsListComponentDefaults = value;
                IsModified = true;
            }
        }

        private void AddModel(Model model)
        {
            model.OwnerProject = this;
            models.Add(model);
            ModelsChangedEvent?.Invoke(this, model, true);
        }

        public int GetModelCount()
        {
            return models.Count;
        }

        public Model GetModel(int index)
        {
            return models[index];
        }

        public Model GetActiveModel()
        {
            if (models.Count == 0) return null;
            return models[Math.Min(Math.Max(activeModelIndex, 0), models.Count - 1)];
        }

        public int LayoutCount
        {
            get { return layouts.Count; }
        }

        public Layout GetLayout(int index)
        {
            return layouts[index];
        }

        /// <summary>
        /// Adds the layout to the project (undoable). ViewChangedEvent tells of added and removed
        /// layouts and model views (without a view object).
        /// </summary>
        public void AddLayout(Layout layout)
        {
            if (layout == null || layouts.Contains(layout)) return;
            Undo.AddUndoStep(new ReversibleChange(this, nameof(RemoveLayout), layout));
            layout.project = this;
            layouts.Add(layout);
            IsModified = true;
            ViewChangedEvent?.Invoke(this, null);
        }

        public void RemoveLayout(Layout layout)
        {
            if (!layouts.Remove(layout)) return;
            Undo.AddUndoStep(new ReversibleChange(this, nameof(AddLayout), layout));
            IsModified = true;
            ViewChangedEvent?.Invoke(this, null);
        }

        /// <summary>
        /// Adds a model view (a model seen through a projection) that is saved with the project.
        /// </summary>
        public void AddProjectedModel(ProjectedModel projectedModel)
        {
            if (projectedModel == null || projectedModels.Contains(projectedModel)) return;
            projectedModels.Add(projectedModel);
            IsModified = true;
            ViewChangedEvent?.Invoke(this, null);
        }

        public void SetActiveModel(int index)
        {
            if (index < 0 || index >= models.Count) throw new ArgumentOutOfRangeException(nameof(index));
            activeModelIndex = index;
        }

        public int ModelViewCount
        {
            get { return projectedModels.Count; }
        }

        public ProjectedModel GetProjectedModel(int index)
        {
            return projectedModels[index];
        }

        /// <summary>
        /// The projected model of the first model view.
        /// </summary>
        public ProjectedModel GetProjectedModel()
        {
            return projectedModels.Count > 0 ? projectedModels[0] : null;
        }

        public void AddBlockDefinition(Block block)
        {
            if (block == null || SymbolList.Contains(block)) return;
            Undo.AddUndoStep(new ReversibleChange(this, nameof(RemoveBlockDefinition), block));
            SymbolList.Add(block);
            IsModified = true;
        }

        public void RemoveBlockDefinition(Block block)
        {
            if (block == null || !SymbolList.Contains(block)) return;
            Undo.AddUndoStep(new ReversibleChange(this, nameof(AddBlockDefinition), block));
            SymbolList.Remove(block);
            IsModified = true;
        }

        public Block FindBlockDefinition(string name)
        {
            if (name == null) return null;
            foreach (IGeoObject go in SymbolList)
            {
                if (go is Block block && block.Name == name) return block;
            }
            return null;
        }

        /// <summary>
        /// A block name that no block definition of the project has yet.
        /// </summary>
        public string GetUniqueBlockName()
        {
            string baseName = UserInterface.StringTable.GetString("Block.DefaultName");
            for (int i = 1; ; ++i)
            {
                string name = baseName + i.ToString(System.Globalization.CultureInfo.InvariantCulture);
                if (FindBlockDefinition(name) == null) return name;
            }
        }

        /// <summary>
        /// Sets the current layer, colour, line width and line pattern of the project on a new object: "by layer" gives
        /// the from-layer marker, "by block" the from-parent colour and no width or pattern, as a block insertion takes them.
        /// </summary>
        public void SetDefaults(IGeoObject go)
        {
            if (go == null) return;
            if (LayerList.Current != null) go.Layer = LayerList.Current;
            ColorDef color = ColorList.CurrentByLayer ? ColorDef.CDfromLayer : ColorList.CurrentByBlock ? ColorDef.CDfromParent : ColorList.Current;
            if (go is IColorDef colored && color != null) colored.ColorDef = color;
            if (go is ILineWidth withWidth && (LineWidthList.CurrentByLayer || LineWidthList.CurrentByBlock || LineWidthList.Current != null))
                withWidth.LineWidth = LineWidthList.CurrentByBlock ? null : LineWidthList.CurrentByLayer ? LineWidth.LWfromLayer : LineWidthList.Current;
            if (go is ILinePattern withPattern && (LinePatternList.CurrentByLayer || LinePatternList.CurrentByBlock || LinePatternList.Current != null))
                withPattern.LinePattern = LinePatternList.CurrentByBlock ? null : LinePatternList.CurrentByLayer ? LinePattern.LPfromLayer : LinePatternList.Current;
        }

        private TextDefaultsSettings TextDefaults
        {
            get
            {
                if (textDefaults == null) textDefaults = new TextDefaultsSettings();
                return textDefaults;
            }
        }

        /// <summary>
        /// The parts list columns of the drawing, with their entries on the "Project" page.
        /// </summary>
        private PartsListDefaultsSettings PartsListDefaults
        {
            get
            {
                if (partsListDefaults == null) partsListDefaults = new PartsListDefaultsSettings();
                return partsListDefaults;
            }
        }

        /// <summary>
        /// The entries of the drawing's own settings on the "Project" page of the properties explorer.
        /// </summary>
        public UserInterface.IPropertyEntry[] GetShowProperties()
        {
            return new UserInterface.IPropertyEntry[] { TextDefaults, PartsListDefaults };
        }

        public double DefaultTextSize
        {
            get { return TextDefaults.TextSize; }
        }

        public string DefaultTextFont
        {
            get { return TextDefaults.FontName; }
        }

        /// <summary>
        /// Gives the text the project's default text size, font and font style.
        /// </summary>
        public void ApplyDefaultTextSettings(Text text)
        {
            TextDefaultsSettings defaults = TextDefaults;
            text.TextSize = defaults.TextSize;
            text.Font = defaults.FontName;
            text.Bold = defaults.Bold;
            text.Italic = defaults.Italic;
            text.Underline = defaults.Underline;
            text.Strikeout = defaults.Strikeout;
        }

        /// <summary>
        /// Takes the text's size, font and font style as the project's default text settings.
        /// </summary>
        public void CaptureDefaultTextSettings(Text text)
        {
            TextDefaultsSettings defaults = TextDefaults;
            defaults.TextSize = text.TextSize;
            defaults.FontName = text.Font;
            defaults.Bold = text.Bold;
            defaults.Italic = text.Italic;
            defaults.Underline = text.Underline;
            defaults.Strikeout = text.Strikeout;
        }

        /// <summary>
        /// The font names offered for texts: the installed font families.
        /// </summary>
        public IEnumerable<string> GetTextFontChoices()
        {
            using (InstalledFontCollection fonts = new InstalledFontCollection())
            {
                return fonts.Families.Select(f => f.Name).ToArray();
            }
        }

        /// <summary>
        /// The format name as the permission check sees it: lower case, without a leading dot.
        /// </summary>
        public static string NormalizeExportFormat(string format)
        {
            if (string.IsNullOrWhiteSpace(format)) return string.Empty;
            return format.Trim().TrimStart('.').ToLowerInvariant();
        }

        /// <summary>
        /// True if export to the format is allowed; otherwise ExportFormatDenied is told and false returned.
        /// </summary>
        public static bool CheckExportFormatPermission(string format)
        {
            string normalized = NormalizeExportFormat(format);
            Func<string, bool> evaluator = ExportFormatPermissionEvaluator;
            if (evaluator == null || evaluator(normalized)) return true;
            ExportFormatDenied?.Invoke(normalized);
            return false;
        }

        /// <summary>
        /// Asks to save a modified project; false when the user cancelled. Without a user interface
        /// (workers, no active frame) there is nobody to ask and nothing is written.
        /// </summary>
        public bool SaveModified()
        {
            if (!IsModified) return true;
            IUIService ui = FrameImpl.MainFrame?.UIService;
            if (ui == null) return true;
            string title = string.IsNullOrEmpty(FileName) ? UserInterface.DialogText.Get("新規図面") : System.IO.Path.GetFileName(FileName);
            Substitutes.DialogResult answer = ui.ShowMessageBox(UserInterface.DialogText.Format("{0} は変更されています。保存しますか？", title), title, Substitutes.MessageBoxButtons.YesNoCancel);
            if (answer == Substitutes.DialogResult.No) return true;
            if (answer != Substitutes.DialogResult.Yes) return false;
            string fileName = FileName;
            if (string.IsNullOrEmpty(fileName) || !IsNativeFileName(fileName))
            {
                int filterIndex = 0;
                fileName = string.IsNullOrEmpty(fileName) ? UserInterface.DialogText.Get("新規図面") + ".jdc" : System.IO.Path.ChangeExtension(fileName, ".jdc");
                if (ui.ShowSaveFileDlg("MenuId.File.Save.As", UserInterface.StringTable.GetString("MenuId.File.Save.As"),
                    UserInterface.DialogText.Get("CyneVia図面 (*.jdc)|*.jdc|CyneVia JSON図面 (*.jdc.json)|*.jdc.json"), ref filterIndex, ref fileName) != Substitutes.DialogResult.OK) return false;
                if (string.IsNullOrWhiteSpace(System.IO.Path.GetExtension(fileName))) fileName += ".jdc";
            }
            if (WriteToFile(fileName)) return true;
            ui.ShowMessageBox(UserInterface.DialogText.Format("ファイル {0} に保存できませんでした。", fileName), title, Substitutes.MessageBoxButtons.OK);
            return false;
        }

        /// <summary>
        /// A view that shows the active model (or the first layout, when the active model is empty)
        /// for previews and thumbnails: the first model view of the project, or a view of the active
        /// model from the top.
        /// </summary>
        public IView CreatePreviewView()
        {
            Model model = GetActiveModel();
            if ((model == null || model.Count == 0) && layouts.Count > 0) return new LayoutView(layouts[0], this);
            if (model == null) return null;
            ProjectedModel projectedModel = projectedModels.FirstOrDefault(p => p.Model == model)
                ?? new ProjectedModel(model, new Projection(Projection.StandardProjection.FromTop));
            return new ModelView(this, projectedModel);
        }

        /// <summary>
        /// True for the program's own formats: ".jdc" and ".jdc.json" (also ".json").
        /// </summary>
        public static bool IsNativeFileName(string fileName)
        {
            string format = FormatOf(fileName);
            return format == "jdc" || format == "jdc.json";
        }

        /// <summary>
        /// The format of a file name as the callers name it: "jdc.json" for ".jdc.json" (and ".json"),
        /// otherwise the extension without its dot in lower case; "jdc" without an extension.
        /// </summary>
        private static string FormatOf(string fileName)
        {
            if (fileName.EndsWith(".jdc.json", StringComparison.OrdinalIgnoreCase)) return "jdc.json";
            string extension = System.IO.Path.GetExtension(fileName).TrimStart('.').ToLowerInvariant();
            if (extension.Length == 0) return "jdc";
            return extension == "json" ? "jdc.json" : extension;
        }

        /// <summary>
        /// Writes the project in the program's own format: ".jdc.json" as JSON text (UTF-8),
        /// ".jdc" (and any other name) as the same JSON compressed with GZip. Returns false if the
        /// file could not be written.
        /// </summary>
        public bool WriteToFile(string fileName)
        {
            if (string.IsNullOrWhiteSpace(fileName)) return false;
            PartsListLiveUpdates.FlushProject(this);
            ProjectWritingEvent?.Invoke(this);
            try
            {
                string json = JsonSerialize.ToString(this);
                byte[] bytes = FormatOf(fileName) == "jdc.json" ? Encoding.UTF8.GetBytes(json) : Compress(json);
                string directory = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(fileName));
                if (!string.IsNullOrEmpty(directory)) Directory.CreateDirectory(directory);
                File.WriteAllBytes(fileName, bytes);
            }
            catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException || ex is SerializationException || ex is NotSupportedException)
            {
                Trace.WriteLine("Project.WriteToFile " + fileName + ": " + ex.Message);
                return false;
            }
            AcceptCompletedFileSave(fileName);
            return true;
        }

        private static byte[] Compress(string json)
        {
            using (MemoryStream res = new MemoryStream())
            {
                using (GZipStream zip = new GZipStream(res, CompressionLevel.Optimal, true))
                {
                    byte[] bytes = Encoding.UTF8.GetBytes(json);
                    zip.Write(bytes, 0, bytes.Length);
                }
                return res.ToArray();
            }
        }

        public static Project ReadFromFile(string fileName)
        {
            return ReadFromFile(fileName, null);
        }

        /// <summary>
        /// Reads a project from a file of the given format (null: from the file name's extension).
        /// </summary>
        public static Project ReadFromFile(string fileName, string format)
        {
            return ReadFromFile(fileName, format, true, false);
        }

        /// <summary>
        /// Reads the program's own files (.jdc, .jdc.json) and, through the exchange-format readers,
        /// JWW, SXF (.sfc, .p21), SAT, OBJ and SVG files. Other formats are refused with a
        /// NotSupportedException.
        /// </summary>
        public static Project ReadFromFile(string fileName, string format, bool useProgress, bool noUserInteraction)
        {
            if (string.IsNullOrWhiteSpace(fileName)) throw new ArgumentNullException(nameof(fileName));
            if (!File.Exists(fileName)) throw new FileNotFoundException(UserInterface.DialogText.Format("ファイル {0} が見つかりません。", fileName), fileName);
            format = string.IsNullOrWhiteSpace(format) ? FormatOf(fileName) : NormalizeExportFormat(format);
            if (format == "json") format = "jdc.json";
            Project res;
            switch (format)
            {
                case "jdc":
                case "jdc.json":
                    using (FileStream stream = File.OpenRead(fileName)) res = ReadFromStream(stream);
                    break;
                case "jww":
                    res = Jww.JwwProjectConverter.Read(fileName);
                    break;
                case "sfc":
                case "p21":
                    res = System.Threading.Tasks.Task.Run(() => Sxf.SxfProjectConverter.ReadAsync(fileName)).GetAwaiter().GetResult();
                    break;
                case "dxf":
                case "dwg":
                    res = new DXF.Import().Read(fileName);
                    break;
                case "sat":
                    res = ProjectWith(new ImportSat().Read(fileName));
                    break;
                case "step":
                case "stp":
                    res = ProjectWith(new ImportStep().Read(fileName));
                    break;
                case "stl":
                case "stla":
                case "stlb":
                    res = ProjectWith(StlExchange.Read(fileName));
                    break;
                case "obj":
                    res = ProjectWith(new GeoObjectList(new ImportOBJ().Read(fileName)));
                    break;
                case "svg":
                    res = ProjectWith(SvgCadExchange.Read(fileName, CreateSimpleProject()));
                    break;
                default:
                    throw new NotSupportedException(UserInterface.DialogText.Format("ファイル形式 {0} はまだ読み込めません。", format));
            }
            if (res == null) return null;
            res.FileName = fileName;
            res.Undo.Clear();
            res.isModified = false;
            return res;
        }

        private static Project ProjectWith(GeoObjectList objects)
        {
            Project res = CreateSimpleProject();
            foreach (IGeoObject go in objects)
            {
                if (go.Layer == null) go.Layer = res.LayerList.Current;
            }
            res.GetActiveModel().Add(objects);
            return res;
        }

        /// <summary>
        /// The project in its file format (.jdc), as bytes (for backups and workers).
        /// </summary>
        public byte[] CreateBackupSnapshot()
        {
            return Compress(JsonSerialize.ToString(this));
        }

        /// <summary>
        /// The bytes to write for a save (saving: the parts lists are brought up to date and
        /// ProjectWritingEvent is raised first, as for a save) or an export of the whole project.
        /// </summary>
        public byte[] CaptureFileOutputSnapshot(bool saving)
        {
            if (saving)
            {
                PartsListLiveUpdates.FlushProject(this);
                ProjectWritingEvent?.Invoke(this);
            }
            return CreateBackupSnapshot();
        }

        /// <summary>
        /// A new project holding copies of the selected objects of the model, moved so that basePoint is the origin.
        /// The block definitions and layers the copies use come along.
        /// </summary>
        public static Project CreateFileExportSelection(Model model, GeoObjectList selection, GeoPoint basePoint)
        {
            Project res = CreateSimpleProject();
            ModOp move = ModOp.Translate(GeoPoint.Origin - basePoint);
            GeoObjectList copies = new GeoObjectList();
            foreach (IGeoObject go in selection)
            {
                IGeoObject copy = go.Clone();
                copy.Modify(move);
                copies.Add(copy);
                if (copy.Layer != null)
                {
                    // a copy on a layer whose name the new project already has (its own "0") goes onto that layer
                    Layer own = res.LayerList.Find(copy.Layer.Name);
                    if (own != null) copy.Layer = own;
                    else res.LayerList.Add(copy.Layer);
                }
                if (copy is BlockRef reference && reference.ReferencedBlock != null) res.SymbolList.Add(reference.ReferencedBlock);
            }
            res.GetActiveModel().Add(copies);
            if (model != null) res.GetActiveModel().DisplayLengthUnit = model.DisplayLengthUnit;
            // the drawing opens with the view of the drawing it was written from, the copies where their sources were shown
            Projection shown = model?.OwnerProject?.GetProjectedModel()?.Projection.Clone();
            if (shown != null)
            {
                shown.GetPlacement(out double factor, out double dx, out double dy);
                GeoPoint2D moved = shown.ProjectUnscaled(basePoint);
                shown.SetPlacement(factor, dx + factor * moved.x, dy - factor * moved.y);
                res.GetProjectedModel().Projection = shown;
            }
            res.Undo.Clear();
            res.isModified = false;
            return res;
        }

        /// <summary>
        /// Called when a save written by a worker is in place: the project now belongs to that file.
        /// </summary>
        public void AcceptCompletedFileSave(string fileName)
        {
            FileName = fileName;
            isModified = false;
            ProjectSavedEvent?.Invoke(this);
        }

        /// <summary>
        /// Reads a project written by WriteToFile or CreateBackupSnapshot: GZip compressed or plain JSON.
        /// </summary>
        public static Project ReadFromStream(Stream stream)
        {
            byte[] bytes;
            using (MemoryStream buffer = new MemoryStream())
            {
                stream.CopyTo(buffer);
                bytes = buffer.ToArray();
            }
            string json;
            if (bytes.Length >= 2 && bytes[0] == 0x1f && bytes[1] == 0x8b)
            {
                using (GZipStream zip = new GZipStream(new MemoryStream(bytes), CompressionMode.Decompress))
                using (StreamReader reader = new StreamReader(zip, Encoding.UTF8)) json = reader.ReadToEnd();
            }
            else json = Encoding.UTF8.GetString(bytes).TrimStart('\uFEFF');
            if (!json.TrimStart().StartsWith("{", StringComparison.Ordinal)) throw new InvalidDataException(UserInterface.DialogText.Get("CyneVia図面ではありません。"));
            object read;
            try
            {
                read = JsonSerialize.FromString(json);
            }
            catch (Exception ex) when (ex is SerializationException || ex is InvalidCastException || ex is ArgumentException || ex is FormatException
                || ex is KeyNotFoundException || ex is MissingMemberException || ex is InvalidOperationException || ex is TypeLoadException)
            {
                throw new InvalidDataException(UserInterface.DialogText.Get("図面データを読み込めませんでした。") + " " + ex.Message, ex);
            }
            Project res = read as Project ?? throw new InvalidDataException(UserInterface.DialogText.Get("CyneVia図面ではありません。"));
            res.isModified = false;
            return res;
        }

        public IEnumerator<Model> GetEnumerator()
        {
            return models.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return models.GetEnumerator();
        }
    }
}
