/*
 * Solves a straight beam's axial and bending response in closed form from point supports, point
 * loads and linearly varying span loads. Solve finds the axial reactions and the start
 * displacement from one small linear system. It then finds the vertical and moment reactions,
 * start deflection and start rotation from a second system. Both systems use stations and divide
 * forces and displacements by characteristic scales, and SolveSystem equilibrates and refines each
 * one. With the reactions known, Solve marches node by node, carrying axial force, shear and
 * moment into displacements, per-span deflection polynomials and end forces, and rejects results
 * that fail a 1e-8 check.
 */
using MathNet.Numerics.LinearAlgebra;

namespace RalveLin.Analysis;

/// <summary>大きい剛性差でも絶対等式残差と最小自由度の拘束方程式で検査する。</summary>
internal static class BeamEquilibrium
{
    internal static Solution Solve(MemberProblem p, CancellationToken token)
    {
        p.Material.Validate();
        double ea = p.Material.YoungModulus * p.Section.Area, ei = p.Material.YoungModulus * p.Section.Iz;
        if (!double.IsFinite(ea) || !double.IsFinite(ei) || ea <= 0 || ei <= 0)
            throw new ArgumentException("断面積・断面二次モーメント・ヤング係数は正の値にしてください。");
        // Stations are x divided by the last point's x, so the last node sits at station 1; both
        // matrices below are written in stations.
        int n = p.Points.Length;
        double length = p.Points[n - 1][0];
        double[] station = p.Points.Select(v => v[0] / length).ToArray();
        var fixX = new bool[n]; var fixY = new bool[n]; var fixR = new bool[n];
        var fx = new double[n]; var fy = new double[n]; var mz = new double[n];
        // Conditions on the same node combine: fix flags are ORed and loads summed, so duplicate
        // entries add their loads.
        foreach (var c in p.Conditions)
        {
            fixX[c.Node] |= c.FixX; fixY[c.Node] |= c.FixY; fixR[c.Node] |= c.FixRZ;
            fx[c.Node] += c.FX; fy[c.Node] += c.FY; mz[c.Node] += c.MZ;
        }
        var uSupports = Enumerable.Range(0, n).Where(i => fixX[i]).ToArray();
        var vSupports = Enumerable.Range(0, n).Where(i => fixY[i]).ToArray();
        var rSupports = Enumerable.Range(0, n).Where(i => fixR[i]).ToArray();
        // The force scales are the largest applied magnitudes, floored at 1; moments divided by
        // length and distributed intensities times length count as forces, so every unknown ends
        // up of order one.
        double axialScale = Math.Max(1, fx.Max(Math.Abs));
        double forceScale = Math.Max(1, Math.Max(fy.Max(Math.Abs), mz.Max(v => Math.Abs(v) / length)));
        forceScale = Math.Max(forceScale, p.DistributedLoads.Max(q => Math.Max(Math.Abs(q.Start), Math.Abs(q.End)) * length));
        // uScale is the stretch under axialScale over the full length and wScale the deflection
        // scale forceScale·L³/EI; solved displacements come back in these units.
        double uScale = axialScale * length / ea, wScale = forceScale * length * length * length / ei;
        if (!double.IsFinite(uScale) || !double.IsFinite(wScale) || uScale <= 0 || wScale <= 0)
            throw new ArgumentException("梁の長さ・材料・荷重の値が計算可能な範囲を超えています。");

        // Axial unknowns are each axial reaction over axialScale, followed by the start
        // displacement over uScale.
        var a = Matrix<double>.Build.Dense(uSupports.Length + 1, uSupports.Length + 1);
        var b = Vector<double>.Build.Dense(uSupports.Length + 1);
        for (int j = 0; j < uSupports.Length; j++) a[0, j] = 1;
        b[0] = -fx.Sum() / axialScale;
        // Row 0 is axial equilibrium; each further row sets the axial displacement at one support
        // to zero. Example: a fixed node at station 0 and FX 10 at station 1 give rows [1,0]=-1
        // and [0,1]=0, so the reaction is -10 and u0 is 0.
        for (int r = 0; r < uSupports.Length; r++)
        {
            double x = station[uSupports[r]]; int row = r + 1;
            // Max(0, x - station) is a Macaulay bracket: only forces strictly left of x stretch
            // the beam up to x.
            for (int j = 0; j < uSupports.Length; j++) a[row, j] = -Math.Max(0, x - station[uSupports[j]]);
            a[row, uSupports.Length] = 1;
            b[row] = Enumerable.Range(0, n).Sum(i => fx[i] / axialScale * Math.Max(0, x - station[i]));
        }
        var un = SolveSystem(a, b, token);

        // Bending unknowns are vertical reactions, moment reactions, start deflection over wScale,
        // and start rotation times length over wScale.
        int sc = vSupports.Length + rSupports.Length;
        var m = Matrix<double>.Build.Dense(sc + 2, sc + 2);
        var t = Vector<double>.Build.Dense(sc + 2);
        // Row 0 sums vertical forces and row 1 takes moments about the start, where a moment
        // reaction has coefficient 1.
        for (int j = 0; j < vSupports.Length; j++) { m[0, j] = 1; m[1, j] = station[vSupports[j]]; }
        for (int j = 0; j < rSupports.Length; j++) m[1, vSupports.Length + j] = 1;
        double qForce = 0, qMoment = 0;
        foreach (var q in p.DistributedLoads)
        {
            double x0 = station[q.Member], len = station[q.Member + 1] - x0;
            double a0 = q.Start * length / forceScale, a1 = q.End * length / forceScale;
            qForce += len * (a0 + a1) / 2;
            qMoment += x0 * len * (a0 + a1) / 2 + len * len * (a0 + 2 * a1) / 6;
        }
        t[0] = -fy.Sum() / forceScale - qForce;
        t[1] = -Enumerable.Range(0, n).Sum(i => fy[i] / forceScale * station[i] + mz[i] / (forceScale * length)) - qMoment;
        // Deflection rows (vertical supports) come first, then slope rows (rotational supports);
        // forces enter as (x-xi)³/6 or (x-xi)²/2, and moments one power lower.
        for (int r = 0; r < sc; r++)
        {
            token.ThrowIfCancellationRequested();
            bool slope = r >= vSupports.Length; double x = station[slope ? rSupports[r - vSupports.Length] : vSupports[r]];
            int row = r + 2; int power = slope ? 2 : 3; double fact = slope ? 2 : 6;
            for (int j = 0; j < vSupports.Length; j++) m[row, j] = Math.Pow(Math.Max(0, x - station[vSupports[j]]), power) / fact;
            for (int j = 0; j < rSupports.Length; j++) m[row, vSupports.Length + j] = -Math.Pow(Math.Max(0, x - station[rSupports[j]]), power - 1) / (slope ? 1 : 2);
            m[row, sc] = slope ? 0 : 1;
            m[row, sc + 1] = slope ? 1 : x;
            double value = Enumerable.Range(0, n).Sum(i =>
                fy[i] / forceScale * Math.Pow(Math.Max(0, x - station[i]), power) / fact -
                mz[i] / (forceScale * length) * Math.Pow(Math.Max(0, x - station[i]), power - 1) / (slope ? 1 : 2));
            // Span loads use the same factorial as point forces, applied to the integral of
            // intensity times (x-v)^power.
            foreach (var q in p.DistributedLoads)
                value += LoadIntegral(x, station[q.Member], station[q.Member + 1],
                    q.Start * length / forceScale, q.End * length / forceScale, power) / fact;
            t[row] = -value;
        }
        var vfi = SolveSystem(m, t, token);
        var result = new MemberResult { Displacements = new double[n][], Reactions = Enumerable.Range(0, n).Select(_ => new double[3]).ToArray(), EndForces = new double[n - 1][] };
        for (int r = 0; r < uSupports.Length; r++) result.Reactions[uSupports[r]][0] = un[r] * axialScale;
        for (int r = 0; r < vSupports.Length; r++) result.Reactions[vSupports[r]][1] = vfi[r] * forceScale;
        // Moment reactions need the extra length factor that was divided out when they were made
        // nondimensional.
        for (int r = 0; r < rSupports.Length; r++) result.Reactions[rSupports[r]][2] = vfi[vSupports.Length + r] * forceScale * length;

        var spans = new Span[n - 1];
        double uStart = un[uSupports.Length] * uScale, vStart = vfi[sc] * wScale, thetaStart = vfi[sc + 1] * wScale / length;
        double axial = 0, shear = 0, moment = 0, worstUnbalance = 0;
        // Each node applies its loads and reactions; each span then carries axial force, shear and
        // moment with the exact polynomials for a linear load, giving the next node's state.
        for (int i = 0; i < n; i++)
        {
            token.ThrowIfCancellationRequested();
            result.Displacements[i] = [uStart, vStart, thetaStart];
            // Every fixed degree of freedom should come out zero; its scaled size is kept as an
            // error measure.
            if (fixX[i]) worstUnbalance = Math.Max(worstUnbalance, Math.Abs(uStart / uScale));
            if (fixY[i]) worstUnbalance = Math.Max(worstUnbalance, Math.Abs(vStart / wScale));
            if (fixR[i]) worstUnbalance = Math.Max(worstUnbalance, Math.Abs(thetaStart * length / wScale));
            axial -= fx[i] + result.Reactions[i][0];
            shear += fy[i] + result.Reactions[i][1];
            moment -= mz[i] + result.Reactions[i][2];
            if (i == n - 1) break;
            double dx = p.Points[i + 1][0] - p.Points[i][0];
            double a0 = p.DistributedLoads[i].Start, slope = (p.DistributedLoads[i].End - a0) / dx;
            double dx2 = dx * dx, dx3 = dx2 * dx, dx4 = dx3 * dx, dx5 = dx4 * dx;
            // Deflection holds the coefficients of v as a polynomial in ξ from 0 to 1 along the
            // span, since each s^k term is rewritten with s = ξ·dx.
            spans[i] = new Span
            {
                AxialStart = uStart, AxialForce = axial,
                Deflection = [vStart, thetaStart * dx, moment * dx2 / (2 * ei), shear * dx3 / (6 * ei),
                    a0 * dx4 / (24 * ei), slope * dx5 / (120 * ei)]
            };
            double momentEnd = moment + shear * dx + a0 * dx2 / 2 + slope * dx3 / 6;
            double shearEnd = shear + a0 * dx + slope * dx2 / 2;
            // Start triple then end triple of axial force, shear and moment; each quantity appears
            // with opposite sign at the two ends.
            result.EndForces[i] = [-axial, shear, -moment, axial, -shearEnd, momentEnd];
            uStart += axial * dx / ea;
            vStart += thetaStart * dx + moment * dx2 / (2 * ei) + shear * dx3 / (6 * ei) +
                a0 * dx4 / (24 * ei) + slope * dx5 / (120 * ei);
            thetaStart += moment * dx / ei + shear * dx2 / (2 * ei) + a0 * dx3 / (6 * ei) + slope * dx4 / (24 * ei);
            moment = momentEnd; shear = shearEnd;
        }
        // After the last node every force, reactions included, has been summed, so axial force,
        // shear and moment must close to zero.
        worstUnbalance = Math.Max(worstUnbalance, Math.Max(Math.Abs(axial / axialScale), Math.Max(Math.Abs(shear / forceScale), Math.Abs(moment / (forceScale * length)))));
        if (!double.IsFinite(worstUnbalance) || worstUnbalance > 1e-8 || result.Displacements.SelectMany(x => x).Any(x => !double.IsFinite(x)))
            throw new InvalidOperationException("梁計算の精度条件を満たしませんでした。非常に近い支点や荷重の位置を確認してください。");
        result.RelativeResidual = worstUnbalance;
        return new Solution { Result = result, Spans = spans };
    }

