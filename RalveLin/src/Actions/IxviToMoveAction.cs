/*
 * Runs an interactive move command: the user picks a base point and then a destination point, or
 * after the base point types a distance, and the selected objects are translated by the difference
 * between the two points. Preview objects built from the selection sit in a block that is shifted
 * step by step as the destination changes, and a feedback line joins the two points. OnSetAction
 * registers the three inputs. A base click fixes the base point and moves focus to the
 * destination, and a destination click ends in OnDone, which applies one translation to the
 * selection inside a single undo frame.
 */
using System.Drawing;
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin.Actions {
    /// <summary>
    /// 移動指令。ベース点→目標点の2点入力、または距離入力により、原寸の選択物を移動する。
    /// 命令終了時にUndoFrameで囲んで移動する（グループ化は行わない）。
    /// </summary>
    public class IxviToMoveAction : ConstructAction {
        /// <summary>
        /// Objects that OnDone finally translates; the list is empty when the constructor gets
        /// null, and then OnDone moves nothing.
        /// </summary>
        private readonly GeoObjectList originals;
        private readonly Block previewBlock;
        private readonly GeoObjectList previewObjects;
        private readonly bool usesBoundsPreview;

        private GeoPoint basePoint;
        private GeoPoint destinationPoint;
        private GeoVector offsetVector;
        /// <summary>
        /// Offset already applied to previewBlock, so UpdatePreview translates only by the change:
        /// going from (5,0) to (8,2) moves the block by (3,2).
        /// </summary>
        private GeoVector previewOffsetVector;

        private GeoPointInput basePointInput;
        private GeoPointInput destinationPointInput;
        private LengthInput distanceInput;
        private Line feedbackLine;

        /// <summary>
        /// Until the base point is fixed, the preview and distance methods do nothing or return 0.
        /// </summary>
        private bool basePointFixed;
        private bool destinationPointFixed;

        public IxviToMoveAction(GeoObjectList selectedObjects) {
            originals = selectedObjects != null ? new GeoObjectList(selectedObjects) : new GeoObjectList();
            previewBlock = Block.Construct();
            previewObjects = TransformPreviewBuilder.CreatePreviewObjects(originals, out usesBoundsPreview);
            previewBlock.Add(previewObjects);
            offsetVector = GeoVector.NullVector;
            previewOffsetVector = GeoVector.NullVector;
            basePointFixed = false;
            destinationPointFixed = false;
        }

        /// <summary>
        /// Recomputes the offset and shifts the preview by the delta only, so the block never has
        /// to be rebuilt from the originals.
        /// </summary>
        private void UpdatePreview() {
            if (!basePointFixed) {
                return;
            }
            offsetVector = destinationPoint - basePoint;
            GeoVector delta = offsetVector - previewOffsetVector;
            if (!delta.IsNullVector()) {
                previewBlock.Modify(ModOp.Translate(delta));
            }
            previewOffsetVector = offsetVector;

            if (feedbackLine != null) {
                feedbackLine.SetTwoPoints(basePoint, destinationPoint);
            }
        }

        /// <summary>
        /// Right after a base click the destination equals the base, so there is no direction; the
        /// drawing plane's X direction is used, or the X axis if the view cannot supply it.
        /// Normalising makes a typed distance the exact length moved.
        /// </summary>
        private GeoVector GetDistanceDirection() {
            GeoVector direction = destinationPoint - basePoint;
            if (direction.IsNullVector()) {
                try {
                    direction = Frame.ActiveView.Projection.DrawingPlane.DirectionX;
                }
                catch {
                    direction = GeoVector.XAxis;
                }
            }
            if (direction.IsNullVector()) {
                direction = GeoVector.XAxis;
            }
            direction.Norm();
            return direction;
        }

        private double GetMoveDistance() {
            if (!basePointFixed) {
                return 0.0;
            }
            return (destinationPoint - basePoint).Length;
        }

        /// <summary>
        /// Rejects the length until a base point exists. Example: base (0,0) and destination (3,4)
        /// give direction (0.6,0.8), so a distance of 10 puts the destination at (6,8); a negative
        /// distance goes the opposite way.
        /// </summary>
        private bool SetMoveDistance(double distance) {
            if (!basePointFixed) {
                return false;
            }
            GeoVector direction = GetDistanceDirection();
            destinationPoint = basePoint + distance * direction;
            destinationPointFixed = true;
            if (destinationPointInput != null) {
                destinationPointInput.Fixed = true;
            }
            UpdatePreview();
            return true;
        }

        /// <summary>
        /// Reports the mouse's distance from the base so the length input can follow the cursor.
        /// </summary>
        private double CalculateMoveDistance(GeoPoint mousePosition) {
            if (!basePointFixed) {
                return 0.0;
            }
            return (mousePosition - basePoint).Length;
        }

        /// <summary>
        /// Only stores the point; it becomes fixed on a click, or is read later from
        /// basePointInput.Fixed in SetDestinationPoint and OnDone.
        /// </summary>
        private void SetBasePoint(GeoPoint p) {
            basePoint = p;
        }

        /// <summary>
        /// Acts on button release only. Setting the destination equal to the base starts the
        /// preview at zero offset, and the destination and distance inputs are unfixed so they
        /// accept new values.
        /// </summary>
        private void BasePointMouseClick(bool up, GeoPoint mousePosition, IView view) {
            if (!up) {
                return;
            }
            basePoint = mousePosition;
            BasePoint = mousePosition;
            basePointFixed = true;
            if (basePointInput != null) {
                basePointInput.Fixed = true;
            }
            destinationPoint = mousePosition;
            UpdatePreview();
            if (destinationPointInput != null) {
                destinationPointInput.Fixed = false;
                SetFocus(destinationPointInput, true);
            }
            if (distanceInput != null) {
                distanceInput.Fixed = false;
            }
        }

        private void SetDestinationPoint(GeoPoint p) {
            // The base may have been fixed through the input itself without a click, so that state
            // is adopted here; before that, destination updates are ignored.
            if (!basePointFixed && basePointInput != null && basePointInput.Fixed) {
                basePointFixed = true;
            }
            if (!basePointFixed) {
                return;
            }
            destinationPoint = p;
            UpdatePreview();
        }

        /// <summary>
        /// Releasing the button on the destination completes the whole command.
        /// </summary>
        private void DestinationPointMouseClick(bool up, GeoPoint mousePosition, IView view) {
            if (!up) {
                return;
            }
            destinationPoint = mousePosition;
            destinationPointFixed = true;
            if (destinationPointInput != null) {
                destinationPointInput.Fixed = true;
            }
            UpdatePreview();
            OnDone();
        }

        public override void OnSetAction() {
            ActiveObject = previewBlock;
            TitleId = "IxviTo.Move";
            SetCursor(SnapPointFinder.DidSnapModes.DidNotSnap, "Move");

            feedbackLine = Line.Construct();
            Color feedbackColor = Frame.GetColorSetting("Colors.Feedback", Color.DarkGray);
            feedbackLine.ColorDef = new ColorDef("", feedbackColor);
            FeedBack.Add(feedbackLine);
            // The feedback colour goes to the preview objects only in the mode reported by
            // CreatePreviewObjects.
            if (usesBoundsPreview) {
                TransformPreviewBuilder.SetFeedbackColor(previewObjects, feedbackColor);
            }

            basePointInput = new GeoPointInput("IxviTo.Move.BasePoint");
            basePointInput.SetGeoPointEvent += SetBasePoint;
            basePointInput.MouseClickEvent += BasePointMouseClick;
            basePointInput.DefinesBasePoint = true;

            destinationPointInput = new GeoPointInput("IxviTo.Move.DestinationPoint");
            destinationPointInput.SetGeoPointEvent += SetDestinationPoint;
            destinationPointInput.MouseClickEvent += DestinationPointMouseClick;

            distanceInput = new LengthInput("IxviTo.Move.Distance");
            // Optional, so the command can finish with two points and no typed distance.
            distanceInput.Optional = true;
            distanceInput.GetLengthEvent += GetMoveDistance;
            distanceInput.SetLengthEvent += SetMoveDistance;
            distanceInput.CalculateLengthEvent += CalculateMoveDistance;

            SetInput(basePointInput, destinationPointInput, distanceInput);
            base.OnSetAction();
            SetFocus(basePointInput, true);
        }

        public override string GetID() {
            return "IxviTo.Move";
        }

        /// <summary>
        /// Once the base is fixed, Tab in the destination input switches to typing a distance
        /// instead.
        /// </summary>
        public override bool OnTab(object sender) {
            if (basePointFixed && CurrentInput == destinationPointInput && distanceInput != null) {
                distanceInput.Fixed = false;
                SetFocus(distanceInput, true);
                return true;
            }
            return base.OnTab(sender);
        }

        /// <summary>
        /// Takes fixed states from the inputs, where a fixed distance counts as a fixed
        /// destination. If a point is still missing, focus returns to it and the command stays
        /// active.
        /// </summary>
        public override void OnDone() {
            if (!basePointFixed && basePointInput != null) {
                basePointFixed = basePointInput.Fixed;
            }
            if (!destinationPointFixed && destinationPointInput != null) {
                destinationPointFixed = destinationPointInput.Fixed;
            }
            if (!destinationPointFixed && distanceInput != null) {
                destinationPointFixed = distanceInput.Fixed;
            }

            if (!basePointFixed) {
                SetFocus(basePointInput, true);
                return;
            }
            if (!destinationPointFixed) {
                SetFocus(destinationPointInput, true);
                return;
            }

            if (originals.Count > 0) {
                offsetVector = destinationPoint - basePoint;
                // The move is done inside one undo frame, so it can be undone in one step; a zero
                // offset changes nothing.
                using (Frame.Project.Undo.UndoFrame) {
                    if (!offsetVector.IsNullVector()) {
                        // Prefers the active view's model, then the project's active model;
                        // without either, the list itself is transformed.
                        Model targetModel = Frame?.ActiveView?.Model ?? Frame?.Project?.GetActiveModel();
                        if (targetModel != null) {
                            targetModel.Modify(originals, ModOp.Translate(offsetVector));
                        }
                        else {
                            originals.Modify(ModOp.Translate(offsetVector));
                        }
                    }
                }
            }

            // Drops the preview block before the base class ends the action.
            ActiveObject = null;
            base.OnDone();
        }
    }
}
