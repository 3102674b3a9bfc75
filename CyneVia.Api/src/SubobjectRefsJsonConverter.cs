/*
 * Converts arrays of subobject references to and from JSON, handing each element in both
 * directions to one shared SubobjectRefJsonConverter, so array items obey the same rules as single
 * references.
 */
using System.Text.Json;
using System.Text.Json.Serialization;

namespace CyneVia.Api;

/// <summary>
/// Reads an array of face or edge references, each checked as SubobjectRefJsonConverter does.
/// </summary>
public sealed class SubobjectRefsJsonConverter : JsonConverter<SubobjectRef[]>
{
    private static readonly SubobjectRefJsonConverter Item = new();

    public override SubobjectRef[] Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
    {
        // Any token other than an array start is rejected, so a single bare reference is not
        // accepted here.
        if (reader.TokenType != JsonTokenType.StartArray) throw new JsonException("Subobject references must be an array.");
        var items = new List<SubobjectRef>();
        while (reader.Read() && reader.TokenType != JsonTokenType.EndArray) items.Add(Item.Read(ref reader, typeof(SubobjectRef), options));
        // An empty JSON array yields an empty, non-null array.
        return items.ToArray();
    }

    public override void Write(Utf8JsonWriter writer, SubobjectRef[] value, JsonSerializerOptions options)
    {
        writer.WriteStartArray();
        foreach (var item in value) Item.Write(writer, item, options);
        writer.WriteEndArray();
    }
}
