/*
 * Runs an interactive command that moves selected faces of a shell. It has two modes. In resize
 * mode (ResizeSolid) each picked face is translated along one direction taken from face normals or
 * cylinder axes, and the solid is rebuilt parametrically or through sheet-metal editing. In
 * feature mode (MoveSurfaceFeature) the faces are grown into a feature, which is cut out and
 * placed again at the target point, optionally on a chosen target face. The user works through the
 * inputs in order: faces, base point, then a target point or a typed distance. Refresh only
 * updates previews, and OnDone builds the final shells and applies them through
 * FaceEditResult.ApplyAll. All handlers share the selection, targetShell, the two points with
 * their fixed flags, and several caches, which must be cleared whenever the selection or the base
 * point changes.
 */
using RalveLin.GeoObject;
using RalveLin.SheetMetal;
using RalveLin.Substitutes;
using RalveLin.UserInterface;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.CompilerServices;
using Point = System.Drawing.Point;

namespace RalveLin.Actions {
    /// <summary>
    /// Behaviour depends on the operation field, which is set once in the constructor;
    /// MovesSurfaceFeature reads it in almost every method.
    /// </summary>
    class Constr3DMoveFaces : ConstructAction {
        /// <summary>
        /// Read only once, in OnSetAction; null means the user starts with an empty selection.
        /// </summary>
        private readonly IEnumerable<Face> preselectedFaces;
        private readonly FaceMoveOperation operation;

        /// <summary>
        /// Only this protected constructor can choose MoveSurfaceFeature; both public constructors
        /// pass ResizeSolid. The two lists are created here so that handlers reached before or
        /// after OnSetAction never see null collections.
        /// </summary>
        protected Constr3DMoveFaces(IEnumerable<Face> preselectedFaces, FaceMoveOperation operation) {
            this.preselectedFaces = preselectedFaces;
            this.operation = operation;
            selectedFaces = new List<Face>();
            extraHighlightedFaces = new List<IGeoObject>();
        }

        public Constr3DMoveFaces()
            : this(null, FaceMoveOperation.ResizeSolid) {
        }

        public Constr3DMoveFaces(IEnumerable<Face> preselectedFaces)
            : this(preselectedFaces, FaceMoveOperation.ResizeSolid) {
        }

        private bool MovesSurfaceFeature => operation == FaceMoveOperation.MoveSurfaceFeature;
        internal override bool AllowObjectSnapProjectionToDrawingPlane => false;

        /// <summary>
        /// Used both as the title id and as the prefix of each input's resource id, so the two
        /// modes share one input layout but use different strings.
        /// </summary>
        private string ActionResourceId {
            get {
                return MovesSurfaceFeature ? "Constr.Face.MoveFeature" : "Constr.Face.Move";
            }
        }

        public override string GetID() {
            return ActionResourceId;
        }

        /// <summary>
        /// Builds the inputs in their step order, then restores any preselection. The event
        /// handlers wired here all work on the shared fields declared at the end of the class.
        /// </summary>
        public override void OnSetAction() {
            string resourceId = ActionResourceId;
            TitleId = resourceId;
            SetCursor(SnapPointFinder.DidSnapModes.DidNotSnap, "Move");

            // Once the base point is fixed, this line is redrawn from the base point to the
            // displayed (projected and constrained) target point.
            feedbackLine = Line.Construct();
            feedbackLine.ColorDef = new Attribute.ColorDef("", Frame.GetColorSetting("Colors.Feedback", Color.DarkGray));
            FeedBack.Add(feedbackLine);

            // Several faces can be picked, by clicking or by rectangle; OnMouseOverFaces decides
            // which hovered objects count.
            faceInput = new BRepObjectInput(resourceId + ".Faces");
            faceInput.MultipleInput = true;
            faceInput.EnableFaceRectangleSelection = true;
            faceInput.Optional = false;
            faceInput.MouseOverBRepObjectsEvent += OnMouseOverFaces;

            basePointInput = new GeoPointInput(resourceId + ".BasePoint");
            basePointInput.SetGeoPointEvent += SetBasePoint;
            basePointInput.MouseClickEvent += BasePointMouseClick;
            basePointInput.DefinesBasePoint = true;

            targetPointInput = new GeoPointInput(resourceId + ".TargetPoint");
            // A typed coordinate clears hasLastMousePoint, so GetTargetPointFromInput uses the
            // typed point instead of re-deriving one from the last mouse position. Returning true
            // accepts the value.
            targetPointInput.SetGeoPointExEvent += (GeoPoint point, SnapPointFinder.DidSnapModes snapMode) => {
                if (snapMode == SnapPointFinder.DidSnapModes.KeyboardInput) hasLastMousePoint = false;
                return true;
            };
            targetPointInput.SetGeoPointEvent += SetTargetPoint;
            // The input reads back the action's targetPoint, so RefreshTargetPointInputValue can
            // show values that were projected or constrained.
            targetPointInput.GetGeoPointEvent += () => targetPoint;
            targetPointInput.MouseClickEvent += TargetPointMouseClick;

            // The distance is an alternative to picking the target point. Get reports the current
            // distance, Set moves the target point to match a typed distance, and Calculate
            // derives the distance from the mouse position.
            distanceInput = new LengthInput(resourceId + ".Distance");
            distanceInput.Optional = true;
            distanceInput.DeferUpdate = true;
            distanceInput.GetLengthEvent += GetMoveDistance;
            distanceInput.SetLengthEvent += SetMoveDistance;
            distanceInput.CalculateLengthEvent += CalculateMoveDistance;

            // The target-face input exists only in feature mode; otherwise targetFaceInput stays
            // null, which is why the target-face helpers check it for null.
            if (MovesSurfaceFeature) {
                targetFaceInput = new BRepObjectInput(resourceId + ".TargetFace");
                targetFaceInput.Optional = true;
                targetFaceInput.MouseOverBRepObjectsEvent += OnMouseOverTargetFaces;
                targetFaceInput.BRepObjectSelectionChangedEvent += OnTargetFaceSelectionChanged;
                SetInput(faceInput, basePointInput, targetPointInput, distanceInput, targetFaceInput);
            } else {
                SetInput(faceInput, basePointInput, targetPointInput, distanceInput);
            }
            base.OnSetAction();

            // Preselected faces go through AddFace, so faces whose owner is not a Shell are
            // dropped, and so are faces from a second shell in feature mode.
            if (preselectedFaces != null) {
                foreach (Face face in preselectedFaces) AddFace(face);
                UpdateFeedback(null);
            }
            // With a usable preselection, the face step is locked and focus goes straight to the
            // base point.
            if (selectedFaces.Count > 0) {
                faceInput.Optional = true;
                faceInput.Fixed = true;
                SetFocus(basePointInput, true);
                UpdateTargetFaceFeedback(null);
            } else {
                SetFocus(faceInput, true);
            }
        }

        /// <summary>
        /// A candidate qualifies if its owner is a Shell and, in feature mode with a shell already
        /// chosen, that shell is targetShell. When hovering this only reports whether something
        /// qualifies; on mouse up it changes the selection.
        /// </summary>
        private bool OnMouseOverFaces(BRepObjectInput sender, object[] bRepObjects, bool up) {
            Face hoveredFace = null;
            for (int i = 0; i < bRepObjects.Length; ++i) {
                Face directFace = bRepObjects[i] as Face;
                Shell directShell = directFace?.Owner as Shell;
                if (directShell != null && (!MovesSurfaceFeature || targetShell == null || directShell == targetShell)) {
                    hoveredFace = directFace;
                    break;
                }
            }
            if (hoveredFace == null) return false;
            if (up) {
                // A committed rectangle only adds faces and never toggles them off, so dragging
                // over faces that are already selected keeps them.
                if (sender.IsRectangleSelectionCommit) {
                    ClearFeatureCache();
                    ClearResizeDirectionCache();
                    for (int i = 0; i < bRepObjects.Length; ++i) {
                        Face directFace = bRepObjects[i] as Face;
                        Shell directShell = directFace?.Owner as Shell;
                        if (directShell != null && (!MovesSurfaceFeature || targetShell == null || directShell == targetShell)) AddFace(directFace);
                    }
                } else ToggleFace(hoveredFace);
                UpdateFeedback(null);
                // The face step becomes optional once at least one face is selected, which lets
                // the user move on to the base point.
                faceInput.Optional = selectedFaces.Count > 0;
                // A changed selection makes any built result and its displayed shell stale.
                validResult = false;
                ActiveObject = null;
            }
            return true;
        }

