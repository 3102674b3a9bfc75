/*
 * Describes a label placed on a face at a center point, with optional text or image.
 */
namespace CyneVia.Api;

/// <summary>
/// When omitted, optional arguments take the defaults shown: a 30 by 10 unrotated label in add
/// mode.
/// </summary>
public sealed record SurfaceLabelParameters(
    SubobjectRef Face,
    Point3 Center,
    double Width = 30,
    double Height = 10,
    double RotationDegrees = 0,
    string? Text = null,
    string? ImagePath = null,
    string FontName = "Yu Gothic",
    string Color = "000000",
    string Mode = "add",
    string? LabelId = null);
