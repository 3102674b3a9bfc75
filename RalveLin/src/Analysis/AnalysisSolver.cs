/*
 * Turns a validated mesh problem into finite element results for linear elasticity or for heat
 * conduction. Solve checks the input and passes it to SolveElastic or SolveHeat. Each of these
 * integrates every element with Points, Shape and Gradient, sums the upper triangle of the
 * symmetric matrix into a dictionary through Add, and turns the conditions into a load vector and
 * a set of prescribed values, using BoundaryPoints over edges and faces. BuildSystem hands the
 * entries to AnalysisSparseSystem, and SolvePrescribed moves the prescribed values to the
 * right-hand side before solving. The dictionary is kept afterwards, because Multiply uses it
 * again for reactions and heat balances.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
namespace RalveLin.Analysis;

/// <summary>
/// The finite element solver for the quadratic meshes.
/// </summary>
/// <remarks>
/// Units are those of the model: mm, N, N/mm² (MPa); heat in W, conductivity in W/(mm·K) and the heat capacity
/// ρ·c in J/(mm³·K). Elements are 8-node serendipity quadrilaterals (2D, plate thickness from the settings) and
/// 10-node tetrahedra (3D). "elastic" solves the linear static displacements, "heat" the steady temperatures or,
/// with TransientThermal, the temperatures over time by backward Euler steps.
/// </remarks>
public static class AnalysisSolver
{
    /// <summary>
    /// The three-point Gauss–Legendre rule on [-1, 1], at 0 and ±√(3/5), is exact for polynomials
    /// up to degree five.
    /// </summary>
    private static readonly double[] GaussPoints = { -0.7745966692414834, 0, 0.7745966692414834 };
    /// <summary>
    /// The weights add up to 2, the length of the reference interval.
    /// </summary>
    private static readonly double[] GaussWeights = { 5.0 / 9, 8.0 / 9, 5.0 / 9 };

    /// <summary>
    /// The mesh, settings, materials and every condition are checked before any assembly, so an
    /// input error ends as an ArgumentException carrying a message for the user.
    /// </summary>
    public static AnalysisResult Solve(AnalysisProblem problem, CancellationToken cancellation, Action<string>? progress = null)
    {
        var clock = Stopwatch.StartNew();
        var mesh = problem.Mesh ?? throw new ArgumentException("メッシュがありません。メッシュを作成してください。");
        mesh.Validate();
        problem.Settings.Validate();
        problem.ValidateMaterials();
        // In 3D only quadratic tetrahedra are handled, so any other 3D mesh is refused here rather
        // than failing later in Shape.
        if (mesh.Dimension == 3 && !mesh.UsesTetrahedra) throw new ArgumentException("この要素の種類は解析できません。メッシュを作成し直してください。");
        // Any kind other than "heat" or "elastic" is refused, and the comparison is
        // case-sensitive.
        bool heat = problem.Kind == "heat";
        if (!heat && problem.Kind != "elastic") throw new ArgumentException("解析の種類が不正です。");
        if (heat) problem.Settings.ValidateThermal();
        // Each condition is checked against the mesh and the analysis kind before assembly is
        // announced.
        foreach (var c in problem.Conditions) AnalysisSelection.ValidateKind(mesh, c, heat);
        progress?.Invoke("剛性行列を作成しています");
        return heat ? SolveHeat(problem, mesh, cancellation, progress, clock) : SolveElastic(problem, mesh, cancellation, progress, clock);
    }

    /// <summary>Derivatives of the element's shape functions at the local point <paramref name="xi"/> in global
    /// coordinates ([axis, node]); returns the Jacobian determinant.</summary>
    public static double Gradient(int dimension, double[][] points, int[] connectivity, double[] xi, out double[,] derivatives)
    {
        // The Jacobian is J[a, b] = Σ_k ∂N_k/∂ξ_a · x_k,b, the derivative of global coordinate b
        // with respect to local coordinate a.
        Shape(dimension, connectivity.Length, xi, out _, out var local);
        var j = new double[dimension, dimension];
        for (int a = 0; a < dimension; a++)
            for (int b = 0; b < dimension; b++)
                for (int k = 0; k < connectivity.Length; k++) j[a, b] += local[a, k] * points[connectivity[k]][b];
        double det; var inverse = new double[dimension, dimension];
        if (dimension == 2)
        {
            // In 2D the inverse is the swapped diagonal and the negated off-diagonal entries,
            // divided by the determinant.
            det = j[0, 0] * j[1, 1] - j[0, 1] * j[1, 0];
            inverse[0, 0] = j[1, 1] / det; inverse[0, 1] = -j[0, 1] / det; inverse[1, 0] = -j[1, 0] / det; inverse[1, 1] = j[0, 0] / det;
        }
        else
        {
            det = j[0, 0] * (j[1, 1] * j[2, 2] - j[1, 2] * j[2, 1]) - j[0, 1] * (j[1, 0] * j[2, 2] - j[1, 2] * j[2, 0]) + j[0, 2] * (j[1, 0] * j[2, 1] - j[1, 1] * j[2, 0]);
            // The cyclic indices (c+1)%3 and (c+2)%3 give the signed cofactor directly, so no
            // separate sign factor is needed. For r = c = 0 the entry is (j11·j22 − j12·j21)/det.
            for (int r = 0; r < 3; r++)
                for (int c = 0; c < 3; c++)
                {
                    // Cofactor of (c, r) over the determinant gives the inverse.
                    int r1 = (c + 1) % 3, r2 = (c + 2) % 3, c1 = (r + 1) % 3, c2 = (r + 2) % 3;
                    inverse[r, c] = (j[r1, c1] * j[r2, c2] - j[r1, c2] * j[r2, c1]) / det;
                }
        }
        // A folded or flat element has no positive Jacobian; it must fail before the equations are built.
        if (!double.IsFinite(det) || det <= 0) throw new ArgumentException("形状の崩れた要素があります。メッシュ寸法を変えて作成し直してください。");
        // The chain rule gives ∂N/∂x = J⁻¹·∂N/∂ξ: rows are global axes and columns follow the
        // connectivity order.
        derivatives = new double[dimension, connectivity.Length];
        for (int axis = 0; axis < dimension; axis++)
            for (int k = 0; k < connectivity.Length; k++)
            {
                double sum = 0;
                for (int a = 0; a < dimension; a++) sum += inverse[axis, a] * local[a, k];
                derivatives[axis, k] = sum;
            }
        // The determinant is the ratio of global to reference measure, and callers multiply it
        // into the integration weight.
        return det;
    }

    /// <summary>Shape functions and their local derivatives: 8-node serendipity quadrilateral or 10-node tetrahedron.</summary>
    private static void Shape(int dimension, int count, double[] xi, out double[] n, out double[,] dn)
    {
        // Tetrahedra come from AnalysisTetrahedron. Any node count other than 8 in 2D or 10 in 3D
        // is refused.
        if (dimension == 3 && count == 10) { AnalysisTetrahedron.Shape(xi, out n, out dn); return; }
        if (dimension != 2 || count != 8) throw new ArgumentException("この要素の種類は解析できません。メッシュを作成し直してください。");
        double x = xi[0], y = xi[1];
        // Corners 0–3 lie at (−1,−1), (1,−1), (1,1) and (−1,1), going anticlockwise. Midsides 4–7
        // lie on the bottom, right, top and left edges.
        double[] cx = { -1, 1, 1, -1, 0, 1, 0, -1 }, cy = { -1, -1, 1, 1, -1, 0, 1, 0 };
        n = new double[8]; dn = new double[2, 8];
        for (int i = 0; i < 8; i++)
        {
            double a = cx[i], b = cy[i];
            if (i < 4)
            {
                // This is the corner function. At its own corner, for example node 0 at (−1,−1),
                // it gives 0.25·2·2·(1+1−1) = 1, and it vanishes at every other node.
                n[i] = 0.25 * (1 + x * a) * (1 + y * b) * (x * a + y * b - 1);
                dn[0, i] = 0.25 * a * (1 + y * b) * (2 * x * a + y * b);
                dn[1, i] = 0.25 * b * (1 + x * a) * (x * a + 2 * y * b);
            }
            else if (a == 0)
            {
                // This is a midside node on a horizontal edge (a = 0): quadratic in x and linear
                // in y. Node 4 at (0,−1) gives 0.5·1·2 = 1.
                n[i] = 0.5 * (1 - x * x) * (1 + y * b);
                dn[0, i] = -x * (1 + y * b);
                dn[1, i] = 0.5 * b * (1 - x * x);
            }
            else
            {
                // This is a midside node on a vertical edge (b = 0): quadratic in y and linear in
                // x.
                n[i] = 0.5 * (1 + x * a) * (1 - y * y);
                dn[0, i] = 0.5 * a * (1 - y * y);
                dn[1, i] = -y * (1 + x * a);
            }
        }
    }

    /// <summary>Integration points of an element with their weights (reference measure included).</summary>
    private static IEnumerable<(double[] Xi, double Weight)> Points(AnalysisMesh mesh)
    {
        // Each tetrahedron point has the weight 1/24, which already contains the reference
        // measure, so callers multiply only by the Jacobian determinant.
        if (mesh.UsesTetrahedra) return AnalysisTetrahedron.IntegrationPoints.Select(p => (p, 1.0 / 24));
        // The 2D rule is the 3×3 product of the Gauss rule. Its nine weights sum to 4, the area of
        // the reference square.
        return from i in Enumerable.Range(0, 3) from j in Enumerable.Range(0, 3) select (new[] { GaussPoints[i], GaussPoints[j] }, GaussWeights[i] * GaussWeights[j]);
    }

    /// <summary>Integration points of a boundary (3-node edge or 6-node triangle): the shape values and the weight
    /// times the length or area measure.</summary>
    private static IEnumerable<(double[] N, double Weight)> BoundaryPoints(AnalysisMesh mesh, int[] nodes)
    {
        var p = mesh.Points;
        // A 3-node boundary is a quadratic edge with its end nodes first and the midside node
        // last. At s = −1 the shape values are (1, 0, 0).
        if (nodes.Length == 3)
        {
            for (int g = 0; g < 3; g++)
            {
                double s = GaussPoints[g];
                var n = new[] { s * (s - 1) / 2, s * (s + 1) / 2, 1 - s * s };
                var d = new[] { s - 0.5, s + 0.5, -2 * s };
                // The length factor is |dx/ds|, the norm of the tangent taken over three
                // coordinates. A straight edge of length L with a centred midside node gives L/2
                // at every point, so the weighted sum is L.
                double length = Math.Sqrt(Enumerable.Range(0, 3).Sum(axis => Math.Pow(Enumerable.Range(0, 3).Sum(k => d[k] * p[nodes[k]][axis]), 2)));
                yield return (n, GaussWeights[g] * length);
            }
            yield break;
        }
        // For the 6-node triangle, corners 0–2 come first, then the midsides 0–1, 1–2 and 2–0. The
        // three interior points each carry a third of the reference area 1/2.
        foreach (var (r, t) in new[] { (1.0 / 6, 1.0 / 6), (2.0 / 3, 1.0 / 6), (1.0 / 6, 2.0 / 3) })
        {
            double l0 = 1 - r - t, l1 = r, l2 = t;
            var n = new[] { l0 * (2 * l0 - 1), l1 * (2 * l1 - 1), l2 * (2 * l2 - 1), 4 * l0 * l1, 4 * l1 * l2, 4 * l2 * l0 };
            var dr = new[] { 1 - 4 * l0, 4 * l1 - 1, 0, 4 * (l0 - l1), 4 * l2, -4 * l2 };
            var dt = new[] { 1 - 4 * l0, 0, 4 * l2 - 1, -4 * l1, 4 * l1, 4 * (l0 - l2) };
            var u = new double[3]; var v = new double[3];
            for (int axis = 0; axis < 3; axis++) for (int k = 0; k < 6; k++) { u[axis] += dr[k] * p[nodes[k]][axis]; v[axis] += dt[k] * p[nodes[k]][axis]; }
            // The cross product of the two tangents gives the area ratio. Dividing by 6 applies ⅓
            // times ½, so a flat triangle of area A contributes A/3 at each point.
            double area = Math.Sqrt(Math.Pow(u[1] * v[2] - u[2] * v[1], 2) + Math.Pow(u[2] * v[0] - u[0] * v[2], 2) + Math.Pow(u[0] * v[1] - u[1] * v[0], 2));
            yield return (n, area / 6);
        }
    }

    /// <summary>Adds a symmetric entry to the upper triangle, summing repeated entries.</summary>
    private static void Add(Dictionary<long, double> matrix, int row, int column, double value)
    {
        // Only row ≤ column is stored, and repeated contributions add up. For example, (3, 1)
        // becomes (1, 3) under the key (1 << 32) | 3 = 4294967299.
        if (row > column) (row, column) = (column, row);
        long key = ((long)row << 32) | (uint)column;
        matrix.TryGetValue(key, out double old);
        matrix[key] = old + value;
    }

    /// <summary>
    /// Applies the full symmetric matrix from its stored upper triangle. Each off-diagonal entry
    /// acts at (r, c) and again at (c, r), while the diagonal acts once.
    /// </summary>
    private static double[] Multiply(Dictionary<long, double> matrix, double[] x)
    {
        var y = new double[x.Length];
        foreach (var e in matrix)
        {
            int r = (int)(e.Key >> 32), c = (int)(uint)e.Key;
            y[r] += e.Value * x[c];
            if (r != c) y[c] += e.Value * x[r];
        }
        return y;
    }

    /// <summary>
    /// Flattens the dictionary into parallel row, column and value arrays in the dictionary's
    /// enumeration order.
    /// </summary>
    private static AnalysisSparseSystem BuildSystem(int total, Dictionary<long, double> matrix, Dictionary<int, double> prescribed, double[][] points, int dof, CancellationToken token, bool reusable)
    {
        var rows = new int[matrix.Count]; var cols = new int[matrix.Count]; var values = new double[matrix.Count]; int i = 0;
        foreach (var e in matrix) { rows[i] = (int)(e.Key >> 32); cols[i] = (int)(uint)e.Key; values[i++] = e.Value; }
        return new AnalysisSparseSystem(total, rows, cols, values, prescribed, points, dof, token, reusable);
    }

    /// <summary>The right-hand side with the prescribed values moved over (f - K·u_p) and the prescribed values
    /// put into the solution afterwards.</summary>
    private static double[] SolvePrescribed(AnalysisSparseSystem system, Dictionary<long, double> matrix, double[] rhs, Dictionary<int, double> prescribed, CancellationToken token, Action<string>? progress, out int iterations, out double residual, double[]? guess = null)
    {
        // The prescribed values form a vector that is zero elsewhere. For a row 2·u0 − 2·u1 = f0
        // with u1 = 0.5 prescribed, f0 becomes f0 + 1.
        var fixedValues = new double[rhs.Length];
        foreach (var p in prescribed) fixedValues[p.Key] = p.Value;
        var moved = Multiply(matrix, fixedValues);
        var b = rhs.Select((v, i) => v - moved[i]).ToArray();
        var u = system.Solve(b, token, progress, out iterations, out residual, guess);
        // The prescribed entries are overwritten, so the result holds the given values exactly,
        // whatever the solver returns there.
        foreach (var p in prescribed) u[p.Key] = p.Value;
        return u;
    }

    private static AnalysisResult SolveElastic(AnalysisProblem problem, AnalysisMesh mesh, CancellationToken token, Action<string>? progress, Stopwatch clock)
    {
        // Each node has d unknowns, numbered node·d + axis; in 2D, the y component of node 5 is
        // unknown 11.
        int d = mesh.Dimension, total = mesh.Points.Length * d;
        double thickness = d == 2 ? problem.Settings.Thickness : 1;
        bool strain = d == 2 && problem.Settings.PlaneStrain;
        var matrix = new Dictionary<long, double>(AnalysisSparseSystem.EntryComparer);
        var b = new List<double[,]>();
        for (int e = 0; e < mesh.Elements.Length; e++)
        {
            // Cancellation is checked once every 1024 elements, when the low ten bits of e are
            // zero.
            if ((e & 1023) == 0) token.ThrowIfCancellationRequested();
            var conn = mesh.Elements[e]; var dm = Elasticity(problem.ElementMaterial(e), d, strain);
            int size = conn.Length * d; var ke = new double[size, size];
            foreach (var (xi, w) in Points(mesh))
            {
                double det = Gradient(d, mesh.Points, conn, xi, out var dn);
                var bm = Strain(d, dn);
                // The element matrix is ke = Σ Bᵀ·D·B·det·w·thickness over the points. Only j ≥ i
                // is computed, since ke is symmetric.
                var db = MultiplyMatrix(dm, bm);
                double factor = det * w * thickness;
                for (int i = 0; i < size; i++) for (int j = i; j < size; j++)
                    {
                        double sum = 0;
                        for (int k = 0; k < bm.GetLength(0); k++) sum += bm[k, i] * db[k, j];
                        ke[i, j] += factor * sum;
                    }
            }
            // Local index i stands for node conn[i / d] and axis i % d. Add swaps pairs whose
            // global row is larger, so the upper triangle still lands correctly.
            for (int i = 0; i < size; i++) for (int j = i; j < size; j++)
                    Add(matrix, conn[i / d] * d + i % d, conn[j / d] * d + j % d, ke[i, j]);
        }
        var assembly = clock.Elapsed.TotalSeconds;
        var force = new double[total];
        var prescribed = new Dictionary<int, double>();
        foreach (var c in problem.Conditions)
        {
            var load = new[] { c.X, c.Y, c.Z };
            // X, Y and Z must be finite even for kinds that do not use them.
            if (load.Any(v => !double.IsFinite(v))) throw new ArgumentException("条件の値が不正です。");
            var faces = AnalysisSelection.Faces(mesh, c);
            var nodes = AnalysisSelection.Nodes(mesh, c);
            switch (c.Kind)
            {
                case "fixed":
                case "displacement":
                    // A later condition overwrites an earlier one on the same degree of freedom.
                    // "fixed" ignores the values, while "displacement" takes them per axis.
                    foreach (int n in nodes) for (int a = 0; a < d; a++) prescribed[n * d + a] = c.Kind == "fixed" ? 0 : load[a];
                    break;
                case "force":
                    // The whole point force goes to the first selected node only.
                    for (int a = 0; a < d; a++) force[nodes[0] * d + a] += load[a];
                    break;
                case "totalforce":
                    {
                        // A total force is spread like a uniform load over the selection, scaled to the given sum.
                        var shares = new Dictionary<int, double>();
                        // Without faces the total is split equally between the nodes, so 100 N
                        // over four nodes gives 25 N each.
                        if (faces.Length == 0) foreach (int n in nodes) shares[n] = 1;
                        // With faces, a node's share is ∫N dA. On one quadratic edge of length L
                        // the ends get L/6 and the middle 2L/3, so 100 N becomes about 16.7, 16.7
                        // and 66.7 N.
                        foreach (var f in faces) foreach (var (n, w) in BoundaryPoints(mesh, f.Nodes)) for (int k = 0; k < f.Nodes.Length; k++) { shares.TryGetValue(f.Nodes[k], out var s); shares[f.Nodes[k]] = s + n[k] * w; }
                        double sum = shares.Values.Sum();
                        // The negated comparison also rejects a NaN sum.
                        if (!(sum > 0)) throw new ArgumentException("合計荷重を配分できません。");
                        foreach (var s in shares) for (int a = 0; a < d; a++) force[s.Key * d + a] += load[a] * s.Value / sum;
                        break;
                    }
                case "traction":
                case "lineforce":
                    {
                        // 2D boundaries are edges of the plate, so their loaded area is the length times the thickness.
                        double scale = d == 2 ? thickness : 1;
                        // The load per loaded area is integrated against the shape values, which
                        // gives consistent nodal forces.
                        foreach (var f in faces) foreach (var (n, w) in BoundaryPoints(mesh, f.Nodes)) for (int k = 0; k < f.Nodes.Length; k++) for (int a = 0; a < d; a++) force[f.Nodes[k] * d + a] += load[a] * n[k] * w * scale;
                        break;
                    }
            }
        }
        // With no prescribed degree of freedom the stiffness matrix is singular, so the analysis
        // stops here.
        if (prescribed.Count == 0) throw new ArgumentException("固定または変位指定の条件を設定してください。");
        progress?.Invoke("方程式を計算しています");
        // Elastic analysis solves once, so the system is not marked reusable.
        var system = BuildSystem(total, matrix, prescribed, mesh.Points, d, token, false);
        var u = SolvePrescribed(system, matrix, force, prescribed, token, progress, out int iterations, out double residual);
        var equation = clock.Elapsed.TotalSeconds - assembly;
        // Reactions are K·u - f at the constrained degrees of freedom.
        var reaction = Multiply(matrix, u);
        var result = new AnalysisResult { Kind = "elastic", Iterations = iterations, RelativeResidual = residual, AssemblySeconds = assembly, EquationSeconds = equation };
        // The displacements are regrouped per node: node i gets the slice u[i·d .. i·d + d).
        result.Values = Enumerable.Range(0, mesh.Points.Length).Select(i => u.Skip(i * d).Take(d).ToArray()).ToArray();
        result.Reaction = new double[d];
        var reactions = new List<AnalysisNodeReaction>();
        // Constrained nodes are taken from the prescribed keys divided by d, once each, in
        // ascending order.
        foreach (int node in prescribed.Keys.Select(k => k / d).Distinct().OrderBy(i => i))
        {
            var values = new double[d];
            // Only constrained axes get a value, namely K·u minus the applied force. These values
            // are summed per axis into the total.
            for (int a = 0; a < d; a++) if (prescribed.ContainsKey(node * d + a)) { values[a] = reaction[node * d + a] - force[node * d + a]; result.Reaction[a] += values[a]; }
            reactions.Add(new AnalysisNodeReaction { Node = node, Values = values });
        }
        result.NodeReactions = reactions.ToArray();
        result.ElementValues = new double[mesh.Elements.Length][];
        result.ElementStrains = new double[mesh.Elements.Length][];
        result.EquivalentStrains = new double[mesh.Elements.Length];
        // Stress and strain are evaluated once per element, at its centre: (¼, ¼, ¼) for a
        // tetrahedron and (0, 0) for the quadrilateral.
        var center = mesh.UsesTetrahedra ? new[] { .25, .25, .25 } : new double[2];
        for (int e = 0; e < mesh.Elements.Length; e++)
        {
            var conn = mesh.Elements[e]; var material = problem.ElementMaterial(e);
            Gradient(d, mesh.Points, conn, center, out var dn);
            var bm = Strain(d, dn);
            var eps = new double[bm.GetLength(0)];
            // ε = B·u_e, with the element's displacements gathered through the node·d + axis
            // numbering.
            for (int k = 0; k < eps.Length; k++) for (int i = 0; i < conn.Length * d; i++) eps[k] += bm[k, i] * u[conn[i / d] * d + i % d];
            var stress = new double[eps.Length];
            var dm = Elasticity(material, d, strain);
            for (int k = 0; k < eps.Length; k++) for (int l = 0; l < eps.Length; l++) stress[k] += dm[k, l] * eps[l];
            double nu = material.PoissonRatio, E = material.YoungModulus;
            // Strains in the order exx, eyy, ezz, γxy, γyz, γxz; plane stress has the out-of-plane strain of the
            // Poisson effect, plane strain none.
            double[] full = d == 3 ? new[] { eps[0], eps[1], eps[2], eps[3], eps[4], eps[5] }
                : new[] { eps[0], eps[1], strain ? 0 : -nu / E * (stress[0] + stress[1]), eps[2], 0, 0 };
            result.ElementStrains[e] = full;
            // For isotropic material this equals the von Mises stress divided by E, since 2G =
            // E/(1+ν). The factor 0.75 converts engineering shear strains to tensor shear strains.
            result.EquivalentStrains[e] = 1 / (1 + nu) * Math.Sqrt(0.5 * (Math.Pow(full[0] - full[1], 2) + Math.Pow(full[1] - full[2], 2) + Math.Pow(full[2] - full[0], 2))
                + 0.75 * (full[3] * full[3] + full[4] * full[4] + full[5] * full[5]));
            // 2D plane stress: σx, σy, τxy; plane strain adds σz = ν(σx + σy); 3D: σx, σy, σz, τxy, τyz, τxz.
            result.ElementValues[e] = d == 3 ? stress : strain ? new[] { stress[0], stress[1], stress[2], nu * (stress[0] + stress[1]) } : stress;
        }
        // The maximum displacement is the largest Euclidean norm of any node's displacement.
        double max = result.Values.Max(v => Math.Sqrt(v.Sum(x => x * x)));
        result.Seconds = clock.Elapsed.TotalSeconds;
        result.Summary = $"最大変位 {max:G6} mm　反力 {string.Join(", ", result.Reaction.Select(r => r.ToString("G6")))} N　{mesh.Elements.Length}要素　反復 {iterations}回";
        return result;
    }

    /// <summary>The elasticity matrix: 2D (plane stress or strain) in σx, σy, τxy; 3D in σx, σy, σz, τxy, τyz, τxz.</summary>
    private static double[,] Elasticity(AnalysisMaterial material, int d, bool planeStrain)
    {
        double E = material.YoungModulus, nu = material.PoissonRatio;
        if (d == 2)
        {
            // For plane stress, the shear term f(1−ν)/2 equals E/(2(1+ν)).
            if (!planeStrain) { double f = E / (1 - nu * nu); return new[,] { { f, f * nu, 0 }, { f * nu, f, 0 }, { 0, 0, f * (1 - nu) / 2 } }; }
            // Plane strain and 3D divide by (1+ν)(1−2ν), so they need ν below 0.5.
            double g = E / ((1 + nu) * (1 - 2 * nu));
            return new[,] { { g * (1 - nu), g * nu, 0 }, { g * nu, g * (1 - nu), 0 }, { 0, 0, g * (1 - 2 * nu) / 2 } };
        }
        // λ and μ are the Lamé constants: normal rows carry λ off the diagonal and λ + 2μ on it,
        // and shear rows carry μ.
        double l = E * nu / ((1 + nu) * (1 - 2 * nu)), m = E / (2 * (1 + nu));
        var dm = new double[6, 6];
        for (int i = 0; i < 3; i++) { for (int j = 0; j < 3; j++) dm[i, j] = l; dm[i, i] = l + 2 * m; dm[i + 3, i + 3] = m; }
        return dm;
    }

    /// <summary>The strain-displacement matrix from the global shape derivatives.</summary>
    private static double[,] Strain(int d, double[,] dn)
    {
        int count = dn.GetLength(1);
        // Rows follow the strain order of Elasticity, and columns follow node·d + axis.
        var b = new double[d == 2 ? 3 : 6, count * d];
        for (int k = 0; k < count; k++)
        {
            if (d == 2)
            {
                b[0, 2 * k] = dn[0, k]; b[1, 2 * k + 1] = dn[1, k];
                b[2, 2 * k] = dn[1, k]; b[2, 2 * k + 1] = dn[0, k];
                continue;
            }
            int o = 3 * k;
            b[0, o] = dn[0, k]; b[1, o + 1] = dn[1, k]; b[2, o + 2] = dn[2, k];
            // Engineering shear rows: γxy from u,y and v,x; γyz from v,z and w,y; γxz from u,z and
            // w,x.
            b[3, o] = dn[1, k]; b[3, o + 1] = dn[0, k];
            b[4, o + 1] = dn[2, k]; b[4, o + 2] = dn[1, k];
            b[5, o] = dn[2, k]; b[5, o + 2] = dn[0, k];
        }
        return b;
    }

    private static double[,] MultiplyMatrix(double[,] a, double[,] b)
    {
        int r = a.GetLength(0), m = a.GetLength(1), c = b.GetLength(1);
        var result = new double[r, c];
        // Zero entries of a are skipped, which saves work on the many zeros of the elasticity
        // matrix.
        for (int i = 0; i < r; i++) for (int k = 0; k < m; k++) { double v = a[i, k]; if (v == 0) continue; for (int j = 0; j < c; j++) result[i, j] += v * b[k, j]; }
        return result;
    }

    private static AnalysisResult SolveHeat(AnalysisProblem problem, AnalysisMesh mesh, CancellationToken token, Action<string>? progress, Stopwatch clock)
    {
        var settings = problem.Settings;
        // There is one temperature unknown per node, so node numbers are also equation numbers.
        int d = mesh.Dimension, total = mesh.Points.Length;
        double thickness = d == 2 ? settings.Thickness : 1;
        var matrix = new Dictionary<long, double>(AnalysisSparseSystem.EntryComparer);
        // Capacity entries are added only for transient analysis.
        var capacity = new Dictionary<long, double>(AnalysisSparseSystem.EntryComparer);
        for (int e = 0; e < mesh.Elements.Length; e++)
        {
            if ((e & 1023) == 0) token.ThrowIfCancellationRequested();
            var conn = mesh.Elements[e]; var material = problem.ElementMaterial(e);
            // ρ·c is the density times 1e-9 times the specific heat, in the J/(mm³·K) of the
            // remarks.
            double k = material.ConductivityPerMillimeter, rc = material.Density * 1e-9 * material.SpecificHeat;
            foreach (var (xi, w) in Points(mesh))
            {
                double det = Gradient(d, mesh.Points, conn, xi, out var dn);
                Shape(d, conn.Length, xi, out var n, out _);
                double factor = det * w * thickness;
                for (int i = 0; i < conn.Length; i++) for (int j = i; j < conn.Length; j++)
                    {
                        double sum = 0;
                        for (int a = 0; a < d; a++) sum += dn[a, i] * dn[a, j];
                        // The conduction entry is ∫k ∇N_i·∇N_j and the capacity entry is ∫ρc N_i
                        // N_j, both stored in the upper triangle.
                        Add(matrix, conn[i], conn[j], factor * k * sum);
                        if (settings.TransientThermal) Add(capacity, conn[i], conn[j], factor * rc * n[i] * n[j]);
                    }
            }
        }
        var power = new double[total];
        var prescribed = new Dictionary<int, double>();
        // Every face named by any condition, of any kind, is recorded, so the blanket convection
        // below skips it.
        var conditioned = new HashSet<AnalysisBoundary>();
        double scale = d == 2 ? thickness : 1;
        // Convection h(T − T∞) adds h·∫N_i N_j to the matrix and h·T∞·∫N_i to the power. In 2D
        // both are scaled by the thickness.
        void Convection(AnalysisBoundary f, double h, double ambient)
        {
            foreach (var (n, w) in BoundaryPoints(mesh, f.Nodes))
                for (int i = 0; i < f.Nodes.Length; i++)
                {
                    power[f.Nodes[i]] += h * ambient * n[i] * w * scale;
                    for (int j = i; j < f.Nodes.Length; j++) Add(matrix, f.Nodes[i], f.Nodes[j], h * n[i] * n[j] * w * scale);
                }
        }
        foreach (var c in problem.Conditions)
        {
            // Only X and Y are checked, since the heat kinds here use at most these two values.
            if (!double.IsFinite(c.X) || !double.IsFinite(c.Y)) throw new ArgumentException("条件の値が不正です。");
            var faces = AnalysisSelection.Faces(mesh, c);
            foreach (var f in faces) conditioned.Add(f);
            switch (c.Kind)
            {
                case "temperature":
                    // A later temperature condition overwrites an earlier one at shared nodes.
                    foreach (int n in AnalysisSelection.Nodes(mesh, c)) prescribed[n] = c.X;
                    break;
                case "flux":
                    // X is the heat flux into the body in W/mm².
                    foreach (var f in faces) foreach (var (n, w) in BoundaryPoints(mesh, f.Nodes)) for (int i = 0; i < f.Nodes.Length; i++) power[f.Nodes[i]] += c.X * n[i] * w * scale;
                    break;
                case "convection":
                    // X is the heat transfer coefficient in W/(mm²·K), Y the ambient temperature.
                    if (!(c.X > 0)) throw new ArgumentException("熱伝達率は正の数にしてください。");
                    foreach (var f in faces) Convection(f, c.X, c.Y);
                    break;
            }
        }
        if (settings.UnspecifiedConvection)
            foreach (var f in mesh.Boundaries.Where(f => !conditioned.Contains(f))) Convection(f, settings.ConvectionCoefficient * 1e-6, settings.AmbientTemperature);
        // With neither a prescribed temperature nor any convection, conduction alone leaves the
        // temperature level undetermined.
        if (prescribed.Count == 0 && !settings.UnspecifiedConvection && !problem.Conditions.Any(c => c.Kind == "convection"))
            throw new ArgumentException("温度指定または放熱の条件を設定してください。");
        var assembly = clock.Elapsed.TotalSeconds;
        var result = new AnalysisResult { Kind = "heat", AssemblySeconds = assembly };
        double Prescribed(double[] t, double[] rhs)
        {
            // The power that the prescribed temperatures feed into the body: K·T - Q at those nodes.
            var kt = Multiply(matrix, t);
            // Summing over the prescribed nodes gives the net power entering through them.
            return prescribed.Keys.Sum(i => kt[i] - rhs[i]);
        }
        if (!settings.TransientThermal)
        {
            progress?.Invoke("方程式を計算しています");
            // The steady case solves a single system with one unknown per node.
            var system = BuildSystem(total, matrix, prescribed, mesh.Points, 1, token, false);
            var t = SolvePrescribed(system, matrix, power, prescribed, token, progress, out int iterations, out double residual);
            result.Values = t.Select(v => new[] { v }).ToArray();
            result.Reaction = new[] { Prescribed(t, power) };
            result.Iterations = iterations; result.RelativeResidual = residual;
            result.ElementValues = Flux(problem, mesh, t);
            result.Summary = $"定常熱解析　最高 {t.Max():G6} ℃　最低 {t.Min():G6} ℃　{mesh.Elements.Length}要素";
        }
        else
        {
            // Backward Euler: (C/Δt + K)·T₁ = C/Δt·T₀ + Q, with the prescribed temperatures held at every step.
            int steps = (int)settings.ThermalStepCount; double dt = settings.ThermalEndTime / steps;
            // K is copied, so the unchanged conduction matrix stays available for the heat
            // balances in Frame. C/Δt is added under the same upper-triangle keys.
            var step = new Dictionary<long, double>(matrix, AnalysisSparseSystem.EntryComparer);
            foreach (var c in capacity) step[c.Key] = (step.TryGetValue(c.Key, out var v) ? v : 0) + c.Value / dt;
            // The system is marked reusable because the same matrix serves every step and only the
            // right-hand side changes.
            var system = BuildSystem(total, step, prescribed, mesh.Points, 1, token, true);
            // All nodes start at the initial temperature, and then the prescribed ones are
            // applied, so the first frame already shows them.
            var t = Enumerable.Repeat(settings.InitialTemperature, total).ToArray();
            foreach (var p in prescribed) t[p.Key] = p.Value;
            // There is at most one frame per time level, step 0 included.
            int outputs = Math.Min(settings.ThermalOutputCount, steps + 1);
            var frames = new List<AnalysisThermalFrame>();
            // The stored heat in each frame is measured from this initial C·T total.
            double initialStored = Multiply(capacity, t).Sum();
            // The temperatures are cloned because t is replaced every step. The conduction columns
            // of K sum to zero, so the sum of K·T keeps only the convection term.
            void Frame(double time, double[] temperatures)
            {
                var rhs = power;
                frames.Add(new AnalysisThermalFrame
                {
                    Time = time, Temperatures = (double[])temperatures.Clone(), StoredHeat = Multiply(capacity, temperatures).Sum() - initialStored,
                    InputPower = power.Sum(), PrescribedPower = Prescribed(temperatures, rhs),
                    ConvectionPower = -(Multiply(matrix, temperatures).Sum() - power.Sum())
                });
            }
            // The first frame is the initial state, at time 0.
            Frame(0, t);
            int iterations = 0; double residual = 0; int next = 1;
            for (int s = 1; s <= steps; s++)
            {
                token.ThrowIfCancellationRequested();
                var ct = Multiply(capacity, t);
                // A fresh array is built each step as Q + C·T/Δt from the previous temperatures,
                // so power itself is not modified.
                var rhs = power.Select((q, i) => q + ct[i] / dt).ToArray();
                // The previous temperatures serve as the starting guess. Progress is not passed,
                // so the solver does not report within a step.
                t = SolvePrescribed(system, step, rhs, prescribed, token, null, out int it, out residual, t);
                iterations += it;
                // Frames are kept at evenly spaced steps, the last one always.
                if (s == steps || s >= (long)next * steps / (outputs - 1)) { Frame(s * dt, t); next++; }
                progress?.Invoke($"非定常熱解析 {s}/{steps}");
            }
            result.ThermalFrames = frames.ToArray();
            result.Values = t.Select(v => new[] { v }).ToArray();
            result.ThermalTime = steps * dt;
            // The scale limits span every kept frame, not only the last one.
            result.ThermalScaleMinimum = frames.Min(f => f.Temperatures.Min());
            result.ThermalScaleMaximum = frames.Max(f => f.Temperatures.Max());
            // The reported reaction is the prescribed power of the last frame.
            result.Reaction = new[] { frames[^1].PrescribedPower };
            result.ElementValues = Flux(problem, mesh, t);
            result.Iterations = iterations; result.RelativeResidual = residual;
            result.Summary = $"非定常熱解析　時刻 {steps * dt:G6} 秒　最高 {t.Max():G6} ℃　最低 {t.Min():G6} ℃";
        }
        // The text is empty when blanket convection is off.
        result.ThermalBoundarySummary = settings.UnspecifiedConvection ? $"未設定境界を一括放熱（{settings.ConvectionCoefficient:G6} W/m²K、{settings.AmbientTemperature:G6} ℃）" : "";
        result.EquationSeconds = clock.Elapsed.TotalSeconds - assembly;
        result.Seconds = clock.Elapsed.TotalSeconds;
        return result;
    }

    /// <summary>The heat flux -k·∇T at the centre of each element (W/mm²).</summary>
    private static double[][] Flux(AnalysisProblem problem, AnalysisMesh mesh, double[] t)
    {
        int d = mesh.Dimension;
        // new double[d] is (0, 0), the centre of the quadrilateral.
        var center = mesh.UsesTetrahedra ? new[] { .25, .25, .25 } : new double[d];
        return mesh.Elements.Select((conn, e) =>
        {
            Gradient(d, mesh.Points, conn, center, out var dn);
            double k = problem.ElementMaterial(e).ConductivityPerMillimeter;
            // Component a is −k Σ_i ∂N_i/∂x_a · T_i, using the element's own conductivity.
            return Enumerable.Range(0, d).Select(a => -k * Enumerable.Range(0, conn.Length).Sum(i => dn[a, i] * t[conn[i]])).ToArray();
        }).ToArray();
    }
}