        /// <summary>
        /// Both caches depend on the selection, so they are cleared before it changes. On removal,
        /// targetShell follows the first remaining face. An empty selection also drops the shell
        /// and the target face, so the next pick may come from any shell.
        /// </summary>
        private void ToggleFace(Face face) {
            ClearFeatureCache();
            ClearResizeDirectionCache();
            if (selectedFaces.Contains(face)) {
                selectedFaces.Remove(face);
                targetShell = (selectedFaces.FirstOrDefault()?.Owner) as Shell;
                if (selectedFaces.Count == 0) {
                    targetShell = null;
                    ClearTargetFace();
                }
            } else AddFace(face);
        }

        /// <summary>
        /// The first accepted face sets targetShell. In resize mode, faces from other shells are
        /// still accepted (targetShell stays on the first shell), and UpdateResult groups them per
        /// owner shell. A face that is already selected is ignored.
        /// </summary>
        private void AddFace(Face face) {
            if (face == null) return;
            Shell faceShell = face.Owner as Shell;
            if (faceShell == null) return;
            if (MovesSurfaceFeature && targetShell != null && targetShell != faceShell) return;
            if (targetShell == null) targetShell = faceShell;
            if (!selectedFaces.Contains(face)) {
                selectedFaces.Add(face);
                ClearResizeDirectionCache();
            }
        }

        /// <summary>
        /// Hovering only highlights the face; releasing the button commits it and moves on to the
        /// target point.
        /// </summary>
        private bool OnMouseOverTargetFaces(BRepObjectInput sender, object[] bRepObjects, bool up) {
            Face hoveredFace = FindAllowedTargetFace(bRepObjects);
            if (hoveredFace == null) return false;
            if (up) {
                SetTargetFace(hoveredFace);
                SetFocus(targetPointInput, true);
            } else UpdateTargetFaceFeedback(hoveredFace);
            return true;
        }

        private void OnTargetFaceSelectionChanged(BRepObjectInput sender, object selectedBRepObject) {
            // Our own SetBRepObject calls in ClearTargetFace and UpdateTargetFaceFeedback raise
            // this event; the flag keeps them from re-entering SetTargetFace.
            if (updatingTargetFaceInput) return;
            SetTargetFace(selectedBRepObject as Face);
        }

        private Face FindAllowedTargetFace(object[] bRepObjects) {
            if (bRepObjects == null) return null;
            for (int i = 0; i < bRepObjects.Length; ++i) {
                Face face = bRepObjects[i] as Face;
                if (face != null && IsAllowedTargetFace(face)) return face;
            }
            return null;
        }

        /// <summary>
        /// A target face must lie on targetShell and must not be one of the moved faces. With no
        /// targetShell, no face is allowed.
        /// </summary>
        private bool IsAllowedTargetFace(Face face) {
            if (face == null || targetShell == null) return false;
            if (face.Owner != targetShell) return false;
            return !selectedFaces.Contains(face);
        }

        /// <summary>
        /// A null face clears the target, while a disallowed face is ignored without change. In
        /// feature mode with a fixed base point, the target point is projected onto the new face,
        /// the direction is rebuilt from it, and the fixed flags are released so the user confirms
        /// the new placement.
        /// </summary>
        private void SetTargetFace(Face face) {
            if (face != null && !IsAllowedTargetFace(face)) return;
            targetPlacementFace = face;
            if (MovesSurfaceFeature && basePointFixed) {
                distanceDirection = GeoVector.Invalid;
                distanceRejected = false;
                distanceInput.SetError(null);
                targetPoint = GetProjectedTargetPoint(targetPoint);
                RememberDistanceDirection();
                distanceInput.Fixed = false;
                targetPointFixed = false;
                targetPointInput.Fixed = false;
                distanceInput.RefreshValueFromSource();
                RefreshTargetPointInputValue();
            }
            UpdateTargetFaceFeedback(face);
            Refresh();
        }

        private Face GetEffectiveTargetFace() {
            return targetPlacementFace;
        }

        /// <summary>
        /// With no explicit target face, targets are projected onto the original connection face
        /// when the feature is a gap, when more than one face is selected, or when any selected
        /// face is not planar. A single planar raised face is left unprojected. Exceptions while
        /// building the cache count as no.
        /// </summary>
        private bool ShouldProjectToOriginalConnectionFace() {
            if (!MovesSurfaceFeature || !basePointFixed || GetEffectiveTargetFace() != null) return false;
            try {
                if (!EnsureFeatureCache()) return false;
                if (cachedSourceFace == null) return false;
                if (cachedIsGap || selectedFaces.Count > 1) return true;
                for (int i = 0; i < selectedFaces.Count; ++i) {
                    Face face = selectedFaces[i];
                    if (face?.Surface != null && !(face.Surface is PlaneSurface)) return true;
                }
            } catch { }
            return false;
        }

        /// <summary>
        /// The projection face is chosen in this order: the explicit target face, then the cached
        /// source face under the rule above, else none. Resize mode never projects.
        /// </summary>
        private Face GetProjectionFace() {
            if (!MovesSurfaceFeature) return null;
            Face target = GetEffectiveTargetFace();
            if (target != null) return target;
            return ShouldProjectToOriginalConnectionFace() ? cachedSourceFace : null;
        }

        private void ClearTargetFace() {
            targetPlacementFace = null;
            if (targetFaceInput != null) {
                try {
                    updatingTargetFaceInput = true;
                    // Clears the input's shown face under the re-entry guard.
                    targetFaceInput.SetBRepObject(Array.Empty<object>(), null);
                } finally {
                    updatingTargetFaceInput = false;
                }
            }
        }

        /// <summary>
        /// The face being hovered is highlighted in preference to the committed target face; if
        /// neither exists, an empty array clears the highlight.
        /// </summary>
        private void UpdateTargetFaceFeedback(Face current) {
            Face face = current ?? targetPlacementFace;
            if (targetFaceInput == null) return;
            try {
                updatingTargetFaceInput = true;
                targetFaceInput.SetBRepObject(face == null ? Array.Empty<object>() : new object[] { face }, current ?? face);
            } finally {
                updatingTargetFaceInput = false;
            }
        }

        /// <summary>
        /// extraHighlightedFaces records exactly what was added to FeedBack's selected list, so it
        /// can be removed again. Each removal is guarded on its own so that one failure does not
        /// leave the others behind.
        /// </summary>
        private void ClearExtraHighlights() {
            for (int i = 0; i < extraHighlightedFaces.Count; ++i) {
                try { FeedBack.RemoveSelected(extraHighlightedFaces[i]); } catch { }
            }
            extraHighlightedFaces.Clear();
        }

        /// <summary>
        /// The preview may be registered as plain, transparent or selected feedback; each removal
        /// is tried separately and failures are ignored.
        /// </summary>
        private void ClearPreviewFeature() {
            if (previewFeatureObject == null) return;
            try {
                if (previewFeatureObject as IFeedBack is IFeedBack feedBackObject) FeedBack.Remove(feedBackObject);
            } catch { }
            try { FeedBack.RemoveTransparent(previewFeatureObject); } catch { }
            try { FeedBack.RemoveSelected(previewFeatureObject); } catch { }
            previewFeatureObject = null;
        }

