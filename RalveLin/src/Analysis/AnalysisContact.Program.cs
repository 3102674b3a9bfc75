namespace RalveLin.Analysis;

public sealed partial class AnalysisContact
{
    /// <summary>False when the user excluded this contact: the bodies are not joined there.</summary>
    public bool Enabled { get; set; } = true;

    /// <summary>The outline of the contact area (polylines of x, y, z points) for highlighting it in a preview.</summary>
    public double[][] Outline { get; set; } = [];
}
