/*
 * Records describing layers, and a page bundling them with a document and arrays of line pattern
 * and width strings.
 */
namespace CyneVia.Api;

public sealed record LayerInfo(string Name, CadColor Color, string LinePattern, string LineWidth, bool Locked, int Transparency, bool Current);

public sealed record LayerPage(DocumentInfo Document, LayerInfo[] Layers, string[] LinePatterns, string[] LineWidths);
