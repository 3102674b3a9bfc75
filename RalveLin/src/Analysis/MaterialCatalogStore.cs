using System;
using System.IO;
using System.Text.Json;
using System.Text.Json.Serialization;
using Path = System.IO.Path;
namespace RalveLin.Analysis;

/// <summary>
/// The user's analysis material catalog in a JSON file (by default in the application data folder). Without a
/// file, or with one that can't be read, the catalog is the material presets.
/// </summary>
public sealed class MaterialCatalogStore
{
    /// <summary>The JSON options of the catalog and of exported analysis results (indented; NaN and infinity allowed).</summary>
    public static JsonSerializerOptions JsonOptions { get; } = new JsonSerializerOptions
    {
        WriteIndented = true,
        NumberHandling = JsonNumberHandling.AllowNamedFloatingPointLiterals
    };

    /// <summary>The catalog file used when no path is given.</summary>
    public static string DefaultFilePath => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "CyneVia", "AnalysisMaterials.json");

    /// <param name="filePath">The catalog file; null for <see cref="DefaultFilePath"/>.</param>
    public MaterialCatalogStore(string filePath)
    {
        FilePath = string.IsNullOrWhiteSpace(filePath) ? DefaultFilePath : filePath;
    }

    public string FilePath { get; }

    /// <summary>The stored catalog; the presets when the file is missing, unreadable or holds no material.</summary>
    public MaterialCatalog Load()
    {
        try
        {
            if (File.Exists(FilePath))
            {
                MaterialCatalog stored = JsonSerializer.Deserialize<MaterialCatalog>(File.ReadAllText(FilePath), JsonOptions);
                if (stored?.Materials != null && stored.Materials.Count > 0) return stored;
            }
        }
        catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException || ex is JsonException)
        {
        }
        return MaterialPresets.Create();
    }

    /// <summary>
    /// Checks every material (ArgumentException on an unusable value or a repeated id) and writes the catalog,
    /// replacing the file only once the new one is complete.
    /// </summary>
    public void Save(MaterialCatalog catalog)
    {
        if (catalog == null) throw new ArgumentNullException(nameof(catalog));
        var ids = new System.Collections.Generic.HashSet<string>(StringComparer.Ordinal);
        foreach (AnalysisMaterial material in catalog.Materials)
        {
            material.Validate();
            if (!string.IsNullOrEmpty(material.Id) && !ids.Add(material.Id)) throw new ArgumentException("材料IDが重複しています: " + material.Id);
        }
        string folder = Path.GetDirectoryName(Path.GetFullPath(FilePath));
        Directory.CreateDirectory(folder);
        string temporary = FilePath + ".tmp";
        File.WriteAllText(temporary, JsonSerializer.Serialize(catalog, JsonOptions));
        if (File.Exists(FilePath)) File.Replace(temporary, FilePath, null);
        else File.Move(temporary, FilePath);
    }
}
