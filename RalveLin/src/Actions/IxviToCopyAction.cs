/*
 * Copies the selected objects by translation any number of times from one base point. The user
 * fixes a base point, then gives destinations by clicking, typing a point or entering a distance.
 * A preview block follows the destination, and a feedback line joins base and destination. Each
 * copy clones the originals, translates them by destination minus base and adds them to the target
 * model inside an undo frame. The destination and distance inputs are then reset for the next
 * copy. Finish and Abort set finishRequested, so OnDone ends the action instead of adding another
 * copy.
 */
using System;
using System.Drawing;
using Attribute = RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin.Actions {
	/// <summary>
	/// IxviTo copy command as an input-driven ConstructAction.
	/// </summary>
	public class IxviToCopyAction : ConstructAction {
		/// <summary>
		/// Empty when selectedObjects is null, in which case AddCopyAtCurrentDestination adds
		/// nothing.
		/// </summary>
		private readonly GeoObjectList originals;
		private readonly Block previewBlock;
		private readonly GeoObjectList previewObjects;
		/// <summary>
		/// Set by CreatePreviewObjects; when true, the preview objects get the feedback color in
		/// OnSetAction.
		/// </summary>
		private readonly bool usesBoundsPreview;
		private GeoPoint basePoint;
		private GeoPoint destinationPoint;
		private GeoVector offsetVector;
		/// <summary>
		/// Translation already applied to previewBlock; UpdatePreview moves it only by the
		/// difference, e.g. from (10,0,0) to a new offset (12,3,0) it translates by (2,3,0).
		/// </summary>
		private GeoVector previewOffsetVector;

		private GeoPointInput basePointInput;
		private GeoPointInput destinationPointInput;
		private LengthInput distanceInput;
		private Line feedbackLine;

		private bool basePointFixed;
		private bool destinationPointFixed;
		private bool finishRequested;
		/// <summary>
		/// Stops OnDone from adding a second copy at a destination a mouse click has already
		/// committed.
		/// </summary>
		private bool copyJustCreatedByMouse;

		public IxviToCopyAction(GeoObjectList selectedObjects) {
			this.originals = (selectedObjects != null) ? new GeoObjectList(selectedObjects) : new GeoObjectList();
			this.previewBlock = Block.Construct();
			this.previewObjects = TransformPreviewBuilder.CreatePreviewObjects(this.originals, out this.usesBoundsPreview);
			this.previewBlock.Add(this.previewObjects);
			this.offsetVector = GeoVector.NullVector;
			this.previewOffsetVector = GeoVector.NullVector;
			this.basePointFixed = false;
			this.destinationPointFixed = false;
			this.finishRequested = false;
			this.copyJustCreatedByMouse = false;
		}

		/// <summary>
		/// Uses the active view's model, else the project's active model, else null.
		/// </summary>
		private Model GetTargetModel() {
			if (Frame != null && Frame.ActiveView != null && Frame.ActiveView.Model != null) {
				return Frame.ActiveView.Model;
			}
			if (Frame != null && Frame.Project != null) {
				return Frame.Project.GetActiveModel();
			}
			return null;
		}

		private void UpdatePreview() {
			if (!this.basePointFixed) {
				return;
			}

			this.offsetVector = this.destinationPoint - this.basePoint;
			GeoVector previewDelta = this.offsetVector - this.previewOffsetVector;
			if (!previewDelta.IsNullVector()) {
				this.previewBlock.Modify(ModOp.Translate(previewDelta));
			}
			this.previewOffsetVector = this.offsetVector;

			if (this.feedbackLine != null) {
				this.feedbackLine.SetTwoPoints(this.basePoint, this.destinationPoint);
			}
		}

		/// <summary>
		/// Unit direction from base to destination; when they coincide, it uses the drawing plane's
		/// X direction, or the X axis if that lookup throws or is null.
		/// </summary>
		private GeoVector GetDistanceDirection() {
			GeoVector direction = this.destinationPoint - this.basePoint;
			if (direction.IsNullVector()) {
				try {
					direction = Frame.ActiveView.Projection.DrawingPlane.DirectionX;
				} catch {
					direction = GeoVector.XAxis;
				}
			}
			if (direction.IsNullVector()) {
				direction = GeoVector.XAxis;
			}
			direction.Norm();
			return direction;
		}

		private double GetCopyDistance() {
			if (!this.basePointFixed) {
				return 0.0;
			}
			return (this.destinationPoint - this.basePoint).Length;
		}

		/// <summary>
		/// Example: base (0,0,0), destination (3,4,0), distance 10 gives direction (0.6,0.8,0) and
		/// destination (6,8,0). Returns false until the base point is fixed.
		/// </summary>
		private bool SetCopyDistance(double distance) {
			if (!this.basePointFixed) {
				return false;
			}

			GeoVector direction = this.GetDistanceDirection();
			this.destinationPoint = this.basePoint + distance * direction;
			this.destinationPointFixed = true;
			if (this.destinationPointInput != null) {
				this.destinationPointInput.Fixed = true;
			}
			this.UpdatePreview();
			return true;
		}

		private double CalculateCopyDistance(GeoPoint mousePosition) {
			if (!this.basePointFixed) {
				return 0.0;
			}
			return (mousePosition - this.basePoint).Length;
		}

		private GeoObjectList MakeTranslatedCopies(GeoVector moveVector) {
			return TransformPreviewBuilder.CloneAndModify(this.originals, ModOp.Translate(moveVector));
		}

		/// <summary>
		/// Silently adds nothing when the base is not fixed, there are no originals or copies, or
		/// there is no target model.
		/// </summary>
		private void AddCopyAtCurrentDestination() {
			if (!this.basePointFixed) {
				return;
			}
			if (this.originals.Count == 0) {
				return;
			}

			this.offsetVector = this.destinationPoint - this.basePoint;
			GeoObjectList copies = this.MakeTranslatedCopies(this.offsetVector);
			if (copies.Count == 0) {
				return;
			}

			Model targetModel = this.GetTargetModel();
			if (targetModel == null) {
				return;
			}

			using (Frame.Project.Undo.UndoFrame) {
				targetModel.Add(copies);
			}

			if (Frame.ActiveView != null) {
				Frame.ActiveView.InvalidateAll();
			}
		}

		/// <summary>
		/// Commits the copy at the distance-derived destination, then reopens the destination and
		/// distance inputs for the next copy.
		/// </summary>
		private bool AddCopyFromDistanceInput() {
			if (!this.basePointFixed) {
				return false;
			}
			if (this.distanceInput == null) {
				return false;
			}

			this.destinationPointFixed = true;
			this.AddCopyAtCurrentDestination();
			this.copyJustCreatedByMouse = false;

			this.destinationPointFixed = false;
			if (this.destinationPointInput != null) {
				this.destinationPointInput.Fixed = false;
				SetFocus(this.destinationPointInput, true);
			}
			this.distanceInput.Fixed = false;
			return true;
		}

		/// <summary>
		/// Only stores the point; basePointFixed is set by a click, or later from the input's Fixed
		/// state in SetDestinationPoint and OnDone.
		/// </summary>
		private void SetBasePoint(GeoPoint p) {
			this.basePoint = p;
		}

		/// <summary>
		/// Acts on button release only; the destination is reset to the base, so the preview offset
		/// returns to zero.
		/// </summary>
		private void BasePointMouseClick(bool up, GeoPoint mousePosition, IView view) {
			if (up) {
				this.basePoint = mousePosition;
				this.BasePoint = mousePosition;
				this.basePointFixed = true;
				if (this.basePointInput != null) {
					this.basePointInput.Fixed = true;
				}
				this.destinationPoint = mousePosition;
				this.UpdatePreview();

				if (this.destinationPointInput != null) {
					this.destinationPointInput.Fixed = false;
					SetFocus(this.destinationPointInput, true);
				}
				if (this.distanceInput != null) {
					this.distanceInput.Fixed = false;
				}
			}
		}

		private void SetDestinationPoint(GeoPoint p) {
			// A base point fixed by typing is recognised here; before any base is fixed,
			// destinations are ignored.
			if (!this.basePointFixed && this.basePointInput != null && this.basePointInput.Fixed) {
				this.basePointFixed = true;
			}
			if (!this.basePointFixed) {
				return;
			}
			this.destinationPoint = p;
			this.UpdatePreview();
		}

		/// <summary>
		/// A click before the base is fixed returns focus to the base input; otherwise the copy is
		/// added at once and the inputs are reset.
		/// </summary>
		private void DestinationPointMouseClick(bool up, GeoPoint mousePosition, IView view) {
			if (up) {
				if (!this.basePointFixed) {
					SetFocus(this.basePointInput, true);
					return;
				}

				this.destinationPoint = mousePosition;
				this.destinationPointFixed = true;
				this.UpdatePreview();

				this.AddCopyAtCurrentDestination();
				this.copyJustCreatedByMouse = true;

				this.destinationPointFixed = false;
				if (this.destinationPointInput != null) {
					this.destinationPointInput.Fixed = false;
					SetFocus(this.destinationPointInput, true);
				}
				if (this.distanceInput != null) {
					this.distanceInput.Fixed = false;
				}
			}
		}

		public override void OnSetAction() {
			this.ActiveObject = this.previewBlock;
			this.TitleId = "IxviTo.Copy";
			this.SetCursor(SnapPointFinder.DidSnapModes.DidNotSnap, "Copy");
			this.feedbackLine = Line.Construct();
			Color feedbackColor = Frame.GetColorSetting("Colors.Feedback", Color.DarkGray);
			this.feedbackLine.ColorDef = new Attribute.ColorDef("", feedbackColor);
			this.FeedBack.Add((IFeedBack)this.feedbackLine);
			// Preview objects flagged by usesBoundsPreview are drawn in the feedback color, which
			// defaults to dark gray.
			if (this.usesBoundsPreview) {
				TransformPreviewBuilder.SetFeedbackColor(this.previewObjects, feedbackColor);
			}

			this.basePointInput = new GeoPointInput("IxviTo.Copy.BasePoint");
			this.basePointInput.SetGeoPointEvent += this.SetBasePoint;
			this.basePointInput.MouseClickEvent += this.BasePointMouseClick;
			this.basePointInput.DefinesBasePoint = true;

			this.destinationPointInput = new GeoPointInput("IxviTo.Copy.DestinationPoint");
			this.destinationPointInput.SetGeoPointEvent += this.SetDestinationPoint;
			this.destinationPointInput.MouseClickEvent += this.DestinationPointMouseClick;

			this.distanceInput = new LengthInput("IxviTo.Copy.Distance");
			this.distanceInput.Optional = true;
			this.distanceInput.GetLengthEvent += this.GetCopyDistance;
			this.distanceInput.SetLengthEvent += this.SetCopyDistance;
			this.distanceInput.CalculateLengthEvent += this.CalculateCopyDistance;

			this.SetInput(new object[] { this.basePointInput, this.destinationPointInput, this.distanceInput });
			base.OnSetAction();

			SetFocus(this.basePointInput, true);
		}

		public override string GetID() {
			return "IxviTo.Copy";
		}

		/// <summary>
		/// Tab from the destination input, once the base is fixed, jumps to the distance input.
		/// </summary>
		public override bool OnTab(object sender) {
			if (this.basePointFixed && this.CurrentInput == this.destinationPointInput && this.distanceInput != null) {
				this.distanceInput.Fixed = false;
				SetFocus(this.distanceInput, true);
				return true;
			}
			return base.OnTab(sender);
		}

		public override bool OnCommand(string MenuId) {
			switch (MenuId) {
				case "MenuId.Construct.Finish":
					// Finish while the distance input is focused adds one copy and keeps the
					// action running.
					if (this.CurrentInput == this.distanceInput && this.AddCopyFromDistanceInput()) {
						return true;
					}
					this.finishRequested = true;
					this.OnDone();
					return true;
				case "MenuId.Construct.Abort":
					this.finishRequested = true;
					return base.OnCommand(MenuId);
				default:
					return base.OnCommand(MenuId);
			}
		}

		/// <summary>
		/// Without finishRequested, OnDone commits one copy: the destination counts as fixed if
		/// either input is fixed. No copy is added when a mouse click just added one. The inputs
		/// are then reset for another copy.
		/// </summary>
		public override void OnDone() {
			if (this.finishRequested) {
				this.ActiveObject = null;
				base.OnDone();
				return;
			}

			if (!this.basePointFixed && this.basePointInput != null) {
				this.basePointFixed = this.basePointInput.Fixed;
			}
			if (!this.basePointFixed) {
				SetFocus(this.basePointInput, true);
				return;
			}

			if (!this.destinationPointFixed && this.destinationPointInput != null) {
				this.destinationPointFixed = this.destinationPointInput.Fixed;
			}
			if (!this.destinationPointFixed && this.distanceInput != null) {
				this.destinationPointFixed = this.distanceInput.Fixed;
			}

			if (this.destinationPointFixed && !this.copyJustCreatedByMouse) {
				this.AddCopyAtCurrentDestination();
			}
			this.copyJustCreatedByMouse = false;

			this.destinationPointFixed = false;
			if (this.destinationPointInput != null) {
				this.destinationPointInput.Fixed = false;
				SetFocus(this.destinationPointInput, true);
			}
			if (this.distanceInput != null) {
				this.distanceInput.Fixed = false;
			}
		}
	}

}
