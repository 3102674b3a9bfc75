/*
 * Checks how LocalProtocol.Json reads subobject references inside sheet-metal parameters. A full
 * edge reference becomes a SubobjectRef equal to one built from its entity id, revision, kind and
 * index. A face reference that lacks its index makes deserialization throw JsonException.
 */
using System.Text.Json;
using CyneVia.Api;

namespace CyneVia.Api.Tests;

public class SubobjectRefJsonConverterTests
{
    [Fact]
    public void Flange_edges_read_as_the_references_topology_returns()
    {
        var json = "{\"entityId\":\"s1\",\"edges\":[{\"entityId\":\"s1\",\"revision\":4,\"kind\":\"edge\",\"index\":2}],\"rules\":null,\"length\":20}";

        var flange = JsonSerializer.Deserialize<SheetFlangeParameters>(json, LocalProtocol.Json);

        Assert.Equal(new SubobjectRef("s1", 4, "edge", 2), Assert.Single(flange.Edges));
    }

    [Fact]
    public void A_face_reference_without_its_index_is_rejected()
    {
        var json = "{\"entityId\":\"s1\",\"baseFace\":{\"entityId\":\"s1\",\"revision\":4,\"kind\":\"face\"},\"rules\":null}";

        Assert.Throws<JsonException>(() => JsonSerializer.Deserialize<SheetRecognizeParameters>(json, LocalProtocol.Json));
    }
}
