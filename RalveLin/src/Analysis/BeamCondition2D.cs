/*
 * Holds the input and output data for a beam analysis. BeamCondition2D describes one support or
 * load placed along the beam, and BeamDefinition2D holds the beam's endpoints, section data and
 * list of conditions. FromLegacy turns a MemberProblem into a pin-roller beam carrying that
 * problem's loads, and Validate rejects bad input before analysis. BeamDiagramPoint holds the
 * results at one point along the beam. The condition type is stored as a plain string in Kind, and
 * both Label and Validate compare it by exact text.
 */
using System.Collections.Generic;
using System.Linq;
using RalveLin.UserInterface;

namespace RalveLin.Analysis;

/// <summary>2Dビームに配置する支点または荷重。</summary>
public sealed class BeamCondition2D
{
    /// <summary>
    /// The copy is shallow, but every property is a value type or an immutable string, so editing
    /// the copy leaves the source unchanged. The copy keeps the same Id.
    /// </summary>
    public BeamCondition2D Copy() => (BeamCondition2D)MemberwiseClone();
    public string Id { get; set; } = System.Guid.NewGuid().ToString("N");
    /// <summary>
    /// Validate accepts nine strings here. Label shows any other string as it is.
    /// </summary>
    public string Kind { get; set; } = "point";
    [LocalizedDisplayName("位置／開始位置 (mm)")]
    public double Position { get; set; }
    [LocalizedDisplayName("終了位置 (mm)")]
    public double End { get; set; }
    [LocalizedDisplayName("X方向の力 (N)"), LocalizedDescription("梁の始点から終点に向かう方向が正です。")]
    public double X { get; set; }
    [LocalizedDisplayName("Y方向の力 (N)"), LocalizedDescription("梁図のY軸に沿う方向が正です。3Dは表示された局所軸を使用します。")]
    public double Y { get; set; } = -100;
    [LocalizedDisplayName("Z方向の力 (N)")]
    public double Z { get; set; }
    [LocalizedDisplayName("X軸モーメント (N·mm)")]
    public double MomentX { get; set; }
    [LocalizedDisplayName("Y軸モーメント (N·mm)")]
    public double MomentY { get; set; }
    [LocalizedDisplayName("分布荷重の方向")]
    public BeamLoadAxis LoadAxis { get; set; }
    [LocalizedDisplayName("X変位を拘束")] public bool FixX { get; set; }
    /// <summary>
    /// FixY and FixZ default to true, so a new "support" passes Validate's rule that at least one
    /// direction must be restrained.
    /// </summary>
    [LocalizedDisplayName("Y変位を拘束")] public bool FixY { get; set; } = true;
    [LocalizedDisplayName("Z変位を拘束")] public bool FixZ { get; set; } = true;
    [LocalizedDisplayName("X軸回転を拘束")] public bool FixRX { get; set; }
    [LocalizedDisplayName("Y軸回転を拘束")] public bool FixRY { get; set; }
    [LocalizedDisplayName("Z軸回転を拘束")] public bool FixRZ { get; set; }
    [LocalizedDisplayName("Z軸モーメント (N·mm)"), LocalizedDescription("Z軸の右ねじ方向が正です。2Dは反時計回りが正です。")] public double Moment { get; set; }
    [LocalizedDisplayName("開始側の荷重 (N/mm)")]
    [LocalizedDescription("上向きが正。等分布は開始・終了を同じ値にします。")]
    public double StartLoad { get; set; } = -1;
    [LocalizedDisplayName("終了側の荷重 (N/mm)")]
    [LocalizedDescription("上向きが正。三角形は片側を0、台形は異なる値にします。")]
    public double EndLoad { get; set; } = -1;
    public string Label => Kind switch
    {
        "support" => "拘束（自由設定）", "fixed" => "固定端", "pin" => "ピン", "roller" => "ローラー（Y固定）", "rollerX" => "ローラー（X固定）",
        "guide" => "ガイド（Y・回転固定）",
        "point" => "集中荷重", "moment" => "モーメント", "distributed" => "分布荷重", _ => Kind,
    };
}

/// <summary>鉄筋・圧延材・PS-PB鋼棒等を材料非依存で解析する梁定義。</summary>
public sealed class BeamDefinition2D
{
    public int Dimension { get; set; } = 2;
    public double[] Start { get; set; } = new double[3];
    public double[] End { get; set; } = [1000, 0, 0];
    public double RotationDegrees { get; set; }
    public double ManualFiberZ { get; set; } = 5;
    public double DisplayDeformationScale { get; set; } = 1;
    /// <summary>
    /// Zip pairs the coordinates one by one. With the default Start of zeros and End of [1000,0,0],
    /// Length is √(1000²) = 1000. Zip stops at the shorter array, which is why Validate requires
    /// both arrays to have three entries.
    /// </summary>
    public double Length => System.Math.Sqrt(Enumerable.Zip(Start, End, (a,b)=>(a-b)*(a-b)).Sum());
    public List<BeamCondition2D> Conditions { get; set; } = new();
    public BeamSectionProperties? Section { get; set; }
    public bool MajorAxis { get; set; } = true;
    public double ManualFiber { get; set; } = 5;

