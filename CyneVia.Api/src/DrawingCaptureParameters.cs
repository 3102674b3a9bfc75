/*
 * Carries a capture's file path, optional layout, width, height and overwrite choice.
 */
namespace CyneVia.Api;

public sealed record DrawingCaptureParameters(
    string FilePath,
    string? LayoutName = null,
    int Width = 1600,
    int Height = 1100,
    bool Overwrite = false);