        /// <summary>
        /// Each call replaces the previous preview. The shell is tinted cyan at alpha 160 of 255
        /// and shown as transparent feedback; if that fails, no preview is recorded.
        /// </summary>
        private void SetPreviewFeature(Shell shell) {
            ClearPreviewFeature();
            if (shell == null) return;
            try {
                shell.ColorDef = new Attribute.ColorDef("FaceMovePreview", Color.FromArgb(160, Color.Cyan));
                previewFeatureObject = shell;
                FeedBack.AddTransparent(shell);
            } catch {
                previewFeatureObject = null;
            }
        }

        /// <summary>
        /// The whole selection goes to faceInput, and every selected face except the current one is
        /// also added as selected feedback, tracked so ClearExtraHighlights can undo it.
        /// </summary>
        private void UpdateFeedback(Face current) {
            ClearExtraHighlights();
            faceInput?.SetBRepObject(selectedFaces.ToArray(), current);
            for (int i = 0; i < selectedFaces.Count; ++i) {
                Face face = selectedFaces[i];
                if (face != null && !ReferenceEquals(face, current)) {
                    try {
                        FeedBack.AddSelected(face);
                        extraHighlightedFaces.Add(face);
                    } catch { }
                }
            }
        }

        /// <summary>
        /// The feature cache is cleared because its source face is the connection face nearest to
        /// basePoint. Here the feedback line is redrawn only if the base point was already fixed,
        /// for example when it is being edited again.
        /// </summary>
        private void SetBasePoint(GeoPoint p) {
            ClearFeatureCache();
            basePoint = p;
            distanceDirection = GeoVector.Invalid;
            distanceRejected = false;
            distanceInput?.SetError(null);
            if (distanceInput != null) distanceInput.Fixed = false;
            if (feedbackLine != null && basePointFixed) feedbackLine.SetTwoPoints(basePoint, GetProjectedTargetPoint(targetPoint));
        }

        /// <summary>
        /// Acts only on button release. The target starts at the projected base point, so the
        /// movement starts at or near zero; then focus moves to the target point.
        /// </summary>
        private void BasePointMouseClick(bool up, GeoPoint mousePosition, IView view) {
            if (!up) return;
            ClearFeatureCache();
            basePoint = mousePosition;
            targetPoint = GetProjectedTargetPoint(mousePosition);
            BasePoint = mousePosition;
            basePointFixed = true;
            targetPointFixed = false;
            distanceRejected = false;
            distanceInput?.SetError(null);
            if (MovesSurfaceFeature) targetPoint = GetProjectedTargetPoint(basePoint);
            distanceDirection = GeoVector.Invalid;
            if (distanceInput != null) {
                distanceInput.Fixed = false;
                distanceInput.RefreshValueFromSource();
            }
            if (feedbackLine != null) feedbackLine.SetTwoPoints(basePoint, targetPoint);
            if (basePointInput != null) basePointInput.Fixed = true;
            if (targetPointInput != null) {
                targetPointInput.Fixed = false;
                SetFocus(targetPointInput, true);
            }
        }

        /// <summary>
        /// Promotes a base point that was typed and confirmed in its input (but never clicked) to
        /// fixed, so the distance and target steps can run. Returns false while no valid, fixed
        /// base point exists.
        /// </summary>
        private bool EnsureBasePointFixedFromInput() {
            if (basePointFixed) return true;
            if (!basePoint.IsValid || basePointInput == null || !basePointInput.Fixed) return false;
            basePointFixed = true;
            BasePoint = basePoint;
            if (MovesSurfaceFeature) targetPoint = GetProjectedTargetPoint(basePoint);
            if (feedbackLine != null) feedbackLine.SetTwoPoints(basePoint, GetProjectedTargetPoint(targetPoint));
            return true;
        }

        /// <summary>
        /// Clears old errors and rejections first, since a new target replaces whatever distance
        /// caused them.
        /// </summary>
        private void SetTargetPoint(GeoPoint p) {
            targetPointInput?.SetError(null);
            distanceRejected = false;
            distanceInput?.SetError(null);
            EnsureBasePointFixedFromInput();
            // targetPointFixed is released only while the input itself is not fixed.
            if (targetPointInput != null && !targetPointInput.Fixed) targetPointFixed = false;
            targetPoint = GetTargetPointFromInput(p);
            RememberDistanceDirection();
            if (distanceInput != null) {
                // A coordinate typed while editing the numeric field is only a
                // provisional target. Clear the field's fixed state so the user can
                // continue adjusting the distance; only an actually fixed distance
                // may fix this target point.
                distanceInput.Fixed = false;
                distanceInput.RefreshValueFromSource();
            }
            RefreshTargetPointInputValue();
            Refresh();
        }

        /// <summary>
        /// Priority while the mouse drives an unfixed input: an exact snap is used as given
        /// (projected); then in resize mode the mouse ray meeting the view-parallel plane through
        /// the base point; then the mouse ray meeting the projection face's tangent plane.
        /// Otherwise the given point is projected. Every branch is constrained at the end.
        /// </summary>
        private GeoPoint GetTargetPointFromInput(GeoPoint p) {
            bool inputWriting = !targetPointFixed && targetPointInput != null && !targetPointInput.Fixed && hasLastMousePoint;
            if (inputWriting && HasExactPointSnap(CurrentMouseView))
                return GetConstrainedTargetPoint(GetProjectedTargetPoint(p));
            if (inputWriting && !MovesSurfaceFeature && TryGetResizeTargetPointFromMouse(CurrentMouseView, lastMousePoint, out GeoPoint resizePoint))
                return GetConstrainedTargetPoint(resizePoint);
            if (inputWriting && TryGetTargetPointFromMouse(CurrentMouseView, lastMousePoint, out GeoPoint mouseTargetPoint))
                return GetConstrainedTargetPoint(mouseTargetPoint);
            return GetConstrainedTargetPoint(GetProjectedTargetPoint(p));
        }

        /// <summary>
        /// Stores the unit vector from the base point to the target, with the base first projected
        /// onto the placement face in feature mode. A movement no longer than eps leaves the
        /// previous direction, so passing back through zero does not lose it.
        /// </summary>
        private void RememberDistanceDirection() {
            if (!basePointFixed) return;
            GeoPoint projectedBase = basePoint;
            if (MovesSurfaceFeature && !FacePlacementDistance.TryProject(GetDistancePlacementFace(), basePoint, out projectedBase)) return;
            GeoVector movement = targetPoint - projectedBase;
            if (basePointFixed && movement.IsValid() && movement.Length > Precision.eps)
                distanceDirection = movement.Normalized;
        }

        /// <summary>
        /// Resize mode returns a signed length. For example, a movement of (3,4,0) with direction
        /// (1,0,0) gives 3, and moving back past the base point gives a negative value. With no
        /// direction yet, the unsigned length 5 is returned.
        /// </summary>
        private double GetMoveDistance() {
            if (!basePointFixed) return 0d;
            if (MovesSurfaceFeature) return FacePlacementDistance.Measure(GetDistancePlacementFace(), basePoint, targetPoint, distanceDirection);
            GeoVector movement = targetPoint - basePoint;
            if (!distanceDirection.IsValid()) return movement.Length;
            // GeoVector multiplication is the signed dot product, not a DirectionMeasure.
            return movement * distanceDirection;
        }

        /// <summary>
        /// Rejects NaN and infinite values, an unfixed base point, and an empty selection. A failed
        /// placement in feature mode sets distanceRejected, which makes OnDone send focus back to
        /// this input.
        /// </summary>
        private bool SetMoveDistance(double distance) {
            if (!double.IsFinite(distance) || !EnsureBasePointFixedFromInput() || selectedFaces.Count == 0) return false;
            if (MovesSurfaceFeature) {
                if (!FacePlacementDistance.TryTarget(GetDistancePlacementFace(), basePoint, distance, ref distanceDirection, out GeoPoint parametricTarget)) {
                    distanceRejected = true;
                    distanceInput.SetError(StringTable.GetString("Constr.Face.PlacementDistance.Invalid"));
                    return false;
                }
                targetPoint = parametricTarget;
            } else {
                // Without a remembered direction, the outward normal of the first selected face is
                // used. For example, distance 10 with normal (0,0,1) puts the target at base +
                // (0,0,10).
                if (!distanceDirection.IsValid() && !TryGetRepresentativeFaceNormal(selectedFaces[0], out distanceDirection)) return false;
                targetPoint = basePoint + distance * distanceDirection;
            }
            distanceInput.SetError(null);
            distanceRejected = false;
            // The target point counts as fixed only when the distance itself was confirmed, and
            // the target input shows the same state.
            targetPointFixed = distanceInput.Fixed;
            targetPointInput.Fixed = targetPointFixed;
            RefreshTargetPointInputValue();
            Refresh();
            return true;
        }

