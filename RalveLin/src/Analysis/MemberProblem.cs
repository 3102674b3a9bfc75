using System;
using System.Collections.Generic;
using System.Threading;
namespace RalveLin.Analysis;

/// <summary>
/// A member (frame or truss) model: nodes, members between them, supports and loads, the
/// material and the section; or a beam definition that the beam analysers solve.
/// </summary>
public sealed class MemberProblem
{
    /// <summary>2 or 3.</summary>
    public int Dimension { get; set; } = 2;
    /// <summary>Members carry axial force only.</summary>
    public bool Truss { get; set; }
    /// <summary>The model is a simply supported beam made from the section's length and loads.</summary>
    public bool SimpleBeam { get; set; }
    public double[][] Points { get; set; } = [];
    /// <summary>Each member as the indices of its two nodes.</summary>
    public int[][] Members { get; set; } = [];
    public List<MemberNodeCondition> Conditions { get; set; } = new();
    public List<MemberDistributedLoad> DistributedLoads { get; set; } = new();
    public AnalysisMaterial Material { get; set; } = new();
    public MemberSection Section { get; set; } = new();
    /// <summary>When set, the beam analysers solve this definition instead of the member model.</summary>
    public BeamDefinition2D? Beam { get; set; }
}
