namespace CyneVia.Automation;

/// <summary>The addin.json file of an add-in folder, as AddinCatalog reads it.</summary>
public sealed record AddinManifest {
    public string Id { get; init; } = "";
    public string Name { get; init; } = "";
    /// <summary>A manifest without the field counts as enabled.</summary>
    public bool Enabled { get; init; } = true;
    public int ApiVersion { get; init; }
    /// <summary>The add-in DLL, relative to the manifest's folder.</summary>
    public string Assembly { get; init; } = "";
    /// <summary>Full name of the class implementing ICadAddin.</summary>
    public string EntryType { get; init; } = "";
}
