namespace CyneVia.Api;

/// <summary>One leader in the "Layout leaders" verb's input. Text is the displayed
/// label. Anchor is the point the leader arrowhead aims at (the model point the leader
/// refers to). Landing is where the leader line ends; the caller picks it typically on
/// the side you want the label drawn. Elbows are optional intermediate points between
/// Anchor and Landing — pass [] for a straight two-point leader, or any number of bend
/// points for jogged leaders. TextHeight defaults to 3.0. Font defaults to Yu Gothic.
/// Color is optional.</summary>
public sealed record LayoutLeaderParameters(
    string Text,
    Point3 Anchor,
    Point3 Landing,
    double TextHeight = 3.0,
    string Font = "Yu Gothic",
    Point3[]? Elbows = null,
    CadColor? Color = null);

/// <summary>Layout "Layout annotations" verb parameters: target layout, indices into
/// the layout's Text array to remove (existing DIMENSION / LEADER entries unaffected),
/// and the leaders to append.</summary>
public sealed record LayoutAnnotationsParameters(
    string Name,
    int[] RemoveIndices,
    LayoutLeaderParameters[] Leaders);
