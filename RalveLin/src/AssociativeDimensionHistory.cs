/*
 * Re-points linear associative dimensions on layout paper to edges of a result shell after a
 * parametric operation has turned a source shell into it, using the operation's edge and vertex
 * maps. The matching relies on drawing ids: stale anchor ids are looked up among the source edges
 * and replaced by ids of mapped result edges. The file also defines block attribute definitions
 * and instances that clone and JSON-serialize themselves. Helpers turn a block reference's
 * editable attributes into prompt values and write edited values back by attribute index.
 */
using System;
using System.Collections.Generic;
using RalveLin.Curve2D;
using RalveLin.GeoObject;

namespace RalveLin;

internal static class AssociativeDimensionHistory {
	/// <summary>
	/// Indexes the source edges by drawing id, then walks every layout and its non-perspective
	/// patches. For each patch whose model shows at least one result edge, it clones each dimension
	/// of that view and moves stale anchors onto result edges. The new data is stored only if every
	/// anchor transferred and at least one changed.
	/// </summary>
	internal static void RebindAfterFaceOffset(Project project, Shell source, Shell result, Parametric operation) {
		operation.GetDictionaries(out var faces, out var edges, out var vertices);
		var sourceEdges = new Dictionary<Guid, Edge>();
		foreach (var edge in source.Edges) {
			if (edge.DrawingId != Guid.Empty) sourceEdges[edge.DrawingId] = edge;
		}
		// No source edge carries a drawing id, so no anchor can refer to one.
		if (sourceEdges.Count == 0) return;
		var resultEdges = new HashSet<Edge>(result.Edges);
		var resultVertices = new HashSet<Vertex>(result.Vertices);
		for (int layerIndex = 0; layerIndex < project.LayoutCount; layerIndex++) {
			var layer = project.GetLayout(layerIndex);
			var dimensions = new List<Dimension>();
			foreach (var obj in layer.PaperModel) CollectDimensions(obj, dimensions);
			if (dimensions.Count == 0) continue;
			foreach (var patch in layer.Patches) {
				if (patch.DrawingViewId == Guid.Empty || patch.Projection == null || patch.Projection.IsPerspective) continue;
				// Skips views that no collected dimension belongs to, so the edge lookup is only
				// built where it is used.
				if (!dimensions.Exists(d => d.AssociativeDimension.DrawingViewId == patch.DrawingViewId)) continue;
				bool hasResultOwner = false;
				foreach (var patchEdge in AssociativeDimensionSupport.EnumerateEdges(patch.Model)) {
					if (resultEdges.Contains(patchEdge)) { hasResultOwner = true; break; }
				}
				// The patch does not show the result shell, so its anchors cannot be moved onto
				// it.
				if (!hasResultOwner) continue;
				var edgeLookup = AssociativeDimensionSupport.BuildEdgeLookup(patch.Model);
				foreach (var dimension in dimensions) {
					var data = dimension.AssociativeDimension;
					if (data.DrawingViewId != patch.DrawingViewId) continue;
					// Works on a clone so that a failed transfer leaves the stored dimension data
					// unchanged.
					var updated = data.Clone();
					bool changed = false;
					bool complete = true;
					foreach (var anchor in updated.Anchors) {
						// Skips null anchors, anchors whose edge still resolves in this patch, and
						// anchors whose edge was not a source edge.
						if (anchor == null || edgeLookup.ContainsKey(anchor.EdgeId) || !sourceEdges.TryGetValue(anchor.EdgeId, out var oldSolidEdge)) continue;
						// Center anchors follow the operation's edge map directly, but only if the
						// mapped edge is in the result and still has an ellipse curve.
						if (anchor.Mode == AssociativeAnchorMode.Center && edges.TryGetValue(oldSolidEdge, out var mappedEdge) && resultEdges.Contains(mappedEdge) && mappedEdge.Curve3D is Ellipse) {
							anchor.EdgeId = mappedEdge.EnsureDrawingId();
							// Registers the new id so that later anchors and the final update
							// resolve it.
							edgeLookup[anchor.EdgeId] = mappedEdge;
							changed = true;
							continue;
						}
						// One anchor that cannot be moved stops the loop; complete stays false and
						// the clone is discarded.
						if (!TryTransferEndpoint(patch, anchor, oldSolidEdge, vertices, resultVertices, resultEdges, out var newSolidEdge)) { complete = false; break; }
						edgeLookup[newSolidEdge.DrawingId] = newSolidEdge;
						changed = true;
					}
					if (complete && changed) dimension.ChangeAssociativeDimension(updated);
					// Runs for every dimension of the view, changed or not, using the possibly
					// extended lookup.
					AssociativeDimensionSupport.Update(patch, dimension, edgeLookup);
				}
			}
		}
	}
	/// <summary>
	/// Finds the source vertex at the anchored endpoint and maps it to a result vertex. It then
	/// takes the first result edge touching that vertex whose projected curve starts or ends there,
	/// and rewrites the anchor's edge id, mode and parameter to match.
	/// </summary>
	private static bool TryTransferEndpoint(LayoutPatch patch, AssociativeDimensionAnchor anchor, Edge source, Dictionary<Vertex, Vertex> vertices, HashSet<Vertex> resultVertices, HashSet<Edge> resultEdges, out Edge target) {
		target = null;
		// On a closed edge both ends share one vertex, so the endpoint cannot pick between them.
		if (source.Curve3D == null || source.Vertex1 == source.Vertex2) return false;
		GeoPoint endpoint;
		if (anchor.Mode == AssociativeAnchorMode.StartPoint) endpoint = source.Curve3D.StartPoint;
		else if (anchor.Mode == AssociativeAnchorMode.EndPoint) endpoint = source.Curve3D.EndPoint;
		else return false;
		var startsAtEndpoint = Precision.IsEqual(source.Vertex1.Position, endpoint);
		var endsAtEndpoint = Precision.IsEqual(source.Vertex2.Position, endpoint);
		// If both vertices lie at the endpoint within precision, or neither does, the vertex is
		// ambiguous and the transfer fails.
		if (startsAtEndpoint == endsAtEndpoint) return false;
		var oldVertex = startsAtEndpoint ? source.Vertex1 : source.Vertex2;
		if (!vertices.TryGetValue(oldVertex, out var newVertex) || !resultVertices.Contains(newVertex)) return false;
		var point2D = patch.Projection.ProjectUnscaled(newVertex.Position);
		// The order of AllEdges decides which edge wins when several qualify.
		foreach (var edge in newVertex.AllEdges) {
			if (!resultEdges.Contains(edge) || edge.Curve3D == null || edge.Vertex1 == edge.Vertex2) continue;
			if (edge.Vertex1 != newVertex && edge.Vertex2 != newVertex) continue;
			ICurve2D projected;
			// An edge whose projection throws is skipped rather than failing the whole transfer.
			try { projected = edge.Curve3D.GetProjectedCurve(patch.Projection.ProjectionPlane); }
			catch { continue; }
			if (projected == null) continue;
			bool atProjectedStart = Precision.IsEqual(projected.StartPoint, point2D);
			bool atProjectedEnd = Precision.IsEqual(projected.EndPoint, point2D);
			// A projection that matches at both ends or at neither cannot tell start from end.
			if (atProjectedStart == atProjectedEnd) continue;
			anchor.EdgeId = edge.EnsureDrawingId();
			anchor.Mode = atProjectedStart ? AssociativeAnchorMode.StartPoint : AssociativeAnchorMode.EndPoint;
			// Parameter 0 goes with StartPoint and 1 with EndPoint.
			anchor.Parameter = atProjectedStart ? 0.0 : 1.0;
			target = edge;
			return true;
		}
		return false;
	}
	/// <summary>
	/// Depth-first walk that keeps only dimensions of linear kind. A dimension is treated as a
	/// leaf, so its children are not searched.
	/// </summary>
	private static void CollectDimensions(IGeoObject obj, List<Dimension> dimensions) {
		if (obj is Dimension dimension) {
			if (dimension.AssociativeDimension?.Kind == AssociativeDimensionKind.Linear) dimensions.Add(dimension);
			return;
		}
		if (obj == null || !obj.HasChildren()) return;
		for (int i = 0; i < obj.NumChildren; i++) CollectDimensions(obj.Child(i), dimensions);
	}
}
public class GL {
	internal static string G_PROG_TITLE = "RalveLin";
	internal static string G_PEOG_VER = "1.0.0";
	internal static string G_PROG_URL = "https://vendor.example";
}
/// <summary>
/// A block attribute's tag, prompt, default value, flags and optional text template.
/// </summary>
[System.Serializable]
public sealed class BlockAttributeDefinition : IJsonSerialize {
	public string Tag { get; set; }
	public string Prompt { get; set; }
	public string DefaultValue { get; set; }
	public BlockAttributeFlags Flags { get; set; }
	public Text TextTemplate { get; set; }
	/// <summary>
	/// Strings start empty, and SetObjectData maps missing strings to empty as well, so they are
	/// not left null.
	/// </summary>
	public BlockAttributeDefinition() { Tag = string.Empty; Prompt = string.Empty; DefaultValue = string.Empty; }
	public BlockAttributeDefinition Clone() {
		var clone = new BlockAttributeDefinition();
		clone.Tag = Tag;
		clone.Prompt = Prompt;
		clone.DefaultValue = DefaultValue;
		clone.Flags = Flags;
		// The template is copied through its own Clone; the cast yields null if that clone is not
		// a Text.
		clone.TextTemplate = TextTemplate?.Clone() as Text;
		return clone;
	}
	public void GetObjectData(IJsonWriteData data) {
		data.AddProperty("Tag", Tag);
		data.AddProperty("Prompt", Prompt);
		data.AddProperty("DefaultValue", DefaultValue);
		data.AddProperty("Flags", Flags);
		data.AddProperty("TextTemplate", TextTemplate);
	}
	public void SetObjectData(IJsonReadData data) {
		Tag = data.GetPropertyOrDefault<string>("Tag") ?? string.Empty;
		Prompt = data.GetPropertyOrDefault<string>("Prompt") ?? string.Empty;
		DefaultValue = data.GetPropertyOrDefault<string>("DefaultValue") ?? string.Empty;
		// Absent flags read back as the enum's default value.
		Flags = data.GetPropertyOrDefault<BlockAttributeFlags>("Flags");
		TextTemplate = data.GetPropertyOrDefault<Text>("TextTemplate");
	}
}
/// <summary>
/// A tag and value pair for one attribute, with an optional text template; it clones and serializes
/// the same way as the definition.
/// </summary>
[System.Serializable]
public sealed class BlockAttributeInstance : IJsonSerialize {
	public string Tag { get; set; }
	public string Value { get; set; }
	public Text TextTemplate { get; set; }
	public BlockAttributeInstance() { Tag = string.Empty; Value = string.Empty; }
	public BlockAttributeInstance Clone() {
		var clone = new BlockAttributeInstance();
		clone.Tag = Tag;
		clone.Value = Value;
		clone.TextTemplate = TextTemplate?.Clone() as Text;
		return clone;
	}
	public void GetObjectData(IJsonWriteData data) {
		data.AddProperty("Tag", Tag);
		data.AddProperty("Value", Value);
		data.AddProperty("TextTemplate", TextTemplate);
	}
	public void SetObjectData(IJsonReadData data) {
		Tag = data.GetPropertyOrDefault<string>("Tag") ?? string.Empty;
		Value = data.GetPropertyOrDefault<string>("Value") ?? string.Empty;
		TextTemplate = data.GetPropertyOrDefault<Text>("TextTemplate");
	}
}
/// <summary>
/// Carries one editable attribute; AttributeIndex ties the edited Value back to its slot in the
/// block reference.
/// </summary>
public sealed class BlockAttributePromptValue {
	public int AttributeIndex { get; }
	public string Tag { get; }
	public string Prompt { get; }
	public BlockAttributeFlags Flags { get; }
	public string Value { get; set; }
	internal BlockAttributePromptValue(int attributeIndex, string tag, string prompt, BlockAttributeFlags flags, string value) {
		AttributeIndex = attributeIndex;
		Tag = tag ?? string.Empty;
		Prompt = prompt ?? string.Empty;
		Flags = flags;
		Value = value ?? string.Empty;
	}
}
public static class BlockAttributePromptOperations {
	/// <summary>
	/// Returns an empty list for a null reference. It skips indices without a definition and those
	/// flagged Constant or Preset, so the list can be shorter than the attribute count.
	/// </summary>
	public static List<BlockAttributePromptValue> CreatePromptValues(BlockRef blockReference) {
		var values = new List<BlockAttributePromptValue>();
		if (blockReference == null) return values;
		var attributes = blockReference.BlockAttributes;
		for (int i = 0; i < attributes.Count; i++) {
			var definition = blockReference.FindBlockAttributeDefinition(i);
			if (definition == null) continue;
			if (definition.Flags.HasFlag(BlockAttributeFlags.Constant))
				continue;
			if (definition.Flags.HasFlag(BlockAttributeFlags.Preset))
				continue;
			values.Add(new BlockAttributePromptValue(i, definition.Tag, definition.Prompt, definition.Flags, blockReference.GetAttributeValue(i)));
		}
		return values;
	}
	/// <summary>
	/// Writes each value to its AttributeIndex and skips null entries; the flags are not checked
	/// again here.
	/// </summary>
	public static void ApplyPromptValues(BlockRef blockReference, IEnumerable<BlockAttributePromptValue> promptValues) {
		if (blockReference == null || promptValues == null) return;
		foreach (var promptValue in promptValues) {
			if (promptValue == null) continue;
			blockReference.SetAttributeValue(promptValue.AttributeIndex, promptValue.Value);
		}
	}
}
