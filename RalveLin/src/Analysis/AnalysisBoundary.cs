namespace RalveLin.Analysis;

/// <summary>
/// A boundary element of a mesh (a face, an edge or a node) with the group (CAD face, edge or
/// vertex) it belongs to and the body it bounds. Node numbers are positions in the mesh's Points.
/// </summary>
public sealed class AnalysisBoundary
{
    public int Group { get; set; }
    public int[] Nodes { get; set; } = [];
    /// <summary>The 1-based body (solid) number; 0 if unknown.</summary>
    public int Body { get; set; }
}
