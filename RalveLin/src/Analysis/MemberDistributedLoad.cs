namespace RalveLin.Analysis;

/// <summary>
/// A load on one member, varying linearly from its start to its end (N/mm).
/// </summary>
public sealed class MemberDistributedLoad
{
    /// <summary>Index of the member (or span).</summary>
    public int Member { get; set; }
    public double Start { get; set; }
    public double End { get; set; }
}
