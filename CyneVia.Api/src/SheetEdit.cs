namespace CyneVia.Api;

// Parameter records for sheet form and bend commands.

/// <summary>Dimensions for adding a form to a sheet — headless replacement for forms.html/js.</summary>
/// <param name="Kind">Form kind: 0=circleTool, 1=squareTool, 2=squareHole, 3=cornerTear,
/// 4=cornerFold, 5=keyhole.</param>
/// <param name="Diameter">The diameter for circleTool forms or the long-side diameter for
/// keyhole forms.</param>
/// <param name="Height">The reserved form-list height value. Native form recipes currently
/// choose cutting, punching, or no-form behavior from the requested Kind.</param>
/// <param name="RootRadius">The curved fillet radius. Use values below half the width for square
/// and half the diameter for circle forms.</param>
/// <param name="CrownRadius">The crowned or bulged outline radius.</param>
/// <param name="Span">The width or major span. Keyhole forms also use this value as the short
/// major diameter.</param>
/// <param name="PilotDiameter">The lance piercing punch diameter.</param>
/// <param name="Suppressed">True when the form stays in the definition as muted history.</param>
public sealed record SheetFormDimensions(
    int Kind, double Diameter = 6, double Height = 4, double RootRadius = 1,
    double CrownRadius = 2, double Span = 10, double PilotDiameter = 4, bool Suppressed = false)
{
    /// <summary>The corner-form and relief-hole radius in document units.</summary>
    public double CornerRadius { get; init; } = 1;

    /// <summary>The diameter of the finish hole cut into each fold-end flat tab; a value at or
    /// below zero gives no finish hole.</summary>
    public double BridgeHoleDiameter { get; init; }

    /// <summary>The planned wall-opening angle in degrees.</summary>
    public double WallAngleDegrees { get; init; } = 90;
}

/// <summary>Parameters for <c>sheetform</c>.</summary>
/// <param name="EntityId">The latest sheet solid to suppress and replace.</param>
/// <param name="Face">The sheet face or a face of the level feature being edited.</param>
/// <param name="Center">The form center or edited parent-space origin.</param>
/// <param name="Dimensions">Form dimensions; values of zero or below select native defaults.</param>
/// <param name="RotationDegrees">The rotation about the sheet normal in degrees. Use 0 when the
/// caller omits it.</param>
/// <param name="Reverse">True to reverse the form direction.</param>
public sealed record SheetFormParameters(
    string EntityId, SubobjectRef Face, Point3 Center, SheetFormDimensions Dimensions,
    double RotationDegrees = 0, bool Reverse = false);

/// <summary>Parameters for <c>sheeteditform</c>.</summary>
/// <param name="EntityId">The sheet solid to edit.</param>
/// <param name="FormId">The persistent form identity to modify or suppress.</param>
/// <param name="Dimensions">Replacement dimensions for the form.</param>
/// <param name="Delete">True to remove the form from the record.</param>
public sealed record SheetEditFormParameters(
    string EntityId, string FormId, SheetFormDimensions Dimensions, bool Delete = false);

/// <summary>Parameters for <c>sheetmanagebend</c>.</summary>
/// <param name="EntityId">The sheet solid.</param>
/// <param name="BendIndex">Target fold index.</param>
/// <param name="Operation">0 delete, 1 move down, 2 group child.</param>
/// <param name="ParentIndex">Optional parent fold index for operation 2.</param>
public sealed record SheetManageBendParameters(string EntityId, int BendIndex, int Operation, int ParentIndex = -1);

/// <summary>Rectangle bounds produced by the planner.</summary>
/// <param name="Left">Left layout bound in document units.</param>
/// <param name="Right">Right layout bound in document units.</param>
/// <param name="Bottom">Bottom layout bound in document units.</param>
/// <param name="Top">Top layout bound in document units.</param>
public sealed record LayoutRectangle(double Left, double Right, double Bottom, double Top);
