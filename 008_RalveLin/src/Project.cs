using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing.Text;
using System.IO;
using System.Linq;

using RalveLin.Attribute;

namespace RalveLin
{
    /// <summary>
    /// A document: its models, layouts, block definitions, attribute lists (layers, colours, line
    /// widths, line patterns, hatch and dimension styles), undo system and user data.
    /// </summary>
    [Serializable]
    public class Project : IEnumerable<Model>, IAttributeListContainer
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
        private List<PartsListColumnDefinition> partsListColumns;
        private PartsListComponentData partsListComponentDefaults;
        private TextDefaultsSettings textDefaults;

        public event ProjectModifiedDelegate ProjectModifiedEvent;
        public event ProjectSavedDelegate ProjectSavedEvent;
        /// <summary>
        /// Raised before the project is written to its file.
        /// </summary>
        public event ProjectSavedDelegate ProjectWritingEvent;
        public event ModelsChangedDelegate ModelsChangedEvent;
        public event ViewChangedDelegate ViewChangedEvent;

        private Project()
        {
            Undo = new UndoRedoSystem();
            UserData = new UserData();
            SymbolList = new GeoObjectList();
            ExternalReferences = new List<Block>();
        }

        /// <summary>
        /// A new project with one empty model and the default attribute lists.
        /// </summary>
        public static Project CreateSimpleProject()
        {
            Project res = new Project();
            res.LayerList = new LayerList();
            res.LayerList.Current = res.LayerList.EnsureZeroLayer();
            res.ColorList = new ColorList();
            res.LineWidthList = new LineWidthList();
            res.LinePatternList = new LinePatternList();
            res.HatchStyleList = new HatchStyleList { Owner = res };
            res.DimensionStyleList = new DimensionStyleList();
            res.StyleList = new StyleList();
            res.FilterList = new FilterList();
            Model model = new Model();
            res.AddModel(model);
            res.isModified = false;
            return res;
        }

        public UndoRedoSystem Undo { get; }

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
        public List<Block> ExternalReferences { get; }

        /// <summary>
        /// The insertion base point of the drawing when it is inserted as a block into another drawing.
        /// </summary>
        public GeoPoint? DrawingInsertionBase { get; set; }

        public List<PartsListColumnDefinition> PartsListColumns
        {
            get
            {
                if (partsListColumns == null) partsListColumns = PartsListVariables.CreateDefaultColumns();
                return partsListColumns;
            }
            set
            {
                partsListColumns = value;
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
        /// Sets the current layer, colour, line width, line pattern and style of the project on a new object.
        /// </summary>
        public void SetDefaults(IGeoObject go)
        {
            if (go == null) return;
            if (LayerList.Current != null) go.Layer = LayerList.Current;
            if (go is IColorDef colored && ColorList.Current != null) colored.ColorDef = ColorList.Current;
            if (go is ILineWidth withWidth && LineWidthList.Current != null) withWidth.LineWidth = LineWidthList.Current;
            if (go is ILinePattern withPattern && LinePatternList.Current != null) withPattern.LinePattern = LinePatternList.Current;
        }

        private TextDefaultsSettings TextDefaults
        {
            get
            {
                if (textDefaults == null) textDefaults = new TextDefaultsSettings();
                return textDefaults;
            }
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
        /// Asks to save a modified project; false when the user cancelled.
        /// </summary>
        public bool SaveModified()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// A view that shows the active model (or the first layout) for previews and thumbnails.
        /// </summary>
        public IView CreatePreviewView()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Writes the project in the program's own format (.jdc, .jdc.json).
        /// </summary>
        public bool WriteToFile(string fileName)
        {
            throw new NotImplementedException();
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

        public static Project ReadFromFile(string fileName, string format, bool useProgress, bool noUserInteraction)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// The project in its file format, as bytes (for backups and workers).
        /// </summary>
        public byte[] CreateBackupSnapshot()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// The bytes to write for a save (saving) or an export of the whole project.
        /// </summary>
        public byte[] CaptureFileOutputSnapshot(bool saving)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// A new project holding copies of the selected objects of the model, moved so that basePoint is the origin.
        /// </summary>
        public static Project CreateFileExportSelection(Model model, GeoObjectList selection, GeoPoint basePoint)
        {
            throw new NotImplementedException();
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

        public static Project ReadFromStream(Stream stream)
        {
            throw new NotImplementedException();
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
