/*
 * Holds a quadratic finite-element mesh: node coordinates, element connectivity, per-element solid
 * numbers, contacts, boundary faces and edges, vertex nodes and a local frame. Validate checks
 * that these arrays agree with each other and throws ArgumentException at the first mismatch. The
 * element kind is read from the first element's node count.
 */
using System.Text.Json.Serialization;

namespace RalveLin.Analysis;

/// <summary>解析モデルをFEM計算用の二次要素へ分割した結果。節点番号はPoints配列の位置に対応する。</summary>
public sealed class AnalysisMesh
{
 public int Dimension { get; set; }
 public double[][] Points { get; set; } = [];
 public int[][] Elements { get; set; } = [];
 /// <summary>要素ごとの1始まりのソリッド番号。</summary>
 public int[] ElementBodies { get; set; } = [];
 public string[] BodyNames { get; set; } = [];
 public AnalysisContact[] Contacts { get; set; } = [];
 /// <summary>ソリッドごとの表面。</summary>
 public AnalysisBoundary[] BodySurfaces { get; set; } = [];
 public AnalysisBoundary[] Boundaries { get; set; } = [];
 public AnalysisBoundary[] EdgeBoundaries { get; set; } = [];
 public int[] VertexNodes { get; set; } = [];
 public double[] Origin { get; set; } = new double[3];
 public double[] AxisX { get; set; } = [1,0,0];
 public double[] AxisY { get; set; } = [0,1,0];
 public bool FeaturesFromCad { get; set; }
 /// <summary>四角形を対角線で2つの三角形に切った数。</summary>
 public int TrianglePairCount { get; set; }
 /// <summary>四角形をそのまま格子化したか。</summary>
 public bool UsesRectangularGrid { get; set; }
 /// <summary>
 /// Only the first element is checked. Ten nodes marks quadratic tetrahedra, and Validate then
 /// requires every element to have 10.
 /// </summary>
 [JsonIgnore] public bool UsesTetrahedra => Dimension == 3 && Elements.Length > 0 && Elements[0].Length == 10;
 /// <summary>
 /// The degree-of-freedom ceiling is 600000 for tetrahedral meshes and 180000 for all other meshes,
 /// 2D included.
 /// </summary>
 [JsonIgnore] public int MaximumDegreesOfFreedom => UsesTetrahedra ? 600000 : 180000;
 public string SourceSignature { get; set; } = "";

 public void Validate()
 {
  if (Dimension is not (2 or 3)) throw new ArgumentException("解析の次元が不正です。");
  if (Points.Length == 0 || Elements.Length == 0) throw new ArgumentException("メッシュが空です。");
  // Body numbers are optional. When given, there must be one per element and each must be at least
  // 1; the upper bound against BodyNames is skipped when BodyNames is empty.
  if (ElementBodies.Length != 0 && (ElementBodies.Length != Elements.Length || ElementBodies.Any(i => i < 1 || (BodyNames.Length != 0 && i > BodyNames.Length))))
   throw new ArgumentException("要素とソリッドの対応が不正です。");
  // With two or more solids, each element must state which solid it belongs to.
  if (BodyNames.Length > 1 && ElementBodies.Length == 0) throw new ArgumentException("ソリッドの材料領域がありません。");
  foreach (var c in Contacts)
   if (c.Group < 1 || c.Body1 < 1 || c.Body2 < 1 || c.Body1 > BodyNames.Length || c.Body2 > BodyNames.Length || c.Body1 == c.Body2 || !double.IsFinite(c.Area) || c.Area <= 0)
    throw new ArgumentException("接合面とソリッドの対応が不正です。");
  if (Points.Any(p => p.Length != 3 || p.Any(x => !double.IsFinite(x)))) throw new ArgumentException("メッシュ座標が不正です。");
  // Elements need 8 nodes in 2D, 10 for tetrahedra and 20 otherwise; the boundary faces below need
  // 3, 6 or 8 nodes to match.
  int expected = Dimension == 2 ? 8 : UsesTetrahedra ? 10 : 20;
  foreach (var e in Elements)
   if (e.Length != expected || e.Distinct().Count() != expected || e.Any(i => i < 0 || i >= Points.Length))
    throw new ArgumentException("要素の節点が不正です。");
  foreach (var b in Boundaries)
   if (b.Nodes.Length != (Dimension == 2 ? 3 : UsesTetrahedra ? 6 : 8) || b.Nodes.Distinct().Count() != b.Nodes.Length || b.Nodes.Any(i => i < 0 || i >= Points.Length))
    throw new ArgumentException("境界の節点が不正です。");
  // Edge boundaries are accepted only in 3D, and each carries exactly three distinct nodes.
  foreach (var e in EdgeBoundaries)
   if (Dimension != 3 || e.Group <= 0 || e.Nodes.Length != 3 || e.Nodes.Distinct().Count() != 3 || e.Nodes.Any(i => i < 0 || i >= Points.Length))
    throw new ArgumentException("稜線の節点が不正です。");
  foreach (var b in BodySurfaces)
   if (Dimension != 3 || b.Body is < 1 || b.Body > BodyNames.Length || b.Nodes.Length != (UsesTetrahedra?6:8) || b.Nodes.Distinct().Count() != b.Nodes.Length || b.Nodes.Any(i=>i<0||i>=Points.Length)) throw new ArgumentException("ソリッド表面の節点が不正です。");
  // An empty VertexNodes passes; otherwise its entries must be distinct, valid node indices.
  if (VertexNodes.Distinct().Count() != VertexNodes.Length || VertexNodes.Any(i => i < 0 || i >= Points.Length)) throw new ArgumentException("頂点の節点が不正です。");
 }
}
