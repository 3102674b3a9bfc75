/*
 * Runs an interactive command that offsets chosen shell faces by a signed distance, with a live
 * preview and a draggable two-way arrow. Faces come from a preselection or from hover picks in the
 * face input; each pick rebuilds the highlights and preview targets, and each distance change,
 * typed or dragged, redraws the preview faces and the gizmo around offsetDistance. On completion
 * the selection is grouped by owning shell. For each shell, TryPrepareOffset picks one strategy:
 * sheet metal, planar imprinted cavity, standalone surface, projected region or parametric offset.
 * The results are applied together only if every shell succeeded. PrepareForAutomation reuses the
 * same preparation without any UI.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin;
using RalveLin.Actions;
using RalveLin.GeoObject;
using RalveLin.Substitutes;
using static RalveLin.Actions.Constr3DFaceExtrude;
using MouseEventArgs = RalveLin.Substitutes.MouseEventArgs;

namespace RalveLin.Actions
{
    /// <summary>
    /// Holds the selection, preview and drag state for one run of the command; the state is cleared
    /// in OnDone or OnRemoveAction.
    /// </summary>
    internal class Constr3DOffsetFaces : ConstructAction
    {
        /// <summary>
        /// May be null; it is read once in OnSetAction, and faces not owned by a Shell are dropped
        /// there.
        /// </summary>
        private readonly IEnumerable<Face> preselectedFaces;
        /// <summary>
        /// Kept in pick order without duplicates; element 0 fixes where the gizmo sits, and faces
        /// may belong to several shells.
        /// </summary>
        private readonly List<Face> selectedFaces;
        /// <summary>
        /// Faces this class added to FeedBack's selection, tracked so ClearExtraHighlights can
        /// remove exactly those.
        /// </summary>
        private readonly List<IGeoObject> extraHighlightedFaces;
        /// <summary>
        /// Preview faces currently shown; rebuilt from scratch on every UpdateLightweightPreview.
        /// </summary>
        private readonly List<Face> previewFaces;
        /// <summary>
        /// Faces to preview, refilled by UpdateFeedback; may hold more faces than selectedFaces
        /// after periodic expansion.
        /// </summary>
        private readonly List<Face> offsetPreviewTargets = new List<Face>();
        private BRepObjectInput faceInput;
        private LengthInput offsetInput;
        /// <summary>
        /// Shell of the first face added; after a toggle-off it becomes the owner of the new first
        /// face, or null when none remain.
        /// </summary>
        private Shell targetShell;
        /// <summary>
        /// Signed distance: the gizmo handle is placed at center + offsetDistance * outwardNormal,
        /// so positive values move outward.
        /// </summary>
        private double offsetDistance;
        private ExtrusionGizmoFeedback gizmo;

        // Arrow drag state
        private bool gizmoDragging;
        /// <summary>
        /// +1 while the outward arrow is dragged, -1 for the inward arrow.
        /// </summary>
        private int gizmoDragSign;
        /// <summary>
        /// Mouse position at press; movement is measured from here, not from the previous move.
        /// </summary>
        private int gizmoDragStartX;
        private int gizmoDragStartY;
        /// <summary>
        /// Unsigned distance the drag starts from; the result always takes gizmoDragSign.
        /// </summary>
        private double gizmoDragStartMagnitude;
        /// <summary>
        /// Unit screen direction of the grabbed arrow, with gizmoDragScreenY.
        /// </summary>
        private double gizmoDragScreenX;
        private double gizmoDragScreenY;
        /// <summary>
        /// World length per screen pixel along the grabbed arrow, fixed for the whole drag.
        /// </summary>
        private double gizmoDragWorldPerPixel;

        /// <summary>
        /// Starts with nothing preselected, so focus opens on face picking.
        /// </summary>
        public Constr3DOffsetFaces() : this(null) { }

        public Constr3DOffsetFaces(IEnumerable<Face> preselectedFaces)
        {
            this.preselectedFaces = preselectedFaces;
            selectedFaces = new List<Face>();
            extraHighlightedFaces = new List<IGeoObject>();
            previewFaces = new List<Face>();
        }

        public override string GetID() { return "Constr.Face.Offset"; }

        /// <summary>
        /// Wires the two inputs and the gizmo, then applies any preselection and picks the first
        /// focused input; the preview is drawn once at the end.
        /// </summary>
        public override void OnSetAction()
        {
            TitleId = "Constr.Face.Offset";
            SetCursor(SnapPointFinder.DidSnapModes.DidNotSnap, "Move");

            faceInput = new BRepObjectInput("Constr.Face.Offset.Faces");
            faceInput.MultipleInput = true;
            faceInput.EnableFaceRectangleSelection = true;
            faceInput.Optional = false; // Require a selected target before focus can move to the distance input.
            faceInput.MouseOverBRepObjectsEvent += OnMouseOverFaces;

            offsetInput = new LengthInput("Constr.Face.Offset.Distance");
            offsetInput.SetLengthEvent += SetOffset;
            offsetInput.GetLengthEvent += GetOffset;
            offsetInput.DeferUpdate = false;
            SetInput(faceInput, offsetInput);

            gizmo = new ExtrusionGizmoFeedback();
            FeedBack.Add(gizmo);
            base.OnSetAction();

            // Preselected faces are added before UpdateFeedback(null), so all of them are
            // highlighted with no current face.
            if (preselectedFaces != null)
            {
                foreach (Face face in preselectedFaces)
                {
                    AddFace(face);
                }

                UpdateFeedback(null);
            }

            // Counted after AddFace filtering, so a preselection with no shell-owned faces still
            // starts in face picking.
            if (selectedFaces.Count > 0)
            {
                faceInput.Optional = true; // Pre-selection makes the face step optional.
                faceInput.Fixed = true;
                SetFocus(offsetInput, true);
            }
            else
            {
                SetFocus(faceInput, true);
            }

            // Pulls offsetDistance through GetOffset so the field shows the stored value.
            offsetInput.RefreshValueFromSource();
            UpdateLightweightPreview();
        }

        /// <summary>
        /// Hover callback: it returns true when any object is a face on a Shell, and changes the
        /// selection only on the release event. A rectangle commit adds every shell face in the
        /// list and never removes any; a plain click toggles only the first hit.
        /// </summary>
        private bool OnMouseOverFaces(BRepObjectInput sender, object[] bRepObjects, bool up)
        {
            Face hitFace = null;
            for (int i = 0; i < bRepObjects.Length; ++i)
            {
                Face face = bRepObjects[i] as Face;
                if (face?.Owner is Shell)
                {
                    hitFace = face;
                    break;
                }
            }
            // No shell face under the cursor: the hover is not accepted.
            if (hitFace == null) return false;
            if (up)
            {
                if (sender.IsRectangleSelectionCommit)
                {
                    for (int i = 0; i < bRepObjects.Length; ++i)
                    {
                        if (bRepObjects[i] is Face face && face.Owner is Shell)
                        {
                            AddFace(face);
                        }
                    }
                }
                else
                {
                    ToggleFace(hitFace);
                }

                UpdateFeedback(null);
                faceInput.Optional = selectedFaces.Count > 0; // Keep the distance input focused while supporting multi-pick.
                ActiveObject = null;
                UpdateLightweightPreview();
            }
            return true;
        }

        /// <summary>
        /// A second click removes the face; otherwise the face goes through the same filtering as
        /// AddFace.
        /// </summary>
        private void ToggleFace(Face face)
        {
            if (selectedFaces.Contains(face))
            {
                selectedFaces.Remove(face);
                targetShell = selectedFaces.FirstOrDefault()?.Owner as Shell;
            }
            else
            {
                AddFace(face);
            }
        }

        /// <summary>
        /// Ignores null and faces whose owner is not a Shell; targetShell is set only by the first
        /// face, yet faces from other shells are still added.
        /// </summary>
        private void AddFace(Face face)
        {
            if (face == null) return;
            if (!(face.Owner is Shell shell)) return;
            if (targetShell == null) targetShell = shell;
            if (!selectedFaces.Contains(face)) selectedFaces.Add(face);
        }

        /// <summary>
        /// Rebuilds preview targets and highlights. For each owner group, the faces are used as
        /// they are only if all of them carry the projected-region tag; otherwise
        /// ExpandPeriodicOffsetFaces decides the targets. current is passed to the input and left
        /// out of the extra highlights.
        /// </summary>
        private void UpdateFeedback(Face current)
        {
            offsetPreviewTargets.Clear();
            foreach (IGrouping<IGeoObjectOwner, Face> group in selectedFaces.GroupBy(face => face.Owner))
            {
                List<Face> groupFaces = group.ToList();
                offsetPreviewTargets.AddRange(groupFaces.All(face => face.UserData.ContainsData("RalveLin.ProjectCurvesToFace.ProjectedRegion"))
                    ? groupFaces
                    : Parametric.ExpandPeriodicOffsetFaces(groupFaces));
            }
            // Earlier highlights are removed first so repeated calls do not stack selections in
            // FeedBack.
            ClearExtraHighlights();
            faceInput?.SetBRepObject(selectedFaces.ToArray(), current);
            for (int i = 0; i < selectedFaces.Count; ++i)
            {
                Face face = selectedFaces[i];
                if (ReferenceEquals(face, current)) continue;
                // A face that FeedBack rejects with an exception is not tracked, so it is never
                // removed later either.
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

        private void ClearExtraHighlights()
        {
            for (int i = 0; i < extraHighlightedFaces.Count; ++i)
            {
                try { FeedBack.RemoveSelected(extraHighlightedFaces[i]); }
                catch { }
            }
            extraHighlightedFaces.Clear();
        }

        /// <summary>
        /// Rejects NaN and infinities with false. Any finite value is stored and previewed, but
        /// true is returned only while faces are selected.
        /// </summary>
        private bool SetOffset(double length)
        {
            if (!double.IsFinite(length)) return false;
            offsetInput?.SetError(null);
            offsetDistance = length;
            UpdateLightweightPreview();
            return selectedFaces.Count > 0;
        }

        private double GetOffset() { return offsetDistance; }

        /// <summary>
        /// Always clears old previews first. Without a usable basis the gizmo is hidden. For
        /// example, center (0,0,0), normal (0,0,1) and distance 5 put the handle at (0,0,5).
        /// Targets whose offset face cannot be built are skipped.
        /// </summary>
        private void UpdateLightweightPreview()
        {
            ClearPreviewFaces();
            if (!TryGetGizmoBasis(out GeoPoint center, out GeoVector outwardNormal, out double faceSize))
            {
                gizmo?.Hide();
                Frame?.ActiveView?.InvalidateAll();
                return;
            }

            GeoPoint handlePlanePoint = center + offsetDistance * outwardNormal;
            gizmo.Set(handlePlanePoint, outwardNormal, faceSize, Frame?.ActiveView?.Projection);
            for (int i = 0; i < offsetPreviewTargets.Count; ++i)
            {
                Face preview = CreateOffsetPreviewFace(offsetPreviewTargets[i], offsetDistance);
                if (preview != null)
                {
                    previewFaces.Add(preview);
                    try { FeedBack.AddSelected(preview); }
                    catch { }
                }
            }
            Frame?.ActiveView?.InvalidateAll();
        }

        /// <summary>
        /// Returns null when the offset surface cannot be built at this distance, for example when
        /// a face would collapse.
        /// </summary>
        private static Face CreateOffsetPreviewFace(Face face, double outwardDistance)
        {
            return SurfaceFaceOffsetOperation.TryCreateOffsetFace(face, outwardDistance, out Face preview)
                ? preview
                : null;
        }

        /// <summary>
        /// Uses only the first selected face: an inner point of its parameter area gives the
        /// center, and the normal there, flipped for faces not oriented outward, gives the
        /// direction. faceSize is twice the largest vertex distance from the center, so vertices at
        /// 3 and 4 give 8, with a floor of 100 * eps. Any exception yields false.
        /// </summary>
        private bool TryGetGizmoBasis(out GeoPoint center, out GeoVector outwardNormal, out double faceSize)
        {
            center = GeoPoint.Origin;
            outwardNormal = GeoVector.NullVector;
            faceSize = 1.0;
            if (selectedFaces.Count == 0) return false;
            Face face = selectedFaces[0];
            try
            {
                GeoPoint2D uv = face.Area.GetSomeInnerPoint();
                center = face.Surface.PointAt(uv);
                outwardNormal = face.Surface.GetNormal(uv);
                if (!face.OrientedOutward) outwardNormal.Reverse();
                if (outwardNormal.IsNullVector()) return false;
                outwardNormal.Norm();
                double maximumRadius = 0.0;
                for (int i = 0; i < face.Vertices.Length; ++i)
                {
                    maximumRadius = Math.Max(maximumRadius, (face.Vertices[i].Position - center).Length);
                }
                faceSize = Math.Max(maximumRadius * 2.0, Precision.eps * 100.0);
                return true;
            }
            catch
            {
                return false;
            }
        }

        private void ClearPreviewFaces()
        {
            for (int i = 0; i < previewFaces.Count; ++i)
            {
                try { FeedBack.RemoveSelected(previewFaces[i]); }
                catch { }
            }
            previewFaces.Clear();
        }

        /// <summary>
        /// Distance from a point to a screen segment; parameter is the projection clamped to [0,1].
        /// Example: segment (0,0)-(10,0) and point (5,3) give parameter 0.5 and distance 3; point
        /// (-4,3) clamps to 0 and gives 5. A segment shorter than 1e-6 is treated as its start
        /// point.
        /// </summary>
        private static double DistanceToScreenSegment(double px, double py, double x0, double y0, double x1, double y1, out double parameter)
        {
            double dx = x1 - x0, dy = y1 - y0, lengthSq = dx * dx + dy * dy;
            if (lengthSq < 1e-12)
            {
                parameter = 0.0;
                double mx = px - x0, my = py - y0;
                return Math.Sqrt(mx * mx + my * my);
            }
            parameter = (((px - x0) * dx) + ((py - y0) * dy)) / lengthSq;
            parameter = Math.Max(0.0, Math.Min(1.0, parameter));
            double closestX = x0 + parameter * dx, closestY = y0 + parameter * dy;
            double distanceX = px - closestX, distanceY = py - closestY;
            return Math.Sqrt(distanceX * distanceX + distanceY * distanceY);
        }

        /// <summary>
        /// Hit-tests both arrows in window coordinates. A hit needs the cursor within 12 px of an
        /// arrow and beyond the first 12% of its length, so clicks at the center do not grab. If
        /// both arrows qualify the closer wins, and a tie goes outward. Arrows shorter than 6 px on
        /// screen are rejected. worldPerPixel is the arrow's world length over its screen length,
        /// so 20 units drawn as 100 px give 0.2.
        /// </summary>
        private bool TryHitGizmo(int mouseX, int mouseY, IView view, out int sign, out double screenDirectionX, out double screenDirectionY, out double worldPerPixel)
        {
            sign = 0;
            screenDirectionX = 0.0;
            screenDirectionY = 0.0;
            worldPerPixel = 0.0;
            if (gizmo == null || !gizmo.Visible || gizmo.ArrowLength <= Precision.eps || view == null) return false;
            GeoPoint2D centerScreen = view.Projection.WorldToWindow(gizmo.Center);
            GeoPoint2D outwardScreen = view.Projection.WorldToWindow(gizmo.ArrowEnd(1));
            GeoPoint2D inwardScreen = view.Projection.WorldToWindow(gizmo.ArrowEnd(-1));
            double outwardDistance = DistanceToScreenSegment(mouseX, mouseY, centerScreen.x, centerScreen.y, outwardScreen.x, outwardScreen.y, out double outwardParameter);
            double inwardDistance = DistanceToScreenSegment(mouseX, mouseY, centerScreen.x, centerScreen.y, inwardScreen.x, inwardScreen.y, out double inwardParameter);
            bool nearOutward = outwardParameter >= 0.12 && outwardDistance <= 12.0;
            bool nearInward = inwardParameter >= 0.12 && inwardDistance <= 12.0;
            if (!nearOutward && !nearInward) return false;
            sign = nearOutward && (!nearInward || outwardDistance <= inwardDistance) ? 1 : -1;
            GeoPoint2D activeEnd = sign > 0 ? outwardScreen : inwardScreen;
            double directionX = activeEnd.x - centerScreen.x, directionY = activeEnd.y - centerScreen.y;
            double screenLength = Math.Sqrt(directionX * directionX + directionY * directionY);
            if (screenLength < 6.0) return false;
            screenDirectionX = directionX / screenLength;
            screenDirectionY = directionY / screenLength;
            worldPerPixel = gizmo.ArrowLengthFor(sign) / screenLength;
            return true;
        }

        /// <summary>
        /// Projects the mouse movement onto the arrow direction, scales it to world units and adds
        /// it to the start magnitude. With start 5 and 0.2 per pixel, 30 px along the arrow gives
        /// 11, while 40 px against it would give -3 and is clamped to the minimum. A drag therefore
        /// never flips the sign.
        /// </summary>
        private double CalculateGizmoOffset(int mouseX, int mouseY)
        {
            double pixelDelta = (mouseX - gizmoDragStartX) * gizmoDragScreenX + (mouseY - gizmoDragStartY) * gizmoDragScreenY;
            double minimumMagnitude = Math.Max(gizmo.FaceSize * 0.00001, Precision.eps * 100.0);
            double proposedMagnitude = Math.Max(minimumMagnitude, gizmoDragStartMagnitude + pixelDelta * gizmoDragWorldPerPixel);
            return gizmoDragSign * proposedMagnitude;
        }

        /// <summary>
        /// The input is refreshed before the preview so the shown number and the drawn faces agree.
        /// </summary>
        private void ApplyGizmoDrag(int mouseX, int mouseY)
        {
            offsetDistance = CalculateGizmoOffset(mouseX, mouseY);
            offsetInput?.RefreshValueFromSource();
            UpdateLightweightPreview();
        }

        /// <summary>
        /// A left press on an arrow starts a drag and is not passed to the base, so it cannot pick
        /// faces. The start magnitude is at least 5% of faceSize: with faceSize 10 and offset 0,
        /// the first move jumps to about 0.5. Grabbing the opposite arrow keeps the magnitude but
        /// flips the sign.
        /// </summary>
        public override void OnMouseDown(MouseEventArgs e, IView vw)
        {
            if (e.Button == MouseButtons.Left && TryHitGizmo(e.X, e.Y, vw, out int hitSign, out double screenDirectionX, out double screenDirectionY, out double worldPerPixel))
            {
                gizmoDragging = true;
                gizmoDragSign = hitSign;
                gizmoDragStartX = e.X;
                gizmoDragStartY = e.Y;
                gizmoDragStartMagnitude = Math.Max(Math.Abs(offsetDistance), gizmo.FaceSize * 0.05);
                gizmoDragWorldPerPixel = worldPerPixel;
                gizmoDragScreenX = screenDirectionX;
                gizmoDragScreenY = screenDirectionY;
                return;
            }
            base.OnMouseDown(e, vw);
        }

        public override void OnMouseMove(MouseEventArgs e, IView vw)
        {
            if (gizmoDragging)
            {
                ApplyGizmoDrag(e.X, e.Y);
                return;
            }
            base.OnMouseMove(e, vw);
        }

        /// <summary>
        /// The release position is applied as the final value before dragging ends.
        /// </summary>
        public override void OnMouseUp(MouseEventArgs e, IView vw)
        {
            if (gizmoDragging)
            {
                ApplyGizmoDrag(e.X, e.Y);
                gizmoDragging = false;
                return;
            }
            base.OnMouseUp(e, vw);
        }

        /// <summary>
        /// Handles an inward offset of one planar face that has a coplanar neighbour, in the single
        /// shell of a Solid, by subtracting a prism. Once applicable is set, a later failure
        /// returns false with applicable still true, so the caller fails instead of trying other
        /// strategies.
        /// </summary>
        private bool TryOffsetPlanarImprintedRegionAsOpenCavity(Shell targetShell, IList<Face> selectedFaces, out Shell result, out bool applicable)
        {
            result = null;
            applicable = false;
            if (selectedFaces.Count != 1 || targetShell == null || offsetDistance >= -Precision.eps
                || !(targetShell.Owner is Solid solid) || solid.Shells == null || solid.Shells.Length != 1 || !ReferenceEquals(solid.Shells[0], targetShell))
            {
                return false;
            }

            Face selected = selectedFaces[0];
            int selectedIndex = Array.IndexOf(targetShell.Faces, selected);
            if (selectedIndex < 0 || !HasCoplanarAdjacentFace(selected) || !selected.TryGetPlanarPlane(Precision.eps * 100.0, out Plane plane))
            {
                return false;
            }

            applicable = true;
            GeoVector outwardNormal = plane.Normal;
            if (!selected.OrientedOutward) outwardNormal.Reverse();
            if (outwardNormal.IsNullVector()) return false;
            outwardNormal.Norm();

            GeoVector normalOffset = offsetDistance * outwardNormal;
            if (!TryMakePlanarExtrusionFace(selected, plane, out Face tool)) return false;
            if (!(Make3D.MakePrism(tool, normalOffset, Frame?.Project, false) is Solid toolSolid)) return false;
            // Faces touching the prism tangentially are recorded so the subtraction can keep them.
            int[] keepFaceIndices = Constr3DFaceExtrude.CaptureTangentialContactFaceIndices(targetShell, selected, normalOffset);
            if (!TryBuildSelectedFaceCavitySubtract(solid, selectedIndex, toolSolid, keepFaceIndices, out Solid cavity)
                || cavity?.Shells == null || cavity.Shells.Length != 1)
            {
                return false;
            }

            result = cavity.Shells[0];
            return true;
        }

        /// <summary>
        /// Builds the edit for one shell without changing the model. Sheet metal takes precedence,
        /// and an InvalidOperationException becomes the error text. The planar cavity case is
        /// checked before the standalone surface, projected region and parametric offset
        /// strategies. A null error with false means a plain failure.
        /// </summary>
        private bool TryPrepareOffset(Shell targetShell, IList<Face> selectedFaces, out FaceEditResult edit, out string error)
        {
            edit = null;
            error = null;

            if (SheetMetal.SheetMetalFaceEditing.IsEditable(targetShell))
            {
                try
                {
                    Solid sheetMetalEdit = SheetMetal.SheetMetalFaceEditing.Move((Solid)targetShell.Owner,
                        selectedFaces.ToArray(), GeoVector.NullVector, true, offsetDistance);
                    edit = new FaceEditResult
                    {
                        Original = targetShell,
                        Replacement = sheetMetalEdit.Shells[0],
                        SheetMetalResult = sheetMetalEdit
                    };
                    return true;
                }
                catch (InvalidOperationException exception)
                {
                    error = exception.Message;
                    return false;
                }
            }

            Shell edited = null;
            Parametric offsetHistory = null;
            // Standalone mode needs exactly one face; projected-region mode needs every face
            // tagged, and an empty list never qualifies.
            bool standaloneSurface = selectedFaces.Count == 1 && SurfaceFaceOffsetOperation.IsStandaloneSurface(selectedFaces[0]);
            bool projectedRegion = !standaloneSurface && selectedFaces.Count > 0;
            for (int i = 0; i < selectedFaces.Count && projectedRegion; ++i)
            {
                projectedRegion = selectedFaces[i].UserData.ContainsData("RalveLin.ProjectCurvesToFace.ProjectedRegion");
            }

            bool handledPlanarOpenCavity = TryOffsetPlanarImprintedRegionAsOpenCavity(targetShell, selectedFaces, out Shell planarCavity, out bool planarImprintApplicable);
            if (planarImprintApplicable)
            {
                if (!handledPlanarOpenCavity) return false;
                edited = planarCavity;
            }
            else if (standaloneSurface)
            {
                // The returned flag is not checked; success is judged below by edited being
                // non-null.
                SurfaceFaceOffsetOperation.TryCreate(selectedFaces[0], offsetDistance, out edited, out _);
            }
            else if (projectedRegion)
            {
                // Tolerance scales with the shell's extent, with a floor at 1 and eps: an extent
                // of 500 gives 5e-7 unless eps is larger.
                double tolerance = Math.Max(Precision.eps, Math.Max(targetShell.GetExtent(0.0).Size, 1.0) * 1e-9);
                if (!ProjectCurvesToFace.TryOffsetProjectedRegions(targetShell, selectedFaces, offsetDistance, tolerance, out edited, out error)) return false;
            }
            else
            {
                try
                {
                    offsetHistory = new Parametric(targetShell);
                    if (offsetHistory.OffsetFacesOriented(selectedFaces, offsetDistance) && offsetHistory.Apply())
                    {
                        edited = offsetHistory.Result();
                    }
                }
                catch
                {
                    edited = null;
                }
            }
            if (edited == null) return false;

            edit = new FaceEditResult
            {
                Original = targetShell,
                Replacement = edited,
                AddAsSurface = standaloneSurface,
                OffsetHistory = offsetHistory
            };
            return edit.CanApply;
        }

        /// <summary>
        /// Runs TryPrepareOffset on a bare instance whose only set field is offsetDistance, using
        /// only the first shell of source. Failures throw with the preparation's error or a default
        /// message. The sheet metal or hole result is preferred over a solid made from the
        /// replacement shell.
        /// </summary>
        internal static Solid PrepareForAutomation(Solid source, Face[] faces, double distance)
        {
            Constr3DOffsetFaces action = new Constr3DOffsetFaces { offsetDistance = distance };
            if (!action.TryPrepareOffset(source.Shells[0], faces, out FaceEditResult edit, out string error))
            {
                throw new InvalidOperationException(error ?? "The selected faces cannot be offset by this distance.");
            }
            // the offset edges keep the drawing ids of the edges they come from: the layouts' dimensions on them follow
            if (edit.OffsetHistory != null)
            {
                // Only the edge map is used; edges without a successor keep nothing.
                edit.OffsetHistory.GetDictionaries(out _, out Dictionary<Edge, Edge> edges, out _);
                foreach (KeyValuePair<Edge, Edge> edge in edges) if (edge.Value != null) edge.Value.DrawingId = edge.Key.DrawingId;
            }

            return edit.SheetMetalResult
                ?? edit.HoleResult
                ?? Solid.MakeSolid(edit.Replacement)
                ?? throw new InvalidOperationException("Offset did not produce a closed solid.");
        }

        /// <summary>
        /// With nothing selected, focus returns to face picking. An offset with magnitude at most
        /// eps finishes without edits. Otherwise every shell group must prepare successfully before
        /// ApplyAll runs, so one failure leaves the model untouched and keeps the command open on
        /// the distance input.
        /// </summary>
        public override void OnDone()
        {
            if (selectedFaces.Count == 0)
            {
                SetFocus(faceInput, true);
                return;
            }

            if (Math.Abs(offsetDistance) > Precision.eps)
            {
                var edits = new List<FaceEditResult>();
                foreach (IGrouping<Shell, Face> shellFaces in selectedFaces.GroupBy(face => face.Owner as Shell))
                {
                    if (!TryPrepareOffset(shellFaces.Key, shellFaces.ToList(), out FaceEditResult edit, out string error))
                    {
                        if (error != null)
                        {
                            // An error text from the preparation goes to a message box; without
                            // one, a fixed message is shown on the distance input.
                            Frame.UIService.ShowMessageBox(error, "面のオフセット", MessageBoxButtons.OK);
                        }
                        else
                        {
                            offsetInput.SetError("選択した面をオフセットできません。距離または選択面を確認してください。図形は変更していません。");
                        }
                        SetFocus(offsetInput, true);
                        return;
                    }
                    edits.Add(edit);
                }

                // If applying fails, the action stays active with its previews and selection
                // intact.
                if (!FaceEditResult.ApplyAll(Frame, edits)) return;
            }
            ActiveObject = null;
            ShowActiveObject = false;
            ClearPreviewFaces();
            ClearExtraHighlights();
            gizmo?.Hide();
            base.OnDone();
        }

        /// <summary>
        /// Cancelling removes only visual state; no edit has been made before OnDone.
        /// </summary>
        public override void OnRemoveAction()
        {
            ClearPreviewFaces();
            ClearExtraHighlights();
            gizmo?.Hide();
            base.OnRemoveAction();
        }
    }
}
