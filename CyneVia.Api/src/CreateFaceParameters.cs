namespace CyneVia.Api
{
  /// <summary>
  /// Parameters for the CreateFace API command.
  /// </summary>
  public sealed record CreateFaceParameters(
    string EntityId,
    bool DeleteSource = false
  );
}
