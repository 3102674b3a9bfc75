namespace CyneVia.Api
{
  /// <summary>
  /// Parameters for the Sew API command.
  /// </summary>
  public sealed record SewParameters(
    string[] EntityIds
  );
}
