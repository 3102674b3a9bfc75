namespace CyneVia.Api;

/// <summary>
/// Loft piece kind. The values are the kernel's LoftKind numbers (SheetMetalRollData.LoftKind):
/// Elbow is 0, so it is what default(SheetLoftKind) gives; the order must not change.
/// </summary>
public enum SheetLoftKind { Elbow, CircleToCircle, RoundedRectangleToCircle, RoundedRectangleToRoundedRectangle }
