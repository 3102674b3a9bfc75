namespace CyneVia.Api
{
  /// <summary>
  /// Parameters for the FaceOffset API command.
  /// </summary>
  public sealed record FaceOffsetParameters(
    string EntityId,
    SubobjectRef[] Faces,
    double Distance
  );
}
