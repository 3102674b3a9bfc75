/*
 * Normalizes planes into a canonical frame, holds the user-editable analysis settings with their
 * validation rules, and stores the load and constraint record. AnalysisPlane makes the normal
 * sign, in-plane axes and origin depend only on the plane itself. So the same plane, given with an
 * opposite normal or a different location point, yields the same frame. Settings carry localized
 * display attributes, and several are hidden with Browsable(false). Validate and ValidateThermal
 * enforce ranges before the values are used.
 */
using System.ComponentModel;
using System.Text.Json.Serialization;
using Geo = RalveLin;

namespace RalveLin.Analysis;
public static class AnalysisPlane
{
    /// <summary>
    /// Chooses the dominant normal component with a 1e-10 tie tolerance that favours z, then y. It
    /// then flips the normal so that component is positive for z or x and negative for y. The X
    /// axis serves as reference unless the normal lies within roughly 26° of X, in which case the Y
    /// axis is used. The origin is the point of the plane nearest the world origin.
    /// </summary>
    public static Geo.Plane FromGeometry(Geo.Plane geometry)
    {
        GeoVector normal = geometry.Normal.Normalized;
        double ax = Math.Abs(normal.x), ay = Math.Abs(normal.y), az = Math.Abs(normal.z);
        bool flip = az >= ax - 1e-10 && az >= ay - 1e-10 ? normal.z < 0
            : ay >= ax - 1e-10 ? normal.y > 0 : normal.x < 0;
        if (flip) normal = -normal;
        GeoVector reference = Math.Abs(normal.x) < 0.9 ? GeoVector.XAxis : GeoVector.YAxis;
        // Removes the reference's component along the normal so the x axis lies in the plane.
        GeoVector xAxis = (reference - reference * normal * normal).Normalized;
        GeoVector yAxis = normal ^ xAxis;
        // Signed distance of the plane from the world origin along the final normal. For example,
        // normal (0,0,-1) through (3,4,5) flips to (0,0,1), giving newZ 5 and origin (0,0,5), with
        // x axis X.
        double newZ = normal * (geometry.Location - GeoPoint.Origin);
        return new Geo.Plane(GeoPoint.Origin + newZ * normal, xAxis, yAxis);
    }
}

