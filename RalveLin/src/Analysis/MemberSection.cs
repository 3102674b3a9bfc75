namespace RalveLin.Analysis;

/// <summary>
/// The section of the members (and the simple beam's length and loads): area, moments of
/// inertia, torsion constant and rotation of the section about the member axis.
/// </summary>
public sealed class MemberSection
{
    public double Area { get; set; } = 100;
    public double Iy { get; set; } = 1000;
    public double Iz { get; set; } = 1000;
    public double Torsion { get; set; } = 1000;
    public double RotationDegrees { get; set; }
    /// <summary>Length of the simple beam.</summary>
    public double Length { get; set; } = 1000;
    /// <summary>Point load at the middle of the simple beam (N, downwards).</summary>
    public double PointLoad { get; set; }
    /// <summary>Uniform load on the simple beam (N/mm, downwards).</summary>
    public double UniformLoad { get; set; }
}
