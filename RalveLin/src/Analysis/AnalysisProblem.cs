/*
 * Holds the input of an analysis run: settings, a shared material or one material per mesh body,
 * the conditions and an optional mesh. ElementMaterial relies on the body indices that
 * ValidateMaterials checks, so validation should come first.
 */
namespace RalveLin.Analysis;

/// <summary>
/// Describes an analysis problem.
/// </summary>
public sealed class AnalysisProblem
{
    public int Version { get; set; } = 1;
    public string Kind { get; set; } = "elastic";
    public AnalysisSettings Settings { get; set; } = new();
    public AnalysisMaterial Material { get; set; } = new();
    public AnalysisMaterial[] BodyMaterials { get; set; } = Array.Empty<AnalysisMaterial>();
    public List<AnalysisCondition> Conditions { get; set; } = new();
    public AnalysisMesh? Mesh { get; set; }

    /// <summary>
    /// ElementBodies holds 1-based body indices, so body 1 maps to BodyMaterials[0]. With an empty
    /// BodyMaterials array, every element falls back to Material.
    /// </summary>
    public AnalysisMaterial ElementMaterial(int element) =>
        BodyMaterials.Length == 0 ? Material : BodyMaterials[Mesh!.ElementBodies[element] - 1];

    public void ValidateMaterials()
    {
        Material.Validate();
        // Per-body materials, when present, must match the body count, and every element must
        // carry a body index.
        if (BodyMaterials is null ||
            BodyMaterials.Length != 0 &&
            (BodyMaterials.Length != Mesh!.BodyNames.Length || Mesh.ElementBodies.Length != Mesh.Elements.Length))
            throw new ArgumentException("ソリッドと材料の対応が不正です。材料を設定し直してください。");
        // A mesh with several bodies cannot rely on the single shared material.
        if (Mesh!.BodyNames.Length > 1 && BodyMaterials.Length == 0)
            throw new ArgumentException("ソリッドごとの材料を設定してください。");
        foreach (var material in BodyMaterials)
            (material ?? throw new ArgumentException("材料が未設定のソリッドがあります。")).Validate();
    }
}
