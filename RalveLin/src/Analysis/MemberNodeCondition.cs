namespace RalveLin.Analysis;

/// <summary>
/// Supports (fixed degrees of freedom) and loads at one node of a member model.
/// </summary>
public class MemberNodeCondition
{
    public int Node { get; set; }
    public bool FixX { get; set; }
    public bool FixY { get; set; }
    public bool FixZ { get; set; }
    public bool FixRX { get; set; }
    public bool FixRY { get; set; }
    public bool FixRZ { get; set; }
    public double FX { get; set; }
    public double FY { get; set; }
    public double FZ { get; set; }
    public double MX { get; set; }
    public double MY { get; set; }
    public double MZ { get; set; }
}