        /// <summary>
        /// Distances in feature mode are measured on the explicit target face, or else on the
        /// cached source face; null if the feature cannot be extracted.
        /// </summary>
        private Face GetDistancePlacementFace() {
            Face target = GetEffectiveTargetFace();
            if (target == null) {
                if (!EnsureFeatureCache()) return null;
                target = cachedSourceFace;
            }
            return target;
        }

        /// <summary>
        /// Called while the distance field follows the mouse. It moves the target the same way a
        /// target-point drag would, then reports the resulting distance.
        /// </summary>
        private double CalculateMoveDistance(GeoPoint mousePosition) {
            if (!EnsureBasePointFixedFromInput()) return 0d;
            targetPoint = GetTargetPointFromInput(mousePosition);
            RememberDistanceDirection();
            return GetMoveDistance();
        }

        /// <summary>
        /// With a usable base point, Tab from the target-point input goes to an unlocked distance
        /// field instead of the default next input.
        /// </summary>
        public override bool OnTab(object sender) {
            if (distanceInput != null && CurrentInput == targetPointInput && EnsureBasePointFixedFromInput()) {
                distanceInput.Fixed = false; SetFocus(distanceInput, true); return true;
            }
            return base.OnTab(sender);
        }

        /// <summary>
        /// Uses the same source priority as GetTargetPointFromInput but needs only a recorded mouse
        /// position. It then fixes the target and calls OnDone, so a click completes the command.
        /// </summary>
        private void TargetPointMouseClick(bool up, GeoPoint mousePosition, IView view) {
            if (!up) return;
            if (HasExactPointSnap(view)) {
                targetPoint = GetProjectedTargetPoint(mousePosition);
            } else if (!MovesSurfaceFeature && hasLastMousePoint && TryGetResizeTargetPointFromMouse(view, lastMousePoint, out GeoPoint resizePoint)) {
                targetPoint = resizePoint;
            } else if (hasLastMousePoint && TryGetTargetPointFromMouse(view, lastMousePoint, out GeoPoint mouseTargetPoint)) {
                targetPoint = mouseTargetPoint;
            } else {
                targetPoint = GetProjectedTargetPoint(mousePosition);
            }
            targetPoint = GetConstrainedTargetPoint(targetPoint);
            RememberDistanceDirection();
            distanceInput?.RefreshValueFromSource();
            RefreshTargetPointInputValue();
            targetPointFixed = true;
            if (targetPointInput != null) targetPointInput.Fixed = true;
            Refresh();
            OnDone();
        }

