namespace CyneVia.Api;

/// <summary>Layout view parameters ("LayoutViewParameters.txt"): direction vector,
/// up-vertical, model/paper origins, scale, and viewport clipping (paper mm). Layer names are
/// strings since layout_create resolves them against the file's layer table.</summary>
public sealed record LayoutViewParameters(
    Point3 Direction,
    Point3 Up,
    Point3 ModelOrigin,
    Point3 PaperOrigin,
    double Scale,
    LayoutRectangle Clip,
    string[] VisibleLayers,
    string Display = "hiddenLines");

/// <summary>Layout dimension parameters ("LayoutDimensionParameters.txt"): the model-side dimension parameters,
/// the print-scale factor the baker applies to measured values, and the output text height.</summary>
public sealed record LayoutDimensionParameters(
    DimensionParameters Dimension,
    double ValueScale = 1.0,
    double TextHeight = 2.5);

/// <summary>Parameters for the layout_create Verb — builds the file's initial layout
/// (named; a paper page plus the view frames scaled to place it; optionally the baked
/// objects and dimensions).</summary>
public sealed record LayoutCreateParameters(
    string Name,
    double Width,
    double Height,
    LayoutViewParameters[] Views,
    GeometryDefinition[] Objects,
    LayoutDimensionParameters[] Dimensions);

/// <summary>layout_activate — switch to the named layout; empty Name returns to model space.</summary>
public sealed record LayoutActivateParameters(string Name);
