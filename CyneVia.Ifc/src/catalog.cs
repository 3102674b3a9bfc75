/*
 * Holds the classification and property catalog deserialized from the embedded JSON resource,
 * where each classification carries separate IFC4 and IFC2x3 mappings and each property carries
 * display helpers. Default loads the catalog once, and Find looks up a classification by id.
 */
using System.Text.Json.Serialization;

using RalveLin.UserInterface;

namespace CyneVia.Ifc;

public sealed class Classification
{
	/// <summary>
	/// Localized label for display, marked JsonIgnore so it is neither read from nor written to
	/// JSON, while ToString keeps the untranslated text.
	/// </summary>
	[JsonIgnore] public string DisplayLabel => DialogText.Get(Group) + " / " + DialogText.Get(Name);
	public override string ToString() => Group + " / " + Name;
	public string Id { get; set; } = "";
	public string Group { get; set; } = "";
	public string Name { get; set; } = "";
	public Mapping Ifc4 { get; set; } = new();
	public Mapping Ifc2x3 { get; set; } = new();
	public string Attributes { get; set; } = "";
	public string Connections { get; set; } = "";
	public List<string> PropertySets { get; set; } = [];
}
public sealed class Mapping
{
	public string? Type { get; set; }
	public string? Value { get; set; }
	public string Occurrence { get; set; } = "";
	public string? Owner { get; set; }
	public string? Attribute { get; set; }
}
public sealed class PropertyDefinition
{
	public bool Ifc2x3Compatible { get; set; }
	public string Set { get; set; } = "";
	public string Name { get; set; } = "";
	public string Label { get; set; } = "";
	public string ValueType { get; set; } = "IfcLabel";
	public string Kind { get; set; } = "";
	public string[] Choices { get; set; } = [];
	public string Help { get; set; } = "";
	/// <summary>
	/// Identifies a property by set and name; a set Pset_A with the name Width gives
	/// 'Pset_A.Width'.
	/// </summary>
	public string Key => Set + "." + Name;
	/// <summary>
	/// Display unit for the value type, where both length measures show as millimetres and any
	/// unlisted type gives an empty string.
	/// </summary>
	public string Unit => ValueType switch
	{
		"IfcPositiveLengthMeasure" or "IfcLengthMeasure" => "mm",
		"IfcPressureMeasure" => "Pa",
		"IfcPowerMeasure" => "W",
		"IfcMassFlowRateMeasure" => "kg/s",
		"IfcVolumeMeasure" => "m³",
		"IfcVolumetricFlowRateMeasure" => "m³/s",
		"IfcRotationalFrequencyMeasure" => "1/s",
		"IfcPlaneAngleMeasure" => "rad",
		"IfcThermalTransmittanceMeasure" => "W/(m²·K)",
		_ => "",
	};
}
public sealed class Catalog()
{
	public List<Classification> Classifications { get; set; } = [];
	public List<PropertyDefinition> Properties { get; set; } = [];
	/// <summary>
	/// Loaded by the static initializer, so a missing or unreadable resource surfaces as a type
	/// initialization failure the first time the type is used.
	/// </summary>
	public static Catalog Default { get; } = Load();
	private static Catalog Load() { using Stream s = typeof(Catalog).Assembly.GetManifestResourceStream("CyneVia.Ifc.Catalog.json")!; return System.Text.Json.JsonSerializer.Deserialize<Catalog>(s)!; }
	/// <summary>
	/// Single throws when no classification has the id or when more than one does.
	/// </summary>
	public Classification Find(string id) => Classifications.Single(c => c.Id == id);
}