        /// <summary>
        /// These snap modes mean the cursor hit a concrete point, which is used directly instead of
        /// being replaced by a ray intersection.
        /// </summary>
        private bool HasExactPointSnap(IView view) {
            if (view == null) return false;
            switch (view.LastSnapMode) {
                case SnapPointFinder.DidSnapModes.DidSnapPoint:
                case SnapPointFinder.DidSnapModes.DidSnapCenter:
                case SnapPointFinder.DidSnapModes.DidSnapCurveEnd:
                case SnapPointFinder.DidSnapModes.DidSnapCurveInterMedian:
                case SnapPointFinder.DidSnapModes.DidSnapProjPoint:
                case SnapPointFinder.DidSnapModes.DidSnapFoot:
                case SnapPointFinder.DidSnapModes.DidSnapSurfacePoint:
                case SnapPointFinder.DidSnapModes.DidSnapOrthoPoint:
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Refreshes the Target Point input after internal constraints, such as resize directions,
        /// replace the mouse/keyboard value that was initially entered as the distance direction reference.
        /// </summary>
        private void RefreshTargetPointInputValue() {
            targetPointInput?.RefreshValueFromAction();
        }

        /// <summary>
        /// Returns the point unchanged when there is no projection face or projection fails.
        /// </summary>
        private GeoPoint GetProjectedTargetPoint(GeoPoint point) {
            Face projectionFace = GetProjectionFace();
            if (projectionFace != null && TryProjectPointToFace(projectionFace, point, out GeoPoint projected)) return projected;
            return point;
        }

        /// <summary>
        /// Only resize mode with a valid fixed base point is constrained; the movement is reduced
        /// to its component along the best resize direction.
        /// </summary>
        private GeoPoint GetConstrainedTargetPoint(GeoPoint point) {
            if (MovesSurfaceFeature || !basePointFixed || !basePoint.IsValid || !point.IsValid) return point;
            return basePoint + ConstrainResizeMovement(point - basePoint);
        }

        private void ClearResizeDirectionCache() {
            distanceDirection = GeoVector.Invalid;
            resizeDirectionCacheEvaluated = false;
            cachedResizeDirection = GeoVector.Invalid;
            cachedResizeDirections = null;
        }

        /// <summary>
        /// movement * direction is a dot product, and multiplying by direction again gives the
        /// projection. For example, (2,1,0) against candidates (1,0,0) and (0,1,0) picks x and
        /// yields (2,0,0). With no direction the result is the null vector, which UpdateResult
        /// treats as no movement.
        /// </summary>
        private GeoVector ConstrainResizeMovement(GeoVector movement) {
            if (MovesSurfaceFeature || movement.IsNullVector()) return movement;
            if (!TryGetResizeDirection(movement, out GeoVector direction)) return GeoVector.NullVector;
            return movement * direction * direction;
        }

        /// <summary>
        /// Candidates are gathered once per selection until ClearResizeDirectionCache resets the
        /// flag. They are the outward normals and cylinder axes of the selected faces and of their
        /// neighbours across edges. The candidate with the largest absolute dot product with the
        /// movement wins.
        /// </summary>
        private bool TryGetResizeDirection(GeoVector movement, out GeoVector direction) {
            direction = GeoVector.Invalid;
            if (MovesSurfaceFeature || selectedFaces.Count == 0 || movement.IsNullVector()) return false;
            if (!resizeDirectionCacheEvaluated) {
                resizeDirectionCacheEvaluated = true;
                cachedResizeDirection = GeoVector.Invalid;
                cachedResizeDirections = new List<GeoVector>();
                for (int i = 0; i < selectedFaces.Count; ++i) {
                    Face face = selectedFaces[i];
                    if (TryGetRepresentativeFaceNormal(face, out GeoVector faceNormal))
                        AddResizeDirectionCandidate(cachedResizeDirections, faceNormal);
                    if (face?.Surface is ICylinder cylinder)
                        AddResizeDirectionCandidate(cachedResizeDirections, cylinder.Axis.Direction);
                    if (face != null) {
                        HashSet<Face> connectedFaces = new HashSet<Face>();
                        int connectedFaceCount = 0;
                        foreach (Edge edge in face.Edges) {
                            Face other = edge?.OtherFace(face);
                            if (other != null && connectedFaces.Add(other)) {
                                if (TryGetRepresentativeFaceNormal(other, out GeoVector connectedNormal))
                                    AddResizeDirectionCandidate(cachedResizeDirections, connectedNormal);
                                if (other.Surface is ICylinder connectedCylinder)
                                    AddResizeDirectionCandidate(cachedResizeDirections, connectedCylinder.Axis.Direction);
                            }
                            // The counter counts edges visited, not distinct neighbours, and stops
                            // after 64 edges per selected face.
                            if (++connectedFaceCount >= 64) break;
                        }
                    }
                }
            }
            if (cachedResizeDirections == null || cachedResizeDirections.Count == 0) return false;
            double bestMagnitude = 0d;
            for (int i = 0; i < cachedResizeDirections.Count; ++i) {
                GeoVector candidate = cachedResizeDirections[i];
                double magnitude = Math.Abs(movement * candidate);
                // Strict comparison, so on a tie the earlier candidate is kept.
                if (magnitude <= bestMagnitude) continue;
                bestMagnitude = magnitude;
                direction = candidate;
            }
            // A movement almost perpendicular to every candidate gives no direction.
            if (!direction.IsValid() || bestMagnitude <= Precision.eps) {
                direction = GeoVector.Invalid;
                return false;
            }
            cachedResizeDirection = direction;
            return true;
        }

        /// <summary>
        /// Stores unit vectors only, and skips any candidate that Precision.SameDirection matches
        /// with one already stored.
        /// </summary>
        private static void AddResizeDirectionCandidate(List<GeoVector> candidates, GeoVector candidate) {
            if (candidates == null || !candidate.IsValid() || candidate.Length <= Precision.eps) return;
            candidate = candidate.Normalized;
            for (int i = 0; i < candidates.Count; ++i) {
                if (Precision.SameDirection(candidates[i], candidate, true)) return;
            }
            candidates.Add(candidate);
        }

        /// <summary>
        /// Planes are sampled at the parameter origin and other surfaces at the centre of the face
        /// domain. The normal is reversed for faces not oriented outward, so the result points out
        /// of the solid. Any exception gives false.
        /// </summary>
        private static bool TryGetRepresentativeFaceNormal(Face face, out GeoVector normal) {
            normal = GeoVector.Invalid;
            if (face?.Surface == null) return false;
            try {
                GeoPoint2D uv;
                if (face.Surface is PlaneSurface) uv = GeoPoint2D.Origin;
                else {
                    BoundingRect domain = face.Domain;
                    if (domain.IsEmpty()) return false;
                    uv = domain.GetCenter();
                }
                if (!uv.IsValid) return false;
                normal = face.Surface.GetNormal(uv);
                if (!face.OrientedOutward) normal.Reverse();
                if (!normal.IsValid() || normal.Length <= Precision.eps) return false;
                normal = normal.Normalized; return true;
            } catch { normal = GeoVector.Invalid; return false; }
        }

        /// <summary>
        /// Goes through the surface's own parameterization, so the result lies on the underlying
        /// surface and is not clipped to the face's boundary.
        /// </summary>
        private static bool TryProjectPointToFace(Face face, GeoPoint point, out GeoPoint projected) {
            projected = point;
            if (face == null || face.Surface == null || !point.IsValid) return false;
            try {
                GeoPoint2D uv = face.Surface.PositionOf(point);
                if (!uv.IsValid) return false;
                GeoPoint candidate = face.Surface.PointAt(uv);
                if (!candidate.IsValid) return false;
                projected = candidate; return true;
            } catch { return false; }
        }

        /// <summary>
        /// The target is where the mouse ray meets a plane through the base point parallel to the
        /// screen, so dragging follows the cursor in screen depth at the base point.
        /// </summary>
        private bool TryGetResizeTargetPointFromMouse(IView view, Point mousePoint, out GeoPoint targetInViewPlane) {
            targetInViewPlane = GeoPoint.Invalid;
            if (!basePointFixed || !basePoint.IsValid || view?.Projection == null) return false;
            try {
                Plane viewPlane = view.Projection.ProjectionPlane;
                Plane parallelThroughBase = new Plane(basePoint, viewPlane.DirectionX, viewPlane.DirectionY);
                Axis beam = view.Projection.PointBeam(mousePoint);
                if (!beam.IsValid) return false;
                if (!parallelThroughBase.Intersect(beam.Location, beam.Direction, out targetInViewPlane)) return false;
                return targetInViewPlane.IsValid;
            } catch { targetInViewPlane = GeoPoint.Invalid; return false; }
        }

        /// <summary>
        /// Starts from a reference point on the face: the projected target, else the projected
        /// base, else an inner point of the face. The mouse ray meets the tangent plane there, and
        /// the hit is projected back onto the surface when possible.
        /// </summary>
        private bool TryGetTargetPointFromMouse(IView view, Point mousePoint, out GeoPoint targetOnFace) {
            targetOnFace = GeoPoint.Invalid;
            Face hitFace = GetProjectionFace();
            if (hitFace == null || view?.Projection == null) return false;
            GeoPoint reference = targetPoint.IsValid ? targetPoint : basePoint;
            if (!TryProjectPointToFace(hitFace, reference, out reference)) {
                try { if (hitFace.Area == null || hitFace.Surface == null) return false; reference = hitFace.Surface.PointAt(hitFace.Area.GetSomeInnerPoint()); }
                catch { return false; }
            }
            if (!reference.IsValid) return false;
            if (!TryGetSurfaceFrame(hitFace, reference, out GeoPoint referenceOrigin, out GeoVector frameX, out GeoVector frameY, out _)) return false;
            try {
                Plane targetTangent = new Plane(referenceOrigin, frameX, frameY);
                Axis beam = view.Projection.PointBeam(mousePoint);
                if (!beam.IsValid) return false;
                if (!targetTangent.Intersect(beam.Location, beam.Direction, out GeoPoint candidate)) return false;
                if (TryProjectPointToFace(hitFace, candidate, out GeoPoint projected)) targetOnFace = projected;
                else targetOnFace = candidate;
                return targetOnFace.IsValid;
            } catch { return false; }
        }

        /// <summary>
        /// Every face gets the same movement vector. The result is rejected if it would open a
        /// closed shell: it is accepted when the source already had open edges or the result has
        /// none.
        /// </summary>
        private static bool TryBuildMovedShell(Shell source, IList<Face> faces, GeoVector movement, bool moveConnected, out Shell result) {
            result = null;
            if (source == null || faces.Count == 0) return false;
            try {
                Parametric parametric = new Parametric(source);
                Dictionary<Face, GeoVector> moveParameters = new Dictionary<Face, GeoVector>();
                for (int i = 0; i < faces.Count; ++i) {
                    if (faces[i] != null) moveParameters[faces[i]] = movement;
                }
                parametric.MoveFaces(moveParameters, movement, moveConnected);
                if (!parametric.Apply()) return false;
                result = parametric.Result();
                return result != null && (source.OpenEdges.Length != 0 || result.OpenEdges.Length == 0);
            } catch (Exception) { return false; }
        }

        /// <summary>
        /// Builds a right-handed orthonormal frame at the point, with z the outward normal and x
        /// the u-direction with its normal part removed. For example, x=(1,0,1) and z=(0,0,1) give
        /// x=(1,0,0). If u is parallel to the normal, v is used instead.
        /// </summary>
        private static bool TryGetSurfaceFrame(Face face, GeoPoint point, out GeoPoint origin, out GeoVector x, out GeoVector y, out GeoVector z) {
            origin = GeoPoint.Invalid; x = GeoVector.Invalid; y = GeoVector.Invalid; z = GeoVector.Invalid;
            if (face == null || face.Surface == null) return false;
            try {
                GeoPoint2D uv = face.PositionOf(point);
                if (!uv.IsValid) {
                    if (face.Area == null) return false;
                    uv = face.Area.GetSomeInnerPoint();
                }
                origin = face.Surface.PointAt(uv);
                x = face.Surface.UDirection(uv);
                y = face.Surface.VDirection(uv);
                z = face.Surface.GetNormal(uv);
                if (!face.OrientedOutward) z.Reverse();
                if (!origin.IsValid || !x.IsValid() || !y.IsValid() || !z.IsValid()) return false;
                if (x.Length < Precision.eps || y.Length < Precision.eps || z.Length < Precision.eps) return false;
                z = z.Normalized;
                x = x - (x * z) * z;
                if (x.Length < Precision.eps) {
                    y = y - (y * z) * z;
                    if (y.Length < Precision.eps) return false;
                    y = y.Normalized; x = (y ^ z).Normalized;
                } else {
                    x = x.Normalized; y = (z ^ x).Normalized;
                }
                return true;
            } catch { return false; }
        }

        /// <summary>
        /// Keeps the feature's orientation by projecting the source x axis into the target tangent
        /// plane. It falls back to the source y axis, then to the target's u or v direction.
        /// </summary>
        private static bool TryGetTargetFrame(GeoVector sourceX, GeoVector sourceY, Face targetFace, GeoPoint targetPoint, out GeoPoint origin, out GeoVector x, out GeoVector y, out GeoVector z) {
            origin = GeoPoint.Invalid; x = GeoVector.Invalid; y = GeoVector.Invalid; z = GeoVector.Invalid;
            if (!TryGetSurfaceFrame(targetFace, targetPoint, out origin, out GeoVector targetX, out GeoVector targetY, out z)) return false;
            x = sourceX - (sourceX * z) * z;
            if (x.Length < Precision.eps) x = sourceY - (sourceY * z) * z;
            if (x.Length < Precision.eps) x = targetX.Length > Precision.eps ? targetX : targetY;
            if (x.Length < Precision.eps) return false;
            x = x.Normalized; y = (z ^ x).Normalized; return true;
        }

        /// <summary>
        /// The selection is first grown to connected faces with the same geometry, and in feature
        /// mode further by HoleEditing. Shell.FeatureFromFaces then splits out the feature faces,
        /// the connection faces it sits on, and whether it is a gap. Both lists must be non-empty.
        /// </summary>
        private bool TryExtractFeature(out List<Face> featureFaces, out List<Face> connection, out bool isGap) {
            featureFaces = null; connection = null; isGap = false;
            if (targetShell == null || selectedFaces.Count == 0) return false;
            HashSet<Face> connected = Shell.ConnectedSameGeometryFaces(selectedFaces.Where(face => face != null));
            if (connected.Count == 0) return false;
            if (MovesSurfaceFeature) connected = HoleEditing.ExpandFeatureFaces(targetShell.Owner as Solid, connected);
            if (!targetShell.FeatureFromFaces(connected, out IEnumerable<Face> extractedFeature, out connection, out isGap)) return false;
            featureFaces = extractedFeature?.Where(face => face != null).ToList();
            return featureFaces != null && featureFaces.Count > 0 && connection != null && connection.Count > 0;
        }

        /// <summary>
        /// Resets every value that EnsureFeatureCache derives, so the next call recomputes them all
        /// together.
        /// </summary>
        private void ClearFeatureCache() {
            featureCacheValid = false;
            cachedFeatureFaces = null;
            cachedConnectionFaces = null;
            cachedIsGap = false;
            cachedSourceFace = null;
            cachedOriginalFeatureShell = null;
            cachedBaseShellWithoutFeature = null;
            cachedSourcePoint = GeoPoint.Invalid;
            cachedSourceOutwardNormal = GeoVector.Invalid;
        }

        /// <summary>
        /// Everything cached here depends on the selection and on basePoint, which is why both
        /// SetBasePoint and the selection handlers clear it.
        /// </summary>
        private bool EnsureFeatureCache() {
            if (featureCacheValid) return true;
            ClearFeatureCache();
            if (!TryExtractFeature(out List<Face> featureFaces, out List<Face> connection, out bool isGap)) return false;
            Face sourceFace = GetClosestConnectionFace(connection, basePoint);
            if (sourceFace == null) return false;
            // A planar connection face is swapped for the shell's own coplanar face outside the
            // feature, so the source face is the surface the feature sits on.
            if (sourceFace.Surface is PlaneSurface) {
                sourceFace = targetShell.Faces.FirstOrDefault(face => !featureFaces.Contains(face)
                    && face.Surface is PlaneSurface
                    && face.Surface.SameGeometry(face.Domain, sourceFace.Surface, sourceFace.Domain, Precision.eps, out _)) ?? sourceFace;
            }
            Shell featureShell = BuildFeatureShell(featureFaces, connection);
            if (featureShell == null) return false;
            GeoPoint projectedSource = basePoint;
            if (!TryProjectPointToFace(sourceFace, basePoint, out projectedSource)) {
                if (sourceFace.Area == null || sourceFace.Surface == null) return false;
                projectedSource = sourceFace.Surface.PointAt(sourceFace.Area.GetSomeInnerPoint());
            }
            // The normal is read from the matching face of the feature shell, whose connection
            // faces were reversed, and then flipped as needed.
            Face originalSourceFace = featureShell.Faces.FirstOrDefault(face => face.Surface.SameGeometry(face.Domain, sourceFace.Surface, sourceFace.Domain, Precision.eps, out _));
            if (originalSourceFace == null) return false;
            GeoVector outwardNormal = originalSourceFace.Surface.GetNormal(originalSourceFace.PositionOf(projectedSource));
            if (!originalSourceFace.OrientedOutward) outwardNormal.Reverse();
            if (!isGap) outwardNormal.Reverse(); // Raised connection faces point toward the feature.
            if (!outwardNormal.IsValid() || outwardNormal.Length < Precision.eps) return false;
            cachedSourceOutwardNormal = outwardNormal.Normalized;
            cachedFeatureFaces = featureFaces; cachedConnectionFaces = connection; cachedIsGap = isGap;
            cachedSourceFace = sourceFace; cachedOriginalFeatureShell = featureShell; cachedSourcePoint = projectedSource;
            featureCacheValid = true;
            return true;
        }

        /// <summary>
        /// Built lazily once per cache and cloned on each return, so later boolean operations never
        /// consume the cached shell.
        /// </summary>
        private Shell GetCachedBaseShellWithoutFeature() {
            if (!EnsureFeatureCache()) return null;
            if (cachedBaseShellWithoutFeature == null) cachedBaseShellWithoutFeature = BuildBaseShellWithoutFeature(cachedFeatureFaces, cachedConnectionFaces, cachedIsGap, cachedOriginalFeatureShell);
            return cachedBaseShellWithoutFeature?.Clone() as Shell;
        }

        /// <summary>
        /// Feature faces are cloned as they are, and connection faces are cloned and reversed to
        /// close the feature. The connect tolerance is max(eps, bounds size times 1e-6); for
        /// example, a size of 200 gives 2e-4 when eps is smaller. Orientation and topology repair
        /// are best effort.
        /// </summary>
        private static Shell BuildFeatureShell(IEnumerable<Face> featureFaces, IEnumerable<Face> connection) {
            List<Face> definitionFaces = new List<Face>();
            foreach (Face source in featureFaces) {
                if (source?.Clone() is Face feature) definitionFaces.Add(feature);
            }
            foreach (Face source in connection) {
                if (source?.Clone() is Face boundary) {
                    boundary.ReverseOrientation();
                    definitionFaces.Add(boundary);
                }
            }
            if (definitionFaces.Count == 0) return null;

            BoundingCube bounds = BoundingCube.EmptyBoundingCube;
            bounds.MinMax(definitionFaces);
            Shell.ConnectFaces(definitionFaces.ToArray(), Math.Max(Precision.eps, bounds.Size * 1e-6), 0d);
            Shell featureSheet = Shell.FromFaces(definitionFaces.ToArray());
            if (featureSheet == null) return null;
            try {
                featureSheet.AssertOutwardOrientation();
                featureSheet.RecalcVertices();
                featureSheet.RecalcEdges();
            } catch { }
            return featureSheet;
        }

        private static Shell GetSingleShell(Solid solid) {
            return solid?.Shells == null || solid.Shells.Length != 1 ? null : solid.Shells[0];
        }

        /// <summary>
        /// Picks the connection face whose surface comes closest to the point. If no projection
        /// works, it falls back to the first face that has a surface.
        /// </summary>
        private static Face GetClosestConnectionFace(IEnumerable<Face> connection, GeoPoint point) {
            Face best = null;
            double bestDistance = double.MaxValue;
            foreach (Face face in connection) {
                if (face?.Surface == null) continue;
                try {
                    GeoPoint2D uv = face.PositionOf(point);
                    if (!uv.IsValid) continue;
                    GeoPoint candidate = face.Surface.PointAt(uv);
                    if (!candidate.IsValid) continue;
                    double distance = candidate | point;
                    if (distance < bestDistance) { bestDistance = distance; best = face; }
                } catch { }
            }
            return best ?? connection.FirstOrDefault(face => face?.Surface != null);
        }

        /// <summary>
        /// A gap is closed by RemoveFaces. A raised feature first tries a clone of the shell with
        /// its feature faces swapped for cloned connection faces, which take their attributes from
        /// matching shell faces. If that fails, it subtracts the feature solid from the whole
        /// solid; null if neither gives one result.
        /// </summary>
        private Shell BuildBaseShellWithoutFeature(List<Face> featureFaces, List<Face> connection, bool isGap, Shell featureShell) {
            if (isGap) return new RemoveFaces(targetShell, featureFaces).Result();
            try {
                Dictionary<Edge, Edge> clonedEdges = new Dictionary<Edge, Edge>();
                Dictionary<Vertex, Vertex> clonedVertices = new Dictionary<Vertex, Vertex>();
                Dictionary<Face, Face> clonedFaces = new Dictionary<Face, Face>();
                Shell baseShell = targetShell.Clone(clonedEdges, clonedVertices, clonedFaces);
                List<Face> removedFaces = featureFaces.Where(face => face != null && clonedFaces.ContainsKey(face)).Select(face => clonedFaces[face]).ToList();
                List<Face> addedFaces = connection.Select(face => face?.Clone() as Face).Where(face => face != null).ToList();
                foreach (Face closingFace in addedFaces) {
                    Face adjacent = targetShell.Faces.FirstOrDefault(face => !featureFaces.Contains(face) && face.Surface.SameGeometry(face.Domain, closingFace.Surface, closingFace.Domain, Precision.eps, out _));
                    if (adjacent != null) closingFace.CopyAttributes(adjacent);
                }
                if (removedFaces.Count > 0 && addedFaces.Count > 0 && baseShell.AddAndRemoveFaces(addedFaces, removedFaces)) return baseShell;
            } catch (Exception) { }
            try {
                Solid baseSolid = Solid.MakeSolid(targetShell.Clone() as Shell);
                Solid featureSolid = Solid.MakeSolid(featureShell.Clone() as Shell);
                Solid[] subtraction = Solid.Subtract(baseSolid, featureSolid);
                if (subtraction != null && subtraction.Length == 1) return subtraction[0].Shells[0];
            } catch (Exception) { }
            return null;
        }

        /// <summary>
        /// Fits the source frame at the cached source point onto the target frame at the projected
        /// target. With buildResult false only the moved preview is made. Otherwise a gap is placed
        /// with HoleEditing first, then a boolean of the base shell without the feature and the
        /// moved feature.
        /// </summary>
        private bool TryBuildRelocatedFeatureShell(GeoPoint projectedTargetPoint, bool buildResult, out Shell result, out Shell movedFeaturePreview) {
            result = null; movedFeaturePreview = null;
            try {
                if (!EnsureFeatureCache()) return false;
                Face targetFace = GetEffectiveTargetFace() ?? cachedSourceFace;
                if (targetFace == null) return false;
                GeoPoint movedTarget = projectedTargetPoint;
                if (!TryProjectPointToFace(targetFace, projectedTargetPoint, out movedTarget)) return false;
                if (!TryGetSurfaceFrame(cachedSourceFace, cachedSourcePoint, out GeoPoint sourceOrigin, out GeoVector sourceX, out GeoVector sourceY, out GeoVector sourceNormal)) return false;
                // Reversing y together with the normal keeps the frame right-handed.
                if (sourceNormal * cachedSourceOutwardNormal < 0d) { sourceNormal.Reverse(); sourceY.Reverse(); }
                if (!TryGetTargetFrame(sourceX, sourceY, targetFace, movedTarget, out GeoPoint targetOrigin, out GeoVector targetX, out GeoVector targetY, out GeoVector targetNormal)) return false;
                ModOp transform = ModOp.Fit(sourceOrigin, new GeoVector[] { sourceX, sourceY, sourceNormal }, targetOrigin, new GeoVector[] { targetX, targetY, targetNormal });
                // When source and target are the same plane, a pure translation avoids rotating
                // the feature because of frame differences.
                if (cachedSourceFace.Surface is PlaneSurface && targetFace.Surface is PlaneSurface && cachedSourceFace.Surface.SameGeometry(cachedSourceFace.Domain, targetFace.Surface, targetFace.Domain, Precision.eps, out _))
                    transform = ModOp.Translate(movedTarget - cachedSourcePoint);
                Shell movedToTarget = cachedOriginalFeatureShell.Clone() as Shell;
                movedToTarget.Modify(transform);
                if (buildResult) {
                    try {
                        movedToTarget.AssertOutwardOrientation();
                        movedToTarget.RecalcVertices();
                        movedToTarget.RecalcEdges();
                    } catch {
                    }
                }
                movedFeaturePreview = movedToTarget.Clone() as Shell;
                if (!buildResult) return true;
                // holeFeatureResult is kept so OnDone can pass it along with the replacement
                // shell.
                if (cachedIsGap && HoleEditing.TryPlaceFeature(targetShell.Owner as Solid, cachedFeatureFaces, transform, false, out holeFeatureResult)) {
                    result = holeFeatureResult.Shells.Single();
                    return true;
                }
                Shell baseWithoutFeature = GetCachedBaseShellWithoutFeature();
                if (baseWithoutFeature == null) return false;
                Solid baseWithoutFeatureSolid = Solid.MakeSolid(baseWithoutFeature);
                Solid movedFeatureSolid = Solid.MakeSolid(movedToTarget);
                Shell shell = null;
                if (cachedIsGap) {
                    Solid[] cut = Solid.Subtract(baseWithoutFeatureSolid, movedFeatureSolid);
                    if (cut != null && cut.Length == 1) shell = cut[0].Shells[0];
                } else shell = GetSingleShell(Solid.Unite(baseWithoutFeatureSolid, movedFeatureSolid));
                // Results with open edges are rejected, and surviving faces inherit attributes
                // from matching faces of the original shell outside the feature.
                if (shell == null || shell.OpenEdges.Length != 0) return false;
                shell.CopyAttributes(targetShell);
                foreach (Face resultFace in shell.Faces) {
                    Face adjacent = targetShell.Faces.FirstOrDefault(face => !cachedFeatureFaces.Contains(face) && face.Surface.SameGeometry(face.Domain, resultFace.Surface, resultFace.Domain, Precision.eps, out _));
                    if (adjacent != null) resultFace.CopyAttributes(adjacent);
                }
                result = shell;
                return true;
            } catch (Exception) { return false; }
        }

        /// <summary>
        /// Preview only; final shells are built only through UpdateResult(true) from OnDone.
        /// </summary>
        private bool Refresh() {
            return UpdateResult(false);
        }

        /// <summary>
        /// Resets the result state and previews, then redraws the feedback line. The return value
        /// and validResult are true only for a built shell.
        /// </summary>
        private bool UpdateResult(bool buildResult) {
            sheetMetalEditError = null;
            validResult = false;
            preparedResults.Clear();
            holeFeatureResult = null;
            ClearPreviewFeature();
            GeoPoint displayedTargetPoint = GetProjectedTargetPoint(targetPoint);
            if (!MovesSurfaceFeature && basePointFixed) displayedTargetPoint = GetConstrainedTargetPoint(displayedTargetPoint);
            if (feedbackLine != null && basePointFixed) feedbackLine.SetTwoPoints(basePoint, displayedTargetPoint);
            if (!basePointFixed || selectedFaces.Count == 0 || targetShell == null) return false;
            GeoVector movement = displayedTargetPoint - basePoint;
            // A null movement, including one zeroed by the resize constraint, shows nothing.
            if (movement.IsNullVector()) { ActiveObject = null; return false; }
            Shell movedShell = null;
            if (!MovesSurfaceFeature) {
                // The resize preview shows only translated copies of the selected faces, with no
                // solid rebuild.
                if (!buildResult) {
                    Shell preview = Shell.FromFaces(selectedFaces.Select(face => (Face)face.Clone()).ToArray());
                    preview.Modify(ModOp.Translate(movement));
                    SetPreviewFeature(preview);
                    ActiveObject = null;
                    return false;
                }
                // Each owner shell is edited on its own: sheet-metal shells through
                // SheetMetalFaceEditing, others parametrically, first without and then with
                // connected faces moving. Any failure drops all prepared results.
                foreach (IGrouping<Shell, Face> group in selectedFaces.GroupBy(face => face.Owner as Shell)) {
                    List<Face> faces = group.ToList();
                    if (SheetMetalFaceEditing.IsEditable(group.Key)) {
                        try {
                            Solid sheetMetalResult = SheetMetalFaceEditing.Move((Solid)group.Key.Owner, faces, movement, false, 0d);
                            preparedResults.Add(new FaceEditResult { Original = group.Key, Replacement = sheetMetalResult.Shells[0], SheetMetalResult = sheetMetalResult });
                            continue;
                        } catch (InvalidOperationException exception) {
                            sheetMetalEditError = exception.Message; preparedResults.Clear(); return false;
                        }
                    }
                    if (!TryBuildMovedShell(group.Key, faces, movement, false, out Shell group_result) && !TryBuildMovedShell(group.Key, faces, movement, true, out group_result)) {
                        preparedResults.Clear(); ActiveObject = null; return false;
                    }
                    preparedResults.Add(new FaceEditResult { Original = group.Key, Replacement = group_result });
                }
                // Only the first group's replacement becomes ActiveObject, while preparedResults
                // keeps every group for ApplyAll.
                movedShell = preparedResults[0].Replacement;
            } else {
                // If the feature cannot be extracted, an unchanged copy of the shell is shown
                // instead.
                if (!EnsureFeatureCache()) { ActiveObject = targetShell.Clone(); return false; }
                TryBuildRelocatedFeatureShell(displayedTargetPoint, buildResult, out movedShell, out Shell movedFeaturePreview);
                if (movedFeaturePreview != null) SetPreviewFeature(movedFeaturePreview);
                if (!buildResult) { ActiveObject = null; return false; }
            }
            if (movedShell != null) {
                ActiveObject = movedShell;
                validResult = true;
                return true;
            } else {
                ActiveObject = targetShell.Clone();
                return false;
            }
        }

        /// <summary>
        /// The last mouse position feeds the ray-based target calculations.
        /// </summary>
        public override void OnMouseMove(MouseEventArgs e, IView vw) {
            lastMousePoint = new Point(e.X, e.Y);
            hasLastMousePoint = true;
            base.OnMouseMove(e, vw);
        }

        public override void OnMouseUp(MouseEventArgs e, IView vw) {
            lastMousePoint = new Point(e.X, e.Y);
            hasLastMousePoint = true;
            base.OnMouseUp(e, vw);
        }

        /// <summary>
        /// Sends focus back to the first missing step: faces, base point, a rejected distance, then
        /// the target point.
        /// </summary>
        public override void OnDone() {
            if (selectedFaces.Count == 0) {
                SetFocus(faceInput, true);
                return;
            }
            EnsureBasePointFixedFromInput();
            if (!basePointFixed) {
                SetFocus(basePointInput, true);
                return;
            }
            // Mouse picks assign the target point directly. Re-read the UI flags
            // here so a click or Enter is never ignored due to a stale action field.
            if (!targetPointFixed && targetPointInput != null) targetPointFixed = targetPointInput.Fixed;
            if (distanceRejected) {
                SetFocus(distanceInput, true); return;
            }
            if (!targetPointFixed && distanceInput != null) targetPointFixed = distanceInput.Fixed;
            if (!targetPointFixed) {
                SetFocus(targetPointInput, true);
                return;
            }
            // Builds the final result only if a previous build has not already succeeded.
            if (!validResult) UpdateResult(true);
            if (validResult && ActiveObject as Shell is Shell movedShell) {
                // Feature mode always applies one replacement of targetShell, with any hole
                // placement attached.
                if (MovesSurfaceFeature) { preparedResults.Clear(); preparedResults.Add(new FaceEditResult { Original = targetShell, Replacement = movedShell, HoleResult = holeFeatureResult }); }
                if (!FaceEditResult.ApplyAll(Frame, preparedResults)) return;
            } else if (!(GetConstrainedTargetPoint(GetProjectedTargetPoint(targetPoint)) - basePoint).IsNullVector()) {
                targetPointInput.SetError(sheetMetalEditError ?? "選択した面を移動できません。移動量または選択面を確認してください。図形は変更していません。");
                return;
            }
            ActiveObject = null;
            ShowActiveObject = false;
            ClearPreviewFeature();
            ClearExtraHighlights();
            ClearTargetFace();
            base.OnDone();
        }

        public override void OnRemoveAction() {
            ClearPreviewFeature();
            ClearExtraHighlights();
            ClearTargetFace();
            base.OnRemoveAction();
        }

        /// <summary>
        /// The input objects are created in OnSetAction; targetFaceInput stays null outside feature
        /// mode.
        /// </summary>
        private BRepObjectInput faceInput;
        private BRepObjectInput targetFaceInput;
        private GeoPointInput basePointInput;
        private GeoPointInput targetPointInput;
        private LengthInput distanceInput;
        /// <summary>
        /// Set when a typed distance cannot be placed; cleared by a new target or a new base point.
        /// </summary>
        private bool distanceRejected;
        private Line feedbackLine;
        /// <summary>
        /// The shell currently shown as the transparent preview, if any.
        /// </summary>
        private IGeoObject previewFeatureObject;
        private readonly List<Face> selectedFaces;
        private readonly List<IGeoObject> extraHighlightedFaces;
        /// <summary>
        /// The shell that all selected faces must share in feature mode; in resize mode it is the
        /// first face's shell.
        /// </summary>
        private Shell targetShell;
        /// <summary>
        /// The explicitly chosen target face; null means placement falls back to the source face.
        /// </summary>
        private Face targetPlacementFace;
        private GeoPoint basePoint;
        private GeoPoint targetPoint;
        private Point lastMousePoint;
        private bool hasLastMousePoint;
        /// <summary>
        /// The base point takes part in calculations only once this is set, by a click or by
        /// EnsureBasePointFixedFromInput.
        /// </summary>
        private bool basePointFixed;
        /// <summary>
        /// OnDone also derives this from the target and distance inputs before deciding whether to
        /// build.
        /// </summary>
        private bool targetPointFixed;
        /// <summary>
        /// True only after a successful UpdateResult(true); any change to the selection or preview
        /// resets it.
        /// </summary>
        private bool validResult;
        private string sheetMetalEditError;
        private Solid holeFeatureResult;
        /// <summary>
        /// Guard that stops target-face input events triggered by this class from re-entering
        /// SetTargetFace.
        /// </summary>
        private bool updatingTargetFaceInput;

        /// <summary>
        /// A unit vector giving the sign and direction of the measured distance; Invalid until a
        /// non-zero movement or a typed distance sets it.
        /// </summary>
        private GeoVector distanceDirection = GeoVector.Invalid;
        private bool resizeDirectionCacheEvaluated;
        private GeoVector cachedResizeDirection;
        private List<GeoVector> cachedResizeDirections;
        /// <summary>
        /// One entry per edited shell, filled by UpdateResult and applied together in OnDone.
        /// </summary>
        private readonly List<FaceEditResult> preparedResults = new List<FaceEditResult>();
        /// <summary>
        /// When true, every cached feature field below belongs to the current selection and base
        /// point.
        /// </summary>
        private bool featureCacheValid;
        private List<Face> cachedFeatureFaces;
        private List<Face> cachedConnectionFaces;
        private bool cachedIsGap;
        private Face cachedSourceFace;
        private Shell cachedOriginalFeatureShell;
        private Shell cachedBaseShellWithoutFeature;
        private GeoPoint cachedSourcePoint;
        private GeoVector cachedSourceOutwardNormal;
    }
}
