using System.Text.Json;
using System.Text.Json.Serialization;

namespace CyneVia.Api;

/// <summary>
/// Reads a face or edge reference as returned by cad_get_topology ({entityId, revision, kind,
/// index}). Unlike the default record binding, a missing member is an error instead of a null or
/// zero, so a half-written reference cannot silently point at index 0.
/// </summary>
public sealed class SubobjectRefJsonConverter : JsonConverter<SubobjectRef>
{
    public override SubobjectRef Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
    {
        if (reader.TokenType != JsonTokenType.StartObject) throw new JsonException("A subobject reference must be an object with entityId, revision, kind and index.");
        string? entityId = null, kind = null; long? revision = null; int? index = null;
        while (reader.Read() && reader.TokenType != JsonTokenType.EndObject)
        {
            string name = reader.GetString()!; reader.Read();
            switch (name.ToLowerInvariant())
            {
                case "entityid": entityId = reader.GetString(); break;
                case "revision": revision = reader.GetInt64(); break;
                case "kind": kind = reader.GetString(); break;
                case "index": index = reader.GetInt32(); break;
                default: reader.Skip(); break;
            }
        }
        if (string.IsNullOrEmpty(entityId) || revision is null || string.IsNullOrEmpty(kind) || index is null)
            throw new JsonException("A subobject reference needs entityId, revision, kind and index.");
        return new SubobjectRef(entityId!, revision.Value, kind!, index.Value);
    }

    public override void Write(Utf8JsonWriter writer, SubobjectRef value, JsonSerializerOptions options)
    {
        writer.WriteStartObject();
        writer.WriteString(Name("EntityId", options), value.EntityId);
        writer.WriteNumber(Name("Revision", options), value.Revision);
        writer.WriteString(Name("Kind", options), value.Kind);
        writer.WriteNumber(Name("Index", options), value.Index);
        writer.WriteEndObject();
    }

    private static string Name(string name, JsonSerializerOptions options) => options.PropertyNamingPolicy?.ConvertName(name) ?? name;
}
