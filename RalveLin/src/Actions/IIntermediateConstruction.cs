namespace RalveLin.Actions
{
    /// <summary>
    /// An action that runs on top of another one only to supply a value (e.g. a point); the
    /// action below stays and continues when it ends.
    /// </summary>
    public interface IIntermediateConstruction
    {
    }
}