/// <summary>解析条件。</summary>
public sealed class AnalysisSettings
{
    [UserInterface.LocalizedDisplayName("平面ひずみ (2D応力)")]
    [UserInterface.LocalizedCategory("解析")]
    [UserInterface.LocalizedDescription("いいえ：平面応力。はい：平面ひずみ。")]
    public bool PlaneStrain { get; set; }
    [UserInterface.LocalizedDisplayName("メッシュ寸法 (mm)"), UserInterface.LocalizedCategory("メッシュ")] public double MeshSize { get; set; } = 5;
    [UserInterface.LocalizedDisplayName("2D輪郭許容差 (mm)"), UserInterface.LocalizedCategory("メッシュ")]
    [UserInterface.LocalizedDescription("2D輪郭を折れ線にする許容差。3Dの曲面分割はメッシャーの曲率判定とメッシュ寸法で決まります。")]
    public double GeometryTolerance { get; set; } = .01;
    [UserInterface.LocalizedDisplayName("2D四角形の整形")]
    [UserInterface.LocalizedCategory("メッシュ")]
    [UserInterface.LocalizedDescription("True：穴のない長方形は全体を格子状に整形します。他の形状は条件を満たす三角形の組だけ結合します。False：従来方式。変更後はメッシュを作り直してください。")]
    public bool PairRectangles { get; set; } = true;
    [UserInterface.LocalizedDisplayName("局所メッシュ寸法 (mm)"), UserInterface.LocalizedCategory("メッシュ")]
    [UserInterface.LocalizedDescription("矩形で選んだ範囲に使う寸法。全体のメッシュ寸法より小さい値にします。")]
    public double LocalMeshSize { get; set; } = 2.5;
    [UserInterface.LocalizedDisplayName("2Dの板厚 (mm)"), UserInterface.LocalizedCategory("解析")] public double Thickness { get; set; } = 1;
    [UserInterface.LocalizedDisplayName("計算の制限時間 (秒)"), UserInterface.LocalizedCategory("実行")] public int TimeoutSeconds { get; set; } = 300;
    [UserInterface.LocalizedDisplayName("結果の変形倍率"), UserInterface.LocalizedCategory("表示")] public double DeformationScale { get; set; } = 1;
    [Browsable(false)] public bool TransientThermal { get; set; }
    [UserInterface.LocalizedDisplayName("初期温度 (℃)"), UserInterface.LocalizedCategory("非定常熱解析")]
    [UserInterface.LocalizedDescription("開始時の部品全体の温度。境界の温度指定とは別です。")]
    public double InitialTemperature { get; set; } = 20;
    [UserInterface.LocalizedDisplayName("解析終了時刻 (秒)"), UserInterface.LocalizedCategory("非定常熱解析")]
    [UserInterface.LocalizedDescription("現象を何秒後まで調べるか。計算処理の制限時間とは別です。")]
    public double ThermalEndTime { get; set; } = 60;
    [UserInterface.LocalizedDisplayName("時間刻み (秒)"), UserInterface.LocalizedCategory("非定常熱解析")]
    [UserInterface.LocalizedDescription("時間を進める幅。小さくすると時間方向の精度が上がり、計算回数が増えます。")]
    public double ThermalTimeStep { get; set; } = 1;
    [UserInterface.LocalizedDisplayName("結果の保存数"), UserInterface.LocalizedCategory("非定常熱解析")]
    [UserInterface.LocalizedDescription("開始・終了を含む保存数の目安。計算刻みとは独立です。大きいメッシュはメモリー上限に合わせて保存数を減らします。")]
    public int ThermalOutputCount { get; set; } = 61;
    [UserInterface.LocalizedDisplayName("一括放熱の周囲温度 (℃)"), UserInterface.LocalizedCategory("放熱")] public double AmbientTemperature { get; set; } = 20;
    [UserInterface.LocalizedDisplayName("一括放熱の熱伝達率 (W/m²K)"), UserInterface.LocalizedCategory("放熱")]
    [UserInterface.LocalizedDescription("周囲と熱を交換する強さ。10は仮の初期値です。実際の冷却条件に合わせて設定してください。")]
    public double ConvectionCoefficient { get; set; } = 10;
    [UserInterface.LocalizedDisplayName("未設定境界を一括放熱")]
    [UserInterface.LocalizedCategory("放熱")]
    [UserInterface.LocalizedDescription("True：個別条件のない3D外表面／2D輪郭辺を対流で放熱します。温度指定・熱流束・放熱・断熱を設定した面・辺は除外します。2Dの表裏面は対象外です。")]
    public bool UnspecifiedConvection { get; set; }
    [Browsable(false)] public int[] ExcludedContactGroups { get; set; } = Array.Empty<int>();
    [Browsable(false)] public List<AnalysisRefinement2D> LocalRefinements { get; set; } = new();

    /// <summary>
    /// Step count is the ceiling of end time over step, after subtracting a relative 1e-12 so
    /// rounding noise does not add a step. For example, 0.3/0.1 = 2.9999999999999996 gives 3, while
    /// 60/0.7 ≈ 85.7 gives 86.
    /// </summary>
    internal double ThermalStepCount { get { double v = ThermalEndTime/ThermalTimeStep; return Math.Ceiling(v-1e-12*Math.Max(1,v)); } }

