namespace RalveLin.Analysis;

public sealed partial class MemberResult
{
    /// <summary>For a single beam: the position along the beam (mm from its start) of each node, in node order.</summary>
    public double[] BeamStations { get; set; } = [];

    /// <summary>For a single beam: the diagram points (deflection, shear, moment, stress along the beam); null when there is none.</summary>
    public BeamDiagramPoint[] Diagram { get; set; }
}
