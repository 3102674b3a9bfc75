namespace RalveLin.Analysis;

/// <summary>
/// The result of a member analysis: per node the displacements and reactions, per member the end
/// forces, the relative residual of the equilibrium and a summary line.
/// </summary>
public sealed partial class MemberResult
{
    public double[][] Displacements { get; set; } = [];
    public double[][] Reactions { get; set; } = [];
    public double[][] EndForces { get; set; } = [];
    public double RelativeResidual { get; set; }
    public string Summary { get; set; } = "";
}
