/*
 * Lets the user place objects from another drawing at a chosen point. The constructor clones the
 * source objects into a preview block, and OnSetAction shows a reference to that block on the
 * active drawing plane (or the XY plane), moving it as the insertion point input changes. OnDone
 * flattens the placed reference into new objects and registers their references and attributes
 * with the project. It then makes layers added by the import visible and imports the objects into
 * the target model, reporting any exception in a message box.
 */
using System;
using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace RalveLin.Actions {
	/// <summary>
	/// IxviTo command that imports an already loaded drawing at a
	/// user-defined insertion point.
	/// </summary>
	sealed class ConstructImportDrawing : ConstructAction {
		readonly Model targetModel;
		readonly string fileName;
		/// <summary>
		/// Built once, in the constructor; OnSetAction creates a fresh reference to it each time
		/// the action is set.
		/// </summary>
		readonly Block previewDefinition;
		readonly ProjectedModel sourceView;
		BlockRef previewReference;
		GeoPoint insertionPoint;
		Plane insertionPlane;
		GeoPointInput insertionPointInput;

		internal ConstructImportDrawing(Model targetModel, GeoObjectList sourceObjects, string fileName, ProjectedModel sourceView = null) {
			if (targetModel == null) {
				throw new ArgumentNullException(nameof(targetModel));
			}
			this.targetModel = targetModel;
			this.fileName = fileName;
			this.sourceView = sourceView;
			// CreatePreviewDefinition throws ArgumentNullException when sourceObjects is null and
			// skips null entries.
			this.previewDefinition = DrawingImportOperations.CreatePreviewDefinition(sourceObjects);
			this.ChangeTabInControlCenter = true;
		}

		public override string GetID() {
			return "Construct.ImportDrawing";
		}

		public override bool AutoRepeat() {
			return false;
		}

		public override bool WorksOnLayoutView {
			get { return true; }
		}

		public override void OnSetAction() {
			this.TitleId = "MenuId.Import";
			// An invalid active drawing plane falls back to the XY plane, and the insertion point
			// starts at that plane's location.
			this.insertionPlane = this.ActiveDrawingPlane.IsValid() ? this.ActiveDrawingPlane : Plane.XYPlane;
			this.insertionPoint = this.insertionPlane.Location;
			this.previewReference = DrawingImportOperations.CreatePreviewReference(this.previewDefinition, this.insertionPoint, this.insertionPlane);
			this.insertionPointInput = new GeoPointInput("ImportDrawing.InsertionPoint", this.insertionPoint);
			this.insertionPointInput.GetGeoPointEvent += delegate { return this.insertionPoint; };
			// Only the insertion point changes here; the plane chosen above stays fixed, and
			// SetInsertionPlacement does nothing when the reference or its block is null.
			this.insertionPointInput.SetGeoPointEvent += delegate (GeoPoint value) {
				this.insertionPoint = value;
				DrawingImportOperations.SetInsertionPlacement(this.previewReference, this.insertionPoint, this.insertionPlane);
			};
			this.insertionPointInput.DefinesBasePoint = true;
			this.ActiveObject = this.previewReference;
			this.ShowActiveObject = this.previewReference != null;
			this.SetInput(new object[] { this.insertionPointInput });
			base.OnSetAction();
		}

		public override void OnDone() {
			try {
				// Returns an empty list when previewReference is null; an empty result is reported
				// on the input and the action stays open.
				GeoObjectList importedObjects = DrawingImportOperations.CreateImportedObjects(this.previewReference);
				if (importedObjects.Count == 0) {
					this.insertionPointInput.SetError(StringTable.GetString("ImportDrawing.Error.Empty"));
					return;
				}
				using (Frame.Project.Undo.UndoFrame) {
					// Layer count before registration, so ShowNewLayers treats every later index
					// as new: with 5 layers before and 7 after, indices 5 and 6 are shown in the
					// model views unless sourceView hides them.
					int known = Frame.Project.LayerList.Count;
					BlockImportOperations.RegisterReferences(Frame.Project, importedObjects);
					DrawingImportOperations.UpdateAttributes(importedObjects, Frame.Project);
					DrawingImportOperations.ShowNewLayers(Frame, known, this.sourceView);
					this.targetModel.Import(importedObjects, this.fileName);
				}
				this.ActiveObject = null;
				this.ShowActiveObject = false;
				base.OnDone();
				// After the action ends, an active selection action receives the imported objects
				// as its selection.
				if (Frame.ActiveAction is SelectObjectsAction selectAction) {
					selectAction.SetSelectedObjects(importedObjects);
				}
			} catch (Exception exception) {
				Frame.UIService.ShowMessageBox(StringTable.GetFormattedString("ImportDrawing.Error.Create", exception.Message), StringTable.GetString("MenuId.Import"), Substitutes.MessageBoxButtons.OK);
			}
		}
	}
}