    public void ValidateThermal()
    {
        // Ambient and coefficient checks apply whenever bulk convection is on, even for steady
        // analyses.
        if (UnspecifiedConvection && (!double.IsFinite(AmbientTemperature) || AmbientTemperature < -273.15
            || !double.IsFinite(ConvectionCoefficient) || ConvectionCoefficient <= 0))
            throw new ArgumentException("一括放熱の熱伝達率は正の有限値、周囲温度は−273.15℃以上にしてください。");
        // The remaining limits apply only to transient runs.
        if (!TransientThermal) return;
        if (!double.IsFinite(InitialTemperature) || InitialTemperature < -273.15)
            throw new ArgumentException("初期温度は−273.15℃以上の有限値にしてください。");
        if (!double.IsFinite(ThermalEndTime) || ThermalEndTime <= 0 || !double.IsFinite(ThermalTimeStep)
            || ThermalTimeStep <= 0 || ThermalTimeStep > ThermalEndTime)
            throw new ArgumentException("解析終了時刻と時間刻みは正の有限値にし、刻みは終了時刻以下にしてください。");
        // Caps the time loop at 100,000 steps; this check depends on the end time and step passing
        // the earlier checks.
        if (!double.IsFinite(ThermalStepCount) || ThermalStepCount > 100_000)
            throw new ArgumentException("時間の計算回数が10万回を超えます。時間刻みを大きくしてください。");
        if (ThermalOutputCount < 2 || ThermalOutputCount > 501)
            throw new ArgumentException("結果の保存数は2～501にしてください。");
    }

    public void Validate()
    {
        // The tolerance must not exceed the mesh size, so 0.01 with size 5 passes, while 6 with
        // size 5 fails.
        if (!double.IsFinite(MeshSize) || MeshSize <= 0 || !double.IsFinite(GeometryTolerance) || GeometryTolerance <= 0
            || GeometryTolerance > MeshSize) throw new ArgumentException("メッシュ寸法・許容差は正の数にし、許容差はメッシュ寸法以下にしてください。");
        if (!double.IsFinite(Thickness) || Thickness <= 0) throw new ArgumentException("2D板厚は0より大きい数値にしてください。");
        if (TimeoutSeconds is < 5 or > 3600) throw new ArgumentException("制限時間は5～3600秒にしてください。");
        if (!double.IsFinite(DeformationScale) || DeformationScale < 0) throw new ArgumentException("変形倍率は0以上の数値にしてください。");
        if (!double.IsFinite(LocalMeshSize) || LocalMeshSize <= 0) throw new ArgumentException("局所メッシュ寸法は正の数にしてください。");
        // A null list is rejected together with the 32-item limit, and each item then validates
        // itself.
        if (LocalRefinements is null || LocalRefinements.Count > 32) throw new ArgumentException("局所細分化の範囲は32個までです。");
        foreach (var item in LocalRefinements) item.Validate();
    }
}


/// <summary>荷重と拘束。</summary>
public sealed class AnalysisCondition
{
    public const double NewtonsPerKilogramForce = 9.80665;
    public int Group { get; set; }
    /// <summary>
    /// Derived from ForceDisplayUnit on every read and excluded from JSON. It is 9.80665 for "kgf"
    /// and 1 for "N"; any other unit throws on access.
    /// </summary>
    [JsonIgnore]
    public double ForceDisplayFactor => ForceDisplayUnit == "kgf" ? NewtonsPerKilogramForce
        : ForceDisplayUnit == "N" ? 1 : throw new ArgumentException("合計荷重の単位はNまたはkgfを選択してください。");
    public double X { get; set; }
    public double Y { get; set; }
    public double Z { get; set; }
    /// <summary>
    /// Default -1 marks that no single node is chosen.
    /// </summary>
    public int Node { get; set; } = -1;
    public int[] BoundaryIndices { get; set; } = Array.Empty<int>();
    public string Target { get; set; } = "boundary";
    public int[] Groups { get; set; } = Array.Empty<int>();
    public int[] NodeIds { get; set; } = Array.Empty<int>();
    public string Kind { get; set; } = "fixed";
    public string ForceDisplayUnit { get; set; } = "N";
}
