namespace RalveLin.Analysis;

/// <summary>
/// A contact (joint face) between two bodies of an assembly, found before meshing.
/// </summary>
public sealed partial class AnalysisContact
{
    /// <summary>The boundary group of the contact faces.</summary>
    public int Group { get; set; }
    /// <summary>The 1-based numbers of the two bodies.</summary>
    public int Body1 { get; set; }
    public int Body2 { get; set; }
    /// <summary>Area of the contact in mm².</summary>
    public double Area { get; set; }
}
