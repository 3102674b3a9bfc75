/*
 * Writes elastic analysis results as comma-separated text: one row per support reaction with node
 * coordinates, force components and magnitude, and one row per element with its strains and
 * equivalent strain. Each writer checks its data before writing the header, and all numbers share
 * one invariant-culture formatter.
 */
using System.Globalization;
using System.IO;

namespace RalveLin.Analysis;

public static class AnalysisResultExport
{
    /// <summary>
    /// G17 with the invariant culture writes doubles so they read back exactly and always use a dot
    /// as the decimal separator.
    /// </summary>
    static string Number(double value) => value.ToString("G17", CultureInfo.InvariantCulture);
    public static void WriteReactionsCsv(TextWriter writer, AnalysisMesh mesh, AnalysisResult result)
    {
        // Throws before any output, so nothing partial reaches the writer.
        if (result.Kind != "elastic" || result.NodeReactions.Length == 0)
            throw new InvalidOperationException("反力データがありません。線形応力解析を再実行してください。");
        writer.WriteLine("Node (1-based),X (mm),Y (mm),Z (mm),Rx (N),Ry (N),Rz (N),Magnitude (N)");
        foreach (AnalysisNodeReaction reaction in result.NodeReactions)
        {
            double[] point = mesh.Points[reaction.Node];
            // Mesh nodes are zero-based, so node 0 prints as 1; 2D meshes print Rz as 0, while the
            // magnitude sums every stored component.
            writer.WriteLine((reaction.Node + 1).ToString(CultureInfo.InvariantCulture) + "," +
                string.Join(",", new[] { point[0], point[1], point[2],
                    reaction.Values[0], reaction.Values[1], mesh.Dimension == 3 ? reaction.Values[2] : 0,
                    Math.Sqrt(reaction.Values.Sum(value => value * value)) }.Select(Number)));
        }
    }

    public static void WriteStrainsCsv(TextWriter writer, AnalysisMesh mesh, AnalysisResult result)
    {
        // Strain rows require one strain array and one equivalent strain per element.
        if (result.Kind != "elastic" || result.ElementStrains.Length != mesh.Elements.Length ||
            result.EquivalentStrains.Length != mesh.Elements.Length)
            throw new InvalidOperationException("ひずみデータがありません。線形応力解析を再実行してください。");
        writer.WriteLine("Element (1-based),Exx (mm/mm),Eyy (mm/mm),Ezz (mm/mm),GammaXY (mm/mm),GammaYZ (mm/mm),GammaXZ (mm/mm),EquivalentElasticStrain (mm/mm)");
        for (int element = 0; element < mesh.Elements.Length; element++)
            writer.WriteLine((element + 1).ToString(CultureInfo.InvariantCulture) + "," +
                string.Join(",", result.ElementStrains[element].Append(result.EquivalentStrains[element]).Select(Number)));
    }
}
