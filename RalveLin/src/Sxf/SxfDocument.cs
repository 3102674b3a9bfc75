/*
 * Holds one parsed SXF result: a header version plus top-level table and assembly records, each
 * keeping its raw JSON payload and any child records placed under it.
 */
using System.Data;
using System.IO;
using System.Text.Json;
namespace RalveLin.Sxf;
public sealed class SxfDocument
{
    public string? Version { get; internal set; }
    public List<SxfRecord> Tables { get; } = new();
    public List<SxfRecord> Assemblies { get; } = new();
}
public sealed class SxfRecord
{
    public string Kind { get; set; }
    public int Id { get; set; }
    public int Table { get; set; }
    public int AssemblyType { get; set; }
    public JsonElement Data { get; set; }
    public List<SxfRecord> Children { get; } = new();
    public bool Has(string key) => Data.TryGetProperty(key, out _);
    public string S(string key) => Data.GetProperty(key).GetString() ?? "";
    public double N(string key) => Finite(Data.GetProperty(key).GetDouble());
    public int I(string key) => Data.GetProperty(key).GetInt32();
    public double[] A(string key) => Data.GetProperty(key).EnumerateArray().Select(v => Finite(v.GetDouble())).ToArray();
    /// <summary>
    /// Rejects NaN and infinities, so N and A only return finite numbers; a missing key throws from
    /// GetProperty instead.
    /// </summary>
    static double Finite(double n) => double.IsFinite(n) ? n : throw new InvalidDataException("SXFに無効な数値があります。");
}
