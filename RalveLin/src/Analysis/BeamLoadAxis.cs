namespace RalveLin.Analysis;

/// <summary>
/// The axis a beam load acts along: the global axes or the beam's local axes.
/// </summary>
public enum BeamLoadAxis
{
    Global,
    Local
}
