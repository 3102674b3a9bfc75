namespace CyneVia.Api
{
  /// <summary>
  /// Parameters for the Chamfer API command.
  /// </summary>
  public sealed record ChamferParameters(
    string EntityId,
    SubobjectRef ReferenceFace,
    SubobjectRef[] Edges,
    double Distance1,
    double Distance2
  );
}
