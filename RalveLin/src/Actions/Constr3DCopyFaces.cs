/*
 * Interactive construction action that copies a feature, made of faces the user picks on one
 * shell, to another spot on that shell, and on completion replaces the shell in its owner with the
 * result. Input runs through faces (all on the shell of the first accepted face), a base point, a
 * target point or a typed distance along a remembered direction, and an optional target face on
 * the same shell. Once the base point is fixed, point changes go through GetProjectedTargetPoint
 * and Refresh, which show a transparent preview of the moved feature; only OnDone asks Refresh to
 * build the full boolean result. The extracted feature, its connection faces and the source frame
 * are cached by EnsureFeatureCache and cleared whenever the face selection or base point changes,
 * since all placement is measured against that cache.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Drawing;
using RalveLin;
using RalveLin.GeoObject;
using RalveLin.UserInterface;
using RalveLin.Substitutes;
using RalveLin.Attribute;

namespace RalveLin.Actions
{
    /// <summary>
    /// All workflow state lives in the fields below, and the input objects call back into the
    /// private handlers, so every handler must leave the fixed flags, the cache and the feedback
    /// consistent for the others.
    /// </summary>
    internal class Constr3DCopyFaces : ConstructAction
    {
        /// <summary>
        /// Faces passed to the constructor, possibly null; they go through AddFace in OnSetAction,
        /// so faces on a second shell are dropped.
        /// </summary>
        private readonly IEnumerable<Face> preselectedFaces;

        /// <summary>
        /// Picked faces in pick order; AddFace keeps duplicates out, and all entries share
        /// targetShell.
        /// </summary>
        private readonly List<Face> selectedFaces;
        /// <summary>
        /// Faces that UpdateFeedback added to the selected feedback, kept so ClearExtraHighlights
        /// removes exactly those again.
        /// </summary>
        private readonly List<IGeoObject> extraHighlightedFaces;

        private BRepObjectInput faceInput;
        private BRepObjectInput targetFaceInput;
        private GeoPointInput basePointInput;
        private GeoPointInput targetPointInput;
        private LengthInput distanceInput;
        /// <summary>
        /// Set when a typed distance could not be placed; OnDone then sends focus back to the
        /// distance field instead of finishing.
        /// </summary>
        private bool    distanceRejected;

        private Line feedbackLine;
        /// <summary>
        /// The preview shell currently in the feedback, or null; ClearPreviewFeature is the only
        /// place that removes it.
        /// </summary>
        private IGeoObject previewFeatureObject;

        /// <summary>
        /// Shell that owns every selected face; the first accepted face sets it, and ToggleFace
        /// resets it only when the selection becomes empty.
        /// </summary>
        private Shell targetShell;
        /// <summary>
        /// Optional face to place the copy on; null means the copy stays on the feature's own
        /// connection face.
        /// </summary>
        private Face targetPlacementFace;

        private GeoPoint basePoint;
        private GeoPoint targetPoint;
        /// <summary>
        /// Last screen position in pixels from OnMouseMove or OnMouseUp, used to cast a ray onto
        /// the placement face.
        /// </summary>
        private System.Drawing.Point lastMousePoint;
        /// <summary>
        /// Cleared after keyboard input for the target point, so the typed point is not replaced by
        /// a ray from an old mouse position.
        /// </summary>
        private bool hasLastMousePoint;

        /// <summary>
        /// True only after a base point click or a fixed base point input; most placement code
        /// returns early while it is false.
        /// </summary>
        private bool basePointFixed;
        private bool targetPointFixed;
        /// <summary>
        /// True only when Refresh built a complete result shell; any change to the selection or
        /// points must reset it so OnDone rebuilds.
        /// </summary>
        private bool validResult;
        /// <summary>
        /// Unit direction from the base point's projection on the placement face towards the last
        /// target point; Invalid until a target sets it, and reset when faces, base point or target
        /// face change.
        /// </summary>
        private GeoVector distanceDirection = GeoVector.Invalid;
        /// <summary>
        /// Solid returned by HoleEditing.TryPlaceFeature for gap features; ReplaceShell uses it to
        /// keep hole metadata.
        /// </summary>
        private Solid holeFeatureResult;
        /// <summary>
        /// Prevents OnTargetFaceSelectionChanged from reacting to selections this class writes into
        /// the target face input itself.
        /// </summary>
        private bool updatingTargetFaceInput;

        /// <summary>
        /// The cached* fields below are only meaningful while this flag is true; ClearFeatureCache
        /// resets them together.
        /// </summary>
        private bool featureCacheValid;
        private List<Face> cachedFeatureFaces;
        private List<Face> cachedConnectionFaces;
        /// <summary>
        /// Gap flag from FeatureFromFaces; it flips the cached outward normal and makes the copy be
        /// subtracted from the body instead of united.
        /// </summary>
        private bool cachedIsGap;
        private Face cachedSourceFace;
        /// <summary>
        /// Closed shell of the feature at its original place; every preview and result clones it,
        /// so it stays at the source position.
        /// </summary>
        private Shell cachedOriginalFeatureShell;
        /// <summary>
        /// Built lazily by GetCachedBaseShellWithoutFeature and dropped with the rest of the cache.
        /// </summary>
        private Shell cachedBaseShellWithoutFeature;
        /// <summary>
        /// Base point projected onto the source face, or an inner point of that face when
        /// projection fails.
        /// </summary>
        private GeoPoint        cachedSourcePoint;
        /// <summary>
        /// Unit normal that the source frame is aligned to before the transform is built.
        /// </summary>
        private GeoVector       cachedSourceOutwardNormal;

        /// <summary>
        /// Starts without preselected faces, so OnSetAction puts focus on face picking.
        /// </summary>
        public Constr3DCopyFaces()
            : this((IEnumerable<Face>)null)
        {
        }

        /// <summary>
        /// Only stores the preselection and creates the lists; inputs and feedback objects are
        /// created later in OnSetAction.
        /// </summary>
        public Constr3DCopyFaces(IEnumerable<Face> preselectedFaces)
        {
            this.preselectedFaces = preselectedFaces;
            this.selectedFaces = new List<Face>();
            this.extraHighlightedFaces = new List<IGeoObject>();
        }

        public override string GetID()
        {
            // Same identifier as the TitleId set in OnSetAction.
            return "Constr.Face.Copy";
        }

        /// <summary>
        /// Creates the feedback line and the five inputs, wires their callbacks, then applies
        /// preselected faces; if at least one face survives AddFace, the face step is fixed and
        /// focus moves straight to the base point.
        /// </summary>
        public override void OnSetAction()
        {
            TitleId = "Constr.Face.Copy";

            SetCursor(SnapPointFinder.DidSnapModes.DidNotSnap, "Copy");

            feedbackLine = Line.Construct();
            // Feedback colour comes from the user setting, with dark grey when the setting is
            // absent.
            feedbackLine.ColorDef = new ColorDef("", Frame.GetColorSetting("Colors.Feedback", System.Drawing.Color.DarkGray));
            FeedBack.Add(feedbackLine);

            faceInput = new BRepObjectInput("Constr.Face.Copy.Faces");
            // Several faces per gesture, including rectangle picks; OnMouseOverFaces decides which
            // hits are kept.
            faceInput.MultipleInput = true;
            faceInput.EnableFaceRectangleSelection = true;
            faceInput.Optional = false;
            faceInput.MouseOverBRepObjectsEvent += OnMouseOverFaces;

            basePointInput = new GeoPointInput("Constr.Face.Copy.BasePoint");
          
            basePointInput.SetGeoPointEvent += SetBasePoint;
            basePointInput.MouseClickEvent += BasePointMouseClick;
            basePointInput.DefinesBasePoint = true;

            targetPointInput = new GeoPointInput("Constr.Face.Copy.TargetPoint");
            // Accepts every target point; a keyboard entry clears hasLastMousePoint so
            // GetTargetPointFromInput uses the typed coordinates instead of a mouse ray.
            targetPointInput.SetGeoPointExEvent += (point, snapMode) =>
            {
                if (snapMode == SnapPointFinder.DidSnapModes.KeyboardInput)
                    hasLastMousePoint = false;
                return true;
            };
            targetPointInput.SetGeoPointEvent += SetTargetPoint;
            // The input reads back targetPoint, which SetCopyDistance or projection may have moved
            // away from what was entered.
            targetPointInput.GetGeoPointEvent += () => targetPoint;
            targetPointInput.MouseClickEvent += TargetPointMouseClick;

            distanceInput = new LengthInput("Constr.Face.Copy.Distance");
            // Optional, so a clicked target point alone is enough to finish.
            distanceInput.Optional = true;
            distanceInput.DeferUpdate = true;
            distanceInput.GetLengthEvent += GetCopyDistance;
            distanceInput.SetLengthEvent += SetCopyDistance;
            distanceInput.CalculateLengthEvent += CalculateCopyDistance;

            targetFaceInput = new BRepObjectInput("Constr.Face.Copy.TargetFace");
            // Optional; without a target face the copy is placed on the source connection face.
            targetFaceInput.Optional = true;
            targetFaceInput.MouseOverBRepObjectsEvent += OnMouseOverTargetFaces;
            targetFaceInput.BRepObjectSelectionChangedEvent += OnTargetFaceSelectionChanged;

            SetInput(new object[]
            {
                faceInput,
                basePointInput,
                targetPointInput,
                distanceInput,
                targetFaceInput
            });

            base.OnSetAction();

            // Preselected faces pass the same checks as picked ones: nulls, faces without a Shell
            // owner and faces on another shell than the first accepted one are skipped.
            if (preselectedFaces != null)
            {
                foreach (Face face in preselectedFaces)
                    AddFace(face);

                UpdateFeedback(null);
            }

            // Tests the accepted count, so if every preselected face was rejected the user still
            // starts with face picking.
            if (selectedFaces.Count > 0)
            {
                faceInput.Optional = true;
                faceInput.Fixed = true;
                SetFocus(basePointInput, true);
                // With no target face chosen yet, this writes an empty selection into the target
                // face input.
                UpdateTargetFaceFeedback(null);
            }
            else
            {
                SetFocus(faceInput, true);
            }
        }

        /// <summary>
        /// The first Face in the hit list that has a Shell owner and, once a shell is set, lies on
        /// targetShell decides whether the event is accepted; false means no usable face. Hover
        /// changes nothing; on release a rectangle commit adds every eligible hit, while a plain
        /// click toggles only that first face, and any built result is discarded.
        /// </summary>
        private bool OnMouseOverFaces(BRepObjectInput sender, object[] bRepObjects, bool up)
        {
            Face face = null;
            for (int i = 0; i < bRepObjects.Length; ++i)
            {
                Face candidate = bRepObjects[i] as Face;
                if (candidate == null)
                    continue;

                Shell shell = candidate.Owner as Shell;
                if (shell == null)
                    continue;

                if (targetShell != null && shell != targetShell)
                    continue;

                face = candidate;
                break;
            }

            if (face == null)
                return false;

            if (up)
            {
                // A rectangle commit only adds faces, it never removes already selected ones.
                if (sender.IsRectangleSelectionCommit)
                {
                    ClearFeatureCache();
                    for (int i = 0; i < bRepObjects.Length; ++i)
                    {
                        Face candidate = bRepObjects[i] as Face;
                        if (candidate == null)
                            continue;

                        Shell shell = candidate.Owner as Shell;
                        if (shell == null)
                            continue;

                        if (targetShell != null && shell != targetShell)
                            continue;

                        AddFace(candidate);
                    }
                }
                else
                {
                    ToggleFace(face);
                }
                UpdateFeedback(null);
                // Face picking becomes optional once a face is selected, so the user can move on
                // to the base point.
                faceInput.Optional = selectedFaces.Count > 0;
                validResult = false;
                // Drops the result built for the previous selection so OnDone rebuilds it.
                ActiveObject = null;
            }
            return true;
        }

        /// <summary>
        /// Removes a selected face or adds an unselected one; removing the last face frees
        /// targetShell so a new selection may start on another shell, and drops the target face
        /// tied to the old shell.
        /// </summary>
        private void ToggleFace(Face face)
        {
            // Direction and cache both depend on the selection, so they are invalidated before
            // either branch runs.
            distanceDirection = GeoVector.Invalid;
            ClearFeatureCache();
            if (selectedFaces.Contains(face))
            {
                selectedFaces.Remove(face);
                if (selectedFaces.Count == 0)
                {
                    targetShell = null;
                    ClearTargetFace();
                }
            }
            else
            {
                AddFace(face);
            }

          
        }

        /// <summary>
        /// The first accepted face fixes targetShell; later faces must share it. For example, after
        /// a face on shell S1 is added, a face on shell S2 is ignored without error.
        /// </summary>
        private void AddFace(Face face)
        {
            if (face == null)
                return;

            Shell shell = face.Owner as Shell;
            if (shell == null)
                return;

            if (targetShell != null && shell != targetShell)
                return;

            if (targetShell == null)
                targetShell = shell;

            if (selectedFaces.Contains(face) == false)
            {
                selectedFaces.Add(face);
                // Only a real addition resets the direction; re-adding a selected face leaves it
                // unchanged.
                distanceDirection = GeoVector.Invalid;
            }
        }

        /// <summary>
        /// Hover shows the candidate in the target face input; release commits it through
        /// SetTargetFace and moves focus to the target point.
        /// </summary>
        private bool OnMouseOverTargetFaces(BRepObjectInput sender, object[] bRepObjects, bool up)
        {
            Face targetFace = FindAllowedTargetFace(bRepObjects);
            if (targetFace == null)
                return false;
         
            if (up)
            {
                SetTargetFace(targetFace);
                SetFocus(targetPointInput, true);
             
            }
            else
            {
                UpdateTargetFaceFeedback(targetFace);
            }

            return true;
        }

        /// <summary>
        /// Reacts only to user changes in the input; a selected object that is not a Face clears
        /// the target face.
        /// </summary>
        private void OnTargetFaceSelectionChanged(BRepObjectInput sender, object selectedBRepObject)
        {
            if (updatingTargetFaceInput)
                return;

            SetTargetFace(selectedBRepObject as Face);
        }

        /// <summary>
        /// Returns the first hit that passes IsAllowedTargetFace, or null for a null list or no
        /// match.
        /// </summary>
        private Face FindAllowedTargetFace(object[] bRepObjects)
        {
            if (bRepObjects == null)
                return null;

            for (int i = 0; i < bRepObjects.Length; ++i)
            {
                Face face = bRepObjects[i] as Face;
                if (face != null && IsAllowedTargetFace(face))
                    return face;
            }

            return null;
        }

        /// <summary>
        /// Needs a selection so that targetShell exists; ownership is compared by reference.
        /// </summary>
        private bool IsAllowedTargetFace(Face face)
        {
            if (face == null || targetShell == null)
                return false;

            if (face.Owner != targetShell)
                return false;

            // Übertragene Flächen selbst dürfen nicht Anschlussfläche sein.
            return !selectedFaces.Contains(face);
        }

        /// <summary>
        /// Null clears the target face, while a face that fails IsAllowedTargetFace is ignored and
        /// keeps the current one. With the base point fixed, the target point is projected onto the
        /// new projection face, the direction is rebuilt from it, and both point and distance
        /// inputs are unfixed so the user places again.
        /// </summary>
        private void SetTargetFace(Face face)
        {
            if (face != null && !IsAllowedTargetFace(face))
                return;
            targetPlacementFace = face;
            if (basePointFixed)
            {
                distanceDirection = GeoVector.Invalid;
                distanceRejected = false;
                distanceInput.SetError(null);
                targetPoint = GetProjectedTargetPoint(targetPoint);
                RememberDistanceDirection();
                distanceInput.Fixed = false;
                targetPointFixed = false;
                targetPointInput.Fixed = false;
                distanceInput.RefreshValueFromSource();
                targetPointInput.RefreshValueFromAction();
            }

            UpdateTargetFaceFeedback(face);
            Refresh();
        }

        /// <summary>
        /// Only the explicitly chosen face; fallbacks to the source face are made by the callers.
        /// </summary>
        private Face GetEffectiveTargetFace()
        {
            return targetPlacementFace;
        }

        /// <summary>
        /// Without a target face, target points are snapped onto the source connection face only
        /// when the base point is fixed and the feature is a gap, spans several selected faces, or
        /// contains a non-planar selected face; a single planar non-gap face leaves points free. An
        /// exception counts as no projection.
        /// </summary>
        private bool ShouldProjectToOriginalConnectionFace()
        {
            if (!basePointFixed || GetEffectiveTargetFace() != null)
                return false;
            try
            {
                if (!EnsureFeatureCache() || cachedSourceFace == null)
                    return false;
                if (cachedIsGap || selectedFaces.Count > 1)
                    return true;
                for (int i = 0; i < selectedFaces.Count; ++i)
                {
                    Face face = selectedFaces[i];
                    if (face?.Surface != null && !(face.Surface is PlaneSurface))
                        return true;
                }
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// The explicit target face wins; otherwise the cached source face applies only under the
        /// conditions of ShouldProjectToOriginalConnectionFace.
        /// </summary>
        private Face GetProjectionFace()
        {
            Face targetFace = GetEffectiveTargetFace();
            if (targetFace != null)
                return targetFace;
            return ShouldProjectToOriginalConnectionFace() ? cachedSourceFace : null;
        }

        /// <summary>
        /// The guard flag stops the empty selection written here from coming back through
        /// OnTargetFaceSelectionChanged into SetTargetFace.
        /// </summary>
        private void ClearTargetFace()
        {
            targetPlacementFace = null;
            if (targetFaceInput != null)
            {
                try
                {
                    updatingTargetFaceInput = true;
                    targetFaceInput.SetBRepObject(new object[] { }, null);
                }
                finally
                {
                    updatingTargetFaceInput = false;
                }
            }
        }

        /// <summary>
        /// A hovered face is shown in preference to the committed one; with both null the input is
        /// emptied.
        /// </summary>
        private void UpdateTargetFaceFeedback(Face current)
        {
            Face selected = current ?? targetPlacementFace;
            if (targetFaceInput == null)
                return;
            try
            {
                updatingTargetFaceInput = true;
                targetFaceInput.SetBRepObject(
                    selected == null ? new object[] { } : new object[] { selected },
                    current ?? selected);
            }
            finally
            {
                updatingTargetFaceInput = false;
            }
        }

        /// <summary>
        /// Each removal is guarded separately, so one failure does not keep the remaining faces
        /// highlighted, and the list is always emptied.
        /// </summary>
        private void ClearExtraHighlights()
        {
            for (int i = 0; i < extraHighlightedFaces.Count; ++i)
            {
                try
                {
                    FeedBack.RemoveSelected(extraHighlightedFaces[i]);
                }
                catch
                {
                }
            }
            extraHighlightedFaces.Clear();
        }

        /// <summary>
        /// The preview is removed from all three feedback collections in turn, each attempt
        /// guarded, and the field is cleared even if every removal throws.
        /// </summary>
        private void ClearPreviewFeature()
        {
            if (previewFeatureObject == null)
                return;
            try
            {
                IFeedBack feedback = previewFeatureObject as IFeedBack;
                if (feedback != null)
                    FeedBack.Remove(feedback);
            }
            catch
            {
            }
            try
            {
                FeedBack.RemoveTransparent(previewFeatureObject);
            }
            catch
            {
            }
            try
            {
                FeedBack.RemoveSelected(previewFeatureObject);
            }
            catch
            {
            }
            previewFeatureObject = null;
        }

        /// <summary>
        /// The given shell itself is recoloured to cyan with alpha 160 and kept as
        /// previewFeatureObject; if adding it fails, no preview is recorded.
        /// </summary>
        private void SetPreviewFeature(Shell shell)
        {
            ClearPreviewFeature();
            if (shell == null)
                return;
            try
            {
                shell.ColorDef = new ColorDef("FaceCopyPreview", Color.FromArgb(160, Color.Cyan));
                previewFeatureObject = shell;
                FeedBack.AddTransparent(shell);
            }
            catch
            {
                previewFeatureObject = null;
            }
        }

        /// <summary>
        /// All selected faces go to the face input with current as the active one, and every other
        /// selected face is also put into the selected feedback and remembered for
        /// ClearExtraHighlights.
        /// </summary>
        private void UpdateFeedback(Face current)
        {
            ClearExtraHighlights();

            if (faceInput != null)
            {
                faceInput.SetBRepObject(selectedFaces.ToArray(), current);
            }

            for (int i = 0; i < selectedFaces.Count; ++i)
            {
                Face face = selectedFaces[i];
                if (face == null)
                    continue;

                if (face == current)
                    continue;

                try
                {
                    FeedBack.AddSelected(face);
                    extraHighlightedFaces.Add(face);
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Runs while the base point input changes. The cache is cleared because the source
        /// connection face is chosen as the one closest to basePoint; the feedback line follows
        /// only once the base point is fixed.
        /// </summary>
        private void SetBasePoint(GeoPoint p)
        {
            ClearFeatureCache();
            basePoint = p;
            distanceDirection = GeoVector.Invalid;
            distanceRejected = false;
            distanceInput?.SetError(null);
            if (distanceInput != null)
                distanceInput.Fixed = false;

            if (feedbackLine != null && basePointFixed)
                feedbackLine.SetTwoPoints(basePoint, GetProjectedTargetPoint(targetPoint));
        }

        /// <summary>
        /// On release, fixes the base point at the click, passes it to the base class BasePoint,
        /// resets distance state, fixes the base point input and moves focus to the target point.
        /// </summary>
        private void BasePointMouseClick(bool up, GeoPoint mousePosition, IView view)
        {
            if (!up)
                return;

            ClearFeatureCache();
            basePoint = mousePosition;
            targetPoint = GetProjectedTargetPoint(mousePosition);
            BasePoint = mousePosition;
            basePointFixed = true;
            targetPoint = GetProjectedTargetPoint(basePoint);
            targetPointFixed = false;
            distanceRejected = false;
            distanceInput.SetError(null);
            distanceDirection = GeoVector.Invalid;
            distanceInput.Fixed = false;
            distanceInput.RefreshValueFromSource();

            if (feedbackLine != null)
                feedbackLine.SetTwoPoints(basePoint, targetPoint);

            if (basePointInput != null)
                basePointInput.Fixed = true;

            if (targetPointInput != null)
            {
                targetPointInput.Fixed = false;
                SetFocus(targetPointInput, true);
            }
        }

        /// <summary>
        /// Covers a base point typed into its input, where no click fixed it: a valid point with a
        /// fixed input gets the same fixing steps as a click. Returns whether the base point is
        /// fixed afterwards.
        /// </summary>
        private bool EnsureBasePointFixedFromInput()
        {
            if (basePointFixed)
                return true;
            if (!basePoint.IsValid || basePointInput == null || !basePointInput.Fixed)
                return false;
            basePointFixed = true;
            BasePoint = basePoint;
            targetPoint = GetProjectedTargetPoint(basePoint);
            if (feedbackLine != null)
                feedbackLine.SetTwoPoints(basePoint, GetProjectedTargetPoint(targetPoint));
            return true;
        }

        /// <summary>
        /// Each target point update clears any distance error, resolves the point, rebuilds the
        /// direction, unfixes the distance and refreshes the preview.
        /// </summary>
        private void SetTargetPoint(GeoPoint p)
        {
            distanceRejected = false;
            distanceInput.SetError(null);
            EnsureBasePointFixedFromInput();
            // Keeps targetPointFixed in step when the input has been unfixed again.
            if (targetPointInput != null && !targetPointInput.Fixed)
                targetPointFixed = false;
            targetPoint = GetTargetPointFromInput(p);
            RememberDistanceDirection();
            distanceInput.Fixed = false;
            distanceInput.RefreshValueFromSource();
            targetPointInput?.RefreshValueFromAction();
            Refresh();
        }

        /// <summary>
        /// While placing freely with a known mouse position, a feature point snap keeps the snapped
        /// point (projected), otherwise the mouse ray is cut with the placement face's tangent
        /// plane; typed coordinates, a fixed target or a failed ray fall back to plain projection.
        /// </summary>
        private GeoPoint GetTargetPointFromInput(GeoPoint p)
        {
            bool featurePositionSelection = !targetPointFixed && targetPointInput != null
                && !targetPointInput.Fixed && hasLastMousePoint;
            if (featurePositionSelection && HasFeaturePointSnap(CurrentMouseView))
                return GetProjectedTargetPoint(p);

            GeoPoint onFace;
            if (featurePositionSelection && TryGetTargetPointFromMouse(CurrentMouseView, lastMousePoint, out onFace))
                return onFace;
            return GetProjectedTargetPoint(p);
        }

        /// <summary>
        /// The explicit target face, else the cached source face; null when no feature can be
        /// extracted.
        /// </summary>
        private Face GetDistancePlacementFace()
        {
            Face face = GetEffectiveTargetFace();
            if (face == null)
            {
                if (!EnsureFeatureCache())
                    return null;
                face = cachedSourceFace;
            }
            return face;
        }

        /// <summary>
        /// The direction is taken from the base point's projection on the placement face, not from
        /// basePoint itself. Example: projection (0,0,0) and target (3,4,0) give (0.6,0.8,0). A
        /// zero-length or invalid difference, or a failed projection, keeps the previous direction.
        /// </summary>
        private void RememberDistanceDirection()
        {
            GeoPoint sourceProjection;
            if (!basePointFixed || !FacePlacementDistance.TryProject(
                    GetDistancePlacementFace(), basePoint, out sourceProjection))
                return;
            GeoVector preview = targetPoint - sourceProjection;
            if (preview.IsValid() && preview.Length > Precision.eps)
                distanceDirection = preview.Normalized;
        }

        // Aktueller Abstand der zuletzt eingegebenen Stelle zur Basisposition.
        private double GetCopyDistance()
        {
            // Zero until the base point is fixed, so the field shows no distance before placement
            // starts.
            if (!basePointFixed)
                return 0.0;
            // Measured with the remembered direction, which stays Invalid until a target point has
            // been placed.
            return FacePlacementDistance.Measure(
                GetDistancePlacementFace(), basePoint, targetPoint, distanceDirection);
        }

        // Abstand wird auf der zuletzt vorhandenen Richtung eingehalten.
        private bool SetCopyDistance(double distance)
        {
            // NaN or infinite values, an unfixed base point or an empty selection are refused
            // without setting an error.
            if (!double.IsFinite(distance) || !EnsureBasePointFixedFromInput() || selectedFaces.Count == 0)
                return false;
            GeoPoint newTarget;
            if (!FacePlacementDistance.TryTarget(
                    GetDistancePlacementFace(), basePoint, distance,
                    ref distanceDirection, out newTarget))
            {
                // Marks the rejection and shows the message; OnDone keeps focus on the distance
                // until a valid distance or a new target point clears the flag.
                distanceRejected = true;
                distanceInput.SetError(StringTable.GetString("Constr.Face.PlacementDistance.Invalid"));
                return false;
            }
            distanceInput.SetError(null);
            distanceRejected = false;
            targetPoint = newTarget;
            // A fixed distance counts as a fixed target point, so OnDone may finish without a
            // click.
            targetPointFixed = distanceInput.Fixed;
            targetPointInput.Fixed = targetPointFixed;
            targetPointInput?.RefreshValueFromAction();
            Refresh();
            return true;
        }

       
        /// <summary>
        /// Uses the same target resolution as the target point input, so a distance shown while the
        /// mouse moves matches the point that a click would give.
        /// </summary>
        private double CalculateCopyDistance(GeoPoint mousePosition)
        {
            if (!EnsureBasePointFixedFromInput())
                return 0.0;
            targetPoint = GetTargetPointFromInput(mousePosition);
            RememberDistanceDirection();
            return GetCopyDistance();
        }

        /// <summary>
        /// From the target point step with a fixed base point, Tab moves to an unfixed distance
        /// field; all other cases use the default behaviour.
        /// </summary>
        public override bool OnTab(object sender)
        {
            if (CurrentInput == (object)targetPointInput && EnsureBasePointFixedFromInput())
            {
                distanceInput.Fixed = false;
                SetFocus(distanceInput, true);
                return true;
            }
            return base.OnTab(sender);
        }

        /// <summary>
        /// A release fixes the target point and calls OnDone at once, so a click finishes the copy
        /// when all other inputs are complete.
        /// </summary>
        private void TargetPointMouseClick(bool up, GeoPoint mousePosition, IView view)
        {
            if (!up)
                return;

            // A snapped feature point is kept as snapped (only projected) instead of being
            // replaced by the ray hit on the face.
            if (HasFeaturePointSnap(view))
            {
                targetPoint = GetProjectedTargetPoint(mousePosition);
            }
            else
            {
                GeoPoint onFace;
                targetPoint = hasLastMousePoint && TryGetTargetPointFromMouse(view, lastMousePoint, out onFace)
                    ? onFace
                    : GetProjectedTargetPoint(mousePosition);
            }

            RememberDistanceDirection();
            distanceInput.RefreshValueFromSource();
            targetPointInput?.RefreshValueFromAction();
            targetPointFixed = true;
            if (targetPointInput != null)
                targetPointInput.Fixed = true;

            Refresh();
            OnDone();
        }

        /// <summary>
        /// True for the plain and the seven numbered feature point snap modes; a null view gives
        /// false.
        /// </summary>
        private bool HasFeaturePointSnap(IView view)
        {
            if (view == null)
                return false;
            SnapPointFinder.DidSnapModes snap = view.LastSnapMode;
            return snap == SnapPointFinder.DidSnapModes.DidSnapFeaturePoint
                || snap == SnapPointFinder.DidSnapModes.DidSnapFeaturePoint1
                || snap == SnapPointFinder.DidSnapModes.DidSnapFeaturePoint2
                || snap == SnapPointFinder.DidSnapModes.DidSnapFeaturePoint3
                || snap == SnapPointFinder.DidSnapModes.DidSnapFeaturePoint4
                || snap == SnapPointFinder.DidSnapModes.DidSnapFeaturePoint5
                || snap == SnapPointFinder.DidSnapModes.DidSnapFeaturePoint6
                || snap == SnapPointFinder.DidSnapModes.DidSnapFeaturePoint7;
        }

        /// <summary>
        /// Returns the point unchanged when there is no projection face or projection fails.
        /// </summary>
        private GeoPoint GetProjectedTargetPoint(GeoPoint point)
        {
            Face face = GetProjectionFace();
            return face != null && TryProjectPointToFace(face, point, out GeoPoint projected)
                ? projected
                : point;
        }

        /// <summary>
        /// Finds the surface parameter of the point and evaluates the surface there; on any failure
        /// projected stays equal to the input, so callers can fall back to it.
        /// </summary>
        private static bool TryProjectPointToFace(Face face, GeoPoint point, out GeoPoint projected)
        {
            projected = point;
            if (face == null || face.Surface == null || !point.IsValid)
                return false;
            try
            {
                GeoPoint2D uv = face.Surface.PositionOf(point);
                if (!uv.IsValid)
                    return false;
                GeoPoint candidate = face.Surface.PointAt(uv);
                if (!candidate.IsValid)
                    return false;
                projected = candidate;
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Builds the tangent plane of the projection face at the current target point (or the base
        /// point), intersects the mouse beam with it and projects the hit back onto the surface. On
        /// a planar face the tangent plane is the face plane, so the hit is exact; on a curved face
        /// it is a local approximation near that anchor.
        /// </summary>
        private bool TryGetTargetPointFromMouse(IView view, System.Drawing.Point mousePoint, out GeoPoint targetOnFace)
        {
            targetOnFace = GeoPoint.Invalid;

            Face face = GetProjectionFace();
            if (face == null || view?.Projection == null)
                return false;

            GeoPoint basePointOnFace = targetPoint.IsValid ? targetPoint : basePoint;
            if (!TryProjectPointToFace(face, basePointOnFace, out basePointOnFace))
            {
                // When the anchor cannot be projected, an inner point of the face is used instead.
                if (face.Area == null || face.Surface == null)
                    return false;
                try
                {
                    basePointOnFace = face.Surface.PointAt(face.Area.GetSomeInnerPoint());
                }
                catch
                {
                    return false;
                }
            }

            if (!basePointOnFace.IsValid)
                return false;

            GeoPoint surfaceOrigin;
            GeoVector xDirection, yDirection, normal;
            if (!TryGetSurfaceFrame(face, basePointOnFace, out surfaceOrigin, out xDirection, out yDirection, out normal))
                return false;

            try
            {
                Plane faceLocalPlane = new Plane(surfaceOrigin, xDirection, yDirection);
                Axis beam = view.Projection.PointBeam(mousePoint);
                if (!beam.IsValid)
                    return false;

                if (!faceLocalPlane.Intersect(beam.Location, beam.Direction, out GeoPoint localTarget))
                    return false;

                // If reprojection fails, the tangent plane hit itself is returned.
                targetOnFace = TryProjectPointToFace(face, localTarget, out GeoPoint actualTarget)
                    ? actualTarget
                    : localTarget;
                return targetOnFace.IsValid;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Moves every non-null selected face by the same vector with Parametric on targetShell;
        /// false when nothing is selected, Apply fails or any exception occurs.
        /// </summary>
        private bool TryBuildMovedShell(GeoVector movement, bool moveConnected, out Shell result)
        {
            result = null;
            if (targetShell == null || selectedFaces.Count == 0)
                return false;

            try
            {
                Parametric parametric = new Parametric(targetShell);
                Dictionary<Face, GeoVector> faceShifts = new Dictionary<Face, GeoVector>();
                for (int i = 0; i < selectedFaces.Count; ++i)
                {
                    if (selectedFaces[i] != null)
                        faceShifts[selectedFaces[i]] = movement;
                }

                parametric.MoveFaces(faceShifts, movement, moveConnected);
                if (!parametric.Apply())
                    return false;

                result = parametric.Result();
                return result != null;
            }
            catch (Exception)
            {
            }

            return false;
        }

        /// <summary>
        /// Unit surface normal at the point's face parameter, reversed when the face is not
        /// oriented outward, so it points out of the shell; Invalid for a missing surface or
        /// invalid point.
        /// </summary>
        private static GeoVector OrientedNormal(Face face, GeoPoint point)
        {
            if (face == null || face.Surface == null)
                return GeoVector.Invalid;
            if (!point.IsValid)
                return GeoVector.Invalid;

            GeoPoint2D loc = face.PositionOf(point);
            GeoVector normal = face.Surface.GetNormal(loc);
            if (!face.OrientedOutward)
                normal.Reverse();
            return normal.Normalized;
        }

        /// <summary>
        /// Returns a right-handed orthonormal frame at the face with z as the outward normal and x
        /// from the U direction. A point that cannot be located falls back to an inner point of the
        /// face; invalid or near-zero vectors give false.
        /// </summary>
        private static bool TryGetSurfaceFrame(Face face, GeoPoint point, out GeoPoint origin, out GeoVector x, out GeoVector y, out GeoVector z)
        {
            origin = GeoPoint.Invalid;
            x = GeoVector.Invalid;
            y = GeoVector.Invalid;
            z = GeoVector.Invalid;

            if (face == null || face.Surface == null)
                return false;

            try
            {
                GeoPoint2D uv = face.PositionOf(point);

                if (!uv.IsValid)
                {
                    if (face.Area == null)
                        return false;
                    uv = face.Area.GetSomeInnerPoint();
                }

                origin = face.Surface.PointAt(uv);
                x = face.Surface.UDirection(uv);
                y = face.Surface.VDirection(uv);
                z = face.Surface.GetNormal(uv);

                if (!face.OrientedOutward)
                    z.Reverse();

                if (!origin.IsValid || !x.IsValid() || !y.IsValid() || !z.IsValid())
                    return false;

                if (x.Length < Precision.eps || y.Length < Precision.eps || z.Length < Precision.eps)
                    return false;

                z = z.Normalized;
                // Die Normale bleibt unverändert; die Tangenten werden zur Normalen orthonormalisiert.
                x = x - x * z * z;
                if (x.Length < Precision.eps)
                {
                    y = y - y * z * z;
                    if (y.Length < Precision.eps)
                        return false;
                    y = y.Normalized;
                    x = (y ^ z).Normalized;
                }
                else
                {
                    x = x.Normalized;
                    y = (z ^ x).Normalized;
                }
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Orthonormalbasis am Zielpunkt. Ihre dritte Achse ist die nach außen zeigende
        /// Flächennormale; die erste folgt der in die Zielebene projizierten Quellachse.
        /// </summary>
        private static bool TryGetTargetFrame(GeoVector sourceX, GeoVector sourceY, Face targetFace, GeoPoint targetPoint,
            out GeoPoint origin, out GeoVector x, out GeoVector y, out GeoVector z)
        {
            origin = GeoPoint.Invalid;
            x = GeoVector.Invalid;
            y = GeoVector.Invalid;
            z = GeoVector.Invalid;

            // Only the origin and the outward normal of the surface frame are used directly; its
            // two tangents serve as a last fallback for x, the first tangent before the second.
            if (!TryGetSurfaceFrame(targetFace, targetPoint, out origin, out GeoVector surfaceY, out GeoVector surfaceX,
                out z))
                return false;

            // Projects the source x axis into the target tangent plane: sourceX=(1,0,0) with
            // z=(0,0,1) stays (1,0,0), while z=(1,0,0) makes it vanish, so sourceY is tried next.
            x = sourceX - sourceX * z * z;
            if (x.Length < Precision.eps)
                x = sourceY - sourceY * z * z;
            if (x.Length < Precision.eps)
                x = surfaceY.Length > Precision.eps ? surfaceY : surfaceX;
            if (x.Length < Precision.eps)
                return false;

            x = x.Normalized;
            // z×x completes a right-handed frame, matching the source frame layout.
            y = (z ^ x).Normalized;
            return true;
        }

        /// <summary>
        /// Grows the selection by connected faces of the same geometry, then by the hole expansion,
        /// and lets the shell split the result into feature faces, connection faces and the gap
        /// flag. Succeeds only with at least one feature face and one connection face.
        /// </summary>
        private bool TryExtractFeature(out List<Face> featureFaces, out List<Face> connection, out bool isGap)
        {
            featureFaces = null;
            connection = null;
            isGap = false;

            if (targetShell == null || selectedFaces.Count == 0)
                return false;

            HashSet<Face> takenFaces = Shell.ConnectedSameGeometryFaces(
                selectedFaces.Where(face => face != null));
            if (takenFaces.Count == 0)
                return false;
            takenFaces = HoleEditing.ExpandFeatureFaces(targetShell.Owner as Solid, takenFaces);

            if (!targetShell.FeatureFromFaces(takenFaces, out IEnumerable<Face> taken, out connection, out isGap))
                return false;

            featureFaces = taken?.Where(face => face != null).ToList();
            return featureFaces != null && featureFaces.Count > 0 && connection != null && connection.Count > 0;
        }

        /// <summary>
        /// Also drops the lazily built base shell, so the next access rebuilds everything from the
        /// current selection and base point.
        /// </summary>
        private void ClearFeatureCache()
        {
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
        /// Das Merkmal und seine lokale Basis werden einmal aus den unveränderten Quellflächen bestimmt.
        /// </summary>
        private bool EnsureFeatureCache()
        {
            // Returns at once while valid; otherwise it clears, extracts, and sets
            // featureCacheValid only after every step succeeded, so a failure leaves the cache
            // empty and the next call retries.
            if (featureCacheValid)
                return true;

            ClearFeatureCache();

            if (!TryExtractFeature(out List<Face> featureFaces, out List<Face> connection, out bool isGap))
                return false;

            // With several connection faces, the one nearest the base point becomes the reference
            // for placement.
            Face sourceFace = GetClosestConnectionFace(connection, basePoint);
            if (sourceFace == null)
                return false;
            if (sourceFace.Surface is PlaneSurface)
            {
                // Bei ebener Anschlussfläche die geometrisch gleiche Fläche des übrigen Shells verwenden.
                sourceFace = targetShell.Faces.FirstOrDefault(face =>
                    !featureFaces.Contains(face)
                    && face.Surface is PlaneSurface
                    && face.Surface.SameGeometry(face.Domain, sourceFace.Surface, sourceFace.Domain,
                        Precision.eps, out ModOp2D faceMove))
                    ?? sourceFace;
            }

            // Built once here; all later previews and results clone this shell.
            Shell originalFeature = BuildFeatureShell(featureFaces, connection);
            if (originalFeature == null)
                return false;

            // Falls back to an inner point when the base point cannot be projected onto the source
            // face.
            if (!TryProjectPointToFace(sourceFace, basePoint, out GeoPoint sourcePoint))
            {
                if (sourceFace.Area == null || sourceFace.Surface == null)
                    return false;
                sourcePoint = sourceFace.Surface.PointAt(sourceFace.Area.GetSomeInnerPoint());
            }

            // The face of the feature shell lying on the source face's surface supplies the normal
            // direction.
            Face featureFace = originalFeature.Faces.FirstOrDefault(face =>
                face.Surface.SameGeometry(face.Domain, sourceFace.Surface, sourceFace.Domain, Precision.eps, out ModOp2D move));
            if (featureFace == null)
                return false;

            // Normal made outward relative to the feature shell, then reversed for non-gap
            // features; the result is the reference for aligning the source frame.
            GeoVector outward = featureFace.Surface.GetNormal(featureFace.PositionOf(sourcePoint));
            if (!featureFace.OrientedOutward)
                outward.Reverse();
            if (!isGap)
                outward.Reverse();
            if (!outward.IsValid() || outward.Length < Precision.eps)
                return false;

            cachedSourceOutwardNormal = outward.Normalized;
            cachedFeatureFaces = featureFaces;
            cachedConnectionFaces = connection;
            cachedIsGap = isGap;
            cachedSourceFace = sourceFace;
            cachedOriginalFeatureShell = originalFeature;
            cachedSourcePoint = sourcePoint;
            featureCacheValid = true;
            return true;
        }

        /// <summary>
        /// Builds the base shell once per cache, but every caller receives a Clone, so later
        /// booleans work on a copy.
        /// </summary>
        private Shell GetCachedBaseShellWithoutFeature()
        {
            if (!EnsureFeatureCache())
                return null;
            if (cachedBaseShellWithoutFeature == null)
                cachedBaseShellWithoutFeature = BuildBaseShellWithoutFeature(
                    cachedFeatureFaces, cachedConnectionFaces, cachedIsGap, cachedOriginalFeatureShell);
            return cachedBaseShellWithoutFeature?.Clone() as Shell;
        }

        /// <summary>
        /// Der ausgewählte Teil-Shell wird als B-Rep-Baustein aufgebaut: die Anschlussfläche wird
        /// umorientiert hinzugefügt und der Schnitt kantenweise geschlossen.
        /// </summary>
        private static Shell BuildFeatureShell(IEnumerable<Face> featureFaces, IEnumerable<Face> connection)
        {
            // Works on clones; connection face clones are reversed before all faces are stitched
            // into one shell.
            List<Face> faces = new List<Face>();
            foreach (Face face in featureFaces)
            {
                if (face?.Clone() is Face clone)
                    faces.Add(clone);
            }

            foreach (Face connectionFace in connection)
            {
                if (connectionFace?.Clone() is Face clone)
                {
                    clone.ReverseOrientation();
                    faces.Add(clone);
                }
            }

            if (faces.Count == 0)
                return null;

            BoundingCube extents = BoundingCube.EmptyBoundingCube;
            extents.MinMax(faces);
            // Stitching tolerance scales with size: an extent of 200 gives 2e-4, never less than
            // Precision.eps.
            Shell.ConnectFaces(faces.ToArray(), Math.Max(Precision.eps, extents.Size * 1e-6), 0.0);

            Shell shell = Shell.FromFaces(faces.ToArray());
            if (shell == null)
                return null;

            // Orientation and recalculation failures are swallowed, and the shell from FromFaces
            // is returned anyway.
            try
            {
                shell.AssertOutwardOrientation();
                shell.RecalcVertices();
                shell.RecalcEdges();
            }
            catch
            {
            }

            return shell;
        }

        /// <summary>
        /// Null for a null solid or for zero or several shells; callers treat several shells as a
        /// failed boolean.
        /// </summary>
        private static Shell GetSingleShell(Solid solid)
        {
            if (solid?.Shells == null || solid.Shells.Length != 1)
                return null;

            return solid.Shells[0];
        }

        /// <summary>
        /// Compares the distance from the point to its projection on each face's surface; faces
        /// whose projection fails are skipped. Example: distances 5 and 2 pick the second face. If
        /// none can be measured, the first face with a surface is returned.
        /// </summary>
        private static Face GetClosestConnectionFace(IEnumerable<Face> connection, GeoPoint point)
        {
            Face result = null;
            double best = double.MaxValue;
            foreach (Face face in connection)
            {
                if (face?.Surface == null)
                    continue;

                try
                {
                    GeoPoint2D uv = face.PositionOf(point);
                    if (!uv.IsValid)
                        continue;

                    GeoPoint onFace = face.Surface.PointAt(uv);
                    if (!onFace.IsValid)
                        continue;

                    double distance = onFace | point;
                    if (distance < best)
                    {
                        best = distance;
                        result = face;
                    }
                }
                catch
                {
                }
            }

            return result ?? connection.FirstOrDefault(face => face?.Surface != null);
        }

        /// <summary>
        /// Entfernt die Merkmalsflächen aus dem Shell und schließt ihn mit den Anschlussflächen;
        /// ersatzweise wird das Merkmal vom Körper abgezogen.
        /// </summary>
        private Shell BuildBaseShellWithoutFeature(List<Face> featureFaces, List<Face> connection, bool isGap, Shell featureShell)
        {
            if (isGap)
                return new RemoveFaces(targetShell, featureFaces).Result();

            try
            {
                // These maps relate original elements to their clones, so the feature faces can be
                // found in the cloned shell.
                Dictionary<Edge, Edge> clonedEdges = new Dictionary<Edge, Edge>();
                Dictionary<Vertex, Vertex> clonedVertices = new Dictionary<Vertex, Vertex>();
                Dictionary<Face, Face> clonedFaces = new Dictionary<Face, Face>();
                Shell baseShellClone = targetShell.Clone(clonedEdges, clonedVertices, clonedFaces);

                List<Face> removedClones = featureFaces
                    .Where(face => face != null && clonedFaces.ContainsKey(face))
                    .Select(face => clonedFaces[face])
                    .ToList();

                List<Face> closingFaces = connection
                    .Select(face => face?.Clone() as Face)
                    .Where(face => face != null)
                    .ToList();

                foreach (Face closingFace in closingFaces)
                {
                    // A closing face takes over the attributes of a remaining face on the same
                    // surface, when such a face exists.
                    Face sourceFace = targetShell.Faces.FirstOrDefault(face =>
                        !featureFaces.Contains(face)
                        && face.Surface.SameGeometry(face.Domain, closingFace.Surface, closingFace.Domain,
                            Precision.eps, out ModOp2D faceMove));
                    if (sourceFace != null)
                        closingFace.CopyAttributes(sourceFace);
                }

                // Needs something to remove and something to add; if AddAndRemoveFaces fails, the
                // boolean fallback below runs.
                if (removedClones.Count > 0 && closingFaces.Count > 0
                    && baseShellClone.AddAndRemoveFaces(closingFaces, removedClones))
                    return baseShellClone;
            }
            catch (Exception)
            {
            }

            try
            {
                // The fallback accepts only a subtraction that yields exactly one solid.
                Solid baseSolid = Solid.MakeSolid(targetShell.Clone() as Shell);
                Solid featureSolid = Solid.MakeSolid(featureShell.Clone() as Shell);

                Solid[] subtract = Solid.Subtract(baseSolid, featureSolid);
                if (subtract != null && subtract.Length == 1)
                    return subtract[0].Shells[0];
            }
            catch (Exception)
            {
            }

            return null;
        }

        /// <summary>
        /// Überträgt das Merkmal in die Zielposition und baut auf Wunsch den Ergebnis-Shell.
        /// </summary>
        private bool TryBuildCopiedFeatureShell(GeoPoint projectedTargetPoint, bool buildResult, out Shell result, out Shell copiedFeaturePreview)
        {
            result = null;
            copiedFeaturePreview = null;

            // Frames at the source and target points give the transform that carries a clone of
            // the cached feature to the target; the preview is returned whenever that works. Only
            // with buildResult is the clone combined with the body into the result shell.
            try
            {
                if (!EnsureFeatureCache())
                    return false;
                // Without an explicit target face the copy stays on the source face.
                Face targetFace = GetEffectiveTargetFace() ?? cachedSourceFace;
                if (targetFace == null)
                    return false;

                Face sourceFace = cachedSourceFace;
                Shell originalFeature = cachedOriginalFeatureShell;

                GeoPoint sourcePoint = cachedSourcePoint;
                GeoPoint targetPoint = projectedTargetPoint;
                // The target point must project onto the target face, otherwise nothing is built.
                if (!TryProjectPointToFace(targetFace, projectedTargetPoint, out targetPoint))
                    return false;

                if (!TryGetSurfaceFrame(sourceFace, sourcePoint, out GeoPoint sourceOrigin, out GeoVector sourceX,
                    out GeoVector sourceY, out GeoVector sourceNormal))
                    return false;
                // Aligns the source frame with the cached outward normal; flipping y together with
                // z keeps the frame right-handed while x is unchanged.
                if (sourceNormal * cachedSourceOutwardNormal < 0.0)
                {
                    sourceNormal.Reverse();
                    sourceY.Reverse();
                }

                if (!TryGetTargetFrame(sourceX, sourceY, targetFace, targetPoint,
                    out GeoPoint targetOrigin, out GeoVector targetX, out GeoVector targetY, out GeoVector targetZ))
                    return false;

                // Transform built from the source frame and the target frame, so a target face
                // with another normal turns the feature.
                ModOp move = ModOp.Fit(sourceOrigin,
                    new[] { sourceX, sourceY, sourceNormal },
                    targetOrigin,
                    new[] { targetX, targetY, targetZ });

                ModOp2D coplanarMove;
                // Example for the coplanar case: source point (10,0,0) and target (30,5,0) give a
                // translation by (20,5,0).
                if (sourceFace.Surface is PlaneSurface && targetFace.Surface is PlaneSurface
                    && sourceFace.Surface.SameGeometry(sourceFace.Domain, targetFace.Surface, targetFace.Domain,
                        Precision.eps, out coplanarMove))
                    // Gleiche Ebene: reine Verschiebung auf die Zielfläche.
                    move = ModOp.Translate(targetPoint - sourcePoint);

                // Works on a clone so the cached feature stays at the source position.
                Shell copiedFeature = (originalFeature.Clone() as Shell);
                copiedFeature.Modify(move);
                if (buildResult)
                {
                    try
                    {
                        copiedFeature.AssertOutwardOrientation();
                        copiedFeature.RecalcVertices();
                        copiedFeature.RecalcEdges();
                    }
                    catch
                    {
                    }
                }

                // The preview is a separate clone, because copiedFeature may be used by the solids
                // built below.
                copiedFeaturePreview = copiedFeature.Clone() as Shell;

                if (!buildResult)
                    return true;

                // Gap features first try the hole placement; its solid is kept in
                // holeFeatureResult for ReplaceShell.
                if (cachedIsGap
                    && HoleEditing.TryPlaceFeature(targetShell.Owner as Solid, cachedFeatureFaces, move, true,
                        out holeFeatureResult))
                {
                    result = holeFeatureResult.Shells.Single();
                    return true;
                }

                Solid baseResultObject = Solid.MakeSolid(targetShell.Clone() as Shell);
                Solid copiedFeatureObject = Solid.MakeSolid(copiedFeature);

                Shell combined = null;

                if (cachedIsGap)
                {
                    // Otherwise the gap copy is subtracted, and only a single resulting solid is
                    // accepted.
                    Solid[] result1 = Solid.Subtract(baseResultObject, copiedFeatureObject);
                    if (result1 != null && result1.Length == 1)
                        combined = result1[0].Shells[0];
                }
                else
                {
                    // Non-gap: the original feature's box is enlarged by 1e-7 of its size (1e-5
                    // for size 100); if the copy touches it, original and copy are united first
                    // and then joined with the base shell without the feature.
                    BoundingCube sourceEnvelope = cachedOriginalFeatureShell.GetExtent(0.0);
                    sourceEnvelope.Expand(Math.Max(Precision.eps, sourceEnvelope.Size * 1e-7));
                    if (!BoundingCube.Disjoint(sourceEnvelope, copiedFeature.GetExtent(0.0)))
                    {
                        Solid old = Solid.MakeSolid(cachedOriginalFeatureShell.Clone() as Shell);
                        Solid keep = Solid.Unite(old, Solid.MakeSolid(copiedFeature.Clone() as Shell));
                        if (GetSingleShell(keep) != null)
                        {
                            Shell rest = GetCachedBaseShellWithoutFeature();
                            if (rest == null)
                                return false;
                            combined = GetSingleShell(Solid.Unite(Solid.MakeSolid(rest), keep));
                            if (combined == null)
                                return false;
                        }
                    }

                    if (combined == null)
                        // Sonst das kopierte Merkmal mit dem Ausgangskörper vereinigen.
                        combined = GetSingleShell(Solid.Unite(baseResultObject, copiedFeatureObject));
                }

                if (combined == null)
                    return false;
                // A result with open edges is rejected.
                if (combined.OpenEdges.Length != 0)
                    return false;

                // The result gets the shell attributes, and each face lying on the surface of a
                // non-feature face of the original takes over that face's attributes.
                combined.CopyAttributes(targetShell);
                foreach (Face resultFace in combined.Faces)
                {
                    Face originalFace = targetShell.Faces.FirstOrDefault(face
                        => !cachedFeatureFaces.Contains(face)
                        && face.Surface.SameGeometry(face.Domain, resultFace.Surface, resultFace.Domain,
                            Precision.eps, out ModOp2D faceMove));
                    if (originalFace != null)
                        resultFace.CopyAttributes(originalFace);
                }

                result = combined;

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Liefert eine um den angegebenen Vektor verschobene Kopie des Merkmals.
        /// </summary>
        private Shell BuildTranslatedFeaturePreview(GeoVector movement)
        {
            // Translation only, without the frame fitting; null when the cache fails or on any
            // exception.
            try
            {
                if (!EnsureFeatureCache())
                    return null;
                Shell translated = cachedOriginalFeatureShell?.Clone() as Shell;
                translated?.Modify(ModOp.Translate(movement));
                return translated;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Prüft, ob die Zielfläche am Zielpunkt eine andere Normalenrichtung hat als die Quellfläche.
        /// </summary>
        private bool TargetFaceNeedsRelocation(Face targetFace)
        {
            // Compares the outward normals at the source reference point and at the target point
            // projected onto the target face; any missing value or exception counts as no change.
            if (targetFace == null || selectedFaces.Count == 0)
                return false;
            try
            {
                if (!EnsureFeatureCache())
                    return false;
                Face sourceFace = cachedSourceFace;
                if (sourceFace == null)
                    return false;

                GeoPoint sourceReferencePoint = cachedSourcePoint.IsValid ? cachedSourcePoint : basePoint;

                GeoPoint projectedTargetPoint;
                if (!TryProjectPointToFace(targetFace, targetPoint, out projectedTargetPoint))
                    projectedTargetPoint = targetPoint;

                GeoVector sourceNormal = OrientedNormal(sourceFace, sourceReferencePoint);
                GeoVector targetNormal = OrientedNormal(targetFace, projectedTargetPoint);
                if (!sourceNormal.IsValid() || !targetNormal.IsValid())
                    return false;

                return !Precision.SameDirection(sourceNormal, targetNormal, false);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Recomputes preview and, only with buildResult, the real result; returns true only when a
        /// result shell was built. Every call first discards the previous result and preview.
        /// </summary>
        private bool Refresh(bool buildResult = false)
        {
            validResult = false;
            holeFeatureResult = null;
            ClearPreviewFeature();
            GeoPoint projectedTargetPoint = GetProjectedTargetPoint(targetPoint);
            if (feedbackLine != null && basePointFixed)
                feedbackLine.SetTwoPoints(basePoint, projectedTargetPoint);

            if (!basePointFixed || selectedFaces.Count == 0 || targetShell == null)
                return false;

            Face targetFace = GetEffectiveTargetFace();
            bool changesFaceNormal = TargetFaceNeedsRelocation(targetFace);

            GeoVector movement = projectedTargetPoint - basePoint;
            // No movement on the same normal means nothing to copy; a target face with another
            // normal still proceeds with zero movement.
            if (movement.IsNullVector() && !changesFaceNormal)
            {
                ActiveObject = null;
                return false;
            }

            Shell result = null;
            // The return value is not checked; the preview appears whenever the transform worked,
            // even if combining later failed.
            TryBuildCopiedFeatureShell(projectedTargetPoint, buildResult, out result, out Shell copiedFeaturePreview);
            if (copiedFeaturePreview != null)
                SetPreviewFeature(copiedFeaturePreview);

            // Previews never set ActiveObject.
            if (!buildResult)
            {
                ActiveObject = null;
                return false;
            }

            if (result != null)
            {
                ActiveObject = result;
                validResult = true;
                return true;
            }

            // A failed build shows an unchanged clone of the shell and leaves validResult false.
            ActiveObject = targetShell.Clone();

            return false;
        }

        public override void OnMouseMove(MouseEventArgs e, IView vw)
        {
            // Remembered for ray-casting; keyboard input for the target point clears the flag
            // again.
            lastMousePoint = new System.Drawing.Point(e.X, e.Y);
            hasLastMousePoint = true;
            base.OnMouseMove(e, vw);
        }

        public override void OnMouseUp(MouseEventArgs e, IView vw)
        {
            // Stored before the base class handles the release, so a click handler can use this
            // position.
            lastMousePoint = new System.Drawing.Point(e.X, e.Y);
            hasLastMousePoint = true;
            base.OnMouseUp(e, vw);
        }


        /// <summary>
        /// Gibt die zwischengespeicherten Darstellungsdaten der Flächen des Shells frei.
        /// </summary>
        private static void ClearDisplayCache(Shell shell)
        {
            // A null shell is ignored and exceptions are swallowed.
            if (shell == null)
                return;
            try
            {
                foreach (Face face in shell.Faces)
                    face?.FreeCachedMemory();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Ersetzt den ursprünglichen Shell in seinem Besitzer durch den neuen Shell.
        /// </summary>
        private static bool ReplaceShell(Shell original, Shell replacement, Solid holeResult)
        {
            // A Solid owner swaps the shell in place, using a hole metadata snapshot when a hole
            // result exists; other owners remove and add; no owner gives false.
            if (original == null || replacement == null)
                return false;
            replacement.CopyAttributes(original);

            IGeoObjectOwner owner = original.Owner;
            Solid ownerSolid = owner as Solid;
            if (ownerSolid != null)
            {
                if (holeResult != null)
                    ownerSolid.SetShellWithHoleMetadata(replacement, HoleEditing.SnapshotMetadata(holeResult));
                else
                    ownerSolid.SetShell(replacement);
                return true;
            }

            if (owner != null)
            {
                owner.Remove(original);
                owner.Add(replacement);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Checks run in order: faces, base point, distance error, target point; each missing step
        /// gets focus and OnDone returns without changing the model.
        /// </summary>
        public override void OnDone()
        {
            if (selectedFaces.Count == 0)
            {
                SetFocus(faceInput, true);
                return;
            }

            // Picks up a base point fixed by typing.
            EnsureBasePointFixedFromInput();
            if (!basePointFixed)
            {
                SetFocus(basePointInput, true);
                return;
            }

            // The target point counts as fixed when its input or, below, the distance input is
            // fixed.
            if (!targetPointFixed && targetPointInput != null)
                targetPointFixed = targetPointInput.Fixed;
            if (distanceRejected)
            {
                SetFocus(distanceInput, true);
                return;
            }

            if (!targetPointFixed && distanceInput != null)
                targetPointFixed = distanceInput.Fixed;

            if (!targetPointFixed)
            {
                SetFocus(targetPointInput, true);
                return;
            }

            // Builds the full result only if no valid one exists yet.
            if (!validResult)
                Refresh(buildResult: true);

            Shell realized = ActiveObject as Shell;
            // A failed build reopens the target point step instead of finishing.
            if (!validResult || realized == null)
            {
                targetPointFixed = false;
                if (targetPointInput != null)
                    targetPointInput.Fixed = false;
                SetFocus(targetPointInput, true);
                return;
            }

            if (validResult && realized != null)
            {
                // Groups the shell replacement into one undo step.
                using (Frame.Project.Undo.UndoFrame)
                {
                    // Display caches are freed on the old shell before replacement and on the new
                    // shell after it.
                    ClearDisplayCache(targetShell);
                    if (ReplaceShell(targetShell, realized, holeFeatureResult))
                    {
                        ClearDisplayCache(realized);
                        Frame?.ActiveView?.InvalidateAll();
                    }
                }
            }

            // Clears preview, highlights and target selection before the base class ends the
            // action.
            ActiveObject = null;
            ShowActiveObject = false;
            ClearPreviewFeature();
            ClearExtraHighlights();
            ClearTargetFace();
            base.OnDone();
        }

        /// <summary>
        /// Same feedback cleanup as OnDone, without changing the model.
        /// </summary>
        public override void OnRemoveAction()
        {
            ClearPreviewFeature();
            ClearExtraHighlights();
            ClearTargetFace();
            base.OnRemoveAction();
        }
    }
}
