namespace CyneVia.Api
{
  /// <summary>
  /// Parameters for the RemoveFaces API command.
  /// </summary>
  public sealed record RemoveFacesParameters(
    string EntityId,
    SubobjectRef[] Faces
  );
}
