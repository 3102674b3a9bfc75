namespace CyneVia.Automation;

/// <summary>
/// One line of the add-in report: State is "loaded", "disabled", "license_required" or "failed";
/// Error carries the reason or note, when there is one.
/// </summary>
public sealed record AddinStatus(string Id, string Name, string Path, string State, string? Error = null);
