/*
 * Lets the user trim one standalone surface with another: pick a target face, pick a cutter face
 * from a different object, then click the piece to discard. The three inputs are filled in that
 * order, and each mouse-over handler fixes its input and moves focus on mouse-up. Choosing a
 * target resets all later state. Choosing a cutter immediately splits the target through
 * SurfaceTrimOperation.TrySplitFace and stores the pieces, which the remove step highlights by
 * mouse position. OnDone keeps every other piece and, in one undo frame, swaps the target's root
 * (a loose face, or a shell not inside a solid) for the result in its owner.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin;
using RalveLin.GeoObject;
using RalveLin.Substitutes;
using RalveLin.UserInterface;

namespace RalveLin.Actions
{
    internal sealed class Constr3DSurfaceTrim : ConstructAction
    {
        private ConstructAction.BRepObjectInput targetInput;
        private ConstructAction.BRepObjectInput cutterInput;
        private ConstructAction.BRepObjectInput removeRegionInput;
        /// <summary>
        /// Built from the objects selected when the action was created, or null; used once by
        /// ApplyPreselection after the inputs exist.
        /// </summary>
        private readonly RalveLin.GeoObject.GeoObjectList preselection;
        private Face targetFace;
        private Face cutterFace;
        /// <summary>
        /// A root is the object that is edited for a picked face: the face itself when loose, or
        /// its shell when that shell is not part of a solid.
        /// </summary>
        private IGeoObject targetRoot;
        private IGeoObject cutterRoot;
        /// <summary>
        /// Set only after the cutter split the target; the remove step needs at least two pieces.
        /// </summary>
        private Face[] splitPieces;
        /// <summary>
        /// Index into splitPieces of the piece to discard; stays -1 until a mouse-up in the remove
        /// step and is reset whenever the target or cutter changes.
        /// </summary>
        private int removeIndex;
        private Face highlightedPiece;

        internal Constr3DSurfaceTrim()
            : this(null)
        {
        }

        internal Constr3DSurfaceTrim(RalveLin.GeoObject.GeoObjectList selectedObjects)
        {
            preselection = selectedObjects == null
                ? null
                : new RalveLin.GeoObject.GeoObjectList(selectedObjects);
            removeIndex = -1;
        }

        public override string GetID()
        {
            return "Constr.Face.SurfaceTrim";
        }

        public override void OnSetAction()
        {
            TitleId = "Constr.Face.SurfaceTrim";

            targetInput = new ConstructAction.BRepObjectInput("Constr.Face.SurfaceTrim.Target");
            targetInput.MultipleInput = true;
            targetInput.MouseOverBRepObjectsEvent += new ConstructAction.BRepObjectInput.MouseOverBRepObjectsDelegate(OnMouseOverTarget);

            cutterInput = new ConstructAction.BRepObjectInput("Constr.Face.SurfaceTrim.Cutter");
            cutterInput.MultipleInput = true;
            cutterInput.MouseOverBRepObjectsEvent += new ConstructAction.BRepObjectInput.MouseOverBRepObjectsDelegate(OnMouseOverCutter);

            removeRegionInput = new ConstructAction.BRepObjectInput("Constr.Face.SurfaceTrim.RemoveRegion");
            removeRegionInput.MultipleInput = false;
            removeRegionInput.MouseOverBRepObjectsEvent += new ConstructAction.BRepObjectInput.MouseOverBRepObjectsDelegate(OnMouseOverRemoveRegion);

            // The inputs must be registered before base.OnSetAction, and ApplyPreselection runs
            // afterwards because it sets and fixes those inputs and moves focus.
            SetInput(new object[] { targetInput, cutterInput, removeRegionInput });
            base.OnSetAction();
            ApplyPreselection();
        }

        private bool OnMouseOverTarget(ConstructAction.BRepObjectInput sender, object[] bRepObjects, bool up)
        {
            // No root is excluded here, so any standalone face can become the target.
            Face face = FindStandaloneSurfaceFace(bRepObjects, null, out IGeoObject root);
            if (face == null)
                return false;

            sender.SetBRepObject(new object[] { face }, face);
            if (up)
            {
                // SetTarget drops the cutter and pieces, so picking a new target invalidates an
                // earlier split.
                SetTarget(face, root);
                sender.Fixed = true;
                SetFocus(cutterInput, true);
            }
            return true;
        }

        private bool OnMouseOverCutter(ConstructAction.BRepObjectInput sender, object[] bRepObjects, bool up)
        {
            // Excluding targetRoot rejects a cutter from the same object, e.g. a second face of
            // the target's own shell.
            Face face = FindStandaloneSurfaceFace(bRepObjects, targetRoot, out IGeoObject root);
            if (face == null)
                return false;

            sender.SetBRepObject(new object[] { face }, face);
            // When the split fails the input stays unfixed and focus stays here, so another cutter
            // can be tried.
            if (up && TrySetCutter(face, root))
            {
                sender.Fixed = true;
                SetFocus(removeRegionInput, true);
            }
            return true;
        }

        private bool OnMouseOverRemoveRegion(ConstructAction.BRepObjectInput sender, object[] bRepObjects, bool up)
        {
            if (targetFace == null || splitPieces == null || splitPieces.Length < 2)
                return false;

            // The hovered objects only have to include a face of the target root; which piece is
            // meant is decided by mouse position, not by that face.
            Face face = FindFaceFromRoot(bRepObjects, targetRoot);
            if (face == null)
                return false;

            // A negative index means no piece lies under the mouse; the upper bound is checked as
            // well before indexing.
            int index = SurfaceTrimOperation.FindPiece(splitPieces, CurrentMousePosition);
            if (index < 0 || index >= splitPieces.Length)
                return false;

            SetHighlightedPiece(splitPieces[index]);
            // The input shows the whole target face, while the feedback highlight shows the chosen
            // piece.
            sender.SetBRepObject(new object[] { targetFace }, targetFace);
            if (up)
                removeIndex = index;
            return true;
        }

        private void SetTarget(Face face, IGeoObject root)
        {
            targetFace = face;
            targetRoot = root;
            cutterFace = null;
            cutterRoot = null;
            splitPieces = null;
            removeIndex = -1;
            ClearHighlightedPiece();
            // Clears what the later inputs display, so they do not keep showing picks made for the
            // previous target.
            cutterInput?.SetBRepObject(Array.Empty<object>(), null);
            removeRegionInput?.SetBRepObject(Array.Empty<object>(), null);
        }

        private bool TrySetCutter(Face face, IGeoObject root)
        {
            if (targetFace == null || root == null || ReferenceEquals(root, targetRoot))
                return false;

            // On failure splitPieces stays null, so the remove step ignores hovering and OnDone
            // sends focus back instead of finishing.
            if (!SurfaceTrimOperation.TrySplitFace(targetFace, face, out Face[] pieces, out string message))
            {
                splitPieces = null;
                Frame?.UIService?.ShowMessageBox(StringTable.GetString("Constr.Face.SurfaceTrim.Error.NoSplit"),
                    StringTable.GetString("Constr.Face.SurfaceTrim"), MessageBoxButtons.OK);
                return false;
            }

            cutterFace = face;
            cutterRoot = root;
            splitPieces = pieces;
            removeIndex = -1;
            return true;
        }

        private void ApplyPreselection()
        {
            if (preselection == null || preselection.Count == 0)
                return;

            // At most one face is taken per distinct root: the first accepted becomes the target,
            // the second is tried as cutter. Example: preselecting a loose face F and a free shell
            // S with faces A and B gives (F,F) and (A,S); F is the target and A is tried as
            // cutter.
            List<(Face face, IGeoObject root)> candidates = new List<(Face, IGeoObject)>();
            HashSet<IGeoObject> roots = new HashSet<IGeoObject>();
            for (int i = 0; i < preselection.Count; ++i)
            {
                foreach (Face face in EnumerateFaces(preselection[i]))
                {
                    // A face whose root was already added is skipped; for a shell every face
                    // shares that root, so a repeated shell adds nothing.
                    if (!TryGetStandaloneSurfaceRoot(face, out IGeoObject root) || !roots.Add(root))
                        continue;

                    candidates.Add((face, root));
                    break;
                }
            }

            if (candidates.Count == 0)
                return;

            SetTarget(candidates[0].face, candidates[0].root);
            targetInput.SetBRepObject(new object[] { targetFace }, targetFace);
            targetInput.Fixed = true;

            // If there is no second candidate or it does not split the target, the target stays
            // fixed and focus goes to the cutter input.
            if (candidates.Count > 1 && TrySetCutter(candidates[1].face, candidates[1].root))
            {
                cutterInput.SetBRepObject(new object[] { cutterFace }, cutterFace);
                cutterInput.Fixed = true;
                SetFocus(removeRegionInput, true);
            }
            else
            {
                SetFocus(cutterInput, true);
            }
        }

        /// <summary>
        /// Yields a face itself or each face of a shell; any other object yields nothing.
        /// </summary>
        private static IEnumerable<Face> EnumerateFaces(IGeoObject geoObject)
        {
            if (geoObject is Face face)
            {
                yield return face;
                yield break;
            }

            if (geoObject is Shell shell)
            {
                foreach (Face shellFace in shell.Faces)
                    yield return shellFace;
            }
        }

        /// <summary>
        /// Returns the first face in the hovered list whose standalone root is not excludedRoot;
        /// root stays null when none qualifies.
        /// </summary>
        private static Face FindStandaloneSurfaceFace(object[] bRepObjects, IGeoObject excludedRoot, out IGeoObject root)
        {
            root = null;
            if (bRepObjects == null)
                return null;

            for (int i = 0; i < bRepObjects.Length; ++i)
            {
                if (!(bRepObjects[i] is Face face))
                    continue;

                if (TryGetStandaloneSurfaceRoot(face, out IGeoObject candidateRoot) && !ReferenceEquals(candidateRoot, excludedRoot))
                {
                    root = candidateRoot;
                    return face;
                }
            }
            return null;
        }

        /// <summary>
        /// Accepts only a face whose standalone root is the same object as root.
        /// </summary>
        private static Face FindFaceFromRoot(object[] bRepObjects, IGeoObject root)
        {
            if (bRepObjects == null || root == null)
                return null;

            for (int i = 0; i < bRepObjects.Length; ++i)
            {
                if (bRepObjects[i] is Face face &&
                    TryGetStandaloneSurfaceRoot(face, out IGeoObject candidateRoot) &&
                    ReferenceEquals(candidateRoot, root))
                {
                    return face;
                }
            }
            return null;
        }

        /// <summary>
        /// Rules: no surface gives false; a face in a shell inside a solid, or directly in a solid,
        /// gives false; a face in any other shell yields that shell; otherwise the face is its own
        /// root.
        /// </summary>
        private static bool TryGetStandaloneSurfaceRoot(Face face, out IGeoObject root)
        {
            root = null;
            if (face?.Surface == null)
                return false;

            if (face.Owner is Shell shell)
            {
                if (shell.Owner is Solid)
                    return false;
                root = shell;
                return true;
            }

            if (face.Owner is Solid)
                return false;

            root = face;
            return true;
        }

        private void SetHighlightedPiece(Face piece)
        {
            // Hovering the same piece again skips the feedback update and redraw.
            if (ReferenceEquals(piece, highlightedPiece))
                return;

            ClearHighlightedPiece();
            highlightedPiece = piece;
            try
            {
                FeedBack.AddSelected(highlightedPiece);
            }
            catch
            {
                // If AddSelected throws, the field is cleared so ClearHighlightedPiece does not
                // try to remove a piece that was never added.
                highlightedPiece = null;
            }
            Frame?.ActiveView?.InvalidateAll();
        }

        private void ClearHighlightedPiece()
        {
            if (highlightedPiece == null)
                return;

            // Errors from RemoveSelected are ignored and the field is cleared either way.
            try
            {
                FeedBack.RemoveSelected(highlightedPiece);
            }
            catch
            {
            }
            highlightedPiece = null;
        }

        private bool ReplaceTarget(IReadOnlyList<Face> keptPieces, out IGeoObject[] inserted)
        {
            inserted = Array.Empty<IGeoObject>();
            // Returns false without touching the model when there is no root or nothing to keep.
            if (targetRoot == null || keptPieces == null || keptPieces.Count == 0)
                return false;

            if (targetRoot is Face face)
            {
                // A face with no owner is looked up in the active view's model.
                IGeoObjectOwner owner = face.Owner ?? Frame?.ActiveView?.Model;
                if (owner == null)
                    return false;

                // Kept pieces are cloned before insertion; pieces whose clone is not a Face are
                // dropped.
                Face[] clones = keptPieces
                    .Select(piece => piece.Clone() as Face)
                    .Where(piece => piece != null)
                    .ToArray();
                if (clones.Length == 0)
                    return false;

                // The face is removed only after the clones exist, so an earlier return leaves the
                // model unchanged.
                owner.Remove(face);
                foreach (Face clone in clones)
                    owner.Add(clone);
                inserted = clones;
                return true;
            }

            if (targetRoot is Shell shell && !(shell.Owner is Solid))
            {
                Dictionary<Edge, Edge> edgeMap = new Dictionary<Edge, Edge>();
                Dictionary<Vertex, Vertex> vertexMap = new Dictionary<Vertex, Vertex>();
                Dictionary<Face, Face> faceMap = new Dictionary<Face, Face>();
                // The maps relate original parts to their clones, which is how the clone of
                // targetFace is found in the copied shell.
                Shell walk = shell.Clone(edgeMap, vertexMap, faceMap);
                if (walk == null || !faceMap.TryGetValue(targetFace, out Face clonedTarget))
                    return false;

                Face[] clones = keptPieces
                    .Select(piece => piece.Clone() as Face)
                    .Where(piece => piece != null)
                    .ToArray();
                if (clones.Length == 0)
                    return false;

                // The cloned target face is replaced by the kept pieces and a new shell is built
                // from the full face list.
                List<Face> faces = walk.Faces.Where(item => !ReferenceEquals(item, clonedTarget)).ToList();
                faces.AddRange(clones);
                walk = Shell.FromFaces(faces.ToArray(), true);
                // If the rebuild fails, false is returned before the original shell is removed.
                if (walk == null)
                    return false;

                walk.CopyAttributes(shell);
                IGeoObjectOwner owner = shell.Owner ?? Frame?.ActiveView?.Model;
                if (owner == null)
                    return false;
                owner.Remove(shell);
                owner.Add(walk);
                inserted = new IGeoObject[] { walk };
                return true;
            }

            // Any other root type cannot be replaced.
            return false;
        }

        public override void OnDone()
        {
            // Without a chosen piece the action does not finish; focus returns to the
            // remove-region input.
            if (splitPieces == null || removeIndex < 0 || removeIndex >= splitPieces.Length)
            {
                SetFocus(removeRegionInput, true);
                return;
            }

            // Example: three pieces with removeIndex 1 keep pieces 0 and 2.
            List<Face> kept = new List<Face>();
            for (int i = 0; i < splitPieces.Length; ++i)
            {
                if (i != removeIndex)
                    kept.Add(splitPieces[i]);
            }

            bool ok = false;
            // The undo frame groups the removal and insertions done by ReplaceTarget.
            using (Frame.Project.Undo.UndoFrame)
                ok = ReplaceTarget(kept, out _);

            if (!ok)
            {
                // On failure the action stays open with the highlight kept, so another piece can
                // be chosen.
                Frame?.UIService?.ShowMessageBox(StringTable.GetString("Constr.Face.SurfaceTrim.Error.Replace"),
                    StringTable.GetString("Constr.Face.SurfaceTrim"), MessageBoxButtons.OK);
                SetFocus(removeRegionInput, true);
                return;
            }

            // The highlight is cleared before base.OnDone.
            ClearHighlightedPiece();
            ActiveObject = null;
            ShowActiveObject = false;
            Frame?.ActiveView?.InvalidateAll();
            base.OnDone();
        }

        public override void OnRemoveAction()
        {
            // Removes the highlight from feedback when the action ends without finishing.
            ClearHighlightedPiece();
            base.OnRemoveAction();
        }
    }
}
