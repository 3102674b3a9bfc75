using System;
using System.IO;
using System.Linq;
using RalveLin.GeoObject;
using Path = System.IO.Path;

namespace RalveLin
{
    /// <summary>
    /// What the external reference manager does with the external references of a project: status,
    /// placements, reload, unload, another source file and detach.
    /// </summary>
    public static class ExternalReferenceOperations
    {
        /// <summary>The full path of the referenced drawing (relative paths are taken from the project's folder).</summary>
        public static string ResolveSourcePath(Project project, ExternalReferenceDefinition definition)
        {
            string path = definition.SourcePath;
            if (string.IsNullOrWhiteSpace(path)) return string.Empty;
            if (Path.IsPathRooted(path)) return path;
            string baseDirectory = string.IsNullOrEmpty(project?.FileName) ? Environment.CurrentDirectory : Path.GetDirectoryName(Path.GetFullPath(project.FileName));
            return Path.GetFullPath(Path.Combine(baseDirectory, path));
        }

        public static ExternalReferenceStatus GetStatus(Project project, ExternalReferenceDefinition definition)
        {
            if (!definition.IsLoaded) return ExternalReferenceStatus.Unloaded;
            string path = ResolveSourcePath(project, definition);
            if (string.IsNullOrEmpty(path) || !File.Exists(path)) return ExternalReferenceStatus.Missing;
            if (!string.IsNullOrWhiteSpace(definition.LastError)) return ExternalReferenceStatus.Error;
            if (File.GetLastWriteTimeUtc(path) > definition.LoadedWriteTimeUtc) return ExternalReferenceStatus.OutOfDate;
            return ExternalReferenceStatus.Loaded;
        }

        /// <summary>The number of block references in the project's models that place the definition.</summary>
        public static int CountPlacements(Project project, ExternalReferenceDefinition definition)
        {
            return project.Sum(model => model.OfType<BlockRef>().Count(r => ReferenceEquals(r.ReferencedBlock, definition)));
        }

        /// <summary>Reads the referenced drawing again and makes its active model the contents of the definition.</summary>
        public static void Reload(Project project, ExternalReferenceDefinition definition)
        {
            string path = ResolveSourcePath(project, definition);
            try
            {
                if (string.IsNullOrEmpty(path) || !File.Exists(path)) throw new FileNotFoundException(string.Format("The referenced drawing '{0}' was not found.", path), path);
                Project source = Project.ReadFromFile(path) ?? throw new InvalidDataException(string.Format("The referenced drawing '{0}' could not be read.", path));
                Model model = source.GetActiveModel();
                definition.Set(new GeoObjectList(model.Select(go => go.Clone())));
                definition.LoadedWriteTimeUtc = File.GetLastWriteTimeUtc(path);
                definition.IsLoaded = true;
                definition.LastError = null;
                project.IsModified = true;
            }
            catch (Exception ex) when (ex is IOException or UnauthorizedAccessException or InvalidDataException or FormatException or NotSupportedException)
            {
                definition.LastError = ex.Message;
                throw;
            }
        }

        /// <summary>Unloading empties the definition (its placements show nothing); loading reads the drawing again.</summary>
        public static void SetLoaded(Project project, ExternalReferenceDefinition definition, bool loaded)
        {
            if (loaded)
            {
                Reload(project, definition);
                return;
            }
            definition.Clear();
            definition.IsLoaded = false;
            project.IsModified = true;
        }

        /// <summary>Points the definition at another drawing and loads it.</summary>
        public static void Repath(Project project, ExternalReferenceDefinition definition, string fileName)
        {
            if (string.IsNullOrWhiteSpace(fileName)) throw new ArgumentException("A file name is required.", nameof(fileName));
            definition.SourcePath = fileName;
            if (string.IsNullOrEmpty(definition.Name)) definition.Name = Path.GetFileNameWithoutExtension(fileName);
            Reload(project, definition);
        }

        /// <summary>Removes the external reference and its placements from the project.</summary>
        public static void Detach(Project project, ExternalReferenceDefinition definition)
        {
            using (project.Undo.UndoFrame)
            {
                foreach (Model model in project)
                {
                    GeoObjectList placements = new GeoObjectList(model.OfType<BlockRef>().Where(r => ReferenceEquals(r.ReferencedBlock, definition)));
                    if (placements.Count > 0) model.Remove(placements);
                }
                project.RemoveBlockDefinition(definition);
                project.ExternalReferences.Remove(definition);
                project.IsModified = true;
            }
        }
    }
}