    /// <summary>
    /// Uses three-point Gauss–Legendre from start to min(x, end), and returns 0 when x is at or
    /// left of start. The integrand has degree at most 4 for power up to 3, so the result is exact.
    /// </summary>
    private static double LoadIntegral(double x, double start, double end, double q0, double q1, int power)
    {
        double Eval(double v) => (q0 + (q1 - q0) * (v - start) / (end - start)) * Math.Pow(x - v, power);
        double b = Math.Min(x, end); if (b <= start) return 0;
        double half = (b - start) / 2, middle = (b + start) / 2, s = Math.Sqrt(0.6);
        return half * (0.5555555555555556 * Eval(middle - half * s) + 0.8888888888888888 * Eval(middle) + 0.5555555555555556 * Eval(middle + half * s));
    }

    /// <summary>
    /// Rows are divided by their largest magnitude, then columns likewise, throwing on an all-zero
    /// row or column. After LU, up to three refinement steps correct from the scaled residual. The
    /// column scales are then undone and the answer is checked against the unscaled a and b at 1e-8
    /// relative; a and b are cloned before scaling and not modified.
    /// </summary>
    internal static Vector<double> SolveSystem(Matrix<double> a, Vector<double> b, CancellationToken token)
    {
        int n = b.Count; var ma = a.Clone(); var vb = b.Clone(); var scale = new double[n];
        for (int r = 0; r < n; r++)
        {
            double row = 0;
            for (int c = 0; c < n; c++) row = Math.Max(row, Math.Abs(ma[r, c]));
            if (row == 0) throw new ArgumentException("支点の拘束条件が重複または不足しています。");
            for (int c = 0; c < n; c++) ma[r, c] /= row;
            vb[r] /= row;
        }
        for (int c = 0; c < n; c++)
        {
            double col = 0;
            for (int r = 0; r < n; r++) col = Math.Max(col, Math.Abs(ma[r, c]));
            if (col == 0) throw new ArgumentException("支点の拘束条件が不足しています。");
            scale[c] = col;
            for (int r = 0; r < n; r++) ma[r, c] /= col;
        }
        token.ThrowIfCancellationRequested();
        var lu = ma.LU();
        var z = lu.Solve(vb);
        for (int i = 0; i < 3; i++)
        {
            token.ThrowIfCancellationRequested();
            var residual = vb - ma * z;
            if (residual.L2Norm() <= 1e-13 * Math.Max(1, vb.L2Norm())) break;
            z += lu.Solve(residual);
        }
        for (int c = 0; c < n; c++) z[c] /= scale[c];
        if (z.Any(v => !double.IsFinite(v)) || (a * z - b).L2Norm() > 1e-8 * Math.Max(1, b.L2Norm()))
            throw new InvalidOperationException("梁の支点条件を安定して解けませんでした。支点の重複・位置を確認してください。");
        return z;
    }

    /// <summary>
    /// Bundles the member result with per-span data: Deflection has six polynomial coefficients,
    /// AxialForce the constant span force, and AxialStart the axial displacement at the span start.
    /// </summary>
    internal sealed class Solution { public MemberResult Result = null!; public Span[] Spans = null!; }
    internal sealed class Span { public double[] Deflection = null!; public double AxialForce, AxialStart; }
}
