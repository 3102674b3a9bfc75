using System.Text.Encodings.Web;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace CyneVia.Api;

// =============================================================================
// Sheet-metal domain types (sheetmetal.add_corner, sheetmetal.add_flat_pattern,
// sheetmetal.add_loft_piece).
// =============================================================================

/// <summary>Outside edge kind in a corner relief.</summary>
public enum SheetCornerKind
{
    /// <summary>
    /// Square is the first member, so it holds value 0 and is what default(SheetCornerKind) gives;
    /// SheetCornerParameters also uses it as the default Kind. Moving another member above it would
    /// change both.
    /// </summary>
    Square,
    /// <summary>
    /// Round holds value 1. Any integer form of this enum relies on the member order, so new kinds
    /// belong after this one.
    /// </summary>
    Round
}

/// <summary>Pattern generation mode for a loft piece.</summary>
public enum SheetFormingMode
{
    /// <summary>
    /// Thickness is the first member and holds value 0, so default(SheetFormingMode) is Thickness.
    /// SheetLoftDimensions does not use that value as its default; it sets MidSurface explicitly.
    /// </summary>
    Thickness,
    /// <summary>
    /// MidSurface is the default FormingMode in SheetLoftDimensions, so a loft piece built with no
    /// forming mode uses this. Its value is 1, and reordering the members would change it.
    /// </summary>
    MidSurface
}

/// <summary>How a panel is oriented to the flat pattern X axis.</summary>
public enum SheetSeamMode { Gap, DevelopWidth, Angle, ToZeroSeam }

// ---------------------------------------------------------------- corner relief

/// <summary>Parameters for sheetmetal.add_corner.</summary>
/// <param name="EntityId">Evaluated body.</param>
/// <param name="Faces">Faces of the corner (wire entity ids).</param>
/// <param name="Gap">Relief gap (mm).</param>
/// <param name="Kind">Outside edge kind.</param>
public sealed record SheetCornerParameters(
    string EntityId,
    SubobjectRef[] Faces,
    double Gap,
    SheetCornerKind Kind = SheetCornerKind.Square);

// ---------------------------------------------------------- flat pattern sheet

/// <summary>Parameters for sheetmetal.add_flat_pattern.</summary>
/// <param name="EntityId">Evaluated body.</param>
/// <param name="Placement">Origin of the pattern sheet as created, in millimetres.</param>
/// <param name="BendLines">Create the bend-line layer (default true).</param>
/// <param name="Annotations">Create the annotation layer (default true).</param>
/// <param name="BendTable">Create the bend-table object (default false).</param>
public sealed record SheetFlatPatternParameters(
    string EntityId,
    Point3 Placement,
    bool BendLines = true,
    bool Annotations = true,
    bool BendTable = false);

// ------------------------------------------------------------- loft generator

/// <summary>
/// Section dimensions for sheetmetal.add_loft_piece.
/// </summary>
/// <param name="Kind">Loft piece kind.</param>
/// <param name="FormingMode">Pattern generation mode.</param>
/// <param name="BottomRadius">Arc radius of the bottom opening (mm).</param>
/// <param name="TopRadius">Arc radius of the top opening (mm).</param>
/// <param name="Height">Total height of the piece (mm).</param>
/// <param name="BottomWidth">Bottom opening width (mm).</param>
/// <param name="BottomDepth">Bottom opening depth (mm).</param>
/// <param name="TopWidth">Top opening width (mm).</param>
/// <param name="TopDepth">Top opening depth (mm).</param>
/// <param name="CornerRadius">Corner radius (mm).</param>
/// <param name="TopCornerRadius">Top corner radius (mm).</param>
/// <param name="OffsetX">Offset along X (mm).</param>
/// <param name="OffsetY">Offset along Y (mm).</param>
/// <param name="SeamGap">Seam gap (mm).</param>
/// <param name="Segments">Arc segment count.</param>
/// <param name="SeamMode">Flat pattern panel orientation mode.</param>
/// <param name="SeamAngle">Angle mode: direction angle of the seam lines, degrees.</param>
/// <param name="Angle">Arc angle, degrees (default 350).</param>
/// <param name="Origin">Local placement of the piece; identity when null.</param>
public sealed record SheetLoftDimensions(
    SheetLoftKind Kind = SheetLoftKind.Elbow,
    SheetFormingMode FormingMode = SheetFormingMode.MidSurface,
    double BottomRadius = 30,
    double TopRadius = 20,
    double Height = 50,
    double BottomWidth = 80,
    double BottomDepth = 60,
    double TopWidth = 50,
    double TopDepth = 40,
    double CornerRadius = 5,
    double TopCornerRadius = 5,
    double OffsetX = 0,
    double OffsetY = 0,
    double SeamGap = 1,
    int Segments = 32,
    SheetSeamMode SeamMode = SheetSeamMode.Gap,
    double SeamAngle = 0,
    double Angle = 350,
    Point3? Origin = null);

/// <summary>Parameters for sheetmetal.add_loft_piece.</summary>
public sealed record SheetLoftParameters(
    SheetRules Rules,
    SheetLoftDimensions Dimensions,
    string? EntityId = null);
