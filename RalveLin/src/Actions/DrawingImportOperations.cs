using System;
using System.Collections.Generic;
using RalveLin.GeoObject;

namespace RalveLin.Actions {
	/// <summary>
	/// Helper operations for command level drawing import.
	/// </summary>
	static class DrawingImportOperations {
		/// <summary>
		/// The layers from index <paramref name="known"/> on, which objects brought in from another file added to the
		/// project, are not yet among the visible layers of the frame's model views; they are made visible there, except
		/// those hidden in the <paramref name="source"/> view of the file they came from (looked up by name: the project
		/// holds copies of the file's layers).
		/// </summary>
		internal static void ShowNewLayers(IFrame frame, int known, ProjectedModel source = null) {
			for (int i = known; i < frame.Project.LayerList.Count; i++) if (source == null || !source.LayerVisibilityInitialized
				|| Array.Exists(source.GetVisibleLayers(), layer => layer.Name == frame.Project.LayerList[i].Name)) foreach (IView view in frame.AllViews) (view as ModelView)?.SetLayerVisibility(frame.Project.LayerList[i], true);
		}

		/// <summary>
		/// Prefers the model of the active view and falls back to the project's active model;
		/// returns null when neither exists.
		/// </summary>
		internal static Model ResolveTargetModel(IView activeView, Project targetProject) {
			Model model = activeView != null ? activeView.Model : null;
			if (model == null) {
				if (targetProject == null) {
					return null;
				}
				model = targetProject.GetActiveModel();
			}
			return model;
		}

		/// <summary>
		/// Null entries in the source list are skipped; each kept object is cloned, so the preview
		/// never holds the source objects themselves.
		/// </summary>
		internal static Block CreatePreviewDefinition(GeoObjectList sourceObjects) {
			if (sourceObjects == null) {
				throw new ArgumentNullException(nameof(sourceObjects));
			}
			Block previewDefinition = Block.Construct();
			previewDefinition.Name = "__IxviToImportPreview";
			// With the reference point at the origin, the insertion point is where the source
			// origin lands.
			previewDefinition.RefPoint = GeoPoint.Origin;
			BlockImportOperations cloneHelper = new BlockImportOperations();
			foreach (IGeoObject geoObject in sourceObjects) {
				if (geoObject != null) {
					previewDefinition.Add(cloneHelper.CloneObject(geoObject));
				}
			}
			return previewDefinition;
		}

		internal static BlockRef CreatePreviewReference(Block definition, GeoPoint insertionPoint, Plane insertionPlane) {
			if (definition == null) {
				return null;
			}
			// Uniform scale 1 and zero rotation: only position and plane vary.
			return BlockCommandOperations.CreateBlockReference(definition, insertionPoint, 1.0, 1.0, 1.0, new Angle(0.0), insertionPlane);
		}

		internal static void SetInsertionPlacement(BlockRef reference, GeoPoint insertionPoint, Plane insertionPlane) {
			// A missing reference or referenced block leaves the placement unchanged.
			if (reference?.ReferencedBlock == null) {
				return;
			}
			reference.Insertion = BlockCommandOperations.CreateBlockInsertion(reference.ReferencedBlock, insertionPoint, 1.0, 1.0, 1.0, new Angle(0.0), insertionPlane);
		}

		internal static GeoObjectList CreateImportedObjects(BlockRef previewReference) {
			return previewReference?.Flattened.Children.CloneObjects() ?? new GeoObjectList();
		}

		internal static void UpdateAttributes(GeoObjectList importedObjects, Project targetProject) {
			// Reference equality plus the visited set make each object update once, even if shared
			// across children or reached by a cycle.
			HashSet<IGeoObject> visited = new HashSet<IGeoObject>(ReferenceEqualityComparer.Instance);
			foreach (IGeoObject geoObject in importedObjects) {
				UpdateAttributesRecursive(geoObject, targetProject, visited);
			}
		}

		private static void UpdateAttributesRecursive(IGeoObject geoObject, Project targetProject, HashSet<IGeoObject> visited) {
			if (geoObject == null || !visited.Add(geoObject)) {
				return;
			}
			geoObject.UpdateAttributes(targetProject);
			for (int i = 0; i < geoObject.NumChildren; ++i) {
				UpdateAttributesRecursive(geoObject.Child(i), targetProject, visited);
			}
		}
	}
}
