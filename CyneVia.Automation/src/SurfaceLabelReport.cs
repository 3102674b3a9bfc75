namespace CyneVia.Automation;

/// <summary>One surface label as the surfaceLabels query reports it.</summary>
internal sealed record SurfaceLabelReport<TId, TText, TImage, TFont, TColor, TWidth, THeight, TRotation, TCenter, TSurface>(
    TId Id, TText Text, TImage ImageName, TFont FontName, TColor ColorArgb, TWidth Width, THeight Height,
    TRotation RotationDegrees, TCenter Center, TSurface SurfaceType);
