namespace CyneVia.Api
{
  /// <summary>
  /// Sheet metal rules used by sheet commands.
  /// </summary>
  public sealed record SheetRules(
    double Thickness = 1.0,
    double Radius = 1.0,
    double KFactor = 0.4,
    int ReliefType = 0,
    double ReliefWidth = 1.0,
    double ReliefDepth = 2.0
  );

  /// <summary>
  /// Parameters for the SheetPlate API command.
  /// </summary>
  public sealed record SheetPlateParameters(
    string ProfileId,
    SheetRules Rules,
    int ThicknessSide = 0
  );
}
