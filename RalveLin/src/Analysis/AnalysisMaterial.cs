using System;
using System.Collections.Generic;
using System.Threading;
namespace RalveLin.Analysis;

/// <summary>
/// A material for analysis: elastic, thermal and density values with where they come from.
/// Units: E in N/mm² (MPa), density in kg/m³, conductivity in W/(m·K), specific heat in
/// J/(kg·K), expansion in 10⁻⁶/K.
/// </summary>
public sealed partial class AnalysisMaterial
{
    public string Id { get; set; } = "";
    public string Name { get; set; } = "";
    public double YoungModulus { get; set; } = 200000;
    public double PoissonRatio { get; set; } = 0.3;
    public double Density { get; set; } = 7850;
    public double Conductivity { get; set; } = 50;
    public double SpecificHeat { get; set; } = 460;
    public double ExpansionMicro { get; set; } = 12;
    public string Source { get; set; } = "";
    public string Condition { get; set; } = "";
    public string Notes { get; set; } = "";

    /// <summary>Conductivity in W/(mm·K), for models in millimetres.</summary>
    public double ConductivityPerMillimeter => Conductivity / 1000.0;

    public AnalysisMaterial Copy() => (AnalysisMaterial)MemberwiseClone();

    /// <summary>Throws ArgumentException when a value can't be used for analysis.</summary>
    public void Validate()
    {
        if (!double.IsFinite(YoungModulus) || YoungModulus <= 0) throw new ArgumentException("ヤング率は正の数にしてください。");
        if (!double.IsFinite(PoissonRatio) || PoissonRatio <= -1 || PoissonRatio >= 0.5) throw new ArgumentException("ポアソン比は-1より大きく0.5より小さくしてください。");
        if (!double.IsFinite(Density) || Density <= 0) throw new ArgumentException("密度は正の数にしてください。");
        if (!double.IsFinite(Conductivity) || Conductivity <= 0) throw new ArgumentException("熱伝導率は正の数にしてください。");
        if (!double.IsFinite(SpecificHeat) || SpecificHeat <= 0) throw new ArgumentException("比熱は正の数にしてください。");
        if (!double.IsFinite(ExpansionMicro)) throw new ArgumentException("線膨張係数を確認してください。");
    }
}
