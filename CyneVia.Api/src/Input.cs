namespace CyneVia.Api;

/// <summary>Interactive point-input options for GetPoint.</summary>
/// <param name="BasePoint">Optional WCS base point for relative point input.</param>
/// <param name="RubberBand">Whether the UI should show rubber-band feedback when that backend can do so.</param>
public sealed record PointInputOptions(Point3? BasePoint = null, bool RubberBand = true);

/// <summary>Filters entity pick input.</summary>
/// <param name="Kinds">Entity kind filter using the API names such as "Line", "Shape", "Text", etc.</param>
/// <param name="Layers">Layer-name filter.</param>
/// <param name="IncludeLocked">Whether locked entities should be returned by this filter.</param>
public sealed record SelectionFilter(string[]? Kinds = null, string[]? Layers = null, bool IncludeLocked = false);
/// <summary>Entity-selection options for GetSelection.</summary>
/// <param name="Filter">Optional entity filter.</param>
/// <param name="UsePreselection">Whether to accept existing preselected entities.</param>
public sealed record SelectionInputOptions(
    SelectionFilter? Filter = null,
    bool UsePreselection = false,
    int MinimumCount = 1,
    int MaximumCount = 1000,
    string Target = "entity");

/// <summary>Text/number keyboard-input options for GetValue.</summary>
public sealed record ValueInputOptions(
    string? DefaultText = null,
    double? DefaultNumber = null,
    double? Minimum = null,
    double? Maximum = null,
    string[]? Keywords = null,
    bool AllowSpaces = true);

/// <summary>State-oriented result for point, entity, value, and entity-selection inputs.</summary>
/// <param name="InputId">Input request identifier.</param>
/// <param name="Kind">GetPoint, GetEntity, GetSelection, or GetValue.</param>
/// <param name="State">accepted, cancelled, or failed.</param>
/// <param name="Document">Document snapshot.</param>
public sealed record CadInputResult(
    string InputId,
    string Kind,
    string State,
    DocumentInfo Document,
    Point3? Point = null,
    double? Number = null,
    string? Text = null,
    EntityInfo[]? Entities = null,
    Point3? PickPoint = null,
    Point3? CursorPoint = null,
    string? Reason = null)
{
    /// <summary>
    /// Exact, case-sensitive match on the lowercase string, so "Accepted" or "ACCEPTED" reads as
    /// not accepted; cancelled, failed and any other state all give false.
    /// </summary>
    public bool Accepted => State == "accepted";
    /// <summary>
    /// Init-only and outside the positional parameters, so it takes no part in deconstruction and
    /// must be set with an object initializer or a with-expression; it stays null unless set.
    /// </summary>
    public SubobjectRef[]? Subobjects { get; init; }
}
