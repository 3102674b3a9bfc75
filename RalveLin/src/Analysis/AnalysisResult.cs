/*
 * Carries a solver run's output: nodal and element values, reactions, strains, convergence and
 * timing figures, and, for thermal runs, a series of frames with temperatures and power terms.
 */
namespace RalveLin.Analysis;

/// <summary>
/// Solver result of an analysis run.
/// </summary>
public sealed class AnalysisResult
{
    /// <summary>
    /// Strings and arrays default to empty rather than null, so a fresh result can be read without
    /// null checks.
    /// </summary>
    public string Kind { get; set; } = "";
    public double[][] Values { get; set; } = Array.Empty<double[]>();
    public double[][] ElementValues { get; set; } = Array.Empty<double[]>();
    public double[] Reaction { get; set; } = Array.Empty<double>();
    public AnalysisNodeReaction[] NodeReactions { get; set; } = Array.Empty<AnalysisNodeReaction>();
    public double[][] ElementStrains { get; set; } = Array.Empty<double[]>();
    public double[] EquivalentStrains { get; set; } = Array.Empty<double>();
    public string Summary { get; set; } = "";
    public double RelativeResidual { get; set; }
    public int Iterations { get; set; }
    public double Seconds { get; set; }
    public double AssemblySeconds { get; set; }
    public double EquationSeconds { get; set; }
    /// <summary>
    /// These nullable values stay null unless set, which keeps an absent value distinct from zero.
    /// </summary>
    public double? ThermalTime { get; set; }
    public double? ThermalScaleMinimum { get; set; }
    public double? ThermalScaleMaximum { get; set; }
    /// <summary>
    /// Each frame records a time with its temperatures and heat-balance terms.
    /// </summary>
    public AnalysisThermalFrame[] ThermalFrames { get; set; } = Array.Empty<AnalysisThermalFrame>();
    public string ThermalBoundarySummary { get; set; } = "";
}

public sealed class AnalysisThermalFrame
{
    public double Time { get; set; }
    public double[] Temperatures { get; set; } = Array.Empty<double>();
    public double StoredHeat { get; set; }
    public double InputPower { get; set; }
    public double ConvectionPower { get; set; }
    public double PrescribedPower { get; set; }
}

public sealed class AnalysisNodeReaction
{
    /// <summary>
    /// Pairs a node index with that node's reaction components.
    /// </summary>
    public int Node { get; set; }
    public double[] Values { get; set; } = Array.Empty<double>();
}
