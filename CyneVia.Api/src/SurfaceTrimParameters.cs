namespace CyneVia.Api
{
  /// <summary>
  /// Parameters for the SurfaceTrim API command.
  /// </summary>
  public sealed record SurfaceTrimParameters(
    SubobjectRef Target,
    SubobjectRef Cutter
  );
}
