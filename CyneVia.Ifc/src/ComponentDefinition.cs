/*
 * Holds an IFC component's settings (identity, descriptive text, export tolerance, base point,
 * connection ports and property values) and stores them as indented JSON in a geometry object's
 * user data under a fixed key. Read returns null when the object holds no string under that key,
 * and Save only accepts objects that are IGeoObjectImpl. Validate checks fields and ports against
 * fixed value lists, the IfcDistributionSystemEnum names and the default catalog, and throws
 * InvalidOperationException with a localized message at the first failure. ExportResult reports an
 * output file with solid and face counts and notes.
 */
using RalveLin.GeoObject;
using RalveLin.UserInterface;
using System.ComponentModel;
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Serialization;
using Xbim.Ifc4.Interfaces;
namespace CyneVia.Ifc;
public sealed class ComponentDefinition
{
    /// <summary>
    /// Read and Save both use this key, so stored settings are only found again under exactly this
    /// string.
    /// </summary>
    public const string StorageKey = "CyneVia.Ifc.Component.v1";
    [Browsable(false)] public Guid Id { get; set; } = Guid.NewGuid();
    [Browsable(false)] public Guid TypeId { get; set; } = Guid.NewGuid();
    [Browsable(false)] public string ClassificationId { get; set; } = "C001";
    [LocalizedCategory("基本情報"), LocalizedDisplayName("部品名")] public string Name { get; set; } = "IFC部品";
    [LocalizedCategory("基本情報"), LocalizedDisplayName("メーカー")] public string Manufacturer { get; set; } = "";
    [LocalizedCategory("基本情報"), LocalizedDisplayName("型番")] public string Model { get; set; } = "";
    [LocalizedCategory("基本情報"), LocalizedDisplayName("説明")] public string Description { get; set; } = "";
    [LocalizedCategory("基本情報"), LocalizedDisplayName("材質")] public string Material { get; set; } = "";
    /// <summary>
    /// Validate accepts 0.001 to 10 mm, so the 0.05 default passes.
    /// </summary>
    [LocalizedCategory("形状出力"), LocalizedDisplayName("面分割BRepの精度 (mm)"), LocalizedDescription("面分割BRepを選んだ場合だけ使用します。IFC4曲面BRepは曲面・稜線を保持し、特殊曲面のNURBS変換は0.001 mmの精度で検査します。")] public double Tolerance { get; set; } = .05;
    [LocalizedCategory("基点 (WCS・mm)"), LocalizedDisplayName("基点X")] public double OriginX { get; set; }
    [LocalizedCategory("基点 (WCS・mm)"), LocalizedDisplayName("基点Y")] public double OriginY { get; set; }
    [LocalizedCategory("基点 (WCS・mm)"), LocalizedDisplayName("基点Z")] public double OriginZ { get; set; }
    [Browsable(false)] public string GeometryStamp { get; set; } = "";
    [Browsable(false)] public List<ConnectionPort> Ports { get; set; } = [];
    [Browsable(false)] public Dictionary<string, string> Properties { get; set; } = [];
    [Browsable(false)] public Dictionary<string, string> AdditionalProperties { get; set; } = [];
    public string ToJson() => JsonSerializer.Serialize(this, new JsonSerializerOptions { WriteIndented = true });
    /// <summary>
    /// The JSON literal null deserializes to null and becomes InvalidDataException; malformed text
    /// throws from the serializer itself.
    /// </summary>
    public static ComponentDefinition FromJson(string text) => JsonSerializer.Deserialize<ComponentDefinition>(text) ?? throw new InvalidDataException(DialogText.Get("部品設定を読み込めません。"));
    /// <summary>
    /// Replaces the component, type and port IDs so a copied definition no longer shares IDs with
    /// its source; names and all other data stay unchanged.
    /// </summary>
    public void NewIdentity()
    {
        Id = Guid.NewGuid();
        TypeId = Guid.NewGuid();
        foreach (var p in Ports) p.Id = Guid.NewGuid();
    }
    public static ComponentDefinition? Read(IGeoObject anchor)
    {
        // A missing key or a non-string value yields null, but a present string that is not valid
        // JSON still throws from FromJson.
        if (anchor.UserData.GetData(StorageKey) is not string text) return null;
        return FromJson(text);
    }
    public void Save(IGeoObject anchor)
    {
        if (anchor is not IGeoObjectImpl impl)
            throw new InvalidOperationException(DialogText.Get("この要素には部品設定を保存できません。"));
        impl.SetUserDataValue(StorageKey, ToJson());
    }
    public void Validate()
    {
        _ = Catalog.Default.Find(ClassificationId);
        if (Id == Guid.Empty || TypeId == Guid.Empty || Ports.Any(p => p.Id == Guid.Empty))
            throw new InvalidOperationException(DialogText.Get("部品または接続口のIDが正しくありません。"));
        if (string.IsNullOrWhiteSpace(Name))
            throw new InvalidOperationException(DialogText.Get("部品名を入力してください。"));
        if (!double.IsFinite(Tolerance) || Tolerance < .001 || Tolerance > 10)
            throw new InvalidOperationException(DialogText.Get("分割精度は0.001～10 mmで指定してください。"));
        if (new[] { OriginX, OriginY, OriginZ }.Any(x => !double.IsFinite(x)))
            throw new InvalidOperationException(DialogText.Get("基点が正しくありません。"));
        // Distinct uses ordinal string equality, so "A" and "a" count as different port names.
        if (Ports.Any(p => string.IsNullOrWhiteSpace(p.Name)) || Ports.Select(p => p.Name).Distinct().Count() != Ports.Count)
            throw new InvalidOperationException(DialogText.Get("接続口名は空欄にせず、部品内で重複しない名前にしてください。"));
        if (Ports.Select(p => p.Id).Distinct().Count() != Ports.Count)
            throw new InvalidOperationException(DialogText.Get("接続口IDが重複しています。"));
        foreach (var p in Ports)
        {
            if (!new[] { "CIRCULAR", "RECTANGULAR", "OTHER" }.Contains(p.Shape) || !Enum.GetNames<IfcDistributionSystemEnum>().Contains(p.System))
                throw new InvalidOperationException(p.Name + DialogText.Get("：断面または系統が正しくありません。"));
            if (!new[] { "PIPE", "DUCT", "CABLE", "CABLECARRIER", "NOTDEFINED" }.Contains(p.Domain) || !new[] { "SOURCE", "SINK", "SOURCEANDSINK", "NOTDEFINED" }.Contains(p.Flow))
                throw new InvalidOperationException(p.Name + DialogText.Get("：分野または流れが正しくありません。"));
            // The axis need not be unit length; it fails only when its squared length is below
            // 1e-20, that is, a length under 1e-10.
            if (new[] { p.X, p.Y, p.Z, p.Nx, p.Ny, p.Nz, p.Roll }.Any(x => !double.IsFinite(x)) || p.Nx * p.Nx + p.Ny * p.Ny + p.Nz * p.Nz < 1e-20)
                throw new InvalidOperationException(p.Name + DialogText.Get("：位置・軸方向が正しくありません。"));
            // Each size is optional: null is skipped, and a set value must be finite and greater
            // than zero.
            if (new double?[] { p.Diameter, p.InnerDiameter, p.OuterDiameter, p.Width, p.Height }.Any(x => x is not null && (!double.IsFinite(x.Value) || x <= 0)))
                throw new InvalidOperationException(p.Name + DialogText.Get("：接続寸法は正の数値にしてください。"));
            if (p.InnerDiameter is not null && p.OuterDiameter is not null && p.InnerDiameter > p.OuterDiameter)
                throw new InvalidOperationException(p.Name + DialogText.Get("：内径が外径を超えています。"));
        }
        // Blank values are never checked, so clearing a value always passes validation.
        foreach (var item in Properties.Where(p => !string.IsNullOrWhiteSpace(p.Value)))
        {
            // Single throws when the key is missing from the catalog or listed twice.
            var p = Catalog.Default.Properties.Single(p => p.Key == item.Key);
            // Values whose property set does not belong to the current classification are kept but
            // not checked.
            if (!Catalog.Default.Find(ClassificationId).PropertySets.Contains(p.Set)) continue;
            if (p.Choices.Length > 0 && !p.Choices.Contains(item.Value)) throw new InvalidOperationException(DialogText.Get(p.Label) + DialogText.Get("：選択値が正しくありません。"));
            if (p.ValueType == "IfcBoolean" && !bool.TryParse(item.Value, out _)) throw new InvalidOperationException(DialogText.Get(p.Label) + DialogText.Get("：True/Falseを指定してください。"));
            if (p.ValueType is "IfcLabel" or "IfcText" or "IfcBoolean") continue;
            string[] parts = item.Value.Split(';');
            // Bounded values are written as lower;upper, e.g. "10;20" splits into two parts; every
            // other numeric kind must be a single part.
            if (parts.Length != (p.Kind == "TypePropertyBoundedValue" ? 2 : 1)) throw new InvalidOperationException(DialogText.Get(p.Label) + DialogText.Get("：範囲は下限;上限で指定してください。"));
            // Parsing uses the invariant culture, so "1.5" is read with a dot; text that is not a
            // number makes double.Parse throw FormatException.
            var values = parts.Select(s => double.Parse(s, CultureInfo.InvariantCulture)).ToArray();
            // For example "20;10" fails because the lower bound exceeds the upper, "3.5" fails for
            // IfcInteger, and "0" fails for any value type containing Positive.
            if (values.Any(n => !double.IsFinite(n)) || p.ValueType.Contains("Positive") && values.Any(n => n <= 0) || values.Length == 2 && values[0] > values[1] || p.ValueType == "IfcInteger" && values.Any(n => n < 0 || n != Math.Truncate(n)))
                throw new InvalidOperationException(DialogText.Get(p.Label) + DialogText.Get("：数値・範囲が正しくありません。"));
        }
    }
}
public sealed record ExportResult(string File, int Solids, int Faces, IReadOnlyList<string> Notes);