    public static BeamDefinition2D FromLegacy(MemberProblem p)
    {
        // 互換APIでも梁長・荷重をSectionから渡せるようにし、表示と解析の乖離を防ぐ。
        double length = p.Section.Length;
        // The beam runs along X from the origin to the section length, and ManualFiber is set to
        // 0.
        var b = new BeamDefinition2D { Dimension = p.Dimension, End = [length,0,0], ManualFiber = 0, RotationDegrees = p.Section.RotationDegrees };
        if (p.Dimension == 3)
        {
            // In 3D the start support restrains all three translations and twist about X. The end
            // support restrains only Y and Z, so the beam can move freely along X at that end.
            b.Conditions.Add(new BeamCondition2D{Kind="support",Position=0,FixX=true,FixY=true,FixZ=true,FixRX=true});
            b.Conditions.Add(new BeamCondition2D{Kind="support",Position=length,FixY=true,FixZ=true});
        }
        else { b.Conditions.Add(new BeamCondition2D{Kind="pin",Position=0}); b.Conditions.Add(new BeamCondition2D{Kind="roller",Position=length}); }
        // The sign is flipped, so a positive PointLoad pushes in -Y. For example, a length of 2000
        // and a PointLoad of 500 give Y = -500 at 1000.
        if (p.Section.PointLoad != 0) b.Conditions.Add(new BeamCondition2D{Kind="point",Position=length/2,Y=-p.Section.PointLoad});
        // This is a uniform load over the whole span, negated in the same way as the point load.
        if (p.Section.UniformLoad != 0) b.Conditions.Add(new BeamCondition2D{Kind="distributed",Position=0,End=length,StartLoad=-p.Section.UniformLoad,EndLoad=-p.Section.UniformLoad});
        return b;
    }

    public void Validate()
    {
        // The method throws at the first check that fails, so the order of the checks decides
        // which message the user sees.
        if ((Dimension != 2 && Dimension != 3) || !double.IsFinite(RotationDegrees) || !double.IsFinite(ManualFiberZ) || ManualFiberZ<0) throw new System.ArgumentException("梁の次元・断面角度・Z外縁距離を確認してください。");
        // Because || short-circuits, the null and length checks run before Length is computed. The
        // 1e-7 limit rejects a beam whose two endpoints coincide.
        if (Start==null||End==null||Start.Length!=3||End.Length!=3||Start.Concat(End).Any(v=>!double.IsFinite(v))||!double.IsFinite(Length)||Length<=1e-7) throw new System.ArgumentException("梁の始点・終点を確認してください。");
        if (Conditions==null || Conditions.Count>500) throw new System.ArgumentException("支点・荷重は合計500個までです。");
        if (!double.IsFinite(ManualFiber)||ManualFiber<0) throw new System.ArgumentException("断面外縁までの距離は0以上にしてください。");
        foreach (var c in Conditions)
        {
            // The null check comes first so that reading c's members cannot throw. Bad numbers are
            // reported before an unknown Kind.
            if (c==null || new[]{c.Position,c.End,c.X,c.Y,c.Z,c.Moment,c.MomentX,c.MomentY,c.StartLoad,c.EndLoad}.Any(v=>!double.IsFinite(v))||!System.Enum.IsDefined(c.LoadAxis)) throw new System.ArgumentException("支点・荷重に不正な数値があります。");
            // Both ends of the beam are allowed, because 0 ≤ Position ≤ Length.
            if (c.Position < 0 || c.Position > Length) throw new System.ArgumentException("支点・荷重の位置は梁の始点から終点の間にしてください。");
            // A distributed load needs an End strictly greater than its start, so a load of zero
            // length is rejected.
            if (c.Kind=="distributed" && (c.End <= c.Position || c.End > Length)) throw new System.ArgumentException("分布荷重は 0≦開始位置＜終了位置≦梁長さ にしてください。");
            if (!new[]{"support","fixed","pin","roller","rollerX","guide","point","moment","distributed"}.Contains(c.Kind)) throw new System.ArgumentException("未知の支点・荷重です。");
            // A "support" with no direction restrained would have no effect, so it is rejected.
            if (c.Kind=="support" && !new[]{c.FixX,c.FixY,c.FixZ,c.FixRX,c.FixRY,c.FixRZ}.Any(v=>v)) throw new System.ArgumentException("拘束する方向を一つ以上選択してください。");
        }
    }
}

/// <summary>梁図表示用の1点。</summary>
public sealed class BeamDiagramPoint
{
    /// <summary>
    /// The default of 2 matches the default Dimension of BeamDefinition2D.
    /// </summary>
    public int Dimension { get; set; } = 2;
    public double DeflectionZ { get; set; }
    public double RotationY { get; set; }
    public double Twist { get; set; }
    public double ShearZ { get; set; }
    public double MomentY { get; set; }
    public double Torque { get; set; }
    public double Position { get; set; }
    public int Segment { get; set; }
    public double AxialDisplacement { get; set; }
    public double Deflection { get; set; }
    public double Rotation { get; set; }
    public double AxialForce { get; set; }
    public double Shear { get; set; }
    public double Moment { get; set; }
    public double Stress { get; set; }
}
