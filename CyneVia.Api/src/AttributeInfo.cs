/*
 * Records pairing an entity with its color, line settings and layer lock state, grouped under a
 * document.
 */
namespace CyneVia.Api;

public sealed record AttributeInfo(EntityInfo Entity, CadColor Color, string LinePattern, string LineWidth, bool LayerLocked);

public sealed record AttributePage(DocumentInfo Document, AttributeInfo[] Items);
