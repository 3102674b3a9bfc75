/*
 * Moves the whole object that owns one planar face so that this face lines up with a planar face
 * on a different object, either facing the same way (Parallel) or facing against it at a chosen
 * offset (Opposed). Faces come from a preselection or from mouse picks, and each face is resolved
 * to its topmost owning geo object, which is the object that gets moved. Picking a new source face
 * discards any target face and preview, so the target must be picked after the source. With both
 * faces known, TryBuildTransform builds a rotation about the source face's center combined with a
 * translation, and UpdatePreview applies it to a clone shown as the active object. OnDone applies
 * the same transform to the real source object inside one undo frame.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;
using RalveLin.Substitutes;

namespace RalveLin.Actions
{
    internal sealed class AlignFaces : ConstructAction
    {
        private readonly FaceAlignmentMode mode;
        private readonly List<Face> preselectedFaces;
        private BRepObjectInput sourceInput;
        private BRepObjectInput targetInput;
        private LengthInput offsetInput;
        /// <summary>
        /// The picked faces and the root objects that own them; the roots are what get moved and
        /// what must differ between source and target.
        /// </summary>
        private Face sourceFace;
        private Face targetFace;
        private IGeoObject sourceObject;
        private IGeoObject targetObject;
        private IGeoObject previewObject;
        /// <summary>
        /// Transform already applied to previewObject relative to sourceObject, so UpdatePreview
        /// only has to apply the difference to reach a new transform.
        /// </summary>
        private ModOp previewTransform;
        /// <summary>
        /// Distance along the target's outward normal at which the source center is placed; only
        /// read in Opposed mode.
        /// </summary>
        private double offsetDistance;

        /// <summary>
        /// Preselection keeps its order, so the first usable face becomes the source and the second
        /// the target; null entries, non-planar faces and duplicates are dropped.
        /// </summary>
        internal AlignFaces(FaceAlignmentMode mode, IEnumerable<Face> preselection = null)
        {
            this.mode = mode;
            preselectedFaces = [];
            if (preselection != null)
            {
                foreach (Face face in preselection)
                {
                    if (face != null && face.Surface is PlaneSurface && !preselectedFaces.Contains(face))
                        preselectedFaces.Add(face);
                }
            }
            previewTransform = ModOp.Identity;
        }

        public override string GetID()
        {
            // The ID also serves as the title and as the prefix of every input's resource ID.
            return mode == FaceAlignmentMode.Parallel ? "Constr.Face.AlignParallel" : "Constr.Face.AlignOpposed";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            SetCursor(SnapPointFinder.DidSnapModes.DidNotSnap, "Hand");
            sourceInput = new BRepObjectInput(GetID() + ".SourceFace") { Optional = false, MultipleInput = false };
            sourceInput.MouseOverBRepObjectsEvent += OnSourceFace;
            // Only Parallel mode sets MultipleInput on the target, and only Opposed mode fixes the
            // target after a pick and adds an offset input after it.
            targetInput = new BRepObjectInput(GetID() + ".TargetFace") { Optional = false, MultipleInput = mode == FaceAlignmentMode.Parallel };
            targetInput.MouseOverBRepObjectsEvent += OnTargetFace;
            if (mode == FaceAlignmentMode.Opposed)
            {
                offsetInput = new LengthInput(GetID() + ".Offset", 0.0) { Optional = false };
                offsetInput.SetLengthEvent += SetOffset;
                offsetInput.GetLengthEvent += GetOffset;
                SetInput(sourceInput, targetInput, offsetInput);
            }
            else SetInput(sourceInput, targetInput);
            base.OnSetAction();
            // Runs after the inputs are registered, because it writes picked faces into them and
            // moves the focus.
            ApplyPreselection();
        }

        /// <summary>
        /// A failed source pick also makes the target pick fail, because SetTargetFace requires
        /// sourceObject. Focus then goes to the first input still missing a face, or to the offset
        /// when both faces are set in Opposed mode.
        /// </summary>
        private void ApplyPreselection()
        {
            if (preselectedFaces.Count > 0 && SetSourceFace(preselectedFaces[0]))
            {
                sourceInput.SetBRepObject([sourceFace], sourceFace);
                sourceInput.Fixed = true;
            }
            if (preselectedFaces.Count > 1 && SetTargetFace(preselectedFaces[1]))
            {
                targetInput.SetBRepObject([targetFace], targetFace);
                targetInput.Fixed = true;
                UpdatePreview();
            }

            if (sourceFace == null)
            {
                SetFocus(sourceInput, true);
            }
            else if (targetFace == null)
            {
                SetFocus(targetInput, true);
            }
            else if (mode == FaceAlignmentMode.Opposed)
            {
                offsetInput.Fixed = false;
                SetFocus(offsetInput, true);
            }
        }

        /// <summary>
        /// Returns the first planar face among the hovered objects whose root differs from
        /// excludedRoot. With no exclusion, any planar face qualifies, and null input yields null.
        /// </summary>
        private static Face FirstUsableFace(object[] objects, IGeoObject excludedRoot = null)
        {
            if (objects is null) return null;
            for (int i = 0; i < objects.Length; i++)
            {
                if (objects[i] is not Face face || face.Surface is not PlaneSurface) continue;
                IGeoObject root = GetTransformRoot(face);
                if (root is not null && root != excludedRoot) return face;
            }
            return null;
        }

        /// <summary>
        /// While hovering (up is false), the face is only shown in the input. On release, it
        /// becomes the source, the target input is unlocked and focused, and false is returned when
        /// nothing usable is under the cursor.
        /// </summary>
        private bool OnSourceFace(BRepObjectInput sender, object[] objects, bool up)
        {
            Face face = FirstUsableFace(objects);
            if (face is null) return false;
            sender.SetBRepObject([face], face);
            if (up)
            {
                if (!SetSourceFace(face)) return false;
                sourceInput.Fixed = true;
                targetInput.Fixed = false;
                SetFocus(targetInput, true);
            }
            return true;
        }

        /// <summary>
        /// Faces belonging to the source's root object are skipped, so an object cannot be aligned
        /// to itself.
        /// </summary>
        private bool OnTargetFace(BRepObjectInput sender, object[] objects, bool up)
        {
            Face face = FirstUsableFace(objects, sourceObject);
            if (face is null) return false;
            sender.SetBRepObject([face], face);
            if (up)
            {
                if (!SetTargetFace(face)) return false;
                if (mode == FaceAlignmentMode.Opposed) targetInput.Fixed = true;
                UpdatePreview();
            }
            return true;
        }

        /// <summary>
        /// Clearing the target and the preview is required because the preview is a clone of the
        /// previous source object.
        /// </summary>
        private bool SetSourceFace(Face face)
        {
            if (face?.Surface is not PlaneSurface) return false;
            IGeoObject root = GetTransformRoot(face);
            if (root is null) return false;
            sourceFace = face;
            sourceObject = root;
            targetFace = null;
            targetObject = null;
            ClearPreview();
            return true;
        }

        private bool SetTargetFace(Face face)
        {
            if (sourceObject is null || face?.Surface is not PlaneSurface) return false;
            IGeoObject root = GetTransformRoot(face);
            if (root is null || ReferenceEquals(root, sourceObject)) return false;
            targetFace = face;
            targetObject = root;
            return true;
        }

        /// <summary>
        /// Walks the Owner chain while the owner is itself a geo object, for example from a face up
        /// through its containers, and stops at a non-geo or null owner or after 64 steps. A face
        /// with no geo owner is its own root.
        /// </summary>
        private static IGeoObject GetTransformRoot(IGeoObject selected)
        {
            if (selected is null) return null;
            IGeoObject root = selected;
            IGeoObjectOwner owner = root.Owner;
            int depth = 0;
            while (owner is IGeoObject parent && depth++ < 64)
            {
                root = parent;
                owner = root.Owner;
            }
            return root;
        }

        /// <summary>
        /// The center is the surface point at the center of the face's parameter-space bounding
        /// box, so on a concave face it can lie outside the face. The normal is taken at an inner
        /// point, flipped for faces not oriented outward, and normalized; any exception yields
        /// false.
        /// </summary>
        private static bool TryGetFaceFrame(Face face, out GeoPoint center, out GeoVector normal)
        {
            center = GeoPoint.Origin;
            normal = GeoVector.NullVector;
            if (face?.Surface is not PlaneSurface) return false;
            try
            {
                GeoPoint2D innerPoint = face.Area.GetSomeInnerPoint();
                center = face.Surface.PointAt(face.Area.GetExtent().GetCenter());
                normal = face.Surface.GetNormal(innerPoint);
                if (!face.OrientedOutward) normal.Reverse();
                if (normal.IsNullVector()) return false;
                normal.Norm();
                return center.IsValid;
            }
            catch
            {
                return false;
            }
        }

        private static bool TryRotation(GeoPoint pivot, GeoVector from, GeoVector to, out ModOp rotation)
        {
            rotation = ModOp.Identity;
            if (from.IsNullVector() || to.IsNullVector()) return false;
            from.Norm();
            to.Norm();
            // Clamping keeps Acos defined when rounding pushes the dot product slightly past plus
            // or minus one.
            double dot = Math.Max(-1.0, Math.Min(1.0, from * to));
            double angle = Math.Acos(dot);
            // Already aligned normals succeed with the identity rotation.
            if (Math.Abs(angle) <= 1e-12) return true;
            GeoVector axis = from ^ to;
            // Opposite normals give a null cross product, so an axis perpendicular to from is
            // built with whichever of X or Y is not nearly parallel to it. Example: from (0,0,1),
            // to (0,0,-1) gives an angle of pi and axis Z cross X = (0,1,0), a half turn about Y.
            if (axis.IsNullVector())
            {
                GeoVector auxiliary = Math.Abs(from * GeoVector.XAxis) < 0.8 ? GeoVector.XAxis : GeoVector.YAxis;
                axis = from ^ auxiliary;
            }
            if (axis.IsNullVector()) return false;
            axis.Norm();
            rotation = ModOp.Rotate(pivot, axis, new SweepAngle(angle));
            return true;
        }

        /// <summary>
        /// Because the rotation pivots on the source center, that center stays put and the
        /// translation can be measured from it.
        /// </summary>
        private bool TryBuildTransform(out ModOp transform)
        {
            transform = ModOp.Identity;
            if (!TryGetFaceFrame(sourceFace, out GeoPoint sourceCenter, out GeoVector sourceNormal) ||
                !TryGetFaceFrame(targetFace, out GeoPoint targetCenter, out GeoVector targetNormal)) return false;
            GeoVector desiredNormal = mode == FaceAlignmentMode.Opposed ? -targetNormal : targetNormal;
            if (!TryRotation(sourceCenter, sourceNormal, desiredNormal, out ModOp rotation)) return false;
            if (mode == FaceAlignmentMode.Parallel)
            {
                // Parallel mode moves only along the target normal, so the planes coincide while
                // the in-plane position is kept. Example: source center (0,0,0), target center
                // (5,3,2) and normal (0,0,1) give an offset of 2 and a translation of (0,0,2).
                double projectedOffset = (targetCenter - sourceCenter) * targetNormal;
                transform = ModOp.Translate(projectedOffset * targetNormal) * rotation;
            }
            else
            {
                // Opposed mode puts the source center on the target center, pushed out by
                // offsetDistance along the target's outward normal.
                GeoPoint desiredCenter = targetCenter + offsetDistance * targetNormal;
                transform = ModOp.Translate(desiredCenter - sourceCenter) * rotation;
            }
            return true;
        }

        /// <summary>
        /// The offset is stored and the preview is refreshed even without faces. The result only
        /// reports whether both faces are set.
        /// </summary>
        private bool SetOffset(double value)
        {
            offsetDistance = value;
            UpdatePreview();
            return sourceFace != null && targetFace != null;
        }

        private double GetOffset()
        {
            return offsetDistance;
        }

        private void EnsurePreview()
        {
            // Only one clone is made per source object; ClearPreview drops it so a new source gets
            // a new clone.
            if (previewObject != null || sourceObject is null) return;
            previewObject = sourceObject.Clone();
            previewTransform = ModOp.Identity;
            ActiveObject = previewObject;
            ShowActiveObject = true;
        }

        private void UpdatePreview()
        {
            if (!TryBuildTransform(out ModOp transform)) return;
            EnsurePreview();
            if (previewObject is null) return;
            // The clone already carries the previous transform, so only the difference is applied.
            // Example: previous translation (0,0,2) and new translation (0,0,3) give a delta of
            // (0,0,1).
            ModOp delta = transform * previewTransform.GetInverse();
            if (!delta.IsIdentity(Precision.eps)) previewObject.Modify(delta);
            previewTransform = transform;
            ActiveObject = previewObject;
            Frame?.ActiveView?.InvalidateAll();
        }

        private void ClearPreview()
        {
            ActiveObject = null;
            ShowActiveObject = false;
            previewObject = null;
            previewTransform = ModOp.Identity;
        }

        public override void OnDone()
        {
            // A missing face moves the focus to its input instead of finishing.
            if (sourceFace is null || sourceObject is null)
            {
                SetFocus(sourceInput, true);
                return;
            }
            if (targetFace is null || targetObject is null)
            {
                SetFocus(targetInput, true);
                return;
            }
            // The transform is rebuilt from the current faces and offset; if that fails, the
            // action stays open.
            if (!TryBuildTransform(out ModOp transform)) return;
            using (Frame.Project.Undo.UndoFrame)
            {
                // The real source object is modified inside the undo frame, so the move forms one
                // undo step.
                new GeoObjectList(sourceObject).Modify(transform);
            }
            ClearPreview();
            Frame?.ActiveView?.InvalidateAll();
            base.OnDone();
        }

        public override void OnRemoveAction()
        {
            ClearPreview();
            base.OnRemoveAction();
        }

        public override bool AutoRepeat()
        {
            return false;
        }
    }
}
